' Keeps per-user access profiles in a SQLite-backed store and, for each user, an HTML navigation
' file that lists only the menu entries that user may see. SecurityDataStore maps rows of the
' Users table to UserSecurity objects, and UserSecurity's shared members load, create, persist and
' remove those profiles. Menu choices travel as a comma-separated list of link labels (or the word
' "Default") held in MenuItems, and are turned into a nav file by filtering the lines of the
' default nav bar. The UserSecurity shared constructor must prepare the menu folders and default
' menu list before it opens and starts the data store, and every later shared call goes through
' that single store.
Imports System.IO
Imports System.Net
Imports SeltaVo.Pathfinder.Clustering
Imports SeltaVo.Pathfinder.File
Imports SeltaVo.Pathfinder.Lwcp

Namespace Sap2.SapUsers.Security

    ''' <summary>
    ''' Row mapping and lookups for user security, keyed by the name column of the table named in
    ''' sm_PrimaryTableName.
    ''' </summary>
    Public Class SecurityDataStore
        Inherits DataStore(Of IUserSecurity)

        Public Shared sm_PrimaryTableName As String

        Sub New()
        End Sub

        Sub New(ByVal databasePath As FileInfo)
            MyBase.New(databasePath)
        End Sub

        Sub New(ByVal databasePath As String)
            MyBase.New(databasePath)
        End Sub

        Sub New(ByVal databasePath As FileInfo, localIp As IPAddress)
            MyBase.New(databasePath, localIp)
        End Sub

        Sub New(ByVal databasePath As String, localIp As IPAddress)
            Me.New(New FileInfo(databasePath), localIp)
        End Sub


        ''' <summary>
        ''' Reads the embedded SQL seed text into sm_SqlSeed; if the resource can't be read, the
        ''' failure is only logged at Debug level and sm_SqlSeed keeps whatever value it already
        ''' had.
        ''' </summary>
        Shared Sub New()
            sm_PrimaryTableName = "Users"


            sm_Logger = NLog.LogManager.GetLogger(GetType(DataStore(Of IUserSecurity)).FullName)
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim sqlResourceName As String = "SeltaVo.Pathfinder.usersecurity.sql"
            Try
                Using sqlStream As System.IO.Stream = myAssembly.GetManifestResourceStream(sqlResourceName)
                    Using reader As System.IO.StreamReader = New System.IO.StreamReader(sqlStream)
                        sm_SqlSeed = reader.ReadToEnd()
                        reader.Close()
                    End Using
                End Using
            Catch ex As Exception
                If (sm_Logger.IsEnabled(NLog.LogLevel.Debug)) Then
                    sm_Logger.Log(NLog.LogLevel.Debug, New NLog.LogMessageGenerator(Function() "Resource (" & sqlResourceName & ") was not able to be loaded. Exception: " & ex.ToString()))
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Saves the profile into the Users table, with "Name" passed as the key column.
        ''' </summary>
        Public Sub StoreSecurity(ByVal data As IUserSecurity)
            StorePersistentObject(data, sm_PrimaryTableName, "Name", False)
        End Sub

        ''' <summary>
        ''' Returns Nothing when no row matches the name. A Nothing name is sent as an empty string,
        ''' and the name is bound as a parameter rather than spliced into the SQL.
        ''' </summary>
        Public Function GetSecurity(ByVal userName As String) As IUserSecurity
            Dim ret As IUserSecurity = Nothing

            Dim getAllQuery As String = String.Format("SELECT * FROM {0} WHERE name=@Name", sm_PrimaryTableName)
            Dim queryParameters As New List(Of KeyValuePair(Of String, Object))
            queryParameters.Add(New KeyValuePair(Of String, Object)("@Name", If(userName, String.Empty)))
            Dim returnedData As New DatabaseAccess.DataReturn
            ' A timeout of -1 waits without limit for the read lock; the Finally releases it even
            ' when the query throws.
            If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                Try
                    returnedData = m_SqliteAccess.QuerySync(getAllQuery, queryParameters)
                Catch ex As Exception
                    ' The error is logged and then rethrown, so callers such as LoadUserSecurity
                    ' and CheckForMissingSecurity make their own decision about a failed lookup.
                    sm_Logger.Log(NLog.LogLevel.Error, "DataStore_GetAllPersistentObjects Error:" & ex.Message)
                    Throw
                Finally
                    m_ThreadLocker.ExitReadLock()
                End Try
            End If
            If Not returnedData.Succeeded Then
                Throw New InvalidOperationException("User security query failed for " & userName)
            End If

            ' A failed query throws, so Nothing means an unknown user. Only the first matching
            ' row is used.
            If ((returnedData.ReturnedData IsNot Nothing) AndAlso
                (returnedData.ReturnedData.Tables.Count > 0)) Then
                Dim dataTable As System.Data.DataTable = returnedData.ReturnedData.Tables(0)
                If (dataTable.Rows.Count > 0) Then
                    ret = GetPersistentObject(dataTable.Rows(0))
                End If
                dataTable = Nothing
            End If

            Return ret
        End Function

        ''' <summary>
        ''' Builds a UserSecurity from a row, and any column the row lacks keeps its default: name
        ''' "NoName", not an admin, empty security paths.
        ''' </summary>
        Protected Overrides Function GetPersistentObject(dataRow As System.Data.DataRow) As IUserSecurity
            Dim userName As String = "NoName"
            Dim isAdmin As Boolean = False
            Dim securityPaths As String = String.Empty

            If (dataRow.Table.Columns.Contains("name")) Then userName = dataRow.Item("name").ToString()
            If (dataRow.Table.Columns.Contains("isAdmin")) Then
                ' Only the text "1" makes the user an admin; "0", "True" or an empty cell all
                ' leave isAdmin False.
                If (dataRow.Item("isAdmin").ToString() = "1") Then isAdmin = True
            End If
            If (dataRow.Table.Columns.Contains("securityPaths")) Then securityPaths = dataRow.Item("securityPaths").ToString()

            Dim lastUpdate As DateTimeOffset
            Dim successful As Boolean = False
            If (dataRow.Table.Columns.Contains("lastupdate")) Then
                ' A missing or unparsable lastupdate falls back to the current time, so the
                ' returned profile always carries a timestamp.
                If (Not SapMessage.TryParseDateTime(dataRow.Item("lastupdate").ToString(), True, successful, lastUpdate)) Then lastUpdate = DateTimeOffset.Now

            Else
                lastUpdate = DateTimeOffset.Now
            End If
            ' When the parse sets successful to True, the row's lastupdate is written back in the
            ' form produced by ToSapDateTimeString, keyed by shortId; the result of InsertAsync is
            ' not checked.
            If (successful) Then
                Dim curId As String = String.Empty
                Try
                    curId = dataRow.Item("shortId").ToString()

                    Dim updateQuery As String = "UPDATE " & sm_PrimaryTableName & " SET lastupdate=@LastUpdate WHERE shortId=@Id"
                    Dim queryData As New List(Of KeyValuePair(Of String, Object))
                    queryData.Add(New KeyValuePair(Of String, Object)("@LastUpdate", lastUpdate.ToSapDateTimeString()))
                    queryData.Add(New KeyValuePair(Of String, Object)("@Id", curId))
                    m_SqliteAccess.InsertAsync(updateQuery, queryData, False)

                Catch ex As Exception
                    ' Any error here, including a row with no shortId column, is only logged, and
                    ' the profile is still returned.
                    sm_Logger.Log(NLog.LogLevel.Error, "Failed to convert LastUpdate value:" & DatabasePath.Name & ":" & curId)
                End Try
            End If

            Dim ret As IUserSecurity = New UserSecurity(userName, isAdmin, securityPaths)
            ret.ClusterData.LastUpdate = lastUpdate
            Return ret
        End Function

        ''' <summary>
        ''' Defers entirely to the base insert query, adding no extra columns.
        ''' </summary>
        Protected Overrides Function GenerateInsertQuery(ByVal toStore As IUserSecurity, ByVal tableName As String, Optional extraPropertyData As List(Of String) = Nothing) As QueryAndParameters
            Return MyBase.GenerateInsertQuery(toStore, tableName, extraPropertyData)
        End Function

        Protected Overrides Sub UpdateColumnsByVersion()
        End Sub

    End Class

    ''' <summary>
    ''' A user's access profile extended with a navigation menu selection, which is stored as a
    ''' separate per-user nav file rather than in the database row.
    ''' </summary>
    <SapObjectAttribute()>
    Public Class UserSecurity
        Inherits UserSecurityBase
        Implements IGenerateSap2InitMessages

#Region "Static variables and constructors"
        ''' <summary>
        ''' Until this is True, OnSecurityChanged does not write changes to the store; nothing in
        ''' this class sets it True.
        ''' </summary>
        Public Shared sm_LoadComplete As Boolean
        ''' <summary>
        ''' Labels of the menu entries a user gets by default, filled once by the shared constructor
        ''' via LoadDefaultMenuItems.
        ''' </summary>
        Public Shared sm_DefaultMenuLines As List(Of String)
        ''' <summary>
        ''' Either the word "Default" (the full default nav bar) or a comma-separated list of
        ''' visible labels, e.g. "Logs,Time".
        ''' </summary>
        Private m_MenuItems As String
        Public Shared sm_MenuItems_PropertyName As String
        ''' <summary>
        ''' The order matters: the menu folder and default menu list are ready before the shared
        ''' data store is created and started, since later loads and stores rely on all three.
        ''' </summary>
        Shared Sub New()
            sm_MenuItems_PropertyName = "MenuItems"
            sm_Logger = NLog.LogManager.GetLogger(GetType(UserSecurity).FullName)
            CheckFixUserMenuDirectories()

            sm_LoadComplete = False
            sm_DefaultMenuLines = New List(Of String)
            LoadDefaultMenuItems()

            sm_SecurityDataStore = New SecurityDataStore(System.IO.Path.Combine(MasterSettings.sm_DefaultDatabaseDirectory, "usersecurity.db3"))
            sm_SecurityDataStore.StartDataStore()
        End Sub

#End Region

#Region "Constructors"
        ''' <summary>
        ''' New profiles start with MenuItems "Default", which StoreUserMenuItems turns into a copy
        ''' of the whole default nav bar.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal isAdmin As Boolean)
            MyBase.New(name, isAdmin)
            m_ClusterData.SynchronizeType = SynchronizationTypes.Synchronize
            m_MenuItems = "Default"
        End Sub

        Public Sub New(ByVal name As String, ByVal isAdmin As Boolean, ByVal securityPaths As String)
            MyBase.New(name, isAdmin, securityPaths)
            m_ClusterData.SynchronizeType = SynchronizationTypes.Synchronize
            m_MenuItems = "Default"
        End Sub

        ''' <summary>
        ''' Lets a caller give an explicit menu list; it bypasses the MenuItems setter, so no nav
        ''' file is written at construction time.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal isAdmin As Boolean, ByVal securityPaths As String, ByVal menuItems As String)
            Me.New(name, isAdmin, securityPaths)
            m_MenuItems = menuItems
        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' Reads and writes go through m_ThreadLocker; if the read lock can't be taken the getter
        ''' returns an empty string.
        ''' </summary>
        <SetsLastUpdate()>
        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Property MenuItems As String
            Get
                Dim ret As String = String.Empty
                If (m_ThreadLocker.TryEnterReadLock(-1)) Then
                    ret = m_MenuItems
                    m_ThreadLocker.ExitReadLock()
                End If
                Return ret
            End Get
            Set(value As String)
                ' The nav file is rewritten only when the value actually changes, and only after
                ' the write lock is released, because StoreUserMenuItems reads MenuItems again,
                ' which needs the read lock.
                Dim changed As Boolean = False
                If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
                    If (Not m_MenuItems.Equals(value)) Then
                        m_MenuItems = value
                        changed = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If (changed) Then
                    StoreUserMenuItems(Me)
                End If
            End Set
        End Property
#End Region

#Region "Overrides Properties and Methods"

#Region "IUserSecurity Overrides"
        ''' <summary>
        ''' The path lookup cache is cleared first so later access checks use the new paths, and the
        ''' profile is written to the store only after loading has been marked complete.
        ''' </summary>
        Protected Overrides Sub OnSecurityChanged()
            cm_ProtractedPathCacheLookup.Clear()
            If (sm_LoadComplete) Then sm_SecurityDataStore.StoreSecurity(Me)

            MyBase.OnSecurityChanged()
        End Sub

        ''' <summary>
        ''' Remove any traces of this User Security
        ''' </summary>
        Public Overrides Sub RemoveUserSecurity()
            ' Deletes the database row keyed by Name, then the user's nav file in the usermenus
            ' folder under the database directory.
            sm_SecurityDataStore.RemovePersistentObject(Me, SecurityDataStore.sm_PrimaryTableName, "Name")

            ' Remove nav menu associated.
            Dim storageDirectory As String = Path.Combine(MasterSettings.sm_DefaultDatabaseDirectory, "usermenus")
            ' GetUserMenuFilePath returns Nothing for a name that can't be a plain file name, in
            ' which case no file is deleted.
            storageDirectory = GetUserMenuFilePath(storageDirectory, Name)
            Try
                If (storageDirectory IsNot Nothing AndAlso System.IO.File.Exists(storageDirectory)) Then
                    System.IO.File.Delete(storageDirectory)
                End If
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "Could not remove user menu file.")
            End Try

        End Sub

#End Region


#Region "IGenerateSap2InitMessages Implementation"
        ''' <summary>
        ''' Builds a single Init message whose path is basePath, the object separator and this
        ''' object's name, carrying Name, IsAdmin and SecurityPaths; MenuItems is not among the
        ''' properties sent.
        ''' </summary>
        Public Overrides Function GenerateSap2InitMessages(Optional basePath As String = "", Optional ByVal includeLastUpdate As Boolean = False) As System.Collections.Generic.List(Of SapMessage) Implements IGenerateSap2InitMessages.GenerateSap2InitMessages
            Dim ret As New List(Of SapMessage)
            Dim securityObjectPath As String = String.Format("{0}{1}{2}", basePath, SapMessage.GetObjectSeparator(), GetSapObjectName())
            Dim sapMsg As New SapMessage(SapMessage.Operations.Init,
                                         securityObjectPath)

            sapMsg.PropertyList.Add(New SapMessageProperty(UserSecurity.sm_Name_PropertyName, Name).ToString())
            sapMsg.PropertyList.Add(New SapMessageProperty(UserSecurity.sm_IsAdmin_PropertyName, IsAdmin.ToString()).ToString())
            sapMsg.PropertyList.Add(New SapMessageProperty(UserSecurity.sm_SecurityPaths_PropertyName, SecurityPaths).ToString())

            If (includeLastUpdate) Then
                sapMsg.SystemItem_LastUpdate = ClusterData.LastUpdate.ToSapDateTimeString()
            End If
            ret.Add(sapMsg)

            Return ret
        End Function
#End Region

        ''' <summary>
        ''' Returns the names of the properties it set. MenuItems is matched ignoring case and set
        ''' to the cleaned value; if that value equals the current one, alreadySet stays False and
        ''' the call goes to the base with the raw value.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As System.Collections.Generic.List(Of String)
            Dim ret As New List(Of String)
            Dim alreadySet As Boolean = False

            Dim cleanedVal = LwcpMessageProperty.CleanString(value)

            If (String.Equals(PropertyName, "MenuItems", StringComparison.OrdinalIgnoreCase) AndAlso Me.MenuItems <> cleanedVal) Then
                Me.MenuItems = cleanedVal
                alreadySet = True
            End If


            If (alreadySet) Then
                ret.Add(PropertyName)
            Else
                ret = MyBase.SetPropertyValueByName(PropertyName, value)
            End If

            Return ret
        End Function

        ''' <summary>
        ''' The MenuItems getter returns an empty string rather than Nothing, so for that name the
        ''' base is not consulted.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim value As Object = Nothing
            If (String.Equals(propertyName, "MenuItems", System.StringComparison.OrdinalIgnoreCase)) Then
                value = Me.MenuItems
            End If

            ' If value nothing, retrieve from base.
            If (value Is Nothing) Then value = MyBase.GetPropertyValueByName(propertyName)

            Return value
        End Function

#End Region

#Region "Storage and Retrieval"

        Private Shared sm_SecurityDataStore As SecurityDataStore

        ''' <summary>
        ''' Create a UserSecurity from the data store.
        ''' </summary>
        ''' <param name="userName">Username of the security profile to grab.</param>
        Public Shared Function LoadUserSecurity(ByVal userName As String) As IUserSecurity
            Dim ret As IUserSecurity = Nothing
            Try
                ret = sm_SecurityDataStore.GetSecurity(userName)
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "Could not load user security.")
            End Try
            ' An unknown user, or a failed lookup, gets a no-access profile rather than Nothing.
            If (ret Is Nothing) Then ret = GetNoAccessSecurity(userName)

            Dim realUserSecurity = TryCast(ret, UserSecurity)
            If (realUserSecurity IsNot Nothing) Then
                ' Set on the field, not through the property, so loading does not trigger
                ' StoreUserMenuItems and rewrite the file it just read.
                realUserSecurity.m_MenuItems = UserSecurity.GetUserMenuItemsFromStorage(realUserSecurity.Name)
            End If

            Return ret
        End Function

        ''' <summary>
        ''' Prefers labels parsed from the default nav bar file; without that file it falls back to
        ''' the built-in list.
        ''' </summary>
        Public Shared Sub LoadDefaultMenuItems()
            Dim defaultNavBarPath As String = MasterSettings.sm_Default_NavBar_Path
            If (System.IO.File.Exists(defaultNavBarPath)) Then
                sm_DefaultMenuLines.Clear()
                sm_DefaultMenuLines.AddRange(LoadMenuItemsFromFile(defaultNavBarPath))
            Else
                SetDefaultUserMenuItems()
            End If
        End Sub

        ''' <summary>
        ''' These labels match the link texts in GetDefaultNavPage, which StoreUserMenuItems needs
        ''' in order to keep or hide each line by its label.
        ''' </summary>
        Public Shared Sub SetDefaultUserMenuItems()
            sm_DefaultMenuLines.Clear()
            sm_DefaultMenuLines.Add("Audio Alarms")
            sm_DefaultMenuLines.Add("Clusters")
            sm_DefaultMenuLines.Add("Device Emulators")
            sm_DefaultMenuLines.Add("Devices")
            sm_DefaultMenuLines.Add("Email Messages")
            sm_DefaultMenuLines.Add("Logic Flows")
            sm_DefaultMenuLines.Add("Logs")
            sm_DefaultMenuLines.Add("Memory Slots")
            sm_DefaultMenuLines.Add("Routers")
            sm_DefaultMenuLines.Add("Scenes")
            sm_DefaultMenuLines.Add("System")
            sm_DefaultMenuLines.Add("Backup/Restore")
            sm_DefaultMenuLines.Add("Bank Control")
            sm_DefaultMenuLines.Add("Configuration")
            sm_DefaultMenuLines.Add("Email Settings")
            sm_DefaultMenuLines.Add("Services")
            sm_DefaultMenuLines.Add("Time")
            sm_DefaultMenuLines.Add("Upload Update")
            sm_DefaultMenuLines.Add("Timers")
            sm_DefaultMenuLines.Add("User Panels")
            sm_DefaultMenuLines.Add("Users")
            sm_DefaultMenuLines.Add("Vmix Control")
        End Sub

        ''' <summary>
        ''' Built-in nav bar HTML used when the default nav bar file is absent; the System entry
        ''' wraps a nested list of its own sub-pages.
        ''' </summary>
        Public Shared Function GetDefaultNavPage() As String
            Dim defaultNavContent As String = _
               String.Concat(New String() {vbCrLf & _
               "               <ul class=""navlist"" id=""navlist"">" & vbCrLf & _
               "                  <li><a href=""admin-audioalarms.php"">Audio Alarms</a></li>" & vbCrLf & _
               "                  <li><a href=""admin-clusters.php"">Clusters</a></li>" & vbCrLf & _
               "                  <li><a href=""admin-deviceemulators.php"">Device Emulators</a></li>" & vbCrLf & _
               "                  <li><a href=""admin-devices.php"">Devices</a></li>" & vbCrLf & _
               "                  <li><a href=""admin-email.php"">Email Messages</a></li>" & vbCrLf & _
               "                  <li><a href=""admin-logicflows.php"">Logic Flows</a></li>" & vbCrLf & _
               "                  <li><a href=""admin-logs.php"">Logs</a></li>" & vbCrLf & _
               "                  <li><a href=""admin-memoryslots.php"">Memory Slots</a></li>" & vbCrLf & _
               "                  <li><a href=""admin-routers.php"">Routers</a></li>" & vbCrLf & _
               "                  <li><a href=""admin-scenes.php"">Scenes</a></li>" & vbCrLf & _
               "                  <li>" & vbCrLf & _
               "                     <a href=""systemstatus.php"">System</a>" & vbCrLf & _
               "                     <ul class=""navlist"" style=""padding-left: 10px; padding-top: 0px;"">" & vbCrLf & _
               "                         <li><a href=""admin-backuprestore.php"">Backup/Restore</a></li>" & vbCrLf & _
               "                         <li><a href=""admin-bank_control.php"">Bank Control</a></li>" & vbCrLf & _
               "                         <li><a href=""admin-system.php"">Configuration</a></li>" & vbCrLf & _
               "                         <li><a href=""admin-system-emailhost.php"">Email Settings</a></li>" & vbCrLf & _
               "                         <li><a href=""admin-services.php"">Services</a></li>" & vbCrLf & _
               "                         <li><a href=""admin-systemtime.php"">Time</a></li>" & vbCrLf & _
               "                         <li><a href=""admin-upload_sender.php"">Upload Update</a></li>" & vbCrLf & _
               "                     </ul>" & vbCrLf & _
               "                  </li>" & vbCrLf & _
               "                  <li><a href=""admin-timers.php"">Timers</a></li>" & vbCrLf & _
               "                  <li><a href=""admin-userpanels.php"">User Panels</a></li>" & vbCrLf & _
               "                  <li><a href=""admin-users.php"">Users</a></li>" & vbCrLf & _
               "                  <li><a href=""vmixcontrol.php"">Vmix Control</a></li>" & vbCrLf & _
               "               </ul>"})

            Return defaultNavContent
        End Function

        ''' <summary>
        ''' Extracts the link text from each line ending in a closing anchor. For "&lt;li&gt;&lt;a
        ''' href="admin-logs.php"&gt;Logs&lt;/a&gt;&lt;/li&gt;", the last quote-and-bracket is
        ''' followed by two characters, so the start is just before "L", and the length minus 9
        ''' characters for "&lt;/a&gt;&lt;/li&gt;" minus that start gives "Logs".
        ''' </summary>
        Public Shared Function LoadMenuItemsFromFile(ByVal filePath As String) As List(Of String)
            Dim ret As New List(Of String)

            If (System.IO.File.Exists(filePath)) Then
                Dim lines As String() = System.IO.File.ReadAllLines(filePath)
                For Each line As String In lines
                    Dim lastSpot As Integer = line.LastIndexOf(""">")
                    If (lastSpot > -1) Then
                        lastSpot = lastSpot + 2
                        If (line.EndsWith("</a></li>")) Then
                            ' Lines without a closing anchor at the end, such as "<li>" or "<ul
                            ' ...>", are skipped, so only labels are returned.
                            Dim menuItem As String = line.Substring(lastSpot, line.Length - 9 - lastSpot)
                            ret.Add(menuItem)
                        ElseIf (line.EndsWith("</a>")) Then
                            Dim menuItem As String = line.Substring(lastSpot, line.Length - 4 - lastSpot)
                            ret.Add(menuItem)
                        End If
                    End If
                Next
            End If

            Return ret
        End Function

        ''' <summary>
        ''' Returns the labels as one comma-joined string, e.g. "Logs,Time"; without a user file it
        ''' joins a copy of the default labels rather than returning "Default".
        ''' </summary>
        Public Shared Function GetUserMenuItemsFromStorage(ByVal username As String) As String
            Dim ret As List(Of String)
            Dim userFilePath As String = GetUserMenuFilePath(MasterSettings.sm_Default_User_NavBar_Folder, username)
            If (userFilePath IsNot Nothing AndAlso System.IO.File.Exists(userFilePath)) Then
                ret = LoadMenuItemsFromFile(userFilePath)
            Else
                ret = sm_DefaultMenuLines.ToList()
            End If
            Return String.Join(",", ret)
        End Function

        ''' <summary>
        ''' Admins have their nav file removed; other users get the default nav bar filtered down to
        ''' the labels in MenuItems, written over any previous file.
        ''' </summary>
        Public Shared Sub StoreUserMenuItems(ByVal storeSecurity As UserSecurity)
            Dim userFilePath As String = GetUserMenuFilePath(MasterSettings.sm_Default_User_NavBar_Folder, storeSecurity.Name)
            Dim navLines As New List(Of String)
            If (userFilePath Is Nothing) Then
                sm_Logger.Log(NLog.LogLevel.Error, "Could not store user menu file: invalid user name.")
                Return
            End If
            If (storeSecurity.IsAdmin) Then
                System.IO.File.Delete(userFilePath)
            Else
                Dim defaultNavBarPath As String = MasterSettings.sm_Default_NavBar_Path

                Dim nonModifiableNavBar As List(Of String)
                If (System.IO.File.Exists(defaultNavBarPath)) Then
                    nonModifiableNavBar = System.IO.File.ReadAllLines(defaultNavBarPath).ToList()
                Else
                    ' The built-in HTML is split into lines so it is filtered the same way as the
                    ' file version.
                    nonModifiableNavBar = GetDefaultNavPage().Split(vbCrLf).ToList()
                End If

                If (storeSecurity.MenuItems = "Default") Then
                    navLines.AddRange(nonModifiableNavBar)
                Else
                    ' Labels are matched exactly and case-sensitively against the comma-split
                    ' list, so "logs" would not keep the "Logs" link.
                    Dim modifiedNavBar As List(Of String) = storeSecurity.MenuItems.Split(",").ToList()
                    For Each line In nonModifiableNavBar
                        Dim currentLine As String = line.Trim()
                        Dim hideThis As Boolean = False
                        Dim lastSpot As Integer = currentLine.LastIndexOf(""">")
                        Dim menuItem As String
                        ' Structural lines such as "<li>", "</ul>" or the nested "<ul ...>" never
                        ' match either closing form and are always kept. With MenuItems
                        ' "Logs,Time", the System link itself is hidden, but its surrounding list
                        ' tags remain, along with the Logs and Time entries.
                        If (lastSpot > -1) Then
                            lastSpot = lastSpot + 2
                            If (currentLine.EndsWith("</a></li>")) Then
                                menuItem = currentLine.Substring(lastSpot, currentLine.Length - 9 - lastSpot)
                                If (Not modifiedNavBar.Contains(menuItem)) Then hideThis = True
                            ElseIf (currentLine.EndsWith("</a>")) Then
                                menuItem = currentLine.Substring(lastSpot, currentLine.Length - 4 - lastSpot)
                                If (Not modifiedNavBar.Contains(menuItem)) Then hideThis = True
                            End If
                        End If

                        If (Not hideThis) Then
                            ' The original untrimmed line is written, so the indentation of the
                            ' source nav bar is kept.
                            navLines.Add(line)
                        End If
                    Next
                End If

                System.IO.File.Delete(userFilePath)
                System.IO.File.WriteAllLines(userFilePath, navLines.ToArray())
            End If
        End Sub

        ''' <summary>
        ''' Seeds a full-access profile for a name that has no row yet; if the lookup fails, nothing
        ''' is stored.
        ''' </summary>
        Public Shared Sub CheckForMissingSecurity(ByVal userName As String)
            Dim userSec As IUserSecurity
            Try
                userSec = sm_SecurityDataStore.GetSecurity(userName)
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "Could not check user security.")
                Return
            End Try
            If (userSec Is Nothing) Then
                sm_SecurityDataStore.StoreSecurity(GetFullAccessSecurity(userName))
            End If
        End Sub

        ''' <summary>
        ''' A non-admin profile whose root path, the object separator alone, is set to NoAccess.
        ''' </summary>
        Public Shared Function GetNoAccessSecurity(ByVal userName As String) As IUserSecurity
            Dim ret As New UserSecurity(userName, False)
            ret.AddChangePath(SapMessage.GetObjectSeparator(), AccessOptions.NoAccess)
            Return ret
        End Function

        ''' <summary>
        ''' IsAdmin True with no path entries.
        ''' </summary>
        Public Shared Function GetFullAccessSecurity(ByVal userName As String) As IUserSecurity
            Return New UserSecurity(userName, True)
        End Function

        ''' <summary>
        ''' Ensures the usermenus folder exists under the database directory. On Linux it also links
        ''' the web root's usermenus to that folder, and it runs the link and ownership steps only
        ''' when the link path is missing.
        ''' </summary>
        Public Shared Sub CheckFixUserMenuDirectories()
            Dim storageDirectory As String = Path.Combine(MasterSettings.sm_DefaultDatabaseDirectory, "usermenus")
            Dim linkTarget As String = Path.Combine("/srv/www/", "usermenus")
            If (Not Directory.Exists(storageDirectory)) Then
                Directory.CreateDirectory(storageDirectory)
                SetNginxOnDirectory(storageDirectory)
            End If

            If (MasterSettings.sm_EnvironmentIsLinux) Then
                If (Not Directory.Exists(linkTarget)) Then
                    CreateUserMenusSymLink(storageDirectory, linkTarget)
                    SetNginxOnDirectory(storageDirectory)
                    SetNginxOnDirectory(linkTarget)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs ln -s with both paths quoted and waits for it to finish; the exit code is not read,
        ''' and start failures are only logged.
        ''' </summary>
        Public Shared Sub CreateUserMenusSymLink(ByVal userMenuPath As String,
                                                ByVal symLinkPath As String)
            If (MasterSettings.sm_EnvironmentIsLinux) Then
                Try
                    Dim proc As Process = New Process()
                    proc.EnableRaisingEvents = False
                    proc.StartInfo.FileName = "/bin/ln"
                    proc.StartInfo.UseShellExecute = False
                    proc.StartInfo.RedirectStandardOutput = True
                    proc.StartInfo.Arguments = "-s " & QuoteArgument(userMenuPath) & " " & QuoteArgument(symLinkPath)
                    proc.Start()
                    proc.WaitForExit()
                    proc.Close()
                    proc = Nothing
                Catch ex As Exception
                    sm_Logger.Log(NLog.LogLevel.Error, "Could not generate user menu directory symlink")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Runs chown -R then chmod a+rw, each in its own Try so a failed chown still lets chmod
        ''' run; chmod is applied to the given path only, not recursively. On non-Linux hosts it
        ''' does nothing.
        ''' </summary>
        Public Shared Sub SetNginxOnDirectory(ByVal path As String)
            If (MasterSettings.sm_EnvironmentIsLinux) Then
                Try
                    Dim proc As Process = New Process()
                    proc.EnableRaisingEvents = False
                    proc.StartInfo.FileName = "/bin/chown"
                    proc.StartInfo.UseShellExecute = False
                    proc.StartInfo.RedirectStandardOutput = True
                    proc.StartInfo.Arguments = "-R nginx:www-data " & QuoteArgument(path)
                    proc.Start()
                    proc.WaitForExit()
                    proc.Close()
                    proc = Nothing
                Catch ex As Exception
                    sm_Logger.Log(NLog.LogLevel.Error, "Could not establish nginx ownership of user menu directory")
                End Try

                Try
                    Dim proc As Process = New Process()
                    proc.EnableRaisingEvents = False
                    proc.StartInfo.FileName = "/bin/chmod"
                    proc.StartInfo.UseShellExecute = False
                    proc.StartInfo.RedirectStandardOutput = True
                    proc.StartInfo.Arguments = "a+rw " & QuoteArgument(path)
                    proc.Start()
                    proc.WaitForExit()
                    proc.Close()
                    proc = Nothing
                Catch ex As Exception
                    sm_Logger.Log(NLog.LogLevel.Error, "Could not enable read write access of user menu directory")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Returns "nav-&lt;name&gt;.html" under folder, or Nothing if the name holds invalid
        ''' file-name characters or either directory separator. For example, "bob" gives
        ''' "nav-bob.html", while "../bob" gives Nothing.
        ''' </summary>
        Private Shared Function GetUserMenuFilePath(ByVal folder As String, ByVal userName As String) As String
            Dim fileName As String = "nav-" & If(userName, String.Empty) & ".html"
            If (fileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse
                fileName.IndexOf(Path.DirectorySeparatorChar) >= 0 OrElse
                fileName.IndexOf(Path.AltDirectorySeparatorChar) >= 0 OrElse
                Not String.Equals(Path.GetFileName(fileName), fileName, StringComparison.Ordinal)) Then
                Return Nothing
            End If
            Return Path.Combine(folder, fileName)
        End Function

        ''' <summary>
        ''' Wraps the value in double quotes after escaping backslashes and quotes, so a"b becomes
        ''' "a\"b" and paths with spaces stay one argument; Nothing becomes an empty quoted string.
        ''' </summary>
        Private Shared Function QuoteArgument(ByVal value As String) As String
            Return """" & If(value, String.Empty).Replace("\", "\\").Replace("""", "\""") & """"
        End Function

#End Region

    End Class

End Namespace

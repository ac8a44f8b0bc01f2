Imports Newtonsoft.Json
Imports System.IO
Imports SeltaVo.Collections.Concurrent.Indexed.Generic
Imports SeltaVo.Pathfinder.Clustering
Imports SeltaVo.Pathfinder.Lwcp
Imports System.IO.File
Imports SeltaVo.Pathfinder.Sap2.SapUsers.Security
Imports System.Threading

Namespace Sap2.SapUsers
    ''' <summary>
    ''' Users are mirrored to a .htpasswd file in the database directory, one "name:hash" line per
    ''' user. The file is read back on construction, and rewritten in full on every add, remove or
    ''' password change outside loading.
    ''' </summary>
    <SapSubObjectListAttribute(GetType(SapUser))>
    <SapObjectAttribute("Users", False, False, False)>
    Public Class SapUserList
        Inherits SapObjectListWithClusterItem(Of SapUser)
        Implements IManager

        Public ClusterAdminPw As String

        Public Shared sm_ClusterAdminUserName As String = "ClusterAdmin"

        Public Shared sm_LastStarted_PropertyName As String = "LastStarted"

        Private m_ThreadLocker As ReaderWriterLockSlim
        Private m_Ready As Boolean
        ''' <summary>
        ''' Set while LoadUsers adds users from the file, so SubObjectAdded does not rewrite the
        ''' file once per line read.
        ''' </summary>
        Private m_LoadingList As Boolean
        Private m_LastStarted As DateTimeOffset

        ''' <summary>
        ''' Sets the logger field of the indexed collection closed over SapUser, once for the type,
        ''' before any instance exists.
        ''' </summary>
        Shared Sub New()
            ConcurrentIndexedCollection(Of SapUser).sm_Logger = NLog.LogManager.GetLogger(GetType(SapUserList).FullName)
        End Sub

        ''' <summary>
        ''' Users are loaded before Ready is set, so a constructed list is already populated.
        ''' LastStarted records the time loading finished.
        ''' </summary>
        Public Sub New()
            MyBase.New(True)

            m_ThreadLocker = New ReaderWriterLockSlim

            LoadUsers()

            m_Ready = True
            m_LastStarted = DateTimeOffset.Now
        End Sub

        ''' <summary>
        ''' The password handler is attached for every added user, including those loaded from the
        ''' file, so later password changes are persisted. Loaded users were built from hashes and
        ''' carry no plaintext, so they never write the cluster file.
        ''' </summary>
        Private Sub UserList_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles MyBase.SubObjectAdded
            Dim tmp_SubObject As SapUser = TryCast(e.AddedOrRemoved, SapUser)
            If tmp_SubObject IsNot Nothing Then
                AddHandler tmp_SubObject.PasswordChanged, AddressOf User_PasswordChanged
            End If

            If m_LoadingList = False Then
                WriteAllUsers()

                If tmp_SubObject IsNot Nothing Then
                    Dim tmp_ClusterPw As String = tmp_SubObject.ConstructedPw
                    ' VB's <> treats Nothing as an empty string, so a ClusterAdmin without
                    ' plaintext is skipped here as well.
                    If tmp_SubObject.Username = sm_ClusterAdminUserName AndAlso tmp_ClusterPw <> String.Empty Then
                        WriteClusterPassword(tmp_ClusterPw)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Removal outside loading rewrites the file, deletes the user's security data, and, for
        ''' ClusterAdmin, deletes the cluster password file.
        ''' </summary>
        Private Sub UserList_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles MyBase.SubObjectRemoved
            If m_LoadingList = False Then
                WriteAllUsers()
                Dim tmp_SubObject As SapUser = TryCast(e.AddedOrRemoved, SapUser)
                If tmp_SubObject IsNot Nothing Then
                    tmp_SubObject.Security.RemoveUserSecurity()
                    If tmp_SubObject.Username = sm_ClusterAdminUserName Then KillClusterPassword()

                End If
            End If
        End Sub

        Private Sub User_PasswordChanged(e As EventArgs)
            WriteAllUsers()
        End Sub

        ''' <summary>
        ''' Rebuilds the whole file from the current list in enumeration order; for example, user
        ''' alice becomes the line "alice:&lt;hash&gt;". A write failure is only logged, so the list
        ''' and the file can then disagree.
        ''' </summary>
        Private Sub WriteAllUsers()
            Dim tmp_Write As List(Of String) = New List(Of String)

            Dim tmp_File As String = Path.Combine(File.MasterSettings.sm_DefaultDatabaseDirectory, ".htpasswd")

            For Each itm As SapUser In Me
                tmp_Write.Add(String.Format("{0}:{1}", itm.Username, itm.Password))
            Next

            Try
                WriteAllLines(tmp_File, tmp_Write)
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "Failed to write user file:" + ex.Message)
            End Try
        End Sub

        Private Sub WriteClusterPassword(clusterPassword As String)
            Dim tmp_File As String

            tmp_File = File.MasterSettings.sm_DefaultDatabaseDirectory
            tmp_File = Path.Combine(tmp_File, "clusterpw.txt")

            Try
                WriteAllText(tmp_File, clusterPassword)
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "Failed to write cluster password file:" + ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' File.Delete does not throw when the file is already absent, so only real failures, such
        ''' as access errors, reach the log.
        ''' </summary>
        Private Sub KillClusterPassword()
            Dim tmp_File As String

            tmp_File = File.MasterSettings.sm_DefaultDatabaseDirectory
            tmp_File = Path.Combine(tmp_File, "clusterpw.txt")

            Try
                Delete(tmp_File)
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "Failed to delete cluster password file:" + ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' UserSecurity is told loading is complete only after every user from the file has been
        ''' added.
        ''' </summary>
        Private Sub LoadUsers()
            m_LoadingList = True

            Dim tmp_UserList As List(Of SapUser) = GetUsersFromFile()
            For Each tmp_User As SapUser In tmp_UserList
                Add(tmp_User)
            Next

            m_LoadingList = False
            UserSecurity.sm_LoadComplete = True
        End Sub

        Public Overrides Function GetSapObjectName() As String
            Return "Users"
        End Function

        ''' <summary>
        ''' Names compare case-sensitively. The first user with a matching name and a valid password
        ''' yields True; no match, or a failed check, yields False.
        ''' </summary>
        Public Function ValidateUser(userName As String, password As String) As Boolean
            Dim retVal As Boolean = False

            For Each itm As SapUser In Me
                If itm.Username = userName AndAlso itm.ValidatePassword(password) = True Then
                    retVal = True
                    Exit For
                End If
            Next

            Return retVal
        End Function

        ''' <summary>
        ''' A missing file gives an empty list. Each line is split on ':' and kept only with exactly
        ''' two parts, so blank lines and lines with extra colons are skipped. Both parts are
        ''' trimmed. Security is checked before the user is constructed, because the constructor
        ''' loads that security.
        ''' </summary>
        Public Shared Function GetUsersFromFile() As List(Of SapUser)
            Dim retVal As List(Of SapUser) = New List(Of SapUser)

            Dim tmp_File As String = Path.Combine(File.MasterSettings.sm_DefaultDatabaseDirectory, ".htpasswd")

            If Exists(tmp_File) Then
                Dim tmp_FileContents As String() = ReadAllLines(tmp_File)
                Dim tmp_UserSplit As String()
                For Each itm As String In tmp_FileContents
                    tmp_UserSplit = itm.Split(":")
                    If tmp_UserSplit.Count = 2 Then
                        'See if the user is missing security path files
                        UserSecurity.CheckForMissingSecurity(tmp_UserSplit(0).Trim)

                        retVal.Add(New SapUser(tmp_UserSplit(0).Trim, tmp_UserSplit(1).Trim, True))
                    End If
                Next
            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Works without a list instance: the file is re-read and every user in it is rebuilt on
        ''' each call, then matched like ValidateUser.
        ''' </summary>
        Public Shared Function ValidateUserAgainstFile(userName As String, password As String) As Boolean
            Dim retVal As Boolean = False

            Dim tmp_Users As List(Of SapUser) = GetUsersFromFile()
            Dim tmp_User As SapUser

            For Each tmp_User In tmp_Users
                If tmp_User.Username = userName AndAlso tmp_User.ValidatePassword(password) = True Then
                    retVal = True
                    Exit For
                End If
            Next

            Return retVal
        End Function

        ''' <summary>
        ''' Ready accepts t, true, 1, f, false or 0 in any letter case, and other values are
        ''' ignored. The name is returned only on a real change; otherwise, including an unchanged
        ''' or unrecognised Ready value, the base class handles the call.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim retVal As List(Of String) = New List(Of String)
            Dim tmpUpdatedStuff As Boolean = False
            Dim tmp_Value As String = LwcpMessageProperty.CleanString(value)


            If String.Equals(PropertyName, "Ready", StringComparison.OrdinalIgnoreCase) Then
                Select Case tmp_Value.ToLower
                    Case "t", "true", "1"
                        If Ready = False Then
                            Ready = True
                            tmpUpdatedStuff = True
                        End If
                    Case "f", "false", "0"
                        If Ready = True Then
                            Ready = False
                            tmpUpdatedStuff = True
                        End If
                End Select
            End If

            If tmpUpdatedStuff = True Then
                retVal.Add(PropertyName)
            ElseIf tmpUpdatedStuff = False AndAlso retVal.Count = 0 Then
                Dim tmpBaseSet As List(Of String) = MyBase.SetPropertyValueByName(PropertyName, value)
                retVal = tmpBaseSet
            End If

            Return retVal
        End Function

        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim retVal As Object = Nothing

            ' Ready and LastStarted are boxed value types and never Nothing, so the base lookup
            ' runs only for other names or a Nothing FriendlyName.
            If String.Equals(propertyName, "Ready", StringComparison.OrdinalIgnoreCase) Then
                retVal = Ready
            ElseIf String.Equals(propertyName, sm_LastStarted_PropertyName, StringComparison.OrdinalIgnoreCase) Then
                retVal = LastStarted
            ElseIf String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
                retVal = FriendlyName
            End If

            If retVal Is Nothing Then retVal = MyBase.GetPropertyValueByName(propertyName)

            Return retVal
        End Function

        Public Overrides ReadOnly Property SapId As String
            Get
                ' The list is a single fixed object, so its identifier is the constant "0".
                Return "0"
            End Get
        End Property

        <SapPropertyAttribute(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
        Public Overrides ReadOnly Property FriendlyName As String Implements IManager.FriendlyName
            Get
                Return GetSapObjectName()
            End Get
        End Property

        ''' <summary>
        ''' Both accessors wait indefinitely for the lock. The event fires only when the value
        ''' actually changes, and only after the write lock is released, so handlers can read Ready
        ''' without recursive lock entry.
        ''' </summary>
        Public Property Ready As Boolean Implements IManager.Ready
            Get
                Dim retVal As Boolean = False

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retVal = m_Ready
                    m_ThreadLocker.ExitReadLock()
                End If

                Return retVal
            End Get
            Set(value As Boolean)
                Dim tmp_Changed As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If m_Ready <> value Then
                        m_Ready = value
                        tmp_Changed = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If
                If tmp_Changed = True Then OnReadyStateChanged(New ReadyStateChangedEventArgs(value))
            End Set
        End Property
        Public Event ReadyStateChanged As EventHandler(Of ReadyStateChangedEventArgs) Implements IManager.ReadyStateChanged
        Private Sub OnReadyStateChanged(e As ReadyStateChangedEventArgs)
            RaiseEvent ReadyStateChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Returns the time construction finished; the field is written only in the constructor.
        ''' </summary>
        Public ReadOnly Property LastStarted As DateTimeOffset
            Get
                Dim retVal As DateTimeOffset = DateTimeOffset.MinValue

                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retVal = m_LastStarted
                    m_ThreadLocker.ExitReadLock()
                End If

                Return retVal
            End Get
        End Property
    End Class
End Namespace

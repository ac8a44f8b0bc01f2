Imports System.Data
Imports System.Dynamic
Imports System.IO
Imports SeltaVo.Pathfinder.Clustering
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Collections.Generic

''' <summary>
''' Represents a collection handler for a collection of a particular pathfinder database type
''' </summary>
''' <remarks>This handles all the general/generic requests of a datastore.  These include checking/saving/removing.
''' These are saved in the same major format that's stored in the database.  they are primarly saved as strings then typed
''' on retreival unless you specify otherwise.</remarks>
Public MustInherit Class DataStore(Of T)
    Implements IStoreClusterRemovals, IDisposable

#Region "Member Variables"
    ''' <summary>
    ''' protects the main and custom lock structures used in this class.  mist use , Reader/Writer to access functions that require access 
    ''' through this
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_ThreadLocker As New System.Threading.ReaderWriterLockSlim
    ''' <summary>
    ''' Created in the constructor and disposed along with this store.
    ''' </summary>
    Protected m_SqliteAccess As DatabaseAccess
    Protected m_DatabasePath As FileInfo

    Protected m_IsRunning As Boolean
    Protected m_LocalIp As System.Net.IPAddress

    ''' <summary>
    ''' Cache from table name to column list, filled on demand by GetColumnNames. It is keyed by the
    ''' exact table name string, so "Timers" and "timers" get separate entries.
    ''' </summary>
    Protected m_TableColumns As Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' Shared fields in a generic class are separate for each closed type, so each DataStore(Of X)
    ''' has its own seed. When it is Nothing, StartDataStore creates the database without one and
    ''' never reseeds a file under 10 bytes.
    ''' </summary>
    Protected Shared sm_SqlSeed As String
    ''' <summary>
    ''' holder for NLog class
    ''' </summary>
    ''' <remarks></remarks>
    Protected Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(DataStore(Of T)).FullName)
#End Region

#Region "Properties"

    ''' <summary>
    ''' Threadsafe DatabasePath
    ''' </summary>
    ''' <value>FileInfo</value>
    ''' <returns>FileInfo</returns>
    ''' <remarks>This is referring to database file not the configuration file</remarks>
    Public Property DatabasePath() As FileInfo
        Get
            Dim retVal As FileInfo = Nothing
            ' Must not be read from a thread that already holds m_ThreadLocker, because recursive
            ' entry throws under the default policy. The same applies to every property below.
            If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                retVal = Me.m_DatabasePath
                Me.m_ThreadLocker.ExitReadLock()
            End If

            Return retVal
        End Get
        Set(ByVal value As FileInfo)
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_DatabasePath = value
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    ''' <summary>
    ''' threadsafe running flag
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Property IsRunning() As Boolean
        Get
            Dim retVal As Boolean = False
            If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                retVal = Me.m_IsRunning
                Me.m_ThreadLocker.ExitReadLock()
            End If

            Return retVal
        End Get
        Set(ByVal value As Boolean)
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_IsRunning = value
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Threadsafe LocalIp
    ''' </summary>
    ''' <value>System.Net.IPAddress</value>
    ''' <returns>System.Net.IPAddress</returns>
    ''' <remarks>The ip of the NIC that this collection is helping.</remarks>
    Public Property LocalIp() As System.Net.IPAddress
        Get
            Dim retVal As System.Net.IPAddress = Nothing
            If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
                retVal = Me.m_LocalIp
                Me.m_ThreadLocker.ExitReadLock()
            End If

            Return retVal
        End Get
        Set(ByVal value As System.Net.IPAddress)
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Me.m_LocalIp = value
                Me.m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' New addClusterList
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' TryEnterWriteLock(-1) waits with no timeout, so it only fails by throwing. The lock uses
        ' the default no-recursion policy. Each chained constructor releases it before the next
        ' one enters, because entering it again on a thread that already holds it would throw.
        If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
            Me.m_LocalIp = System.Net.IPAddress.Any
            Me.m_DatabasePath = Nothing
            Me.m_IsRunning = False

            'Setup threadsafe access to the sqlite database
            Me.m_SqliteAccess = New DatabaseAccess
            Me.m_TableColumns = New Dictionary(Of String, List(Of String))

            Me.m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' New addClusterList
    ''' </summary>
    ''' <param name="databasePath"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal databasePath As FileInfo)
        Me.New()
        If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
            Me.m_DatabasePath = databasePath
            Me.m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' New AddClusterList
    ''' </summary>
    ''' <param name="databasePath"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal databasePath As String)
        Me.New(New FileInfo(databasePath))
    End Sub

    ''' <summary>
    ''' New addClusterList
    ''' </summary>
    ''' <param name="databasePath"></param>
    ''' <param name="localIp"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal databasePath As FileInfo,
                   ByVal localIp As System.Net.IPAddress)
        Me.New(databasePath)
        If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
            Me.m_LocalIp = localIp
            Me.m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' New addClusterList
    ''' </summary>
    ''' <param name="databasePath"></param>
    ''' <param name="localIp"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal databasePath As String,
                   ByVal localIp As System.Net.IPAddress)
        Me.New(New FileInfo(databasePath), localIp)
    End Sub

    ''' <summary>
    ''' fills an object's data columns with the row data
    ''' </summary>
    ''' <param name="dataRow">Represents the datarow returned from the data query</param>
    ''' <param name="ObjectToFill">Represents the object to be filled with the data from the URow</param>
    ''' <remarks>The ObjectToFill is filled by reference instead of returned since the ObjectToFill may be of a child type of T 
    ''' which is not understood by this function. </remarks>
    Protected Sub FillPersistentObject(ByVal dataRow As DataRow,
                                       ByRef ObjectToFill As T,
                                       ByVal tableName As String)
        Dim newLastUpdate As DateTimeOffset
        Dim newLastUpdateParsed As Boolean = False

        For Each dataColumn As DataColumn In dataRow.Table.Columns
            Dim propertyInfo As System.Reflection.PropertyInfo = GetPropertyFromColumnName(ObjectToFill, dataColumn.ColumnName)

            If Not propertyInfo Is Nothing Then
                If (propertyInfo.CanWrite) Then
                    ' A DBNull cell gives an empty string here. String properties receive "", and
                    ' other types fail to parse and get Nothing.
                    Dim columnData As String = dataRow.Item(dataColumn.ColumnName).ToString()
                    Dim valueToSet As Object
                    ' Only for the Timers table is lastupdate parsed without the not-far-in-future
                    ' requirement; every other DateTimeOffset column requires it. Table and column
                    ' names are compared case-insensitively.
                    If String.Equals(tableName, "Timers", StringComparison.OrdinalIgnoreCase) Then
                        If String.Equals(dataColumn.ColumnName, "lastupdate", StringComparison.OrdinalIgnoreCase) Then
                            'Timers lastupdate must be read as nolimit.
                            valueToSet = ConvertStringToType(columnData, propertyInfo.PropertyType, False)
                        Else
                            'All other timers entries should be handled as everything else would
                            valueToSet = ConvertStringToType(columnData, propertyInfo.PropertyType, True)
                        End If
                    Else
                        'Normal covert as current
                        valueToSet = ConvertStringToType(columnData, propertyInfo.PropertyType, True)
                    End If
                    ' Nothing from ConvertStringToType (a failed parse or an unlisted type) is
                    ' stored by reflection as the property type's default for value types, e.g. 0
                    ' or False.
                    propertyInfo.SetValue(ObjectToFill, valueToSet, Nothing)
                End If
            Else
                ' Reached only when no property maps to this column. The LastUpdate column then
                ' fills ClusterData.LastUpdate after the loop instead of setting a property.
                If String.Equals(dataColumn.ColumnName,
                                 ClusterItemData.sm_LastUpdate_PropertyName,
                                 StringComparison.OrdinalIgnoreCase) Then
                    Dim columnData As String = dataRow.Item(dataColumn.ColumnName).ToString()
                    Dim initialParseFailure As Boolean = False
                    ' When the parse succeeds but sets initialParseFailure, the row is rewritten
                    ' with newLastUpdate in ToSapDateTimeString form.
                    If SapMessage.TryParseDateTime(dataRow.Item(dataColumn.ColumnName).ToString(),
                                                    True,
                                                    initialParseFailure,
                                                    newLastUpdate) Then
                        newLastUpdateParsed = True
                        If initialParseFailure Then
                            'This means it was incorrectly set. fix it
                            Dim entryShortId As String = String.Empty
                            Try
                                ' The row is located again by shortId. If the table has no such
                                ' column, Item throws; the error is logged and the row is left as
                                ' it is. The InsertAsync result is ignored, so the loaded object
                                ' gets the parsed value either way.
                                entryShortId = dataRow.Item("shortId").ToString()
                                ' SQL parameters cannot stand for table or column names, so those
                                ' go into the query text and only the values are bound. The same
                                ' applies to the other generated queries in this class.
                                Dim updateSql As String = "UPDATE " & tableName & " SET " & dataColumn.ColumnName & "=@LastUpdate WHERE shortId=@Id"
                                Dim paramList As New List(Of KeyValuePair(Of String, Object))
                                paramList.Add(
                                    New KeyValuePair(Of String, Object)("@LastUpdate",
                                                            newLastUpdate.ToSapDateTimeString))
                                paramList.Add(New KeyValuePair(Of String, Object)("@Id",
                                                                                  entryShortId))
                                Me.m_SqliteAccess.InsertAsync(updateSql, paramList.ToList, False)
                            Catch ex As Exception
                                sm_Logger.Log(NLog.LogLevel.Error,
                                              "Failed to convert LastUpdate value:" & Me.DatabasePath.Name & ":" & entryShortId)
                            End Try

                        End If
                    End If
                End If
            End If
        Next

        ' Applied after the loop so every column has been read first. Only objects implementing
        ' IClusterItem receive the value; for any other object it is dropped.
        If newLastUpdateParsed Then
            Dim TmpIClusterObj As IClusterItem = TryCast(ObjectToFill, IClusterItem)
            If TmpIClusterObj IsNot Nothing Then
                TmpIClusterObj.ClusterData.LastUpdate = newLastUpdate
            End If

        End If

    End Sub

    ''' <summary>
    ''' Gets the column names for a table
    ''' </summary>
    ''' <param name="tableName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function GetColumnNames(ByVal tableName As String) As List(Of String)
        Dim retVal As List(Of String) = Nothing
        SyncLock Me.m_TableColumns
        If Me.m_TableColumns.ContainsKey(tableName) Then
            ' Every later call gets this same list instance, so callers must not modify it.
            retVal = Me.m_TableColumns(tableName)
        Else
            retVal = Me.m_SqliteAccess.GetTableColumns(tableName)
            ' An empty or Nothing result is not cached, so the next call queries the database
            ' again and can pick up a table created later.
            If retVal IsNot Nothing AndAlso
                retVal.Count > 0 Then
                Me.m_TableColumns.Add(tableName,
                                      retVal)
            End If

        End If
        End SyncLock
        Return retVal
    End Function

    ''' <summary>
    ''' Finds the row by value in a specfic column
    ''' </summary>
    ''' <param name="searchData"></param>
    ''' <param name="tableName"></param>
    ''' <param name="columnName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FindRow(ByVal searchData As String,
                             ByVal tableName As String,
                             ByVal columnName As String) As DataRow
        ' Returns Nothing when no row matches or the query threw. In that case the error is
        ' logged.
        Dim getSpecificRowQuery As String = String.Format("SELECT * FROM {0} WHERE {1}=@Value",
                                                          tableName,
                                                          columnName)

        Dim searchParameters As New List(Of KeyValuePair(Of String, Object))
        searchParameters.Add(New KeyValuePair(Of String, Object)("@Value",
                                                                 searchData))

        Dim fullResult As DatabaseAccess.DataReturn = Nothing
        Dim targetRow As DataRow = Nothing
        'Quary should be autothreadsafe
        If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
            Try
                fullResult = Me.m_SqliteAccess.QuerySync(getSpecificRowQuery,
                                                         searchParameters)
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error,
                              "DataStore_FindRow Error:" &
                                            ex.Message)
            End Try

            Me.m_ThreadLocker.ExitReadLock()
        End If

        'If there's data and at least one table
        If Not fullResult.ReturnedData Is Nothing AndAlso
            fullResult.ReturnedData.Tables.Count > 0 AndAlso
            fullResult.ReturnedData.Tables(0).Rows.Count > 0 Then

            'only care about the first entry
            targetRow = fullResult.ReturnedData.Tables(0).Rows(0)

        End If

        Return targetRow
    End Function

    ''' <summary>
    ''' Generates the update query for an existing entry
    ''' </summary>
    ''' <param name="toStore"></param>
    ''' <param name="idColumnName"></param>
    ''' <param name="idValue"></param>
    ''' <param name="tableName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function GenerateUpdateQuery(ByVal toStore As T,
                                                         ByVal idColumnName As String,
                                                         ByVal idValue As String,
                                                         ByVal tableName As String,
                                                         Optional ByVal extraPropertyData As List(Of String) = Nothing) As QueryAndParameters

        Dim retVal As New QueryAndParameters
        'Data value = vaue
        Dim paramList As New List(Of KeyValuePair(Of String, Object))

        Dim columnName As String
        Dim columns As List(Of String) = Me.GetColumnNames(tableName)
        ' Only public properties whose storage column is in the table's column list are written.
        ' The id column is left out of SET because it is bound in the WHERE clause instead.
        For Each propertyInfo As System.Reflection.PropertyInfo In toStore.GetType.GetProperties
            columnName = GetStorageColumnName(propertyInfo)

            ' This comparison is case-sensitive, so idColumnName must match GetStorageColumnName
            ' exactly, as it does when passed from StorePersistentObject.
            If Not String.Equals(columnName,
                                 idColumnName) Then
                If columns.InsensitiveContains(columnName) Then
                    Dim objectValue As String = ConvertValueToDataString(propertyInfo.GetValue(toStore, Nothing))
                    paramList.Add(New KeyValuePair(Of String, Object)(columnName, objectValue))
                End If
            End If
        Next

        'Add clusterData LastUpdate to list if not above
        Dim TmpIClusterObj As IClusterItem = TryCast(toStore, IClusterItem)
        If TmpIClusterObj IsNot Nothing Then
            columnName = ClusterItemData.sm_LastUpdate_PropertyName

            If (columns.InsensitiveContains(columnName)) Then
                Dim objectValue As String = ConvertValueToDataString(TmpIClusterObj.ClusterData.LastUpdate)
                paramList.Add(
                    New KeyValuePair(Of String, Object)(columnName.ToLowerInvariant(), objectValue))
            End If


        End If

        If Not extraPropertyData Is Nothing Then
            For Each keyValueString As String In extraPropertyData
                If keyValueString.Contains("=") Then
                    ' Each entry is "column=value", split at the first "=" only. For example,
                    ' "Note=a=b" gives column "Note" and value "a=b". Entries without "=" are
                    ' skipped.
                    Dim splitValue As String() = keyValueString.Split(New Char() {"="c}, 2)

                    If splitValue.Length = 2 Then
                        paramList.Add(New KeyValuePair(Of String, Object)(splitValue(0), splitValue(1)))
                    End If
                End If
            Next

        End If

        ' With nothing to set, Query and Parameters keep the values a new QueryAndParameters has.
        If paramList.Count > 0 Then
            Dim updatePortion As New List(Of String)
            Dim paramsListToUse As New List(Of KeyValuePair(Of String, Object))
            For Each paramBit As KeyValuePair(Of String, Object) In paramList
                ' The column name doubles as the parameter name, e.g. "UPDATE Timers SET
                ' name=@name,lastupdate=@lastupdate WHERE shortId=@shortId".
                updatePortion.Add(paramBit.Key & "=@" & paramBit.Key)
                paramsListToUse.Add(New KeyValuePair(Of String, Object)("@" & paramBit.Key, paramBit.Value))
            Next

            ' The id parameter is added last. Because the id column was left out of the properties
            ' above, it does not clash with a property parameter.
            paramsListToUse.Add(New KeyValuePair(Of String, Object)("@" & idColumnName, idValue))
            retVal.Query = String.Format("UPDATE {0} SET {1} WHERE {2}=@{2}", tableName, String.Join(",", updatePortion.ToArray), idColumnName)
            retVal.Parameters = paramsListToUse
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Generates the string version of insert statement for a given object type.
    ''' </summary>
    ''' <param name="toStore"></param>
    ''' <param name="tableName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function GenerateInsertQuery(ByVal toStore As T,
                                                       ByVal tableName As String,
                                                       Optional ByVal extraPropertyData As List(Of String) = Nothing) As QueryAndParameters
        Dim retVal As New QueryAndParameters

        'Database column name but also data needed to build insert statement
        Dim columnNames As New List(Of String)
        Dim paramNames As New List(Of String)
        Dim paramList As New List(Of KeyValuePair(Of String, Object))

        Dim dataObjectValueString As String
        Dim searchColumnName As String

        Dim columns As List(Of String) = Me.GetColumnNames(tableName)

        ' Unlike the update, the id column is included here, so a new row takes its key from the
        ' object's own property.
        For Each propertyInfo As System.Reflection.PropertyInfo In toStore.GetType.GetProperties
            'Ensure a safe storage name
            searchColumnName = GetStorageColumnName(propertyInfo)
            If columns.InsensitiveContains(searchColumnName) Then
                'Get the value
                dataObjectValueString = ConvertValueToDataString(propertyInfo.GetValue(toStore, Nothing))
                columnNames.Add(searchColumnName)
                paramList.Add(New KeyValuePair(Of String, Object)(searchColumnName,
                                                                  dataObjectValueString))
            End If

        Next

        'Add clusterData LastUpdate to list if not above
        Dim TmpIClusterObj As IClusterItem = TryCast(toStore, IClusterItem)
        If TmpIClusterObj IsNot Nothing Then
            searchColumnName = ClusterItemData.sm_LastUpdate_PropertyName

            If (columns.InsensitiveContains(searchColumnName)) Then
                ' Uses ToSapDateTimeString, the same form ConvertValueToDataString produces for a
                ' DateTimeOffset.
                dataObjectValueString = TmpIClusterObj.ClusterData.LastUpdate.ToSapDateTimeString

                columnNames.Add(searchColumnName)
                paramList.Add(New KeyValuePair(Of String, Object)(searchColumnName,
                                                                  dataObjectValueString))
            End If


        End If

        'Add in extra column names
        If Not extraPropertyData Is Nothing Then
            Dim dataparts() As String
            For Each keyValueString As String In extraPropertyData
                ' Same "column=value" split at the first "=". An entry without "=" yields one part
                ' and is skipped.
                dataparts = keyValueString.Split(New Char() {"="c}, 2)

                If dataparts.Count = 2 Then
                    columnNames.Add(dataparts(0))
                    paramList.Add(New KeyValuePair(Of String, Object)(dataparts(0),
                                                                      dataparts(1)))
                End If
            Next

        End If

        'If stuff to insert
        If paramList.Count > 0 AndAlso
            columnNames.Count > 0 AndAlso
            columnNames.Count = paramList.Count Then
            Dim paramsListToUse As New List(Of KeyValuePair(Of String, Object))
            For Each paramBit As KeyValuePair(Of String, Object) In paramList
                paramNames.Add("@" & paramBit.Key)
                paramsListToUse.Add(New KeyValuePair(Of String, Object)("@" & paramBit.Key, paramBit.Value))
            Next

            'Set query
            retVal.Query = String.Format("INSERT INTO {0}({1}) VALUES ({2})", tableName, String.Join(",", columnNames.ToArray), String.Join(",", paramNames.ToArray))
            retVal.Parameters = paramsListToUse

        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Starts the store. Note if no file exists a database will be created for the path
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartDataStore()
        ' DatabasePath must be set before starting. The parameterless constructor leaves it
        ' Nothing, and ToString on it would throw here. A new FileInfo is used, so the Refresh
        ' calls below do not touch the instance held in m_DatabasePath.
        Dim databaseFileInfo As New FileInfo(Me.DatabasePath.ToString)

        ' FileInfo caches Exists and Length when they are first read. Each Refresh picks up the
        ' file that CreateDatabase may just have written; without them the checks below would see
        ' the state from before creation.
        databaseFileInfo.Refresh()
        If databaseFileInfo.Exists = False Then
            'Create database
            If Not DataStore(Of T).sm_SqlSeed Is Nothing Then
                DatabaseAccess.CreateDatabase(databaseFileInfo, DataStore(Of T).sm_SqlSeed)
            Else
                DatabaseAccess.CreateDatabase(databaseFileInfo)
            End If
        End If

        databaseFileInfo.Refresh()
        If databaseFileInfo.Exists AndAlso
            databaseFileInfo.Length < 10 Then
            'Database is too small
            If Not DataStore(Of T).sm_SqlSeed Is Nothing Then
                DatabaseAccess.CreateDatabase(databaseFileInfo, DataStore(Of T).sm_SqlSeed)
            End If
        End If

        databaseFileInfo.Refresh()

        ' The store is opened and marked running only when the file holds more than 10 bytes.
        ' Otherwise IsRunning stays False and m_SqliteAccess is not given this path.
        If databaseFileInfo.Exists AndAlso
            databaseFileInfo.Length > 10 Then
            ' Queries hold the read lock, so none of them runs while the path is being switched
            ' here. If SetDatabasePath throws, the error is only logged, and the removal table
            ' check and the version update still run.
            If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then
                Try
                    Me.m_SqliteAccess.SetDatabasePath(databaseFileInfo)
                Catch ex As Exception
                    sm_Logger.Log(NLog.LogLevel.Error,
                                  "DataStore_StartDataStore Error:" &
                               ex.Message)

                End Try

                Me.m_ThreadLocker.ExitWriteLock()
            End If

            ' Runs after the path is set because it queries m_SqliteAccess. IsRunning is set last,
            ' only after the Removals table check and the column update have both run.
            Me.CheckForRemovalTable()

            Me.UpdateColumnsByVersion()

            Me.IsRunning = True
        End If

    End Sub

    ''' <summary>
    ''' Updates the table columns according to the database version
    ''' </summary>
    ''' <remarks></remarks>
    Protected MustOverride Sub UpdateColumnsByVersion()

    ''' <summary>
    ''' Stop the datastore
    ''' </summary>
    ''' <remarks>This function doesn't need to do anything at this time</remarks>
    Public Sub StopDataStore()

    End Sub

    ''' <summary>
    ''' Generically removes a given object's persistant entry
    ''' </summary>
    ''' <param name="storeObject"></param>
    ''' <remarks></remarks>
    Public Sub RemovePersistentObject(ByVal storeObject As Object,
                                      ByVal tableName As String,
                                      ByVal identifyingPropertyName As String)
        ' Takes any object, not only T. Deletes the table row only and writes nothing to Removals;
        ' removals are recorded separately through AddRemovalItem.
        Dim identifyingPropertyInfo As System.Reflection.PropertyInfo = storeObject.GetType.GetProperty(identifyingPropertyName)
        If identifyingPropertyInfo IsNot Nothing Then
            Dim itemIdObject As Object = identifyingPropertyInfo.GetValue(storeObject, Nothing)
            Dim itemIdColumn As String = GetStorageColumnName(identifyingPropertyInfo)
            If itemIdColumn IsNot String.Empty AndAlso
                tableName IsNot Nothing AndAlso
                itemIdObject IsNot Nothing Then
                Dim itemIdValue As String = ConvertValueToDataString(itemIdObject)

                If itemIdValue IsNot String.Empty Then
                    'OK I have enough data
                    Dim deleteQuery As String = String.Format("DELETE FROM {0} WHERE {1}=@Value", tableName, itemIdColumn)
                    Dim searchParameters As New List(Of KeyValuePair(Of String, Object))
                    searchParameters.Add(New KeyValuePair(Of String, Object)("@Value", itemIdValue))
                    ' InsertSync also runs this DELETE, and its result is not checked.
                    Dim updateResult As Boolean = Me.m_SqliteAccess.InsertSync(deleteQuery, searchParameters, False)


                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Stores an object that is extended from StoreObject into the correct location of the database.
    ''' </summary>
    ''' <param name="toStore"></param>
    ''' <remarks></remarks>
    Public Sub StorePersistentObject(ByVal toStore As T,
                                     ByVal tableName As String,
                                     ByVal identifyingPropertyName As String,
                                     Optional ByVal synchronously As Boolean = False)

        ' GetProperty finds the public property by its exact, case-sensitive name. The table is
        ' then matched on that property's storage column, which is the attribute name when one is
        ' set.
        Dim identifyingPropertyInfo As System.Reflection.PropertyInfo = toStore.GetType.GetProperty(identifyingPropertyName)

        Dim updateResult As Boolean

        'The search string and update back string
        Dim actionQueries As New QueryAndParameters
        If identifyingPropertyInfo IsNot Nothing Then
            Dim itemIdObject As Object = identifyingPropertyInfo.GetValue(toStore, Nothing)
            Dim itemIdColumn As String = GetStorageColumnName(identifyingPropertyInfo)
            If itemIdColumn IsNot String.Empty AndAlso
                tableName IsNot Nothing AndAlso
                itemIdObject IsNot Nothing Then
                Dim itemIdValue As String = ConvertValueToDataString(itemIdObject)

                If itemIdValue IsNot String.Empty Then
                    ' Existing rows get an UPDATE keyed on the id column and new ones get an
                    ' INSERT. Extra property data is not passed on from here.
                    If Me.m_SqliteAccess.IsItemInDatabase(itemIdValue,
                                                          tableName,
                                                          itemIdColumn) Then
                        actionQueries = GenerateUpdateQuery(toStore,
                                                        itemIdColumn,
                                                        itemIdValue,
                                                        tableName)

                    Else
                        actionQueries = GenerateInsertQuery(toStore,
                                                            tableName)

                    End If

                End If
            End If

        End If

        If Not String.IsNullOrEmpty(actionQueries.Query) Then
            ' Only the synchronous path checks the result; the InsertAsync result is kept but not
            ' acted on.
            If synchronously Then
                updateResult = Me.m_SqliteAccess.InsertSync(actionQueries.Query, actionQueries.Parameters, False)

                If Not updateResult Then
                    'Over ride failure
                    Return

                End If


            Else
                'Insert Async
                updateResult = Me.m_SqliteAccess.InsertAsync(actionQueries.Query, actionQueries.Parameters, False)

            End If

        End If

    End Sub
    ''' <summary>
    ''' Gets all the persistant objects for this datastore of the type T
    ''' </summary>
    ''' <param name="tableName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllPersistentObjects(ByVal tableName As String) As List(Of T)
        ' If the query throws, the error is logged and an empty list is returned.
        Dim persistentObjectList As New List(Of T)
        Dim persistentObject As T
        Dim getAllQuery As String = String.Format("SELECT * FROM {0}", tableName)
        Dim fullResult As DatabaseAccess.DataReturn = Nothing
        'Query should be autothreadsafe
        If Me.m_ThreadLocker.TryEnterReadLock(-1) Then
            Try
                fullResult = Me.m_SqliteAccess.QuerySync(getAllQuery,
                                                         New List(Of KeyValuePair(Of String, Object)))
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error,
                              "DataStore_GetAllPersistentObjects Error:" &
                                            ex.Message)
            End Try

            Me.m_ThreadLocker.ExitReadLock()
        End If

        'If there's data and at least one table
        If fullResult.ReturnedData IsNot Nothing AndAlso
            fullResult.ReturnedData.Tables.Count > 0 Then
            Dim usedTable As DataTable = fullResult.ReturnedData.Tables(0)

            'Foreach rows create an object and add to list
            If usedTable.Rows.Count > 0 Then

                For rowIndex As Integer = 0 To usedTable.Rows.Count - 1
                    persistentObject = Me.GetPersistentObject(usedTable.Rows(rowIndex))

                    ' Rows for which GetPersistentObject returns Nothing are dropped rather than
                    ' added.
                    If persistentObject IsNot Nothing Then
                        persistentObjectList.Add(persistentObject)
                    End If
                Next

            End If

            usedTable = Nothing
        End If


        Return persistentObjectList
    End Function

    ''' <summary>
    ''' Gets the persistent Object of the local datatype
    ''' </summary>
    ''' <param name="dataRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected MustOverride Function GetPersistentObject(ByVal dataRow As DataRow) As T

    ''' <summary>
    ''' Checks for a removals table in this store's database
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CheckForRemovalTable() Implements IStoreClusterRemovals.CheckForRemovalTable
        ' Shared members of a generic class do not depend on T, so DataStore(Of String) only names
        ' the shared overload. The work runs against this store's own m_SqliteAccess.
        DataStore(Of String).CheckForRemovalTable(Me.m_SqliteAccess)
    End Sub

    ''' <summary>
    ''' Adds a removal item to this store's database
    ''' </summary>
    ''' <param name="objectPath">Database path of object</param>
    ''' <param name="item">ClusterItemRemoval object of file's data</param>
    ''' <remarks></remarks>
    Public Sub AddRemovalItem(ByVal objectPath As String,
                              ByVal item As ClusterItemRemoval) Implements IStoreClusterRemovals.AddRemovalItem
        ' Passes this store's own lock, so the shared insert waits while StartDataStore holds the
        ' write lock to switch the database path.
        DataStore(Of String).AddRemovalItem(objectPath, item, Me.m_SqliteAccess, Me.m_ThreadLocker)
    End Sub

    ''' <summary>
    ''' Removes a removal item from this store's database
    ''' </summary>
    ''' <param name="objectPath">uid of removal item</param>
    ''' <param name="item">ClusterItemRemoval object of file's data</param>
    ''' <remarks></remarks>
    Public Sub RemoveRemovalItem(ByVal objectPath As String,
                                 ByVal item As ClusterItemRemoval) Implements IStoreClusterRemovals.RemoveRemovalItem
        DataStore(Of String).RemoveRemovalItem(objectPath, item, Me.m_SqliteAccess, Me.m_ThreadLocker)
    End Sub

    ''' <summary>
    ''' Gets the Removals of this store's database
    ''' </summary>
    ''' <returns>Dictionary(Of String, ClusterItemRemoval)</returns>
    ''' <remarks></remarks>
    Public Function GetRemovals() As Dictionary(Of String, ClusterItemRemoval) Implements IStoreClusterRemovals.GetRemovals
        Return DataStore(Of String).GetRemovals(Me.m_SqliteAccess, Me.m_ThreadLocker)
    End Function

    Private Shared Function GetStorageColumnName(ByVal storeProperty As System.Reflection.PropertyInfo) As String
        Dim columnName As String = storeProperty.Name
        ' When the property has a DataStorageAttribute with a column name, that name is the
        ' column; otherwise the property name is. Only the first attribute is read.
        Dim attributes() = storeProperty.GetCustomAttributes(GetType(File.DataStorageAttribute), False)
        If attributes.Count > 0 Then
            Dim attribute As File.DataStorageAttribute = attributes(0)
            If attribute.DataStoreColumnName IsNot String.Empty Then
                columnName = attribute.DataStoreColumnName
            End If
        End If

        Return columnName
    End Function

    ''' <summary>
    ''' Matching is case-insensitive, and the first property in GetProperties order wins. A property
    ''' with an attribute column name matches only that name: a property Id with column "shortId" is
    ''' found for "shortId" but not for "Id".
    ''' </summary>
    Private Shared Function GetPropertyFromColumnName(ByVal storeObject As Object,
                                                      ColumnName As String) As System.Reflection.PropertyInfo
        Dim retVal As System.Reflection.PropertyInfo = Nothing

        For Each propertyInfo As System.Reflection.PropertyInfo In storeObject.GetType.GetProperties
            Dim checkName As Boolean = True
            Dim attributes() = propertyInfo.GetCustomAttributes(GetType(File.DataStorageAttribute), False)
            If attributes.Count > 0 Then
                Dim attribute As File.DataStorageAttribute = attributes(0)
                If attribute.DataStoreColumnName IsNot String.Empty Then
                    'Check only that name
                    checkName = False
                    If String.Equals(attribute.DataStoreColumnName,
                                     ColumnName,
                                     StringComparison.OrdinalIgnoreCase) Then
                        retVal = propertyInfo
                        Exit For
                    End If
                End If
            End If

            If checkName Then

                If String.Equals(propertyInfo.Name,
                                 ColumnName,
                                 StringComparison.OrdinalIgnoreCase) Then
                    retVal = propertyInfo
                    Exit For
                End If
            End If
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' Checks for a removals table
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub CheckForRemovalTable(ByRef sqliteAccess As DatabaseAccess)
        Dim tableList As List(Of String) = sqliteAccess.GetTables()

        If Not tableList.Contains("Removals") Then
            ' ObjectPath is UNIQUE, so the table holds at most one removal row per path.
            sqliteAccess.InsertSync("CREATE TABLE Removals(ObjectPath TEXT UNIQUE, ObjectTypeAndId TEXT, RemovalDateTime TEXT);",
                                      New List(Of KeyValuePair(Of String, Object)),
                                      True)

        End If

    End Sub

    ''' <summary>
    ''' Gets the Removals for this host
    ''' </summary>
    ''' <returns>Dictionary(Of String, ClusterItemRemoval)</returns>
    ''' <remarks>3rd gen</remarks>
    Public Shared Function GetRemovals(ByRef sqliteAccess As DatabaseAccess,
                                       ByVal tLock As System.Threading.ReaderWriterLockSlim) As Dictionary(Of String, ClusterItemRemoval)
        Dim objectPath As String
        Dim objectType As String
        Dim removalDateTime As DateTimeOffset
        Dim removeItem As ClusterItemRemoval
        Dim retVal As New Dictionary(Of String, ClusterItemRemoval)
        'Get active Removals
        Dim result As DatabaseAccess.DataReturn = Nothing
        Dim UpdateRemovalsQuery As String = "SELECT * FROM Removals"
        'Quary should be autothreadsafe
        If tLock.TryEnterReadLock(-1) Then
            Try
                result = sqliteAccess.QuerySync(UpdateRemovalsQuery,
                                                New List(Of KeyValuePair(Of String, Object)))
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error,
                              "DataStore_GetRemovals Error:" &
                                            ex.Message)
            End Try

            tLock.ExitReadLock()
        End If

        'If there's data and at least one table
        If result.ReturnedData IsNot Nothing AndAlso
            result.ReturnedData.Tables.Count > 0 AndAlso
            result.ReturnedData.Tables(0).Rows.Count > 0 Then

            For Each removalRow As DataRow In result.ReturnedData.Tables(0).Rows
                objectPath = removalRow("ObjectPath").ToString
                objectType = removalRow("ObjectTypeAndId").ToString
                Dim initialParseFailure As Boolean = False
                ' A date that cannot be parsed is replaced with the current time, so the entry is
                ' still returned.
                If Not SapMessage.TryParseDateTime(removalRow("RemovalDateTime").ToString,
                                            True,
                                            initialParseFailure,
                                            removalDateTime) Then
                    removalDateTime = DateTimeOffset.Now()
                End If

                ' The value written back is whatever removalDateTime now holds: either the parsed
                ' time or the current time set above.
                If initialParseFailure Then
                    'This means it was incorrectly set. fix it
                    Try
                        Dim updateSql As String = "UPDATE Removals SET RemovalDateTime=@RemovalTime WHERE ObjectPath=@Id"
                        Dim paramList As New List(Of KeyValuePair(Of String, Object))
                        paramList.Add(
                            New KeyValuePair(Of String, Object)("@RemovalTime",
                                                    removalDateTime.ToSapDateTimeString))
                        paramList.Add(New KeyValuePair(Of String, Object)("@Id",
                                                                          objectPath))
                        sqliteAccess.InsertAsync(updateSql, paramList.ToList, False)
                    Catch ex As Exception
                        sm_Logger.Log(NLog.LogLevel.Error,
                                              "Failed to convert removal date time value")
                    End Try

                End If

                removeItem = New ClusterItemRemoval(objectType,
                                                        removalDateTime)

                ' If a path appears more than once, the first row read is kept.
                If Not retVal.ContainsKey(objectPath) Then
                    retVal.Add(objectPath,
                               removeItem)
                End If

            Next

        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Adds a removal item. if there is a current reading that value will be over written
    ''' </summary>
    ''' <param name="objectPath">Database path of object</param>
    ''' <param name="item">ClusterItemRemoval object of file's data</param>
    ''' <remarks>NOTE: the revision of the item that is passed in is used as is</remarks>
    Public Shared Sub AddRemovalItem(ByVal objectPath As String,
                                     ByVal item As ClusterItemRemoval,
                                     ByRef sqliteAccess As DatabaseAccess,
                                     ByVal tLock As System.Threading.ReaderWriterLockSlim)
        'Insert (objectPath, objectType, removeDate)
        Dim UpdateRemovalTableCommand As String = "INSERT INTO Removals(ObjectPath, ObjectTypeAndId, RemovalDateTime) VALUES (@objectPath,@ObjectTypeAndId,@removalDateTime)"
        Dim params As New List(Of KeyValuePair(Of String, Object))
        params.Add(New KeyValuePair(Of String, Object)("@objectPath", objectPath))
        params.Add(New KeyValuePair(Of String, Object)("@ObjectTypeAndId", item.ObjectTypeAndId))
        ' Stored in ToSapDateTimeString form, which is the form GetRemovals reads back.
        params.Add(New KeyValuePair(Of String, Object)("@removalDateTime", item.LastUpdate.ToSapDateTimeString))
        Dim actionResults As Boolean = False

        ' A read lock is enough to keep StartDataStore from switching the path mid-insert. Inserts
        ' from several threads may run at the same time.
        If tLock.TryEnterReadLock(-1) Then
            Try
                actionResults = sqliteAccess.InsertSync(UpdateRemovalTableCommand,
                                                        params,
                                                        False)
                If Not actionResults Then
                    sm_Logger.Log(NLog.LogLevel.Error,
                           "Failed to add removal item:" & objectPath)

                End If
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error,
                              "DataStore_AddRemovalItem Error:" & ex.Message)
            End Try

            tLock.ExitReadLock()
        End If


    End Sub

    ''' <summary>
    ''' Removes a removal item. 
    ''' </summary>
    ''' <param name="objectPath">uid of removal item</param>
    ''' <param name="item">ClusterItemRemoval object of file's data</param>
    ''' <remarks></remarks>
    Public Shared Sub RemoveRemovalItem(ByVal objectPath As String,
                                     ByVal item As ClusterItemRemoval,
                                     ByRef sqliteAccess As DatabaseAccess,
                                     ByVal tLock As System.Threading.ReaderWriterLockSlim)
        ' Deletes by ObjectPath alone.
        Dim removeQuery As String = "DELETE From Removals Where ObjectPath=@Value"
        Dim searchParameters As New List(Of KeyValuePair(Of String, Object))
        searchParameters.Add(New KeyValuePair(Of String, Object)("@Value", objectPath))
        Dim actionResults As Boolean = False

        If tLock.TryEnterReadLock(-1) Then
            Try
                actionResults = sqliteAccess.InsertSync(removeQuery,
                                                 searchParameters,
                                              False)
                If Not actionResults Then
                    sm_Logger.Log(NLog.LogLevel.Error,
                                  "Failed to remove removal item:" &
                                  objectPath)
                End If
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error,
                              "DataStore_RemoveRemovalItem Error:" &
                              ex.Message)
            End Try

            tLock.ExitReadLock()
        End If

    End Sub

#Region "dispose infrastructure"

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' A second call does nothing. m_SqliteAccess, which this store creates in its constructor,
        ' is disposed only on the disposing path.
        If Not Me.disposedValue Then
            If disposing Then
                Me.m_SqliteAccess.Dispose()
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Me.Dispose(True)
    End Sub
#End Region

#End Region

#Region "Data families"

    ''' <summary>
    ''' Converts a given object into a string suitable for use in the sql data store commands. Converts booleans to 0/1
    ''' and datetimes to file format.
    ''' </summary>
    ''' <param name="value">Value to convert</param>
    ''' <returns>String version of data</returns>
    ''' <remarks></remarks>
    Private Shared Function ConvertValueToDataString(ByVal value As Object) As String
        Dim retVal As String = String.Empty
        Dim dataWriter As String
        ' value must not be Nothing, because GetType on it throws.
        Dim objectType As Type = value.GetType

        dataWriter = value.ToString

        ' Strings are returned as they are, before the numeric check below, so "007" stays "007".
        If objectType Is GetType(String) Then
            retVal = String.Format("{0}",
                                   DirectCast(value,
                                              String))
        ElseIf objectType Is GetType(Boolean) Then
            ' Written as "0" or "1", both of which TryConvertStringToBoolean accepts.
            Dim data As Boolean = DirectCast(value, Boolean)
            If Not data Then
                retVal = "0"
            Else
                retVal = "1"
            End If

        ElseIf objectType Is GetType(DateTimeOffset) Then
            Dim data As DateTimeOffset = DirectCast(value, DateTimeOffset)
            retVal = data.ToSapDateTimeString
        ElseIf value.GetType().IsEnum Then
            ' Enums are stored as their integer value, e.g. a member with value 2 becomes "2".
            retVal = CInt(value).ToString
        Else
            dataWriter = value.ToString

            Dim doubleValue As Double
            ' Any other value whose text parses as a Double is normalized through Double; for
            ' example, a Decimal 1.50 becomes "1.5". Parsing and formatting both use the current
            ' culture.
            If Double.TryParse(dataWriter, doubleValue) Then
                retVal = doubleValue.ToString
            Else
                retVal = String.Format("{0}", dataWriter)
            End If

        End If

        Return retVal
    End Function

    ''' <summary>
    ''' converts a given value (stored as a string to match the data store/message formats) to the given type.
    ''' The value is assumed to be in sap format
    ''' </summary>
    ''' <param name="objectValue"></param>
    ''' <param name="toType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertStringToType(ByVal objectValue As String,
                                               toType As Type,
                                               ByVal requireNotFarInFuture As Boolean) As Object
        ' Returns Nothing when parsing fails or toType is not listed. requireNotFarInFuture only
        ' affects DateTimeOffset.
        Dim retVal As Object = Nothing
        Dim boolParseValue As Boolean
        Dim intParseValue As Integer
        Dim longParseValue As Long
        Dim uriValue As Uri
        Dim pathIOValue As PathIO
        Dim doubleParseValue As Double
        Dim dateParseValue As DateTimeOffset

        ' Select Case True runs the first Case whose condition is True.
        Select Case True

            Case toType Is GetType(Boolean)
                If DataStore(Of T).TryConvertStringToBoolean(objectValue, boolParseValue) Then
                    retVal = boolParseValue
                End If

            Case toType Is GetType(Integer)
                If Integer.TryParse(objectValue, intParseValue) Then
                    retVal = intParseValue
                End If

            Case toType Is GetType(Long)
                If Long.TryParse(objectValue, longParseValue) Then
                    retVal = longParseValue
                End If

            Case toType Is GetType(String)
                retVal = objectValue
            Case toType Is GetType(Uri)
                uriValue = Nothing
                If Uri.TryCreate(objectValue,
                                 UriKind.RelativeOrAbsolute,
                                 uriValue) Then
                    retVal = uriValue
                End If
            Case toType Is GetType(PathIO)
                pathIOValue = New PathIO
                If PathIO.TryParse(objectValue, pathIOValue) Then
                    retVal = pathIOValue
                End If
            Case toType Is GetType(Double)
                If Double.TryParse(objectValue, doubleParseValue) Then
                    retVal = doubleParseValue
                End If
            Case toType Is GetType(DateTimeOffset)
                If SapMessage.TryParseDateTime(objectValue,
                                                requireNotFarInFuture,
                                                False,
                                                dateParseValue) Then
                    retVal = dateParseValue
                End If

            Case toType Is GetType(SapMessage)
                retVal = SapMessage.Parse(objectValue)
            Case Else

        End Select

        Return retVal

    End Function

    Private Shared Function TryConvertStringToBoolean(ByVal value As String,
                                                      ByRef booleanValue As Boolean) As Boolean

        Dim retVal As Boolean = False
        ' The match ignores case. An empty string, such as one from a DBNull column, matches
        ' nothing; the function returns False and leaves booleanValue unchanged.
        Select Case value.ToLower
            Case "t", "true", "1"
                retVal = True
                booleanValue = True
            Case "f", "false", "0"
                retVal = True
                booleanValue = False
            Case Else

        End Select

        Return retVal

    End Function





#End Region

#End Region

End Class

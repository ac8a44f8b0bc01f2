' Maps objects of type T to rows of SQLite tables by reflection, matching each public property by
' its name or its DataStorageAttribute column name, and writing values as SQL literal text. A
' derived class supplies GetPersistentObject, which GetAllPersistentObjects calls once per row and
' which can use FillPersistentObject to copy matching columns into properties. StartDataStore has
' to run first: it creates or seeds the database file and only then points the DatabaseAccess at
' it and sets IsRunning. The paths, the running flag and the local IP share one
' ReaderWriterLockSlim, while table column lists are cached in a dictionary under its own
' SyncLock.
Imports System.Globalization
Imports System.IO
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Threading

Imports SeltaVo.Threading
Imports SeltaVo.Pathfinder.File
Imports SeltaVo.Pathfinder.Sap2

Namespace Database.Sqlite
    ''' <summary>
    ''' All implementations will need to generate an update, insert query, or manually handle the data modifications which means this class cannot be static any more
    ''' </summary>
    Public MustInherit Class DataStore(Of T)
        ''' <summary>
        ''' Guards the path, seed path, running flag and IP fields, and the database path handed to
        ''' m_SqliteAccess: StartDataStore sets that path under the write lock, while the SELECTs in
        ''' FindRow and GetAllPersistentObjects run under the read lock.
        ''' </summary>
        Protected m_ThreadLocker As ReaderWriterLockSlim
        Protected m_SqliteAccess As DatabaseAccess
        Protected m_DatabasePath As FileInfo
        Protected m_SqlSeedPath As FileInfo
        Protected m_IsRunning As Boolean
        Protected m_LocalIp As IPAddress

        ''' <summary>
        ''' Cache of table name to column names, filled lazily by GetColumnNames; it uses the
        ''' default comparer, so "Items" and "items" are cached as separate keys.
        ''' </summary>
        Protected m_TableColumns As Dictionary(Of String, List(Of String))

        ''' <summary>
        ''' Builds one object from a row; GetAllPersistentObjects calls it for every row and leaves
        ''' out any row for which it returns Nothing.
        ''' </summary>
        Protected MustOverride Function GetPersistentObject(dataRow As DataRow) As T

        Public Property DatabasePath As FileInfo
            Get
                Dim returnData As FileInfo = Nothing
                m_ThreadLocker.TryDuringReadLock(Function()
                                                     Return m_DatabasePath
                                                 End Function, returnData)
                Return returnData
            End Get
            Set(value As FileInfo)
                m_ThreadLocker.TryDuringWriteLock(Sub()
                                                      m_DatabasePath = value
                                                  End Sub)
            End Set
        End Property

        Public Property SqlSeedPath As FileInfo
            Get
                Dim returnData As FileInfo = Nothing
                m_ThreadLocker.TryDuringReadLock(Function()
                                                     Return m_SqlSeedPath
                                                 End Function, returnData)
                Return returnData
            End Get
            Set(value As FileInfo)
                m_ThreadLocker.TryDuringWriteLock(Sub()
                                                      m_SqlSeedPath = value
                                                  End Sub)
            End Set
        End Property

        ''' <summary>
        ''' False from construction and set True only by StartDataStore, once a database file larger
        ''' than 10 bytes has been bound.
        ''' </summary>
        Public Property IsRunning As Boolean
            Get
                ' Assigning Nothing to a Boolean gives False, so that is the starting value the
                ' getter returns unless the read-lock helper supplies the field.
                Dim returnData As Boolean = Nothing
                m_ThreadLocker.TryDuringReadLock(Function()
                                                     Return m_IsRunning
                                                 End Function, returnData)
                Return returnData
            End Get
            Set(value As Boolean)
                m_ThreadLocker.TryDuringWriteLock(Sub()
                                                      m_IsRunning = value
                                                  End Sub)
            End Set
        End Property

        Public Property LocalIp As IPAddress
            Get
                Dim returnData As IPAddress = Nothing
                m_ThreadLocker.TryDuringReadLock(Function()
                                                     Return m_LocalIp
                                                 End Function, returnData)
                Return returnData
            End Get
            Set(value As IPAddress)
                m_ThreadLocker.TryDuringWriteLock(Sub()
                                                      m_LocalIp = value
                                                  End Sub)
            End Set
        End Property


        ''' <summary>
        ''' Every other constructor chains to this one and then takes the write lock again to set
        ''' one more field. Timeout.Infinite means the Try call waits rather than timing out, so the
        ''' defaults are set here: IPAddress.Any and no paths.
        ''' </summary>
        Public Sub New()
            m_ThreadLocker = New ReaderWriterLockSlim()
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_LocalIp = IPAddress.Any
                m_DatabasePath = Nothing
                m_SqlSeedPath = Nothing
                m_IsRunning = False
                m_SqliteAccess = New DatabaseAccess()
                m_TableColumns = New Dictionary(Of String, List(Of String))()
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(databasePath As FileInfo)
            Me.New()
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_DatabasePath = databasePath
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' The string overloads wrap their paths in FileInfo, whose constructor throws on a null or
        ''' empty path, so those overloads need real paths.
        ''' </summary>
        Public Sub New(databasePath As String)
            Me.New(New FileInfo(databasePath))
        End Sub

        Public Sub New(databasePath As FileInfo, sqlSeedPath As FileInfo)
            Me.New(databasePath)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_SqlSeedPath = sqlSeedPath
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(databasePath As String, sqlSeedPath As String)
            Me.New(New FileInfo(databasePath), New FileInfo(sqlSeedPath))
        End Sub

        Public Sub New(databasePath As FileInfo, sqlSeedPath As FileInfo, localIp As IPAddress)
            Me.New(databasePath, sqlSeedPath)
            If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                m_LocalIp = localIp
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        Public Sub New(databasePath As String, sqlSeedPath As String, localIp As IPAddress)
            Me.New(New FileInfo(databasePath), New FileInfo(sqlSeedPath), localIp)
        End Sub

        ''' <summary>
        ''' Walks the columns of the row's own table, finds the writable property mapped to each
        ''' one, and sets it from the cell's ToString text as converted by ConvertStringToType.
        ''' Columns with no matching property are ignored. A type that ConvertStringToType cannot
        ''' handle, or text it cannot parse, reaches SetValue as Nothing.
        ''' </summary>
        Protected Sub FillPersistentObject(dataRow As DataRow, ByRef ObjectToFill As T)
            Dim PropertyObject As PropertyInfo
            Dim PropertyValue As String
            Dim PropertyCorrectlyConverted As Object
            For Each DataColumn As DataColumn In dataRow.Table.Columns
                PropertyObject = GetPropertyFromColumnName(ObjectToFill, DataColumn.ColumnName)
                If PropertyObject IsNot Nothing AndAlso PropertyObject.CanWrite Then
                    PropertyValue = dataRow(DataColumn.ColumnName).ToString()
                    PropertyCorrectlyConverted = ConvertStringToType(PropertyValue, PropertyObject.PropertyType)
                    PropertyObject.SetValue(ObjectToFill, PropertyCorrectlyConverted, Nothing)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Only a non-empty column list is cached, so a table that is missing or has no columns is
        ''' queried again on the next call. The cached list instance itself goes back to every
        ''' caller. The database lookup runs inside the SyncLock, so concurrent first lookups of
        ''' different tables wait for each other.
        ''' </summary>
        Private Function GetColumnNames(tableName As String) As List(Of String)
            Dim retTableColumns As List(Of String) = Nothing

            SyncLock m_TableColumns
                If m_TableColumns.ContainsKey(tableName) Then
                    retTableColumns = m_TableColumns(tableName)
                Else
                    retTableColumns = m_SqliteAccess.GetTableColumns(tableName)
                    If retTableColumns IsNot Nothing AndAlso retTableColumns.Count > 0 Then
                        m_TableColumns.Add(tableName, retTableColumns)
                    End If
                End If
            End SyncLock

            Return retTableColumns
        End Function

        ''' <summary>
        ''' searchData goes into the WHERE clause exactly as given, so it must already be a literal
        ''' in the form ConvertValueToDataString produces, such as 'abc' or 42. Returns the first
        ''' matching row, or Nothing.
        ''' </summary>
        Private Function FindRow(searchData As String, tableName As String, columnName As String) As DataRow
            Dim searchString As String = String.Format("SELECT * FROM {0} WHERE {1}={2}", tableName, columnName, searchData)
            Dim returnValue As DatabaseAccess.DataReturn = Nothing
            Dim foundRow As DataRow = Nothing

            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnValue = m_SqliteAccess.QuerySync(searchString)
                m_ThreadLocker.ExitReadLock()
            End If

            If returnValue.ReturnedData IsNot Nothing AndAlso returnValue.ReturnedData.Tables.Count > 0 Then
                If returnValue.ReturnedData.Tables(0).Rows.Count > 0 Then
                    foundRow = returnValue.ReturnedData.Tables(0).Rows(0)
                End If
            End If

            Return foundRow
        End Function

        ''' <summary>
        ''' Builds an UPDATE from every property of the runtime type whose storage column name
        ''' InsensitiveContains finds among the table's columns, leaving out the id column. Example:
        ''' Name="O'Brien", Count=3, id column Id with value 7, table People gives UPDATE People SET
        ''' Name='O''Brien',Count=3 WHERE Id=7. Extra entries that contain "=" are appended as
        ''' written. Returns an empty string when nothing would be set, and StorePersistentObject
        ''' then sends no query.
        ''' </summary>
        Protected Overridable Function GenerateUpdateQuery(toStore As T, idColumnName As String, idValue As String, tableName As String, Optional extraPropertyData As List(Of String) = Nothing) As String
            Dim searchString As String = String.Empty
            Dim columnString As String = Nothing
            Dim columnModifierCollection As New List(Of String)()

            Dim tableColumnNames As List(Of String) = GetColumnNames(tableName)

            Dim columnName As String
            Dim curValue As String
            For Each prop As PropertyInfo In toStore.[GetType]().GetProperties()
                columnName = GetStorageColumnName(prop)
                If columnName <> idColumnName AndAlso tableColumnNames.InsensitiveContains(columnName) Then
                    curValue = ConvertValueToDataString(prop.GetValue(CObj(toStore), Nothing))
                    columnString = String.Format("{0}={1}", columnName, curValue)
                    columnModifierCollection.Add(columnString)
                End If
            Next

            If extraPropertyData IsNot Nothing Then
                For Each tempProperty As String In extraPropertyData
                    If tempProperty.Contains("=") Then
                        columnModifierCollection.Add(tempProperty)
                    End If
                Next
            End If

            If columnModifierCollection.Count > 0 Then
                ' idValue is used as written, so callers pass the literal already produced by
                ' ConvertValueToDataString.
                searchString = String.Format("UPDATE {0} SET {1} WHERE {2}={3}", tableName, String.Join(",", columnModifierCollection.ToArray()), idColumnName, idValue)
            End If

            Return searchString
        End Function

        ''' <summary>
        ''' Uses the same property-to-column matching as the update, but keeps the id column so the
        ''' new row carries its key. Each extra entry is split at its first "=" only:
        ''' "Created=datetime('now')" becomes column Created with value datetime('now'). Entries
        ''' with no "=" are dropped.
        ''' </summary>
        Protected Overridable Function GenerateInsertQuery(toStore As T, tableName As String, Optional extraPropertyData As List(Of String) = Nothing) As String
            Dim searchString As String = String.Empty
            Dim columnName As String = Nothing
            Dim columnValue As String = Nothing
            Dim columnCollection As New List(Of String)()
            Dim columnValueCollection As New List(Of String)()

            Dim tableColumnNames As List(Of String) = GetColumnNames(tableName)

            For Each prop As PropertyInfo In toStore.[GetType]().GetProperties()
                columnName = GetStorageColumnName(prop)
                If tableColumnNames.InsensitiveContains(columnName) Then
                    columnValue = ConvertValueToDataString(prop.GetValue(CObj(toStore), Nothing))
                    columnCollection.Add(columnName)
                    columnValueCollection.Add(columnValue)
                End If
            Next

            If extraPropertyData IsNot Nothing Then
                Dim tempPropertyList As String()
                For Each tempProperty As String In extraPropertyData
                    tempPropertyList = tempProperty.Split(New Char() {"="c}, 2)
                    If tempPropertyList.Count = 2 Then
                        columnCollection.Add(tempPropertyList(0))
                        columnValueCollection.Add(tempPropertyList(1))
                    End If
                Next
            End If

            ' Columns and values are always added in pairs, so in practice this check returns an
            ' empty string only when no property and no extra entry matched.
            If columnValueCollection.Count > 0 AndAlso columnCollection.Count > 0 AndAlso columnCollection.Count = columnValueCollection.Count Then
                searchString = String.Format("INSERT INTO {0}({1}) VALUES ({2})", tableName, String.Join(",", columnCollection.ToArray()), String.Join(",", columnValueCollection.ToArray()))
            End If

            Return searchString
        End Function

        ''' <summary>
        ''' DatabasePath must be set before this is called. A fresh FileInfo is built from its text
        ''' so that the Refresh and Exists calls here leave the shared instance alone. Refresh is
        ''' called before each check because FileInfo caches Exists and Length once they are first
        ''' read.
        ''' </summary>
        Public Sub StartDataStore()
            Dim curDbPath = New FileInfo(DatabasePath.ToString())
            Dim seedPath As FileInfo = SqlSeedPath
            Dim sqlPath As FileInfo = If(seedPath IsNot Nothing, New FileInfo(seedPath.ToString()), Nothing)

            curDbPath.Refresh()
            ' A missing file is created, and it is seeded from the SQL file when one is
            ' configured.
            If Not curDbPath.Exists Then
                If sqlPath IsNot Nothing Then
                    DatabaseAccess.CreateDatabase(curDbPath, sqlPath)
                Else
                    DatabaseAccess.CreateDatabase(curDbPath)
                End If
            End If

            curDbPath.Refresh()
            ' A file that exists but is under 10 bytes is treated as unseeded, and it is built
            ' again from the seed when one is given.
            If curDbPath.Exists AndAlso curDbPath.Length < 10 AndAlso sqlPath IsNot Nothing Then
                DatabaseAccess.CreateDatabase(curDbPath, sqlPath)
            End If

            curDbPath.Refresh()
            ' Only a file over 10 bytes gets bound and marks the store running. A file of exactly
            ' 10 bytes is neither reseeded nor bound.
            If curDbPath.Exists AndAlso curDbPath.Length > 10 Then
                If m_ThreadLocker.TryEnterWriteLock(Timeout.Infinite) Then
                    m_SqliteAccess.SetDatabasePath(curDbPath)
                    m_ThreadLocker.ExitWriteLock()
                End If
                ' Set through the property, which takes the write lock itself, so the lock above
                ' has already been released at this point.
                IsRunning = True
            End If
        End Sub

        Public Sub StopDataStore()

        End Sub

        ''' <summary>
        ''' Looks up the property by name on the runtime type and does nothing when it is absent or
        ''' holds Nothing. The value's literal form becomes the key of a DELETE on the mapped
        ''' column, sent through InsertAsync outside m_ThreadLocker.
        ''' </summary>
        Public Sub RemovePersistentObject(storeObject As Object, tableName As String, identifyingPropertyName As String)
            Dim searchProperty As PropertyInfo = storeObject.[GetType]().GetProperty(identifyingPropertyName)
            If searchProperty IsNot Nothing Then
                Dim propertyObject As Object = searchProperty.GetValue(CObj(storeObject), Nothing)
                Dim objectStorageName As String = GetStorageColumnName(searchProperty)

                If objectStorageName IsNot String.Empty AndAlso tableName IsNot Nothing AndAlso propertyObject IsNot Nothing Then
                    Dim propertyObjectValue As String = ConvertValueToDataString(propertyObject)
                    If propertyObjectValue IsNot String.Empty Then
                        Dim searchString As String = String.Format("DELETE FROM {0} WHERE {1}={2}", tableName, objectStorageName, propertyObjectValue)
                        Dim querySuccess As Boolean = m_SqliteAccess.InsertAsync(searchString, False)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Inserts the object, or updates it when its identifying value is already stored
        ''' </summary>
        Public Sub StorePersistentObject(toStore As T, tableName As String, identifyingPropertyName As String, Optional synchronously As Boolean = False)
            ' The identifying property's literal value decides between the two paths: when
            ' IsItemInDatabase reports it present, an UPDATE keyed on that column is built, and
            ' otherwise an INSERT that includes the key. For example, Id=7 already stored gives
            ' UPDATE ... WHERE Id=7. Nothing is sent when the property is missing, its value is
            ' Nothing, or the built query is empty.
            Dim searchProperty As PropertyInfo = toStore.[GetType]().GetProperty(identifyingPropertyName)
            Dim success As Boolean
            Dim queryString As String = String.Empty
            If searchProperty IsNot Nothing Then
                Dim propertyObject As Object = searchProperty.GetValue(CObj(toStore), Nothing)
                Dim objectStorageName As String = GetStorageColumnName(searchProperty)

                If objectStorageName IsNot String.Empty AndAlso tableName IsNot Nothing AndAlso propertyObject IsNot Nothing Then
                    Dim propertyObjectValue As String = ConvertValueToDataString(propertyObject)
                    If propertyObjectValue IsNot String.Empty Then
                        If m_SqliteAccess.IsItemInDatabase(propertyObjectValue, tableName, objectStorageName) Then
                            queryString = Me.GenerateUpdateQuery(toStore, objectStorageName, propertyObjectValue, tableName, Nothing)
                        Else
                            queryString = Me.GenerateInsertQuery(toStore, tableName, Nothing)
                        End If
                    End If
                End If
            End If

            If Not String.IsNullOrEmpty(queryString) Then
                ' The flag picks InsertSync or InsertAsync; both receive the same text, and
                ' neither runs under m_ThreadLocker.
                If synchronously Then
                    success = m_SqliteAccess.InsertSync(queryString, False)
                Else
                    success = m_SqliteAccess.InsertAsync(queryString, False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs SELECT * under the read lock and takes only the first table of the result. Each row
        ''' goes through GetPersistentObject, so an empty table or no data gives an empty list
        ''' rather than Nothing.
        ''' </summary>
        Public Function GetAllPersistentObjects(tableName As String) As List(Of T)
            Dim returnValues As New List(Of T)()
            Dim searchString As String = String.Format("SELECT * FROM {0}", tableName)
            Dim returnedValue As DatabaseAccess.DataReturn = Nothing
            Dim foundTables As DataTableCollection

            If m_ThreadLocker.TryEnterReadLock(Timeout.Infinite) Then
                returnedValue = m_SqliteAccess.QuerySync(searchString)
                m_ThreadLocker.ExitReadLock()
            End If

            If returnedValue.ReturnedData IsNot Nothing AndAlso returnedValue.ReturnedData.Tables.Count > 0 Then
                foundTables = returnedValue.ReturnedData.Tables
                Dim tempValue As T
                Dim dataTable As DataTable = foundTables(0)
                If dataTable.Rows.Count > 0 Then
                    For counter As Integer = 0 To dataTable.Rows.Count - 1
                        tempValue = GetPersistentObject(dataTable.Rows(counter))
                        If tempValue IsNot Nothing Then
                            returnValues.Add(tempValue)
                        End If
                    Next
                End If
                dataTable = Nothing
            End If

            Return returnValues
        End Function

        ''' <summary>
        ''' A DataStorageAttribute with a column name overrides the property name, and only the
        ''' first such attribute counts. Because inherit is False, attributes on base-class
        ''' declarations of an overridden property are not seen.
        ''' </summary>
        Private Shared Function GetStorageColumnName(storeProperty As PropertyInfo) As String
            Dim returnData As String = storeProperty.Name
            Dim customAttributes() As Object = storeProperty.GetCustomAttributes(GetType(DataStorageAttribute), False)

            If customAttributes.Count > 0 Then
                Dim tempStoreProperty As DataStorageAttribute = DirectCast(customAttributes(0), DataStorageAttribute)
                If tempStoreProperty.DataStoreColumnName IsNot String.Empty Then
                    returnData = tempStoreProperty.DataStoreColumnName
                End If
            End If

            Return returnData
        End Function

        ''' <summary>
        ''' Reverse of GetStorageColumnName. A property whose attribute gives a column name matches
        ''' only by that name, never by its own name, while other properties match by name.
        ''' Comparison is invariant and case-insensitive, and the first match in GetProperties order
        ''' wins. Example: UserName marked "user_name" matches column USER_NAME but not UserName.
        ''' </summary>
        Private Shared Function GetPropertyFromColumnName(storeObject As Object, ColumnName As String) As PropertyInfo
            Dim foundProperty As PropertyInfo = Nothing
            Dim customAttributes() As Object
            Dim tempStoreProperty As DataStorageAttribute
            Dim usePropertyName As Boolean

            For Each prop As PropertyInfo In storeObject.[GetType]().GetProperties()
                usePropertyName = True
                customAttributes = prop.GetCustomAttributes(GetType(DataStorageAttribute), False)
                If customAttributes.Count > 0 Then
                    tempStoreProperty = DirectCast(customAttributes(0), DataStorageAttribute)
                    If tempStoreProperty.DataStoreColumnName IsNot String.Empty Then
                        usePropertyName = False
                        If String.Equals(tempStoreProperty.DataStoreColumnName, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then
                            foundProperty = prop
                            Exit For
                        End If
                    End If
                End If

                If usePropertyName AndAlso String.Equals(prop.Name, ColumnName, StringComparison.InvariantCultureIgnoreCase) Then
                    foundProperty = prop
                    Exit For
                End If
            Next

            Return foundProperty
        End Function

        ''' <summary>
        ''' Very simple to string based conversions
        ''' </summary>
        Private Shared Function ConvertValueToDataString(value As Object) As String
            ' value must not be Nothing, since GetType on it would throw. Strings are quoted with
            ' inner quotes doubled, so O'Brien becomes 'O''Brien'. Booleans become 0 or 1, the
            ' forms TryConvertStringToBoolean reads back, and enums become their integer value
            ' through CInt.
            Dim returnValue As String = String.Empty
            Dim valueType As Type = value.[GetType]()
            Dim stringPropertyValue As String = value.ToString()
            Dim boolValue As Boolean
            Dim doubleValue As Double

            If valueType Is GetType(String) Then
                returnValue = String.Format("'{0}'", DirectCast(value, String).Replace("'", "''"))
            ElseIf valueType Is GetType(Boolean) Then
                boolValue = CBool(value)
                If Not boolValue Then
                    returnValue = "0"
                Else
                    returnValue = "1"
                End If
            ElseIf value.GetType().IsEnum Then
                returnValue = CInt(value).ToString()
            Else
                ' Any other value whose text parses as a Double, in the current culture, is
                ' written as an unquoted number in invariant form; any other text is quoted, as
                ' for strings.
                stringPropertyValue = value.ToString()
                If [Double].TryParse(stringPropertyValue, doubleValue) Then
                    ' A Long keeps its own digits, because a trip through Double would round
                    ' values above 2^53: 9007199254740993 would otherwise be written as
                    ' 9007199254740992.
                    returnValue = If(TypeOf value Is Long, DirectCast(value, Long).ToString(CultureInfo.InvariantCulture), doubleValue.ToString("R", CultureInfo.InvariantCulture))
                Else
                    returnValue = String.Format("'{0}'", stringPropertyValue.Replace("'", "''"))
                End If
            End If

            Return returnValue
        End Function

        ''' <summary>
        ''' Turns stored text back into a property type, picking the first matching Case. Types not
        ''' listed here, and text that fails to parse, yield Nothing. Integer, Long, Double and
        ''' DateTimeOffset go through TryParse with the current culture.
        ''' </summary>
        Public Shared Function ConvertStringToType(objectValue As String, toType As Type) As Object
            Dim convertedValue As Object = Nothing
            Dim tempBool As Boolean
            Dim tempInt As Integer
            Dim tempLong As Long
            Dim tempDouble As Double
            Dim tempUri As Uri
            Dim tempOffset As DateTimeOffset
            Dim tempPath As PathIO

            Select Case True
                Case toType Is GetType(Boolean)
                    If TryConvertStringToBoolean(objectValue, tempBool) Then
                        convertedValue = tempBool
                    End If
                Case toType Is GetType(Integer)
                    If Integer.TryParse(objectValue, tempInt) Then
                        convertedValue = tempInt
                    End If
                Case toType Is GetType(Long)
                    If Long.TryParse(objectValue, tempLong) Then
                        convertedValue = tempLong
                    End If
                Case toType Is GetType(String)
                    convertedValue = objectValue
                Case toType Is GetType(Uri)
                    tempUri = Nothing
                    If Uri.TryCreate(objectValue, UriKind.RelativeOrAbsolute, tempUri) Then
                        convertedValue = tempUri
                    End If
                Case toType Is GetType(PathIO)
                    ' The PathIO instance is created before TryParse receives it, and it is
                    ' returned only when the parse reports success.
                    tempPath = New PathIO()
                    If PathIO.TryParse(objectValue, tempPath) Then
                        convertedValue = tempPath
                    End If
                Case toType Is GetType([Double])
                    If [Double].TryParse(objectValue, tempDouble) Then
                        convertedValue = tempDouble
                    End If
                Case toType Is GetType(DateTimeOffset)
                    If DateTimeOffset.TryParse(objectValue, tempOffset) Then
                        convertedValue = tempOffset
                    End If
                Case toType Is GetType(SapMessage)
                    Dim incomingString As String = objectValue
                    Dim tempError As String = Nothing
                    ' Whatever Parse returns is used directly, and the error text it reports is
                    ' not consulted.
                    convertedValue = SapMessage.Parse(incomingString, tempError)
            End Select

            Return convertedValue
        End Function

        ''' <summary>
        ''' Primarily assumes SQLite from data access and datatype treatment
        ''' </summary>
        Private Shared Function TryConvertStringToBoolean(value As String, ByRef booleanValue As Boolean) As Boolean
            ' Accepts t, true and 1 or f, false and 0 after ToLower, which uses the current
            ' culture, so TRUE also counts. Any other text, such as "yes", returns False and
            ' leaves booleanValue unchanged.
            Dim returnBoolValue As Boolean = False
            Select Case value.ToLower()
                Case "t", "true", "1"
                    returnBoolValue = True
                    booleanValue = True
                Case "f", "false", "0"
                    returnBoolValue = True
                    booleanValue = False
            End Select

            Return returnBoolValue
        End Function
    End Class
End Namespace

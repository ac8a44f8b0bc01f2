' Keeps a concurrent collection and a set of per-property indexes in step: each successful add or
' remove in the base collection is followed by a matching entry in every registered index, keyed
' by the item's current property value. Indexes live in m_IndexManager under their property name.
' They are built by reflection, as ConcurrentIndex or ConcurrentIndexStringKeyInsensitive
' depending on the property's type and a case flag, and are then filled from the items already
' present. FindItemsByIndex and FindItemByIndex answer lookups through the untyped
' IConcurrentIndex surface, and SilentClear empties the indexes along with the items.
Imports SeltaVo.Linq.Expressions

Namespace Collections.Concurrent.Indexed.Generic

    ''' <summary>
    ''' A Collection that Automatically updates the Internal Indexes when an object is Added or Removed
    ''' </summary>
    Public Class ConcurrentIndexedCollection(Of T)
        Inherits SeltaVo.Collections.Concurrent.Generic.SAConcurrentCollection(Of T)
        Implements IConcurrentIndexedCollection

        ''' <summary>
        ''' Maps a property name to its index; IndexManager passes no comparer, so names are matched
        ''' case-sensitively.
        ''' </summary>
        Private m_IndexManager As IndexManager = New IndexManager

        ''' <summary>
        ''' A Shared field in a generic class exists once per type argument, so each T gets its own
        ''' logger.
        ''' </summary>
        Protected Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(ConcurrentIndexedCollection(Of T)).FullName)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Each name goes through AddIndex before any item exists, so these indexes start empty.
        ''' </summary>
        Public Sub New(indexPropertyNames As IEnumerable(Of String))
            MyBase.New()
            For Each IndexedProperty As String In indexPropertyNames
                Me.AddIndex(IndexedProperty)
            Next
        End Sub

        ''' <summary>
        ''' Indexes change only when the base add succeeds, so a rejected item never appears in
        ''' them; the property is looked up again for each index on each add.
        ''' </summary>
        Protected Overrides Function _TryAdd(item As T, Optional ByVal originatingData As Object = Nothing) As Boolean
            Dim Added As Boolean = MyBase._TryAdd(item, originatingData)

            If Added Then
                Dim Info As System.Reflection.PropertyInfo

                For Each IndexObj As IConcurrentIndex In m_IndexManager.Values
                    Info = Nothing
                    Try
                        ' A lookup that throws is logged and that index is skipped for this item;
                        ' the add still reports success.
                        Info = GetPublicProperty(GetType(T), IndexObj.IndexedPropertyName)
                    Catch ex As Exception
                        sm_Logger.Log(NLog.LogLevel.Error, "Unable to _TryAdd into index: " & IndexObj.IndexedPropertyName)
                    End Try
                    ' Items whose property is Nothing are never indexed, the same rule CreateIndex
                    ' and the AddIndex backfill follow.
                    If Info IsNot Nothing AndAlso Info.GetValue(item, Nothing) IsNot Nothing Then
                        ' The value goes through the untyped overload. A Nothing value, or one of a
                        ' type the index does not accept, leaves the item unindexed, without error.
                        IndexObj.TryAddIndexEntry(Info.GetValue(item, Nothing), item)
                    End If
                Next
            End If

            Return Added
        End Function

        ''' <summary>
        ''' Removal looks up the item's current property value, so the indexed property must still
        ''' hold the value it had when the item was added for its entry to be found.
        ''' </summary>
        Protected Overrides Function _TryRemove(item As T, Optional ByVal originatingData As Object = Nothing) As Boolean
            Dim Removed As Boolean = MyBase._TryRemove(item, originatingData)

            If Removed Then
                Dim Info As System.Reflection.PropertyInfo

                For Each IndexObj As IConcurrentIndex In m_IndexManager.Values
                    Info = Nothing
                    Try
                        Info = GetPublicProperty(GetType(T), IndexObj.IndexedPropertyName)
                    Catch ex As Exception
                        sm_Logger.Log(NLog.LogLevel.Error, "Unable to _TryRemove from index: " & IndexObj.IndexedPropertyName)
                    End Try
                    If Info IsNot Nothing AndAlso Info.GetValue(item, Nothing) IsNot Nothing Then
                        IndexObj.TryRemoveIndexEntry(Info.GetValue(item, Nothing), item)
                    End If
                Next
            End If

            Return Removed
        End Function

        ''' <summary>
        ''' Builds a case-sensitive index whose key type is the property's declared type, so a
        ''' String property gets ConcurrentIndex(Of String, T) and an Integer property
        ''' ConcurrentIndex(Of Integer, T).
        ''' </summary>
        Public Sub AddIndex(propertyName As String) _
            Implements IConcurrentIndexedCollection.AddIndex
            Dim GenericType As Type = GetType(ConcurrentIndex(Of ,))
            Dim varGenericList As Type
            Dim varMethodTypes(1) As Type
            Dim varMethodInfo As System.Reflection.MethodInfo = Nothing

            Dim PropInfo As System.Reflection.PropertyInfo = Nothing
            Try
                ' A failing lookup is logged and leaves PropInfo as Nothing, so no index is added.
                PropInfo = GetPublicProperty(GetType(T), propertyName)
            Catch ex As Exception
                sm_Logger.Log(NLog.LogLevel.Error, "Unable to add index: " & propertyName)
            End Try
            If PropInfo IsNot Nothing Then
                varMethodTypes(0) = PropInfo.PropertyType
                varMethodTypes(1) = GetType(T)
                varGenericList = GenericType.MakeGenericType(varMethodTypes)

                ' Reflection is needed because the key type is known only at run time; CreateIndex
                ' is the Shared factory on the closed type.
                varMethodInfo = varGenericList.GetMethod("CreateIndex", System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public)

                Dim args(1) As Object
                args(0) = propertyName
                ' An empty collection is passed, so CreateIndex returns an empty index; the loop
                ' below loads the existing items.
                args(1) = New SeltaVo.Collections.Concurrent.Generic.SAConcurrentCollection(Of T)

                Dim index = varMethodInfo.Invoke(Nothing, args)
                Dim StrongIndex As IConcurrentIndex = TryCast(index, IConcurrentIndex)

                If StrongIndex IsNot Nothing Then
                    ' If an index is already registered under this name, TryAdd leaves it there,
                    ' and only the registered index receives later adds and removes.
                    m_IndexManager.TryAdd(propertyName, StrongIndex)

                    Dim IndexedItem As T
                    Dim Value As Object
                    ' The index is registered before this backfill, so items added concurrently
                    ' through _TryAdd also reach it.
                    For Each IndexedItem In Me
                        Value = PropInfo.GetValue(IndexedItem, Nothing)
                        If Value IsNot Nothing Then StrongIndex.TryAddIndexEntry(Value, IndexedItem)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' With insensitive False, or with a property not declared as String, this falls back to
        ''' the case-sensitive AddIndex.
        ''' </summary>
        Public Sub AddIndex(propertyName As String, insensitive As Boolean) _
            Implements IConcurrentIndexedCollection.AddIndex
            If Not insensitive Then
                AddIndex(propertyName)
            Else
                ' Open generic with one type parameter; the key type is fixed as String.
                Dim GenericType As Type = GetType(ConcurrentIndexStringKeyInsensitive(Of))
                Dim varGenericList As Type
                Dim varMethodTypes(0) As Type
                Dim varMethodInfo As System.Reflection.MethodInfo = Nothing

                Dim PropInfo As System.Reflection.PropertyInfo = Nothing
                Try
                    PropInfo = GetPublicProperty(GetType(T), propertyName)
                Catch ex As Exception
                    sm_Logger.Log(NLog.LogLevel.Error, "Unable to add index: " & propertyName)
                End Try
                If PropInfo IsNot Nothing Then
                    If PropInfo.PropertyType Is GetType(String) Then
                        ' Only the object type is supplied, giving
                        ' ConcurrentIndexStringKeyInsensitive(Of T).
                        varMethodTypes(0) = GetType(T)
                        varGenericList = GenericType.MakeGenericType(varMethodTypes)

                        varMethodInfo = varGenericList.GetMethod("CreateIndex", System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public)

                        Dim args(1) As Object
                        args(0) = propertyName
                        args(1) = New SeltaVo.Collections.Concurrent.Generic.SAConcurrentCollection(Of T)

                        Dim index = varMethodInfo.Invoke(Nothing, args)
                        Dim StrongIndex As IConcurrentIndex = TryCast(index, IConcurrentIndex)

                        If StrongIndex IsNot Nothing Then
                            m_IndexManager.TryAdd(propertyName, StrongIndex)

                            Dim IndexedItem As T
                            Dim Value As Object
                            For Each IndexedItem In Me
                                Value = PropInfo.GetValue(IndexedItem, Nothing)
                                If Value IsNot Nothing Then StrongIndex.TryAddIndexEntry(Value, IndexedItem)
                            Next
                        End If
                    Else
                        AddIndex(propertyName)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Drops the index only; the items stay in the collection, and an unknown name does
        ''' nothing.
        ''' </summary>
        Public Sub RemoveIndex(ByVal propertyName As String) _
            Implements IConcurrentIndexedCollection.RemoveIndex
            Dim ReturnedIndex As IConcurrentIndex = Nothing
            m_IndexManager.TryRemove(propertyName, ReturnedIndex)
        End Sub

        ''' <summary>
        ''' Never returns Nothing: an unknown index name, a key of the wrong type or an absent key
        ''' all give an empty array.
        ''' </summary>
        Public Function FindItemsByIndex(ByVal indexPropertyName As String, key As Object) As Object() Implements IConcurrentIndexedCollection.FindItemsByIndex
            Dim IndexedItems As SeltaVo.Collections.Concurrent.Generic.IConcurrentCollection(Of Object)
            Dim ReturnedItems As Object() = Nothing
            Dim Index As IConcurrentIndex = Nothing

            If m_IndexManager.TryGetValue(indexPropertyName, Index) Then
                ' Both index classes return a freshly built Bucket(Of Object) here, so the array
                ' reflects the index at this moment and isn't changed by later updates.
                IndexedItems = Index.GetIndexedItems(key)
                If IndexedItems IsNot Nothing Then
                    ReturnedItems = IndexedItems.ToArray
                End If
            End If

            If ReturnedItems Is Nothing Then
                ReturnedItems = New Object() {}
            End If

            Return ReturnedItems
        End Function

        ''' <summary>
        ''' Returns the first element of the copied array, or Nothing when there is no match; with
        ''' several matches, which one comes first depends on the bucket's enumeration order.
        ''' </summary>
        Public Function FindItemByIndex(ByVal indexPropertyName As String, key As Object) As Object Implements IConcurrentIndexedCollection.FindItemByIndex
            Dim FoundItem As Object = Nothing
            Dim FoundItems As Object() = FindItemsByIndex(indexPropertyName, key)

            If FoundItems IsNot Nothing Then
                If FoundItems.Count > 0 Then
                    FoundItem = FoundItems.First
                End If
            End If

            Return FoundItem
        End Function

        ''' <summary>
        ''' Clears the items first and then each index; the indexes stay registered, so later adds
        ''' are indexed again.
        ''' </summary>
        Public Overrides Sub SilentClear()
            MyBase.SilentClear()

            For Each Index As IConcurrentIndex In m_IndexManager.Values
                Index.ClearIndexEntries()
            Next
        End Sub

        ''' <summary>
        ''' Number of distinct keys in the named index, not of items; 0 for an unknown name.
        ''' </summary>
        Public Function _GetIndexCount(ByVal indexPropertyName As String) As Integer
            Dim Cnt As Integer = 0

            Dim Index As IConcurrentIndex = Nothing
            If m_IndexManager.TryGetValue(indexPropertyName, Index) Then
                Cnt = Index.IndexCount()
            End If

            Return Cnt
        End Function

    End Class

End Namespace

' Keeps a thread-safe multimap from a key to a Bucket of the objects whose indexed property has
' that key, built on ConcurrentDictionary so each distinct key maps to one bucket. The typed
' methods do the work. The overloads prefixed with an underscore accept Object, check the runtime
' types with IsCompatibleKey and IsCompatibleObject, and forward, so callers that hold only
' IConcurrentIndex can use the index. Adds and removes lock the bucket itself rather than the
' whole dictionary, and each rechecks that the bucket is still the one stored under the key before
' changing it. CreateIndex reads the named property of each object by reflection to fill a new
' index.
Imports System.Collections.Concurrent
Imports SeltaVo.Linq.Expressions

Namespace Collections.Concurrent.Indexed.Generic

    ''' <summary>
    ''' A Generic ConcurrentIndex
    ''' </summary>
    ''' <typeparam name="TKey">Key Type for Index</typeparam>
    ''' <typeparam name="TObject">Object within Bucket</typeparam>
    Public Class ConcurrentIndex(Of TKey, TObject)
        Inherits ConcurrentDictionary(Of TKey, Bucket(Of TObject))
        Implements IConcurrentIndex
        Implements IConcurrentIndex(Of TKey, TObject)

        ''' <summary>
        ''' Only stored and returned; the index itself never reads the property by this name.
        ''' </summary>
        Private m_IndexedPropertyName As String

        Public Property IndexedPropertyName As String Implements IConcurrentIndex.IndexedPropertyName, IConcurrentIndex(Of TKey, TObject).IndexedPropertyName
            Get
                Return m_IndexedPropertyName
            End Get
            Set(value As String)
                m_IndexedPropertyName = value
            End Set
        End Property

        ''' <summary>
        ''' Always the key type parameter, e.g. Integer for a ConcurrentIndex(Of Integer, ...),
        ''' whatever name is set.
        ''' </summary>
        Public ReadOnly Property IndexedPropertyType As System.Type Implements IConcurrentIndex.IndexedPropertyType, IConcurrentIndex(Of TKey, TObject).IndexedPropertyType
            Get
                Return GetType(TKey)
            End Get
        End Property

        Public Sub New(ByVal propertyName As String)
            m_IndexedPropertyName = propertyName
        End Sub

        ''' <summary>
        ''' Drops every key and bucket; the property name stays.
        ''' </summary>
        Public Sub ClearIndexEntries() Implements IConcurrentIndex.ClearIndexEntries, IConcurrentIndex(Of TKey, TObject).ClearIndexEntries
            Clear()
        End Sub

        ''' <summary>
        ''' Returns True when the object became the first member of a new bucket, otherwise whatever
        ''' the existing bucket's TryAdd reports.
        ''' </summary>
        Public Function TryAddIndexEntry(ByVal key As TKey, ByVal indexedObject As TObject) As Boolean Implements IConcurrentIndex(Of TKey, TObject).TryAddIndexEntry
            Dim NewBucket As Bucket(Of TObject) = Nothing
            Dim returnedBucket As Bucket(Of TObject)

            Dim Added As Boolean = False
            Dim currentBucket As Bucket(Of TObject) = Nothing
            ' Loops until the object lands in a bucket that is still registered under the key; a
            ' retry happens only when a concurrent TryRemoveIndexEntry dropped the bucket between
            ' GetOrAdd and taking its lock.
            Do
                ' A fresh bucket holding the object is built on each pass; when an existing bucket
                ' wins GetOrAdd, the new one is simply discarded.
                NewBucket = New Bucket(Of TObject)(indexedObject)
                returnedBucket = GetOrAdd(key, NewBucket)
                ' A bucket already exists for the key, possibly added by another thread. The object
                ' goes into that bucket, and the result is that bucket's TryAdd. If that bucket has
                ' meanwhile been dropped from the index, the add starts again.
                If returnedBucket IsNot NewBucket Then
                    SyncLock returnedBucket
                        ' This identity check under the bucket's lock pairs with the one in
                        ' TryRemoveIndexEntry, which also holds this lock while it drops an empty
                        ' bucket, so an object is never put into a bucket that has just left the
                        ' dictionary.
                        If TryGetValue(key, currentBucket) AndAlso currentBucket Is returnedBucket Then
                            Added = returnedBucket.TryAdd(indexedObject)
                            Exit Do
                        End If
                    End SyncLock
                Else
                    ' GetOrAdd stored the new bucket, which already holds the object from its
                    ' constructor, so no TryAdd is needed.
                    Added = True
                    Exit Do
                End If
            Loop

            Return Added
        End Function

        ''' <summary>
        ''' Nothing keys are refused before the type checks, so the Nothing branch of
        ''' IsCompatibleKey has no effect here; mismatched types give False rather than an
        ''' InvalidCastException.
        ''' </summary>
        Public Function _TryAddIndexEntry(key As Object, indexedObject As Object) As Boolean Implements IConcurrentIndex.TryAddIndexEntry
            Dim Added As Boolean = False

            If key IsNot Nothing AndAlso IsCompatibleKey(key) AndAlso IsCompatibleObject(indexedObject) Then
                Added = TryAddIndexEntry(DirectCast(key, TKey), DirectCast(indexedObject, TObject))
            End If

            Return Added
        End Function

        ''' <summary>
        ''' Returns the bucket's TryRemove result, unless the bucket became empty and is still the
        ''' one under the key, in which case it returns whether the key was removed from the
        ''' dictionary. A key with no bucket gives False.
        ''' </summary>
        Public Function TryRemoveIndexEntry(key As TKey, indexedobject As TObject) As Boolean Implements IConcurrentIndex(Of TKey, TObject).TryRemoveIndexEntry
            Dim Removed As Boolean = False

            Dim removedBucket As Bucket(Of TObject) = Nothing
            Dim currentBucket As Bucket(Of TObject) = Nothing
            If Me.TryGetValue(key, removedBucket) Then
                SyncLock removedBucket
                    Removed = removedBucket.TryRemove(indexedobject)

                    ' An empty bucket is dropped only while it is still the one stored under the
                    ' key, checked while holding its lock, so a newer bucket registered by a
                    ' concurrent add stays in place.
                    If removedBucket.Count = 0 AndAlso TryGetValue(key, currentBucket) AndAlso currentBucket Is removedBucket Then
                        Removed = TryRemove(key, removedBucket)
                    End If
                End SyncLock
            End If

            Return Removed
        End Function

        Public Function _TryRemoveIndexEntry(ByVal key As Object, ByVal indexedobject As Object) As Boolean Implements IConcurrentIndex.TryRemoveIndexEntry
            Dim Removed As Boolean = False

            If key IsNot Nothing AndAlso IsCompatibleKey(key) AndAlso IsCompatibleObject(indexedobject) Then
                Removed = TryRemoveIndexEntry(DirectCast(key, TKey), DirectCast(indexedobject, TObject))
            End If

            Return Removed
        End Function

        ''' <summary>
        ''' Returns the live bucket, not a copy, or Nothing when the key has no entry; callers see
        ''' later changes made to it.
        ''' </summary>
        Public Function GetIndexedItems(key As TKey) As SeltaVo.Collections.Concurrent.Generic.IConcurrentCollection(Of TObject) Implements IConcurrentIndex(Of TKey, TObject).GetIndexedItems
            Dim ReturnedBucket As Bucket(Of TObject) = Nothing
            TryGetValue(key, ReturnedBucket)
            Return ReturnedBucket
        End Function

        ''' <summary>
        ''' Copies the typed bucket into a new Bucket(Of Object): an absent key gives an empty
        ''' bucket, while Nothing or a key of the wrong type gives Nothing.
        ''' </summary>
        Public Function _GetIndexedItems(key As Object) As SeltaVo.Collections.Concurrent.Generic.IConcurrentCollection(Of Object) Implements IConcurrentIndex.GetIndexedItems
            Dim ReturnedBucket As SeltaVo.Collections.Concurrent.Generic.IConcurrentCollection(Of Object) = Nothing

            If key IsNot Nothing AndAlso IsCompatibleKey(key) Then
                Dim TypedBucket As SeltaVo.Collections.Concurrent.Generic.IConcurrentCollection(Of TObject) = GetIndexedItems(DirectCast(key, TKey))
                ReturnedBucket = New Bucket(Of Object)
                If TypedBucket IsNot Nothing Then
                    ' The copy is a separate bucket, so later adds or removes on the index don't
                    ' reach it.
                    For Each Item As TObject In TypedBucket
                        ReturnedBucket.Add(Item)
                    Next
                End If
            End If

            Return ReturnedBucket
        End Function

        ''' <summary>
        ''' Counts distinct keys, not indexed objects: three objects keyed 5, 5 and 7 give 2.
        ''' </summary>
        Public Function IndexCount() As Integer _
            Implements IConcurrentIndex.IndexCount, IConcurrentIndex(Of TKey, TObject).IndexCount
            Return Me.Count
        End Function

        ''' <summary>
        ''' Returns Nothing when the property is missing, when its type isn't exactly TKey (an
        ''' Integer? property doesn't match TKey Integer), or when any add fails; objects whose
        ''' property value is Nothing are skipped.
        ''' </summary>
        Public Shared Function CreateIndex(ByVal propertyName As String, ByVal objectList As SeltaVo.Collections.Concurrent.Generic.IConcurrentCollection(Of TObject)) As ConcurrentIndex(Of TKey, TObject)
            Dim ReturnedIndex As ConcurrentIndex(Of TKey, TObject) = Nothing

            Dim PropInfo As System.Reflection.PropertyInfo = _
                GetPublicProperty(GetType(TObject), propertyName)
            If PropInfo IsNot Nothing AndAlso PropInfo.PropertyType Is GetType(TKey) Then
                Dim Key As TKey

                Dim TestValue As Object

                ReturnedIndex = New ConcurrentIndex(Of TKey, TObject)(propertyName)

                For Each IndexObject As TObject In objectList
                    ' The property is read once to test for Nothing and a second time for the key.
                    TestValue = PropInfo.GetValue(IndexObject, Nothing)
                    If TestValue IsNot Nothing Then
                        Key = DirectCast(PropInfo.GetValue(IndexObject, Nothing), TKey)
                        ' One failed add discards the whole index, so the caller gets either a
                        ' fully built index or Nothing.
                        If Key IsNot Nothing AndAlso Not ReturnedIndex.TryAddIndexEntry(Key, IndexObject) Then
                            ReturnedIndex = Nothing
                            Exit For
                        End If
                    End If
                Next
            End If

            Return ReturnedIndex
        End Function

        ''' <summary>
        ''' True for an instance of TKey, or for Nothing when TKey can hold Nothing (a reference or
        ''' Nullable type); Nothing with a value-type TKey such as Integer gives False.
        ''' </summary>
        Protected Shared Function IsCompatibleKey(ByVal key As Object) As Boolean
            If TypeOf key Is TKey _
                OrElse (key Is Nothing AndAlso DirectCast(Nothing, TKey) Is Nothing) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Same rule as IsCompatibleKey, applied to the object type.
        ''' </summary>
        Protected Shared Function IsCompatibleObject(ByVal indexedObject As Object) As Boolean
            If TypeOf indexedObject Is TObject _
                OrElse (indexedObject Is Nothing AndAlso DirectCast(Nothing, TObject) Is Nothing) Then
                Return True
            End If

            Return False
        End Function

    End Class

End Namespace

' Case-insensitive counterpart of ConcurrentIndex for String keys: the dictionary uses
' StringComparer.OrdinalIgnoreCase, so "Abc" and "ABC" share one bucket and lookups ignore case.
' Instead of per-bucket locks and retries, every add and remove takes the single m_EntrySync lock,
' so creating buckets, inserting into them and dropping empty ones never interleave. Lookups read
' the dictionary without that lock. The Object overloads check runtime types and forward to the
' typed methods, and CreateIndex fills a new index from a String property read by reflection.
Imports System.Collections.Concurrent
Imports SeltaVo.Linq.Expressions

Namespace Collections.Concurrent.Indexed.Generic

    ''' <summary>
    ''' Class for Case-insensitive indexing
    ''' </summary>
    Public Class ConcurrentIndexStringKeyInsensitive(Of TObject)
        Inherits ConcurrentDictionary(Of String, Bucket(Of TObject))
        Implements IConcurrentIndex
        Implements IConcurrentIndex(Of String, TObject)

        Private m_IndexedPropertyName As String
        ''' <summary>
        ''' Held across GetOrAdd and the bucket update in adds, and across the emptiness check and
        ''' key removal in removes; this is what keeps an empty bucket from being dropped while an
        ''' add is putting an object into it.
        ''' </summary>
        Private ReadOnly m_EntrySync As New Object

        Public Property IndexedPropertyName As String Implements IConcurrentIndex.IndexedPropertyName, IConcurrentIndex(Of String, TObject).IndexedPropertyName
            Get
                Return m_IndexedPropertyName
            End Get
            Set(value As String)
                m_IndexedPropertyName = value
            End Set
        End Property

        ''' <summary>
        ''' Always String, matching the key type.
        ''' </summary>
        Public ReadOnly Property IndexedPropertyType As System.Type Implements IConcurrentIndex.IndexedPropertyType, IConcurrentIndex(Of String, TObject).IndexedPropertyType
            Get
                Return GetType(String)
            End Get
        End Property

        Public Sub New(ByVal propertyName As String)
            ' The comparer governs every key operation, GetIndexedItems included: a lookup with
            ' "abc" finds the bucket added under "ABC".
            MyBase.New(StringComparer.OrdinalIgnoreCase)
            m_IndexedPropertyName = propertyName
        End Sub

        ''' <summary>
        ''' A Nothing key makes GetOrAdd throw ArgumentNullException; the Object overload filters
        ''' Nothing out before calling here.
        ''' </summary>
        Public Function TryAddIndexEntry(key As String, ByVal indexedObject As TObject) As Boolean Implements IConcurrentIndex(Of String, TObject).TryAddIndexEntry
            Dim NewBucket As Bucket(Of TObject) = Nothing
            Dim returnedBucket As Bucket(Of TObject)

            Dim Added As Boolean = False
            ' Built outside the lock and discarded when a bucket already exists under an equal
            ' key.
            NewBucket = New Bucket(Of TObject)(indexedObject)
            SyncLock m_EntrySync
                returnedBucket = GetOrAdd(key, NewBucket)
                If returnedBucket IsNot NewBucket Then
                    ' Keys that differ only in case reach this branch, so an object keyed "ABC"
                    ' joins the bucket added under "abc".
                    Added = returnedBucket.TryAdd(indexedObject)
                Else
                    ' The new bucket already holds the object, so no TryAdd is needed.
                    Added = True
                End If
            End SyncLock

            Return Added
        End Function

        Public Function _TryAddIndexEntry(key As Object, ByVal indexedObject As Object) As Boolean Implements IConcurrentIndex.TryAddIndexEntry
            Dim Added As Boolean = False

            If IsCompatibleKey(key) AndAlso IsCompatibleObject(indexedObject) Then
                Added = TryAddIndexEntry(DirectCast(key, String), DirectCast(indexedObject, TObject))
            End If

            Return Added
        End Function

        ''' <summary>
        ''' Returns the bucket's TryRemove result or, once the bucket is empty, whether the key was
        ''' removed; False when no bucket exists under the key, compared ignoring case.
        ''' </summary>
        Public Function TryRemoveIndexEntry(key As String, ByVal indexedobject As TObject) As Boolean Implements IConcurrentIndex(Of String, TObject).TryRemoveIndexEntry
            Dim Removed As Boolean = False

            Dim removedBucket As Bucket(Of TObject) = Nothing
            SyncLock m_EntrySync
                If Me.TryGetValue(key, removedBucket) Then
                    Removed = removedBucket.TryRemove(indexedobject)

                    ' Adds hold the same lock, so an empty bucket seen here can't gain an object
                    ' before it is removed.
                    If removedBucket.Count = 0 Then
                        Removed = TryRemove(key, removedBucket)
                    End If
                End If
            End SyncLock

            Return Removed
        End Function

        Public Function _TryRemoveIndexEntry(key As Object, ByVal indexedobject As Object) As Boolean Implements IConcurrentIndex.TryRemoveIndexEntry
            Dim Removed As Boolean = False

            ' Same test as IsCompatibleKey, written inline.
            If TypeOf key Is String AndAlso IsCompatibleObject(indexedobject) Then
                Removed = TryRemoveIndexEntry(DirectCast(key, String), DirectCast(indexedobject, TObject))
            End If

            Return Removed
        End Function

        ''' <summary>
        ''' Returns the live bucket, not a copy, or Nothing for an unknown key.
        ''' </summary>
        Public Function GetIndexedItems(key As String) As SeltaVo.Collections.Concurrent.Generic.IConcurrentCollection(Of TObject) Implements IConcurrentIndex(Of String, TObject).GetIndexedItems
            Dim ReturnedBucket As Bucket(Of TObject) = Nothing
            TryGetValue(key, ReturnedBucket)
            Return ReturnedBucket
        End Function

        ''' <summary>
        ''' Non-String keys, Nothing included, give Nothing; an unknown String key gives an empty
        ''' Bucket(Of Object).
        ''' </summary>
        Public Function _GetIndexedItems(key As Object) As SeltaVo.Collections.Concurrent.Generic.IConcurrentCollection(Of Object) Implements IConcurrentIndex.GetIndexedItems
            Dim ReturnedBucket As SeltaVo.Collections.Concurrent.Generic.IConcurrentCollection(Of Object) = Nothing

            If TypeOf key Is String Then
                Dim TypedBucket As SeltaVo.Collections.Concurrent.Generic.IConcurrentCollection(Of TObject) = GetIndexedItems(DirectCast(key, String))
                ReturnedBucket = New Bucket(Of Object)
                If TypedBucket IsNot Nothing Then
                    For Each Item As TObject In TypedBucket
                        ReturnedBucket.Add(Item)
                    Next
                End If
            End If

            Return ReturnedBucket
        End Function

        ''' <summary>
        ''' Counts distinct keys compared ignoring case: "a", "A" and "b" give 2.
        ''' </summary>
        Public Function IndexCount() As Integer _
            Implements IConcurrentIndex.IndexCount, IConcurrentIndex(Of String, TObject).IndexCount
            Return Me.Count
        End Function

        Public Sub ClearIndexEntries() Implements IConcurrentIndex.ClearIndexEntries, IConcurrentIndex(Of String, TObject).ClearIndexEntries
            Clear()
        End Sub


        ''' <summary>
        ''' Nothing when the property is missing, isn't declared as String, or any add fails;
        ''' objects whose value is Nothing are left out.
        ''' </summary>
        Public Shared Function CreateIndex(ByVal propertyName As String, ByVal objectList As SeltaVo.Collections.Concurrent.Generic.IConcurrentCollection(Of TObject)) As ConcurrentIndexStringKeyInsensitive(Of TObject)
            Dim ReturnedIndex As ConcurrentIndexStringKeyInsensitive(Of TObject) = Nothing

            Dim PropInfo As System.Reflection.PropertyInfo = _
                GetPublicProperty(GetType(TObject), propertyName)
            If PropInfo IsNot Nothing AndAlso PropInfo.PropertyType Is GetType(String) Then
                Dim Key As String

                Dim TestValue As Object

                ReturnedIndex = New ConcurrentIndexStringKeyInsensitive(Of TObject)(propertyName)

                For Each IndexObject As TObject In objectList
                    TestValue = PropInfo.GetValue(IndexObject, Nothing)
                    If TestValue IsNot Nothing Then
                        ' Read a second time; the first read only tests for Nothing.
                        Key = DirectCast(PropInfo.GetValue(IndexObject, Nothing), String)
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
        ''' Nothing is rejected because the dictionary cannot hold a Nothing key.
        ''' </summary>
        Protected Shared Function IsCompatibleKey(ByVal key As Object) As Boolean
            If TypeOf key Is String Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Nothing passes only when TObject is a reference or Nullable type.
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

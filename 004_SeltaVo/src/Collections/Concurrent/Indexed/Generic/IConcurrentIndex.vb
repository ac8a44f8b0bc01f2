' Typed contract for an index that maps keys to indexed objects, with IndexedPropertyName naming
' the property the index is built on. The add and remove methods take both key and object, and
' GetIndexedItems returns the objects stored under one key as a concurrent collection.
Imports SeltaVo.ComponentModel
Imports SeltaVo.Collections
Imports SeltaVo.Collections.Concurrent.Generic

Namespace Collections.Concurrent.Indexed.Generic

    Public Interface IConcurrentIndex(Of TKey, TObject)

        Property IndexedPropertyName As String
        ReadOnly Property IndexedPropertyType As Type
        Function IndexCount() As Integer
        Sub ClearIndexEntries()
        Function TryAddIndexEntry(key As TKey, indexedObject As TObject) As Boolean
        Function GetIndexedItems(key As TKey) As IConcurrentCollection(Of TObject)
        Function TryRemoveIndexEntry(key As TKey, indexedobject As TObject) As Boolean
    End Interface

End Namespace

' Untyped counterparts of the index contracts: IConcurrentIndex stores key-to-object entries, and
' IConcurrentIndexedCollection lets a concurrent collection add or drop indexes by property name
' and look items up through them.
Imports SeltaVo.ComponentModel
Imports SeltaVo.Collections
Imports SeltaVo.Collections.Concurrent.Generic

Namespace Collections.Concurrent.Indexed

	Public Interface IConcurrentIndex

		Property IndexedPropertyName As String
		ReadOnly Property IndexedPropertyType As Type
		Function TryAddIndexEntry(key As Object, indexedObject As Object) As Boolean
		Function GetIndexedItems(key As Object) As IConcurrentCollection(Of Object)
		Function TryRemoveIndexEntry(key As Object, indexedobject As Object) As Boolean
		Function IndexCount() As Integer
		Sub ClearIndexEntries()
	End Interface

	Public Interface IConcurrentIndexedCollection
		Inherits IConcurrentCollection


		Sub AddIndex(propertyName As String)
		Sub AddIndex(propertyName As String, insensitive As Boolean)
		Sub RemoveIndex(propertyName As String)
		''' <summary>
		''' FindItemsByIndex returns an array for a key while FindItemByIndex returns a single
		''' object, both naming the index by its property name.
		''' </summary>
		Function FindItemsByIndex(indexPropertyName As String, key As Object) As Object()
		Function FindItemByIndex(indexPropertyName As String, key As Object) As Object

	End Interface

End Namespace

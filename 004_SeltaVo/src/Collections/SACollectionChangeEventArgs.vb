Imports System.ComponentModel
Imports SeltaVo.ComponentModel
Imports SeltaVo.Collections.Concurrent

Namespace Collections

	''' <summary>
	''' Raised after a collection changed. OriginatingData is whatever the caller of TryAdd or
	''' TryRemove passed along.
	''' </summary>
	Public Class SACollectionChangedEventArgs
		Inherits ConcurrentCollectionChangedEventArgs
		Implements ISACollectionChangedEventArgs

		Public Property OriginatingData As Object Implements ISACollectionChangedEventArgs.OriginatingData

		Public Sub New(listChangedType As ListChangedType, changedItem As Object, originatingData As Object)
			MyBase.New(listChangedType, changedItem, CType(Nothing, PropertyDescriptor))
			Me.OriginatingData = originatingData
		End Sub

	End Class

	''' <summary>
	''' Raised before a collection changes; a handler's Cancel stops the change.
	''' </summary>
	Public Class SACollectionChangingEventArgs
		Inherits ConcurrentCollectionChangingEventArgs
		Implements ISACollectionChangingEventArgs

		Public Sub New(listChangingType As ListChangingType, changingItem As Object)
			MyBase.New(listChangingType, changingItem, Nothing, Nothing)
		End Sub

		Public Sub New(listChangingType As ListChangingType, changingItem As Object, propertyDescriptor As PropertyDescriptor, proposedValue As Object)
			MyBase.New(listChangingType, changingItem, propertyDescriptor, proposedValue)
		End Sub

	End Class

End Namespace

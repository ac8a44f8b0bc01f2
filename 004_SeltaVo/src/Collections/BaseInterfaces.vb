' Declares the collection change contracts: the changing and changed argument types extend their
' concurrent counterparts, and the changed arguments add an OriginatingData value carried along
' with the change.
Imports System.ComponentModel
Imports SeltaVo.ComponentModel

Namespace Collections
	
	Public Interface ISACollectionChangingEventArgs
		Inherits Concurrent.IConcurrentCollectionChangingEventArgs
	End Interface

	Public Interface ISACollectionChangedEventArgs
		Inherits Concurrent.IConcurrentCollectionChangedEventArgs

        Property OriginatingData() As Object

    End Interface

	Public Interface ISACollectionChanged

        Event CollectionChanged(sender As Object, e As ISACollectionChangedEventArgs)

    End Interface

End Namespace

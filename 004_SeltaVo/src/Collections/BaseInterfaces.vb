Imports System.ComponentModel
Imports SeltaVo.ComponentModel

Namespace Collections
	
	''' <summary>
	''' Cancelled is read-only; Cancel is the only member declared here that sets it.
	''' </summary>
	Public Interface ISACollectionChangingEventArgs

		Property ListChangingType As ListChangingType
		Property ChangingItem As Object
		Property PropertyDescriptor As PropertyDescriptor

		ReadOnly Property ProposedValue As Object
		ReadOnly Property Cancelled As Boolean
		Sub Cancel()
	End Interface

	''' <summary>
	''' OriginatingData is settable, so a caller can pass context along with the change.
	''' </summary>
	Public Interface ISACollectionChangedEventArgs

        Property ListChangedType() As ListChangedType
        Property ChangedItem() As Object
        Property OriginatingData() As Object

    End Interface

	Public Interface ISACollectionChanged

        Event CollectionChanged(sender As Object, e As ISACollectionChangedEventArgs)

    End Interface

End Namespace

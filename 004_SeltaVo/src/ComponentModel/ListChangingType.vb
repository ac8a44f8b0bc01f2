Namespace ComponentModel

	''' <summary>
	''' The pending counterpart of System.ComponentModel.ListChangedType. ItemAdded is another
	''' name for ItemAddition, with the same value.
	''' </summary>
	Public Enum ListChangingType
		Reset = 0
		ItemAddition = 1
		''' <summary>
		''' Shares value 1 with ItemAddition, so the two names compare equal and cannot be told
		''' apart at run time.
		''' </summary>
		ItemAdded = ItemAddition
		ItemDeletion = 2
		''' <summary>
		''' The values 0, 1, 2 and 4 line up with ListChangedType's Reset, ItemAdded, ItemDeleted
		''' and ItemChanged. Value 3, ItemMoved there, has no pending counterpart here.
		''' </summary>
		ItemChanging = 4
	End Enum

	''' <summary>
	''' ListChangingType, Index and PropertyDescriptor can be set on the args, but ProposedValue is
	''' read-only.
	''' </summary>
	Public Interface IListChangingEventArgs

		Property ListChangingType As ListChangingType
		Property Index As Integer
		Property PropertyDescriptor As System.ComponentModel.PropertyDescriptor
		ReadOnly Property ProposedValue As Object
		Sub Cancel()

	End Interface

	Public Delegate Sub ListChangingEventHandler(sender As Object, e As IListChangingEventArgs)

	Public Interface IRaiseItemChangingEvents

		ReadOnly Property RaisesItemChangingEvents As Boolean

	End Interface

	Public Interface IRaiseBubbleItemChangedEvents

		ReadOnly Property RaisesBubbleItemChangedEvents As Boolean

	End Interface

	Public Interface IRaiseBubbleItemChangingEvents

		ReadOnly Property RaisesBubbleItemChangingEvents As Boolean

	End Interface

	Public Interface IRaiseBubbleItemChangeEvents
		Inherits IRaiseBubbleItemChangedEvents, IRaiseBubbleItemChangingEvents
	End Interface

	''' <summary>
	''' Marker interface that only brings in IAppendSelf.
	''' </summary>
	Public Interface IBubblingNotifyingList
		Inherits Collections.Concurrent.IAppendSelf
	End Interface

End Namespace

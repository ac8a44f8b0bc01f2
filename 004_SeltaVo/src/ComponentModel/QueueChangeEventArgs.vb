Namespace ComponentModel

	''' <summary>
	''' Each name here matches the changing enum below, and both use the values 0 to 3. ItemChanged
	''' is 3 here, while ListChangingType.ItemChanging is 4.
	''' </summary>
	Public Enum QueueChangedType
		Reset = 0
		ItemQueued = 1
		ItemDequeued = 2
		ItemChanged = 3
	End Enum

	Public Enum QueueChangingType
		Reset = 0
		ItemQueuing = 1
		ItemDequeuing = 2
		ItemChanging = 3
	End Enum

	''' <summary>
	''' The changed handler takes the concrete class. The changing handler takes the interface,
	''' which exposes Cancel.
	''' </summary>
	Public Delegate Sub QueueChangedEventHandler(sender As Object, e As QueueChangedEventArgs)
	Public Delegate Sub QueueChangingEventHandler(sender As Object, e As IQueueChangingEventArgs)

	Public Class QueueChangedEventArgs
		Inherits EventArgs

		Public Property QueueChangedType As QueueChangedType
		''' <summary>
		''' -1 when no position is given.
		''' </summary>
		Public Property Index As Integer
		Public Property PropertyDescriptor As System.ComponentModel.PropertyDescriptor

		''' <summary>
		''' With only the type given, Index is -1 and PropertyDescriptor is Nothing. For example,
		''' New QueueChangedEventArgs(QueueChangedType.Reset) gives Index -1.
		''' </summary>
		Public Sub New(queueChangedType As QueueChangedType, Optional index As Integer = -1, Optional propertyDescriptor As System.ComponentModel.PropertyDescriptor = Nothing)
			Me.QueueChangedType = queueChangedType
			Me.Index = index
			Me.PropertyDescriptor = propertyDescriptor
		End Sub

	End Class

	Public Interface IQueueChangingEventArgs

		ReadOnly Property QueueChangingType As QueueChangingType
		ReadOnly Property Index As Integer
		ReadOnly Property PropertyDescriptor As System.ComponentModel.PropertyDescriptor
		ReadOnly Property ProposedValue As Object
		ReadOnly Property Cancelled As Boolean
		Sub Cancel()

	End Interface

	''' <summary>
	''' Cancel only sets a flag; the queue reads Cancelled after raising the event.
	''' </summary>
	Public Class QueueChangingEventArgs
		Inherits EventArgs
		Implements IQueueChangingEventArgs

		''' <summary>
		''' Set only by Cancel and never cleared. Once one handler cancels, every later handler for
		''' the same args sees Cancelled as True.
		''' </summary>
		Private m_Cancelled As Boolean

		''' <summary>
		''' These read-only auto-properties are written only in the constructor, so a handler cannot
		''' change what it is told.
		''' </summary>
		Public ReadOnly Property QueueChangingType As QueueChangingType Implements IQueueChangingEventArgs.QueueChangingType
		Public ReadOnly Property Index As Integer Implements IQueueChangingEventArgs.Index
		Public ReadOnly Property PropertyDescriptor As System.ComponentModel.PropertyDescriptor Implements IQueueChangingEventArgs.PropertyDescriptor
		Public ReadOnly Property ProposedValue As Object Implements IQueueChangingEventArgs.ProposedValue

		Public ReadOnly Property Cancelled As Boolean Implements IQueueChangingEventArgs.Cancelled
			Get
				Return m_Cancelled
			End Get
		End Property

		''' <summary>
		''' Index defaults to -1, and PropertyDescriptor and ProposedValue default to Nothing. Only
		''' the type is required.
		''' </summary>
		Public Sub New(queueChangingType As QueueChangingType, Optional index As Integer = -1, Optional propertyDescriptor As System.ComponentModel.PropertyDescriptor = Nothing, Optional proposedValue As Object = Nothing)
			' Writes the auto-properties' backing fields, which are fixed from here on.
			_QueueChangingType = queueChangingType
			_Index = index
			_PropertyDescriptor = propertyDescriptor
			_ProposedValue = proposedValue
		End Sub

		Public Sub Cancel() Implements IQueueChangingEventArgs.Cancel
			m_Cancelled = True
		End Sub

	End Class

End Namespace

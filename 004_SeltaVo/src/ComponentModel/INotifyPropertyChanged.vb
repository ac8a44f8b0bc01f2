' Defines bubbling property-change notifications: the event arguments extend the standard changing
' and changed arguments with an ObjectPath list of objects and a Handled flag set through
' SetHandled, and paired delegates and interfaces expose the BubblePropertyChanging and
' BubblePropertyChanged events.
Imports System.ComponentModel
Namespace ComponentModel

	Public Delegate Sub BubblePropertyChangingEventHandler(sender As Object, e As IBubblePropertyChangingEventArgs)
	Public Delegate Sub BubblePropertyChangedEventHandler(sender As Object, e As IBubblePropertyChangedEventArgs)

	Public Interface IBubblePropertyChangeBase

		ReadOnly Property ObjectPath As List(Of Object)
		ReadOnly Property Handled As Boolean

		Sub SetHandled()

	End Interface

	Public Interface IBubblePropertyChangingEventArgs
		Inherits IPropertyChangingEventArgs, IBubblePropertyChangeBase

		Function AppendObjectPath(currentObject As Object) As IBubblePropertyChangingEventArgs

	End Interface

	Public Interface IBubblePropertyChangedEventArgs
		Inherits IPropertyChangedEventArgs, IBubblePropertyChangeBase

		''' <summary>
		''' Unlike the changing arguments, which offer only AppendObjectPath, the changed arguments
		''' offer Copy as well as CopyAndAppendObjectPath, both typed as
		''' IBubblePropertyChangedEventArgs.
		''' </summary>
		Function CopyAndAppendObjectPath(currentObject As Object) As IBubblePropertyChangedEventArgs
		Function Copy() As IBubblePropertyChangedEventArgs

	End Interface

	Public Interface IBubbleNotifyPropertyChanging

		Event BubblePropertyChanging As BubblePropertyChangingEventHandler

	End Interface

	Public Interface IBubbleNotifyPropertyChanged

		Event BubblePropertyChanged As BubblePropertyChangedEventHandler

	End Interface

End Namespace

Namespace ComponentModel

	''' <summary>
	''' SeltaVo's own change notification, not System.ComponentModel's: the args carry the values
	''' and the changing args can be cancelled.
	''' </summary>
	Public Interface IPropertyChangeEventArgs

		''' <summary>
		''' PropertyName, PropertyType, StronglyTyped and CurrentValue are shared by both the
		''' changed and the changing args, so a handler can read them without knowing which kind it
		''' got.
		''' </summary>
		ReadOnly Property PropertyName As String
		ReadOnly Property PropertyType As Type
		ReadOnly Property StronglyTyped As Boolean
		ReadOnly Property CurrentValue As Object

	End Interface

	Public Interface IPropertyChangedEventArgs
		Inherits IPropertyChangeEventArgs

		ReadOnly Property ReplacedValue As Object
		''' <summary>
		''' BubblePropertyChangedEventArgs starts its ObjectPath with only the source object, and
		''' each owner is then inserted at the front as the change travels up.
		''' </summary>
		Function ToIBubbleEventArgs(sourceObject As Object) As IBubblePropertyChangedEventArgs

	End Interface

	Public Interface IPropertyChangingEventArgs
		Inherits IPropertyChangeEventArgs

		ReadOnly Property ProposedValue As Object
		''' <summary>
		''' Cancel only flips this flag. BubblePropertyChangingEventArgs.AppendObjectPath copies a
		''' cancel made before the copy into the new args.
		''' </summary>
		ReadOnly Property Cancelled As Boolean
		Sub Cancel()
		Function ToIBubbleEventArgs(sourceObject As Object) As IBubblePropertyChangingEventArgs

	End Interface

	Public Delegate Sub PropertyChangedEventHandler(sender As Object, e As IPropertyChangedEventArgs)
	Public Delegate Sub PropertyChangingEventHandler(sender As Object, e As IPropertyChangingEventArgs)

	Public Interface INotifyPropertyChanged

		Event PropertyChanged As PropertyChangedEventHandler

	End Interface

	Public Interface INotifyPropertyChanging

		Event PropertyChanging As PropertyChangingEventHandler

	End Interface

	''' <summary>
	''' Adds no members of its own; it only joins the changing and changed bubble interfaces.
	''' </summary>
	Public Interface IBubbleNotifyPropertyChanges
		Inherits IBubbleNotifyPropertyChanging, IBubbleNotifyPropertyChanged
	End Interface

End Namespace

Namespace Collections.Concurrent

	''' <summary>
	''' A list with AppendSelf set adds itself to the object path of the changes it passes on.
	''' </summary>
	Public Interface IAppendSelf

		Property AppendSelf As Boolean

	End Interface

End Namespace

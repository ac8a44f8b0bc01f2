' Raises an object's property-change events from outside the object through reflection:
' GetFieldDeep locates the backing delegate field of an event, and the four raise helpers read
' that field from the source, build typed arguments and invoke the delegate. The changing helpers
' return the arguments' Cancelled value so a caller can abort a change. When the field or the
' delegate is missing, nothing is raised and the changing helpers return False.
Imports System.Reflection
Imports SeltaVo.ComponentModel
Public Module TypeExtensions

	''' <summary>
	''' GetField on a derived type does not return private fields declared by its base types, so the
	''' search walks up the hierarchy one BaseType at a time, checking notifierType itself first.
	''' </summary>
	Friend Function GetFieldDeep(notifierType As Type, fieldName As String, Optional bindingFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic) As FieldInfo
		Dim l_CurrentType As Type = Nothing
		Dim l_PreviousType As Type = GetType(Object)
		Dim l_PropertyChangedFieldInfo As FieldInfo = Nothing
		' Stops at the first type that declares the field, or after Object.
		Do Until l_PropertyChangedFieldInfo IsNot Nothing OrElse l_CurrentType Is GetType(Object)
			If l_CurrentType Is Nothing Then
				l_CurrentType = notifierType
			Else
				l_PreviousType = l_CurrentType
				l_CurrentType = l_CurrentType.BaseType
			End If
			' For a subclass of ThreadsafeBubblingNotifierBase, the first pass finds nothing on
			' the subclass and the second finds the field on the base, ending the loop; if no type
			' up to Object declares it, Nothing is returned.
			l_PropertyChangedFieldInfo = l_CurrentType.GetField(fieldName, bindingFlags)

		Loop
		Return l_PropertyChangedFieldInfo

	End Function

	<System.Runtime.CompilerServices.Extension()>
	Friend Function RaisePropertyChangingEvent(Of T)(notifierType As Type, source As INotifyPropertyChanging, propertyName As String, currentValue As T, proposedValue As T) As Boolean
		Dim l_Canceled As Boolean
		' Visual Basic stores each declared event in a hidden field named after the event plus
		' Event, so PropertyChanging is backed by PropertyChangingEvent.
		Dim l_ChangingFieldInfo As FieldInfo = GetFieldDeep(notifierType, "PropertyChangingEvent")
		If l_ChangingFieldInfo IsNot Nothing Then
			Dim l_ChangingEventDelegateTarget = l_ChangingFieldInfo.GetValue(source)
			' The field is Nothing when no handler is attached.
			If l_ChangingEventDelegateTarget IsNot Nothing Then
				Dim l_ChangingEvent As PropertyChangingEventHandler = l_ChangingEventDelegateTarget
				Dim l_ArgsInstance As New PropertyChangingEventArgs(Of T)(propertyName, currentValue, proposedValue)
				l_ChangingEvent.Invoke(source, l_ArgsInstance)
				' Every handler receives the same arguments instance, so the Cancelled value read
				' here is whatever it holds after the last handler returns.
				l_Canceled = l_ArgsInstance.Cancelled
			End If
		End If
		Return l_Canceled
	End Function

	<System.Runtime.CompilerServices.Extension()>
	Friend Sub RaisePropertyChangedEvent(Of T)(notifierType As Type, source As IThreadsafeNotifier, propertyName As String, replacedValue As T, currentValue As T)
		Dim l_ChangedFieldInfo As FieldInfo = GetFieldDeep(notifierType, "PropertyChangedEvent")
		If l_ChangedFieldInfo IsNot Nothing Then
			Dim l_ChangedEventDelegateTarget = l_ChangedFieldInfo.GetValue(source)
			If l_ChangedEventDelegateTarget IsNot Nothing Then
				Dim l_ChangedEvent As PropertyChangedEventHandler = l_ChangedEventDelegateTarget
				Dim l_ArgsInstance As New PropertyChangedEventArgs(Of T)(propertyName, replacedValue, currentValue)
				l_ChangedEvent.Invoke(source, l_ArgsInstance)
			End If
		End If
	End Sub

	<System.Runtime.CompilerServices.Extension()>
	Friend Function RaiseBubblePropertyChangingEvent(Of T)(notifierType As Type, source As INotifyPropertyChanging, propertyName As String, currentValue As T, proposedValue As T) As Boolean
		Dim l_Canceled As Boolean
		Dim l_ChangingFieldInfo As FieldInfo = GetFieldDeep(notifierType, "BubblePropertyChangingEvent")
		If l_ChangingFieldInfo IsNot Nothing Then
			Dim l_ChangingEventDelegateTarget = l_ChangingFieldInfo.GetValue(source)
			If l_ChangingEventDelegateTarget IsNot Nothing Then
				Dim l_ChangingEvent As BubblePropertyChangingEventHandler = l_ChangingEventDelegateTarget
				Dim l_ArgsInstance As New BubblePropertyChangingEventArgs(Of T)(source, propertyName, currentValue, proposedValue)
				l_ChangingEvent.Invoke(source, l_ArgsInstance)
				l_Canceled = l_ArgsInstance.Cancelled
			End If
		End If
		Return l_Canceled
	End Function

	<System.Runtime.CompilerServices.Extension()>
	Friend Sub RaiseBubblePropertyChangedEvent(Of T)(notifierType As Type, source As IThreadsafeNotifier, propertyName As String, replacedValue As T, currentValue As T)
		Dim l_ChangedFieldInfo As FieldInfo = GetFieldDeep(notifierType, "BubblePropertyChangedEvent")
		If l_ChangedFieldInfo IsNot Nothing Then
			Dim l_ChangedEventDelegateTarget = l_ChangedFieldInfo.GetValue(source)
			If l_ChangedEventDelegateTarget IsNot Nothing Then
				Dim l_ChangedEvent As BubblePropertyChangedEventHandler = l_ChangedEventDelegateTarget
				Dim l_ArgsInstance As New BubblePropertyChangedEventArgs(Of T)(source, propertyName, replacedValue, currentValue)
				l_ChangedEvent.Invoke(source, l_ArgsInstance)
			End If
		End If
	End Sub

End Module

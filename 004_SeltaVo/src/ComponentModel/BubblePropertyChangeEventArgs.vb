Namespace ComponentModel

	''' <summary>
	''' Changing args that travel up through the owners of the source object. ObjectPath reads
	''' from the outermost owner down: each owner that appends itself goes in front, and the
	''' source object stays last.
	''' </summary>
	Public Class BubblePropertyChangingEventArgs(Of T)
		Inherits PropertyChangingEventArgs(Of T)
		Implements IBubblePropertyChangingEventArgs

		Private m_ObjectPath As List(Of Object)
		Private m_Handled As Boolean

		Public Sub New(sourceObject As Object, propertyName As String, currentValue As T, proposedValue As T)
			MyBase.New(propertyName, currentValue, proposedValue)
			m_ObjectPath = New List(Of Object) From {sourceObject}
		End Sub

		Public ReadOnly Property ObjectPath As List(Of Object) Implements IBubblePropertyChangeBase.ObjectPath
			Get
				Return m_ObjectPath
			End Get
		End Property

		Public ReadOnly Property Handled As Boolean Implements IBubblePropertyChangeBase.Handled
			Get
				Return m_Handled
			End Get
		End Property

		Public Sub SetHandled() Implements IBubblePropertyChangeBase.SetHandled
			m_Handled = True
		End Sub

		''' <summary>
		''' Returns new args with currentObject put in front of the path. A cancel on the new args
		''' does not reach these; the raiser passes it back.
		''' </summary>
		Public Function AppendObjectPath(currentObject As Object) As IBubblePropertyChangingEventArgs Implements IBubblePropertyChangingEventArgs.AppendObjectPath
			Dim result As New BubblePropertyChangingEventArgs(Of T)(Nothing, Me.PropertyName, Me.CurrentValue, Me.ProposedValue)
			result.m_ObjectPath = New List(Of Object)(m_ObjectPath)
			result.m_ObjectPath.Insert(0, currentObject)
			result.m_Handled = m_Handled
			If Me.Cancelled Then result.Cancel()
			Return result
		End Function

	End Class

	Public Class BubblePropertyChangedEventArgs(Of T)
		Inherits PropertyChangedEventArgs(Of T)
		Implements IBubblePropertyChangedEventArgs

		Private m_ObjectPath As List(Of Object)
		Private m_Handled As Boolean

		Public Sub New(sourceObject As Object, propertyName As String, replacedValue As T, currentValue As T)
			MyBase.New(propertyName, replacedValue, currentValue)
			m_ObjectPath = New List(Of Object) From {sourceObject}
		End Sub

		Public ReadOnly Property ObjectPath As List(Of Object) Implements IBubblePropertyChangeBase.ObjectPath
			Get
				Return m_ObjectPath
			End Get
		End Property

		Public ReadOnly Property Handled As Boolean Implements IBubblePropertyChangeBase.Handled
			Get
				Return m_Handled
			End Get
		End Property

		Public Sub SetHandled() Implements IBubblePropertyChangeBase.SetHandled
			m_Handled = True
		End Sub

		Public Function Copy() As IBubblePropertyChangedEventArgs Implements IBubblePropertyChangedEventArgs.Copy
			Dim result As New BubblePropertyChangedEventArgs(Of T)(Nothing, Me.PropertyName, Me.ReplacedValue, Me.CurrentValue)
			result.m_ObjectPath = New List(Of Object)(m_ObjectPath)
			result.m_Handled = m_Handled
			Return result
		End Function

		Public Function CopyAndAppendObjectPath(currentObject As Object) As IBubblePropertyChangedEventArgs Implements IBubblePropertyChangedEventArgs.CopyAndAppendObjectPath
			Dim result As IBubblePropertyChangedEventArgs = Me.Copy()
			result.ObjectPath.Insert(0, currentObject)
			Return result
		End Function

	End Class

End Namespace

' Debugger display proxy for a Queue(Of T). Items returns a snapshot array in dequeue order, shown
' without an extra root node.
Imports System.Diagnostics

Friend NotInheritable Class TORVAVO_QueueDebugView(Of T)

  Private m_queue As Queue(Of T)

  ' Wrapping the internal queue object debugging view
  <DebuggerBrowsable(DebuggerBrowsableState.RootHidden)>
  Public ReadOnly Property Items() As T()
    Get
      Return m_queue.ToArray
    End Get
  End Property

  Public Sub New(ByVal queue As Queue(Of T))
    If queue Is Nothing Then
      Throw New ArgumentNullException("queue")
    End If
    m_queue = queue
  End Sub

End Class

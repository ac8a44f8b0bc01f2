' Gives a debugger a flat view of a Queue(Of T): Items returns a copy of the queue's elements in
' dequeue order, and RootHidden shows them directly instead of under an Items node.
Namespace Collections.Generic
    ''' <summary>
    ''' DEBUG view for Queue input 8-8-2009
    ''' </summary>
    Friend NotInheritable Class TORVAVO_QueueDebugView(Of T)

        Private m_queue As Queue(Of T)

        Public Sub New(queue As Queue(Of T))
            ' Rejecting Nothing here means Items always has a queue to read.
            If queue Is Nothing Then
                Throw New ArgumentNullException("queue")
            End If
            Me.m_queue = queue
        End Sub

        <System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.RootHidden)> _
        Public ReadOnly Property Items() As T()
            Get
                Return Me.m_queue.ToArray
            End Get
        End Property
    End Class

End Namespace

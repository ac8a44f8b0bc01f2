Namespace Sap2

    ''' <summary>Listener wraps a listening socket (such as TCP) and waits for a connection.</summary>
    ''' <remarks>
    ''' When a TCPListener is created, it does not start listening on a port until the Start() method is called.
    ''' Stop is for graceful shutdown, or for listener shutdown.  The Start method can be called later if desired to resume listening.  The active property is intended to sense if the socket is LISTENING only (and not connected).
    ''' </remarks>
    Public Interface ISapListener

        ReadOnly Property Active As Boolean

        ''' <summary>Start listening on the socket and waiting for a connection.</summary>
        Sub Start()

        ''' <summary>Stop listening on the socket (note: this will not close existing connections).</summary>
        Sub [Stop]()

        ''' <summary>
        ''' Stop leaves existing connections open, so it does not bring this count down.
        ''' </summary>
        ReadOnly Property ConnectionCount As Integer

        ''' <summary>
        ''' Raised only for connections accepted after Start has been called.
        ''' </summary>
        Event ConnectionEstablished As EventHandler(Of ListenerConnectionEventArgs)

        Function RemoveConnection(connection As IStringProtocolClient) As Boolean

    End Interface
End Namespace

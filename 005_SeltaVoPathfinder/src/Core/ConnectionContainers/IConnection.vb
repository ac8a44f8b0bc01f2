Namespace Core.ConnectionContainers
    ''' <summary>
    ''' A transport that carries bytes to and from one remote end.
    ''' </summary>
    Public Interface IConnection
        ''' <summary>
        ''' Read-only, like Direction, whereas LastConnectionState can also be set.
        ''' </summary>
        ReadOnly Property Connected As Boolean
        ReadOnly Property Direction As ConnectionDirection
        ''' <summary>
        ''' Typed by ConnectionStates; it is paired with the LastConnectionStateChanged event.
        ''' </summary>
        Property LastConnectionState As ConnectionStates
        Property SendOnly As Boolean
        ReadOnly Property SendBufferEmpty As Boolean

        ''' <summary>
        ''' Received data is handed out through this event as ReceivedBytesEventArgs.
        ''' </summary>
        Event BytesRx As EventHandler(Of ReceivedBytesEventArgs)
        Event LastConnectionStateChanged As EventHandler(Of LastConnectionStateChangedEventArgs)

        ''' <summary>
        ''' Declared next to StartConnect, with a separate DisconnectBlocking to close.
        ''' </summary>
        Sub ConnectBlocking()
        Sub StartConnect()
        Sub DisconnectBlocking()
        Function GetLocalEndpointUri() As Uri
        Function GetRemoteEndpointUri() As Uri
        Sub Transmit(ByVal data() As Byte)
        Sub StartReceiving()
        Sub StopReceiving()
    End Interface
End Namespace

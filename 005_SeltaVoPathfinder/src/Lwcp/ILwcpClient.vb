' A client that raises MessageRx through the custom handler carrying IMessageReceivedEventArgs.
Namespace Lwcp
    Public Interface ILwcpClient
        Event MessageRx As MessageReceivedEventHandler
    End Interface
End Namespace

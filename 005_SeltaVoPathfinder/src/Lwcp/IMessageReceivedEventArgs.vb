' Carries the received Lwcp message to MessageRx handlers; the property is settable.
Namespace Lwcp
    Public Interface IMessageReceivedEventArgs
        Property Message As ILwcpMessage
    End Interface
End Namespace

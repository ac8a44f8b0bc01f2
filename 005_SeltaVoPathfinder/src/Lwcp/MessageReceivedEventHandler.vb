' Handler signature for MessageRx, taking the sender and the interface-typed event arguments.
Namespace Lwcp
    Public Delegate Sub MessageReceivedEventHandler(sender As Object, e As IMessageReceivedEventArgs)
End Namespace

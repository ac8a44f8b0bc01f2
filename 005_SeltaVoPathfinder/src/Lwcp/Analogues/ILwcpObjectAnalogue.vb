' An LWCP message object and bubbling notifier that keeps a property list and updates itself, or
' only its properties, from a message.
Namespace Lwcp.Analogues

    Public Interface ILwcpObjectAnalogue
        Inherits ILwcpMessageObject, IThreadsafeBubblingNotifier

        ReadOnly Property Properties As IList(Of ILwcpMessageProperty)
        Sub UpdateObject(ByVal message As ILwcpMessage, ByVal treeDepth As Integer)
        Sub UpdateProperties(ByVal message As ILwcpMessage)

    End Interface

End Namespace

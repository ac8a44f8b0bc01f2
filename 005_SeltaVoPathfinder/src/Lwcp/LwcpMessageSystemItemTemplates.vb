' Shared $ACK item with empty value, so ToString yields just $ACK.
Namespace Lwcp
Public NotInheritable Class LwcpMessageSystemItemTemplates
    Public Shared ReadOnly AckSystemItem As LwcpMessageSystemItem = New LwcpMessageSystemItem(LwcpMessageSystemItem.Types.Ack, String.Empty)
End Class
End Namespace

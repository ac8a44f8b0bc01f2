''' <summary>
''' Holds a PCP message awaiting a sync reply, keyed by sync item id and stamped when created.
''' </summary>
Public Class PendingPcpRequestItem

    Public Sub New(message As PcpMessageEventArgs, syncItemId As String)
        Me.Message = message
        Me.SyncItemId = syncItemId
        Me.AddedDateTime = DateTimeOffset.Now
    End Sub

    Public Property Message As PcpMessageEventArgs

    Public Property SyncItemId As String

    Public Property AddedDateTime As DateTimeOffset

End Class

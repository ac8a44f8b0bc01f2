''' <summary>
''' Event data carrying the new ready-for-clients state in a public field.
''' </summary>
Public Class ReadyForClientsEventArgs
    Inherits EventArgs

    Public Sub New(readyForClientsState As Boolean)
        Me.ReadyForClientsState = readyForClientsState
    End Sub

    Public ReadyForClientsState As Boolean

End Class

''' <summary>
''' Event data carrying raw PCP message text to send; defaults to an empty string.
''' </summary>
Public Class SendPcpMessageTextEventArgs
    Inherits EventArgs

    Public Sub New()
        Me.PcpMessageText = String.Empty
    End Sub

    Public Sub New(pcpMessageText As String)
        Me.PcpMessageText = pcpMessageText
    End Sub

    Public Property PcpMessageText As String
End Class

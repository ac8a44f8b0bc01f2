' Event data pairing a PCP command with the client it concerns. Both default to Nothing, and the
' single-argument form leaves Client as Nothing.
Imports SeltaVo.Pathfinder.PCPConversion.Clients

Public Class PcpMessageEventArgs
    Inherits EventArgs

    Public Sub New()
        Me.PcpMessage = Nothing
        Me.Client = Nothing
    End Sub

    Public Sub New(pcpMessage As PcpCommand)
        Me.PcpMessage = pcpMessage
        Me.Client = Nothing
    End Sub

    Public Sub New(pcpMessage As PcpCommand, client As IPcpClient)
        Me.PcpMessage = pcpMessage
        Me.Client = client
    End Sub

    Public Property PcpMessage As PcpCommand

    Public Property Client As IPcpClient

End Class

' Event data wrapping one PCP command; the parameterless form holds a new empty command instead of
' Nothing.
Namespace Clients
    Public Class ReceivedPcpMessageEventArgs
        Inherits EventArgs

        Public Sub New()
            Me.PcpMessage = New PcpCommand
        End Sub
        Public Sub New(pcpMessage As PcpCommand)
            Me.PcpMessage = pcpMessage
        End Sub
        Public Property PcpMessage As PcpCommand

    End Class
End Namespace

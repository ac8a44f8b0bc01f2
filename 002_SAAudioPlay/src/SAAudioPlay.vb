Imports System.ServiceProcess

''' <summary>
''' The SA_AudioPlay service, which SA_AudioPlayConfig controls by this name. On start it reads
''' the settings and listens for clients; on stop it closes the port and its clients.
''' </summary>
Class SAAudioPlay
    Inherits ServiceBase

    Public Sub New()
        ServiceName = "SA_AudioPlay"
    End Sub

    <MTAThread()> _
    Shared Sub Main()
        ServiceBase.Run(New SAAudioPlay)
    End Sub

    ''' <summary>
    ''' A first start parameter is the TCP port.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        OpenServer(If(args.Length > 0, args(0), Nothing))
    End Sub

    Protected Overrides Sub OnStop()
        CloseServer()
    End Sub

End Class

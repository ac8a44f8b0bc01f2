' Event data carrying a TCP PCP client connection; the parameterless form creates a fresh client.
Imports SeltaVo.Pathfinder.PCPConversion.Clients

Public Class ConnectionEventArgs
    Inherits EventArgs

    Public Sub New()
        Connection = New PcpClientTcp
    End Sub

    Public Sub New(connection As PcpClientTcp)
        Me.Connection = connection
    End Sub

    Public Property Connection As PcpClientTcp

End Class

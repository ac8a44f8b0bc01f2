Imports System.Net
Imports System.Net.Sockets

Namespace Net.Udp
    ''' <summary>
    ''' A UdpClient on a multicast group: it binds the group's port (when localPort is 0), joins the
    ''' group on localIp's interface once bound, and sends to group:port. The route to the group
    ''' picks the interface when localIp is Any.
    ''' </summary>
    Public Class MulticastUdpClient
        Inherits UdpClient

        Private ReadOnly m_MulticastIp As IPAddress
        Private ReadOnly m_InterfaceIp As IPAddress

        Public Sub New(ByVal transmitDelay As TimeSpan, ByVal localIp As IPAddress, ByVal localPort As Integer, ByVal multicastIp As IPAddress, ByVal port As Integer)
            MyBase.New(localIp, If(localPort = 0, port, localPort), multicastIp, port)
            Me.TransmitDelay = transmitDelay
            m_MulticastIp = multicastIp
            m_InterfaceIp = If(localIp, IPAddress.Any)
        End Sub

        Public Overrides Sub ConnectBlocking()
            MyBase.ConnectBlocking()
            If Connected AndAlso m_Client IsNot Nothing Then
                m_Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, New MulticastOption(m_MulticastIp, m_InterfaceIp))
            End If
        End Sub
    End Class
End Namespace

Imports System.Net
Imports System.Net.Sockets
Imports SeltaVo.Pathfinder.PCPConversion.Clients

''' <summary>
''' Accepts PCP clients on one TCP endpoint and hands each connection on as a PcpClientTcp that
''' does not receive yet.
''' </summary>
Public Class PcpTcpListener

    Private ReadOnly m_Listener As TcpListener
    Private m_Listening As Boolean

    Public Event ReceivedNewConnection As EventHandler(Of ConnectionEventArgs)

    Public Sub New(address As IPAddress, port As Integer)
        m_Listener = New TcpListener(address, port)
    End Sub

    Public Sub Start()
        SyncLock m_Listener
            If m_Listening Then Return
            m_Listener.Start()
            m_Listening = True
        End SyncLock
        m_Listener.BeginAcceptTcpClient(AddressOf CompleteConnection, Nothing)
    End Sub

    Public Sub [Stop]()
        SyncLock m_Listener
            m_Listening = False
            m_Listener.Stop()
        End SyncLock
    End Sub

    Private Sub CompleteConnection(result As IAsyncResult)
        Dim client As TcpClient
        Try
            client = m_Listener.EndAcceptTcpClient(result)
        Catch ex As Exception
            ' Stop closes the socket, which ends the pending accept.
            Return
        End Try
        If m_Listening Then m_Listener.BeginAcceptTcpClient(AddressOf CompleteConnection, Nothing)
        RaiseEvent ReceivedNewConnection(Me, New ConnectionEventArgs(New PcpClientTcp(client)))
    End Sub

End Class

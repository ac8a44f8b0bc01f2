Imports SeltaVo.Pathfinder.PCPConversion
Imports SeltaVo.Pathfinder.PCPConversion.Clients

''' <summary>
''' The COM host's PCP client of the emulator: the host's text comes in as commands, and the
''' commands the emulator sends to this client go out as text. It keeps its open routers and panels
''' as a TCP client does.
''' </summary>
Friend Class PcpClientCom
    Inherits PcpClientTcp
    Implements IPcpClient

    Private m_LeftOverData As String = String.Empty

    Public Shadows Event ReceivedPcpCommand As EventHandler(Of ReceivedPcpMessageEventArgs) Implements IPcpClient.ReceivedPcpCommand
    Public Event SendPcpMessageText As EventHandler(Of SendPcpMessageTextEventArgs)

    ''' <summary>
    ''' A partial frame waits for the rest in the next text.
    ''' </summary>
    Public Sub ReceiveText(text As String)
        SyncLock Me
            For Each command As PcpCommand In PcpCommand.ParseMessage(m_LeftOverData & text, m_LeftOverData)
                RaiseEvent ReceivedPcpCommand(Me, New ReceivedPcpMessageEventArgs(command))
            Next
        End SyncLock
    End Sub

    Public Shadows Sub SendPcpCommand(command As PcpCommand) Implements IPcpClient.SendPcpCommand
        RaiseEvent SendPcpMessageText(Me, New SendPcpMessageTextEventArgs(command.ToString))
    End Sub
End Class

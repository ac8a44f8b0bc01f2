Imports System.Net.Sockets
Imports System.Text

Namespace Clients
    ''' <summary>
    ''' A PCP client on a TCP connection. Received bytes go through a PcpOrderedMessageQueue and are
    ''' split into frames, a partial frame waiting for the next bytes; each frame is raised as
    ''' ReceivedPcpCommand.
    ''' </summary>
    Public Class PcpClientTcp
        Implements IPcpClient

        Private ReadOnly m_Client As TcpClient
        ''' <summary>
        ''' One 4096-byte buffer serves every read, and each read returns at most that many bytes.
        ''' </summary>
        Private ReadOnly m_Buffer(4095) As Byte
        ''' <summary>
        ''' Declared WithEvents so its ProcessMessage event reaches m_ReceiveQueue_ProcessMessage
        ''' through the Handles clause.
        ''' </summary>
        Private WithEvents m_ReceiveQueue As New PcpOrderedMessageQueue
        ''' <summary>
        ''' Holds the tail of earlier text that did not end with a tailer; it is put in front of the
        ''' next chunk and replaced by ParseMessage each time.
        ''' </summary>
        Private m_LeftOverData As String = String.Empty
        ''' <summary>
        ''' This is 0 while open and 1 once Disconnect has run; it is an Integer so
        ''' Interlocked.Exchange can swap it.
        ''' </summary>
        Private m_Disconnected As Integer
        Private ReadOnly m_OpenRouters As New List(Of Integer)
        ''' <summary>
        ''' Panel names are compared ignoring case, so "Main" and "MAIN" count as one open panel.
        ''' </summary>
        Private ReadOnly m_OpenPanels As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Event Disconnected As EventHandler(Of DisconnectedEventArgs) Implements IPcpClient.Disconnected
        Public Event ReceivedPcpCommand As EventHandler(Of ReceivedPcpMessageEventArgs) Implements IPcpClient.ReceivedPcpCommand

        ''' <summary>
        ''' A client with no connection: nothing arrives and what is sent goes nowhere.
        ''' </summary>
        Public Sub New()
            ' Each instance gets a new GUID string as Id; the TcpClient constructor chains here,
            ' so both forms have one.
            Me.Id = Guid.NewGuid.ToString
        End Sub
        Public Sub New(client As TcpClient)
            Me.New()
            m_Client = client
        End Sub

        Public ReadOnly Property Id As String Implements IPcpClient.Id

        ''' <summary>
        ''' The points whose silence the client follows ("router_source_0", "router_0_destination").
        ''' </summary>
        Public Property SilenceList As New SilenceSubsriptionList

        Public Sub BeginReceive()
            ' Without a TcpClient no read is started; a failure to start one closes the client.
            If m_Client Is Nothing Then Return
            Try
                m_Client.GetStream.BeginRead(m_Buffer, 0, m_Buffer.Length, AddressOf EndReceive, Nothing)
            Catch ex As Exception
                Disconnect()
            End Try
        End Sub

        Private Sub EndReceive(result As IAsyncResult)
            Dim count As Integer = 0
            Try
                ' An exception from EndRead leaves count at 0, so a failed read is handled like
                ' the remote side closing the stream.
                count = m_Client.GetStream.EndRead(result)
            Catch ex As Exception
            End Try
            If count = 0 Then
                Disconnect()
            Else
                ' Only the count bytes that arrived go to the queue, and then the next read is
                ' started.
                m_ReceiveQueue.Add(New ReceivedBytesEventArgs(m_Buffer.Take(count)))
                BeginReceive()
            End If
        End Sub

        Private Sub m_ReceiveQueue_ProcessMessage(sender As Object, e As OrderedMessageQueueProcessMessageEventArgs(Of ReceivedBytesEventArgs)) Handles m_ReceiveQueue.ProcessMessage
            ' Bytes decode as ASCII. When a chunk ends halfway through a frame, that half waits in
            ' m_LeftOverData and is joined to the next chunk, so the frame is parsed whole.
            Dim text As String = m_LeftOverData & Encoding.ASCII.GetString(e.MessageToProcess.Bytes)
            For Each command As PcpCommand In PcpCommand.ParseMessage(text, m_LeftOverData)
                RaiseEvent ReceivedPcpCommand(Me, New ReceivedPcpMessageEventArgs(command))
            Next
        End Sub

        Public Sub SendPcpCommand(command As PcpCommand) Implements IPcpClient.SendPcpCommand
            If m_Client Is Nothing Then Return
            Dim bytes() As Byte = Encoding.ASCII.GetBytes(command.ToString)
            Try
                ' Locking on the TcpClient keeps frames sent from different threads from mixing on
                ' the stream; a failed write closes the client.
                SyncLock m_Client
                    m_Client.GetStream.Write(bytes, 0, bytes.Length)
                End SyncLock
            Catch ex As Exception
                Disconnect()
            End Try
        End Sub

        ''' <summary>
        ''' Closes the connection; Disconnected is raised once.
        ''' </summary>
        Public Sub Disconnect()
            ' Exchange returns the old value, so only the first caller closes the client and
            ' raises Disconnected; later calls return here.
            If System.Threading.Interlocked.Exchange(m_Disconnected, 1) = 1 Then Return
            If m_Client IsNot Nothing Then m_Client.Close()
            RaiseEvent Disconnected(Me, New DisconnectedEventArgs)
        End Sub

        Public Sub AddOpenRouter(routerId As Integer) Implements IPcpClient.AddOpenRouter
            SyncLock m_OpenRouters
                ' The check keeps each router id in the list at most once, so one RemoveOpenRouter
                ' clears it.
                If Not m_OpenRouters.Contains(routerId) Then m_OpenRouters.Add(routerId)
            End SyncLock
        End Sub
        Public Sub RemoveOpenRouter(routerId As Integer) Implements IPcpClient.RemoveOpenRouter
            SyncLock m_OpenRouters
                m_OpenRouters.Remove(routerId)
            End SyncLock
        End Sub
        Public Function IsRouterOpen(routerId As Integer) As Boolean Implements IPcpClient.IsRouterOpen
            SyncLock m_OpenRouters
                Return m_OpenRouters.Contains(routerId)
            End SyncLock
        End Function
        Public Function GetAllOpenRouterIds() As IList(Of Integer) Implements IPcpClient.GetAllOpenRouterIds
            SyncLock m_OpenRouters
                ' A copy is returned so callers can walk it after the lock is released.
                Return m_OpenRouters.ToList
            End SyncLock
        End Function

        Public Sub AddOpenUserPanel(panelName As String) Implements IPcpClient.AddOpenUserPanel
            SyncLock m_OpenPanels
                m_OpenPanels.Add(panelName)
            End SyncLock
        End Sub
        Public Sub RemoveUserPanel(panelName As String) Implements IPcpClient.RemoveUserPanel
            SyncLock m_OpenPanels
                m_OpenPanels.Remove(panelName)
            End SyncLock
        End Sub
        Public Function PanelIsOpen(panelName As String) As Boolean Implements IPcpClient.PanelIsOpen
            SyncLock m_OpenPanels
                Return m_OpenPanels.Contains(panelName)
            End SyncLock
        End Function

    End Class
End Namespace

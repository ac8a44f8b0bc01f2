Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace Net.Udp
    ''' <summary>
    ''' An IConnection over a UDP socket bound to a local address and port, sending to one remote
    ''' address and port. UDP has no connection: it counts as connected once the socket is bound.
    ''' Received datagrams are raised as BytesRx from a reading thread.
    ''' </summary>
    Public Class UdpClient
        Implements IConnection

        ''' <summary>
        ''' One logger is shared by every UdpClient instance, so bind and send failures from all of
        ''' them appear under this class's name.
        ''' </summary>
        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(UdpClient).FullName)

        Protected m_ThreadLocker As New ReaderWriterLockSlim
        Protected m_Client As Socket
        ''' <summary>Set by receive-only subclasses; this class receives whenever it is bound.</summary>
        Protected m_DoesNotRequireConnectionToReceieve As Boolean
        Private m_LocalAddress As IPAddress
        Private m_LocalPort As Integer
        Private m_RemoteAddress As IPAddress
        Private m_RemotePort As Integer
        ''' <summary>
        ''' A new client starts Closed, so Connected is False until ConnectBlocking binds the
        ''' socket.
        ''' </summary>
        Private m_State As ConnectionStates = ConnectionStates.Closed
        Private m_Receiving As Boolean

        Public Event BytesRx As EventHandler(Of ReceivedBytesEventArgs) Implements IConnection.BytesRx
        Public Event LastConnectionStateChanged As EventHandler(Of LastConnectionStateChangedEventArgs) Implements IConnection.LastConnectionStateChanged

        Public Sub New(localAddress As IPAddress, localPort As Integer, Optional remoteAddress As IPAddress = Nothing, Optional remotePort As Integer = 0)
            m_LocalAddress = If(localAddress, IPAddress.Any)
            m_LocalPort = localPort
            m_RemoteAddress = remoteAddress
            m_RemotePort = remotePort
            m_Client = CreateSocket()
        End Sub

        ''' <summary>Waited before each datagram is sent.</summary>
        Public Property TransmitDelay As TimeSpan

        Public ReadOnly Property LocalPort As Integer
            Get
                Return m_LocalPort
            End Get
        End Property

        Public Overridable ReadOnly Property Connected As Boolean Implements IConnection.Connected
            Get
                Return m_State = ConnectionStates.Established
            End Get
        End Property

        Public ReadOnly Property Direction As ConnectionDirection Implements IConnection.Direction
            Get
                Return ConnectionDirection.Outbound
            End Get
        End Property

        Public Property LastConnectionState As ConnectionStates Implements IConnection.LastConnectionState
            Get
                Return m_State
            End Get
            Set(value As ConnectionStates)
                ' The state is stored before the event is raised, so handlers that read
                ' LastConnectionState or Connected already see the new value; setting the same
                ' value again raises nothing.
                Dim changed As Boolean = m_State <> value
                m_State = value
                If changed Then RaiseEvent LastConnectionStateChanged(Me, New LastConnectionStateChangedEventArgs(Me, value))
            End Set
        End Property

        Public Property SendOnly As Boolean Implements IConnection.SendOnly

        Public ReadOnly Property SendBufferEmpty As Boolean Implements IConnection.SendBufferEmpty
            Get
                ' Transmit sends each datagram on the caller's thread and keeps no queue, so there
                ' is never anything waiting to be sent.
                Return True
            End Get
        End Property

        Public Overridable Function CreateSocket() As Socket
            Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            ' ReuseAddress lets a new socket bind a local port that another socket still holds,
            ' for example after a reconnect.
            s.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            Return s
        End Function

        ''' <summary>
        ''' Binds the local end and starts reading; a failed bind ends Refused.
        ''' </summary>
        Public Overridable Sub ConnectBlocking() Implements IConnection.ConnectBlocking
            ' Calling again while Established does nothing; in any other state the bind is tried
            ' again.
            If Connected Then Return
            ' DisconnectBlocking and a failed bind both leave m_Client as Nothing, and a closed
            ' socket cannot be bound again, so a fresh one is made here.
            If m_Client Is Nothing Then m_Client = CreateSocket()
            Try
                m_Client.Bind(New IPEndPoint(m_LocalAddress, m_LocalPort))
            Catch ex As SocketException
                sm_Logger.Error("Could not bind UDP {0}:{1}: {2}", m_LocalAddress, m_LocalPort, ex.Message)
                m_Client.Close()
                ' Clearing the field makes the next ConnectBlocking create a new socket instead of
                ' binding the closed one.
                m_Client = Nothing
                LastConnectionState = ConnectionStates.Refused
                Return
            End Try
            LastConnectionState = ConnectionStates.Established
            StartReceiving()
        End Sub

        Public Sub StartConnect() Implements IConnection.StartConnect
            ' Returns at once; the outcome reaches the caller only through
            ' LastConnectionStateChanged, either Established or Refused.
            ThreadPool.QueueUserWorkItem(Sub(state) ConnectBlocking())
        End Sub

        Public Overridable Sub DisconnectBlocking() Implements IConnection.DisconnectBlocking
            Dim s As Socket = m_Client
            ' The field is cleared before Close, so a Transmit or StartReceiving that runs at the
            ' same time finds Nothing rather than a socket being closed. Closing the socket also
            ' makes the blocked ReceiveFrom throw, which ends ReceiveLoop.
            m_Client = Nothing
            If s IsNot Nothing Then s.Close()
            ' Disconnected is raised only when the client was Established, so disconnecting a
            ' closed or refused client leaves its state unchanged.
            If Connected Then LastConnectionState = ConnectionStates.Disconnected
        End Sub

        Public Function GetLocalEndpointUri() As Uri Implements IConnection.GetLocalEndpointUri
            Return New Uri(String.Format("udp://{0}:{1}", m_LocalAddress, m_LocalPort))
        End Function

        Public Function GetRemoteEndpointUri() As Uri Implements IConnection.GetRemoteEndpointUri
            Return New Uri(String.Format("udp://{0}:{1}", If(m_RemoteAddress, IPAddress.Any), m_RemotePort))
        End Function

        ''' <summary>
        ''' Sends one datagram to the remote end on the caller's thread.
        ''' </summary>
        Public Sub Transmit(data() As Byte) Implements IConnection.Transmit
            Dim s As Socket = m_Client
            ' The datagram is dropped without any log when there is no socket or no remote
            ' address.
            If s Is Nothing OrElse m_RemoteAddress Is Nothing Then Return
            ' The delay blocks the calling thread once for every datagram, so a 50 ms delay caps a
            ' single sender at about 20 datagrams a second.
            If TransmitDelay > TimeSpan.Zero Then Thread.Sleep(TransmitDelay)
            Try
                s.SendTo(data, New IPEndPoint(m_RemoteAddress, m_RemotePort))
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                ' Send failures, including a socket that another thread has just closed, are
                ' logged and not passed on to the caller.
                sm_Logger.Error("UDP send to {0}:{1} failed: {2}", m_RemoteAddress, m_RemotePort, ex.Message)
            End Try
        End Sub

        Public Sub StartReceiving() Implements IConnection.StartReceiving
            Dim s As Socket = m_Client
            SyncLock Me
                ' The flag is checked and set under the same lock, so two calls cannot both start
                ' a reader. A SendOnly client never reads.
                If m_Receiving OrElse s Is Nothing OrElse SendOnly Then Return
                m_Receiving = True
            End SyncLock
            Dim reader As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True, .Name = "UdpClient_Receive"}
            ' The reader gets this socket as its argument, so it keeps reading that socket even if
            ' m_Client is later cleared or replaced. As a background thread it does not keep the
            ' process alive.
            reader.Start(s)
        End Sub

        Public Sub StopReceiving() Implements IConnection.StopReceiving
            SyncLock Me
                ' Only the flag is cleared. The reader stays blocked in ReceiveFrom until the next
                ' datagram or an error arrives, and that next datagram is then discarded.
                m_Receiving = False
            End SyncLock
        End Sub

        Private Sub ReceiveLoop(state As Object)
            Dim s As Socket = DirectCast(state, Socket)
            ' The array holds 65536 bytes, which is large enough for any UDP datagram.
            Dim buffer(65535) As Byte
            Do
                Dim count As Integer
                Dim from As EndPoint = New IPEndPoint(IPAddress.Any, 0)
                Try
                    ' The sender's address in from is not compared with the remote end, so
                    ' datagrams from any source are raised.
                    count = s.ReceiveFrom(buffer, from)
                Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                    Exit Do
                End Try
                If Not m_Receiving Then Exit Do
                ' Each datagram is copied into an array of its own size because buffer is reused
                ' for the next receive. A zero-length datagram gives an empty array.
                Dim data(count - 1) As Byte
                Array.Copy(buffer, data, count)
                ' BytesRx handlers run on this reader thread, and the next datagram is not read
                ' until they return.
                RaiseEvent BytesRx(Me, New ReceivedBytesEventArgs(data))
            Loop
            SyncLock Me
                ' Clearing the flag on exit lets a later StartReceiving, after a reconnect, start
                ' a new reader.
                m_Receiving = False
            End SyncLock
        End Sub
    End Class
End Namespace

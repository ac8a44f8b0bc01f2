Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace Net.Tcp
    ''' <summary>
    ''' An IConnection over a TCP socket: outbound to a remote address and port, or inbound around
    ''' a socket a listener accepted. Received bytes are raised as BytesRx from a reading thread;
    ''' every change of state is raised as LastConnectionStateChanged.
    ''' </summary>
    Public Class TcpClient
        Implements IConnection

        Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(TcpClient).FullName)

        ''' <summary>
        ''' Held around the checks and writes of the state, the socket and the receiving and closing
        ''' flags. Events are raised only after it is released.
        ''' </summary>
        Private ReadOnly m_Lock As New Object
        Private m_Socket As Socket
        Private m_LocalAddress As IPAddress
        Private m_LocalPort As Integer
        Private m_RemoteAddress As IPAddress
        Private m_RemotePort As Integer
        Private ReadOnly m_Direction As ConnectionDirection
        ''' <summary>
        ''' Starts Closed for an outbound client. The inbound constructor sets Established directly.
        ''' </summary>
        Private m_State As ConnectionStates = ConnectionStates.Closed
        ''' <summary>
        ''' While this is set, StartReceiving starts no further reader. The reading thread checks it
        ''' before raising each BytesRx.
        ''' </summary>
        Private m_Receiving As Boolean
        ''' <summary>
        ''' Set by DisconnectBlocking so that ConnectionEnded reports Disconnected rather than Lost.
        ''' ConnectBlocking clears it.
        ''' </summary>
        Private m_Closing As Boolean

        Public Event BytesRx As EventHandler(Of ReceivedBytesEventArgs) Implements IConnection.BytesRx
        Public Event LastConnectionStateChanged As EventHandler(Of LastConnectionStateChangedEventArgs) Implements IConnection.LastConnectionStateChanged

        ''' <summary>
        ''' An outbound connection; a Nothing local address binds to any.
        ''' </summary>
        Public Sub New(localAddress As IPAddress, localPort As Integer, remoteAddress As IPAddress, remotePort As Integer)
            m_LocalAddress = localAddress
            m_LocalPort = localPort
            m_RemoteAddress = remoteAddress
            m_RemotePort = remotePort
            m_Direction = ConnectionDirection.Outbound
        End Sub

        ''' <summary>
        ''' An inbound connection around an accepted socket; it is established already.
        ''' </summary>
        Public Sub New(acceptedSocket As Socket)
            ' No reading thread is started here, so StartReceiving must be called before BytesRx
            ' can fire.
            m_Socket = acceptedSocket
            Dim remote = DirectCast(acceptedSocket.RemoteEndPoint, IPEndPoint)
            Dim local = DirectCast(acceptedSocket.LocalEndPoint, IPEndPoint)
            m_RemoteAddress = remote.Address
            m_RemotePort = remote.Port
            m_LocalAddress = local.Address
            m_LocalPort = local.Port
            m_Direction = ConnectionDirection.Inbound
            ' Set directly, without raising LastConnectionStateChanged, because no handler can be
            ' attached yet.
            m_State = ConnectionStates.Established
        End Sub

        Public ReadOnly Property Connected As Boolean Implements IConnection.Connected
            Get
                Return m_State = ConnectionStates.Established
            End Get
        End Property

        Public ReadOnly Property Direction As ConnectionDirection Implements IConnection.Direction
            Get
                Return m_Direction
            End Get
        End Property

        Public Property LastConnectionState As ConnectionStates Implements IConnection.LastConnectionState
            Get
                Return m_State
            End Get
            Set(value As ConnectionStates)
                Dim changed As Boolean
                SyncLock m_Lock
                    ' Compared and written under the lock, but the event is raised after the lock
                    ' is released. Setting the same state again raises nothing.
                    changed = m_State <> value
                    m_State = value
                End SyncLock
                If changed Then RaiseEvent LastConnectionStateChanged(Me, New LastConnectionStateChangedEventArgs(Me, value))
            End Set
        End Property

        ''' <summary>
        ''' When set, StartReceiving starts no reading thread.
        ''' </summary>
        Public Property SendOnly As Boolean Implements IConnection.SendOnly

        ''' <summary>
        ''' Always True: Transmit sends before it returns.
        ''' </summary>
        Public ReadOnly Property SendBufferEmpty As Boolean Implements IConnection.SendBufferEmpty
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Connects and starts reading. A refused or timed-out attempt ends in that state.
        ''' </summary>
        Public Sub ConnectBlocking() Implements IConnection.ConnectBlocking
            Dim socket As Socket
            SyncLock m_Lock
                ' Returns at once if Established or Connecting. A client in any other state gets a
                ' new socket and tries again.
                If Connected OrElse m_State = ConnectionStates.Connecting Then Return
                m_Closing = False
                ' A fresh socket for each attempt, in the remote address's family, so an IPv6
                ' remote gets an IPv6 socket.
                socket = New Socket(m_RemoteAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                m_Socket = socket
            End SyncLock
            LastConnectionState = ConnectionStates.Connecting
            Try
                If m_LocalAddress IsNot Nothing OrElse m_LocalPort <> 0 Then socket.Bind(New IPEndPoint(If(m_LocalAddress, IPAddress.Any), m_LocalPort))
                socket.Connect(New IPEndPoint(m_RemoteAddress, m_RemotePort))
            Catch ex As SocketException
                socket.Close()
                ' Only a TimedOut socket error counts as a timeout; every other socket error is
                ' reported as Refused.
                Select Case ex.SocketErrorCode
                    Case SocketError.TimedOut
                        LastConnectionState = ConnectionStates.TimedOut
                    Case Else
                        LastConnectionState = ConnectionStates.Refused
                End Select
                Return
            End Try
            LastConnectionState = ConnectionStates.Established
            ' Reading starts only after Established has been raised, so handlers see that change
            ' before any BytesRx.
            StartReceiving()
        End Sub

        Public Sub StartConnect() Implements IConnection.StartConnect
            ' Runs ConnectBlocking on a pool thread, so the outcome arrives only through
            ' LastConnectionStateChanged.
            ThreadPool.QueueUserWorkItem(Sub(state) ConnectBlocking())
        End Sub

        Public Sub DisconnectBlocking() Implements IConnection.DisconnectBlocking
            Dim socket As Socket
            SyncLock m_Lock
                socket = m_Socket
                ' Marks the close as this side's own before the socket goes. The reading thread's
                ' ConnectionEnded then reports Disconnected, not Lost.
                m_Closing = True
            End SyncLock
            If socket IsNot Nothing Then
                Try
                    ' Shutdown errors are ignored because the socket may already be closed or
                    ' never connected, and Close still runs.
                    socket.Shutdown(SocketShutdown.Both)
                Catch ex As SocketException
                Catch ex As ObjectDisposedException
                End Try
                socket.Close()
            End If
            ' Raises Disconnected only if still Established. If the reading thread has already
            ' reported the end, nothing more is raised.
            If Connected Then LastConnectionState = ConnectionStates.Disconnected
        End Sub

        ''' <summary>
        ''' Closes the connection and connects again, to the given remote end.
        ''' </summary>
        Public Sub RecycleConnection(remoteAddress As IPAddress, remotePort As Integer)
            ' Disconnects first so the old socket's reader sees the close as this side's own. The
            ' following ConnectBlocking uses the new remote end.
            DisconnectBlocking()
            m_RemoteAddress = remoteAddress
            m_RemotePort = remotePort
            ConnectBlocking()
        End Sub

        Public Function GetLocalEndpointUri() As Uri Implements IConnection.GetLocalEndpointUri
            ' With no local address given, the URI shows 0.0.0.0. An outbound client shows the
            ' port it was given, which is 0 unless a bind port was set.
            Return New Uri(String.Format("tcp://{0}:{1}", If(m_LocalAddress, IPAddress.Any), m_LocalPort))
        End Function

        Public Function GetRemoteEndpointUri() As Uri Implements IConnection.GetRemoteEndpointUri
            Return New Uri(String.Format("tcp://{0}:{1}", m_RemoteAddress, m_RemotePort))
        End Function

        ''' <summary>
        ''' Sends on the caller's thread. A failure loses the connection.
        ''' </summary>
        Public Sub Transmit(data() As Byte) Implements IConnection.Transmit
            ' Reads the socket field once. A socket closed during the send ends up in the catch
            ' below.
            Dim socket As Socket = m_Socket
            ' Sends nothing, silently, unless Established.
            If socket Is Nothing OrElse Not Connected Then Return
            Try
                socket.Send(data)
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                ' A failed send is handled like the far end closing: Lost, or Disconnected if this
                ' side is closing.
                ConnectionEnded()
            End Try
        End Sub

        Public Sub StartReceiving() Implements IConnection.StartReceiving
            SyncLock m_Lock
                ' Starts no reader while one is marked as running, none before a socket exists,
                ' and none for a send-only connection.
                If m_Receiving OrElse m_Socket Is Nothing OrElse SendOnly Then Return
                m_Receiving = True
            End SyncLock
            Dim reader As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True, .Name = "TcpClient_Receive"}
            ' The thread receives the socket as it is now, so it keeps reading that socket even if
            ' a reconnect later replaces m_Socket.
            reader.Start(m_Socket)
        End Sub

        ''' <summary>
        ''' Stops raising received bytes; the connection stays open.
        ''' </summary>
        Public Sub StopReceiving() Implements IConnection.StopReceiving
            SyncLock m_Lock
                ' Only the flag changes. The reading thread keeps reading and drops what arrives
                ' until the socket ends.
                m_Receiving = False
            End SyncLock
        End Sub

        Private Sub ReceiveLoop(state As Object)
            Dim socket As Socket = DirectCast(state, Socket)
            ' Reads at most 8192 bytes per call. Each BytesRx carries the bytes of one receive, so
            ' TCP does not keep message boundaries here.
            Dim buffer(8191) As Byte
            Do
                Dim count As Integer
                Try
                    count = socket.Receive(buffer)
                Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                    count = 0
                End Try
                ' A zero-byte read means the far end closed. A socket exception or a disposed
                ' socket is handled the same way.
                If count = 0 Then Exit Do
                ' Checked on each pass without the lock. While the flag is cleared, received bytes
                ' are read and dropped.
                If m_Receiving Then
                    ' A right-sized copy is raised so handlers may keep it while the buffer is
                    ' reused; for example, 5 bytes read give a 5-byte array.
                    Dim data(count - 1) As Byte
                    Array.Copy(buffer, data, count)
                    RaiseEvent BytesRx(Me, New ReceivedBytesEventArgs(data))
                End If
            Loop
            SyncLock m_Lock
                ' Cleared so that a later StartReceiving can start a new reader.
                m_Receiving = False
            End SyncLock
            ' Only the reader of the current socket reports the end, so a reader left over from a
            ' replaced socket ends quietly.
            If ReferenceEquals(socket, m_Socket) Then ConnectionEnded()
        End Sub

        ''' <summary>
        ''' The socket is gone: Disconnected when this side closed it, Lost otherwise.
        ''' </summary>
        Private Sub ConnectionEnded()
            Dim closing As Boolean
            SyncLock m_Lock
                closing = m_Closing
            End SyncLock
            ' Does nothing unless still Established, so a connection already Disconnected, Lost or
            ' never established raises nothing more.
            If Connected Then
                ' When the far end went away, the socket is closed here. When this side is
                ' closing, DisconnectBlocking closes it.
                If Not closing AndAlso m_Socket IsNot Nothing Then m_Socket.Close()
                LastConnectionState = If(closing, ConnectionStates.Disconnected, ConnectionStates.Lost)
            End If
        End Sub
    End Class
End Namespace

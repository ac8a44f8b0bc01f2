Imports System.Threading

''' <summary>
''' Base of the protocol clients that talk over an IConnection. It turns the connection's state
''' changes into the Connection_* and ConnectedChanged events, hands received bytes to ParseBytes,
''' and sends the bytes queued by Submit_Bytes, in order, on its own thread while connected.
''' </summary>
<Sap2.SapObject()>
Public MustInherit Class ByteProtocolClient
    Inherits Sap2.SapObject
    Implements IProtocolClient

    ''' <summary>
    ''' The name passed to OnSapObjectPropertyChanged whenever LoginState changes.
    ''' </summary>
    Public Shared sm_LoginState As String = "LoginState"
    Protected Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(ByteProtocolClient).FullName)

    ''' <summary>
    ''' Guards m_TransmissionQueue, m_SpindownThreads and m_Login_Submitted. UserName, Password and
    ''' LoginState are read and written without it.
    ''' </summary>
    Protected m_ThreadLocker As New ReaderWriterLockSlim
    Protected m_Connection As IConnection
    ''' <summary>
    ''' First-in first-out queue of outgoing bytes. Submit_Bytes fills it and TransmitBytesLoop
    ''' drains it, both under the write lock.
    ''' </summary>
    Protected m_TransmissionQueue As New Queue(Of TimestampedBytesEventArgs)
    ''' <summary>
    ''' Wakes the transmit thread. A Set with no thread waiting stays signalled until the next
    ''' WaitOne, so a wake-up that arrives between the queue check and the wait is not lost.
    ''' </summary>
    Protected m_TransmissionResetEvent As New AutoResetEvent(False)
    ''' <summary>
    ''' Once True, TransmitBytesLoop leaves after its current pass. The thread is started only from
    ''' the constructor, so nothing here starts it again.
    ''' </summary>
    Protected m_SpindownThreads As Boolean
    Protected m_Login_Submitted As Boolean

    Private m_TransmitThread As Thread
    Private m_UserName As String = String.Empty
    Private m_Password As String = String.Empty
    Private m_LoginState As LoginStates = LoginStates.None
    ''' <summary>
    ''' The last connected value seen, so ConnectedChanged fires only when the flag really flips.
    ''' </summary>
    Private m_WasConnected As Boolean

    Public Sub New(Optional connection As IConnection = Nothing)
        m_Connection = connection
        If connection IsNot Nothing Then
            ' Seeded from the connection's present state, so an already-open connection raises no
            ' ConnectedChanged on its first state event.
            m_WasConnected = connection.Connected
            AddHandler connection.LastConnectionStateChanged, AddressOf m_Connection_LastConnectionStateChanged
            AddHandler connection.BytesRx, AddressOf m_Connection_BytesRx
        End If
        ' The thread starts even without a connection and just waits on the reset event.
        StartTransmitThread()
    End Sub

#Region "Properties"

    Public ReadOnly Property Connection As IConnection Implements IProtocolClient.Connection
        Get
            Return m_Connection
        End Get
    End Property

    Public Overridable ReadOnly Property Connected As Boolean Implements IProtocolClient.Connected
        Get
            Return m_Connection IsNot Nothing AndAlso m_Connection.Connected
        End Get
    End Property

    Public ReadOnly Property Direction As ConnectionDirection Implements IProtocolClient.Direction
        Get
            ' Without a connection the client counts as outbound.
            Return If(m_Connection Is Nothing, ConnectionDirection.Outbound, m_Connection.Direction)
        End Get
    End Property

    ''' <summary>
    ''' The remote end's address; none:// while there is no connection.
    ''' </summary>
    Public ReadOnly Property RemoteEndpointUri As Uri
        Get
            Return GetRemoteEndpointUri()
        End Get
    End Property

    Public MustOverride ReadOnly Property Login_Required As Boolean Implements IProtocolClient.Login_Required

    Public ReadOnly Property Login_Submitted As Boolean Implements IProtocolClient.Login_Submitted
        Get
            Dim ret As Boolean = False
            ' With -1 the lock is waited for without a timeout. If it is still not taken, False is
            ' returned.
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                ret = m_Login_Submitted
                m_ThreadLocker.ExitReadLock()
            End If
            Return ret
        End Get
    End Property

    Public Property UserName As String Implements IProtocolClient.UserName
        Get
            Return m_UserName
        End Get
        Set(value As String)
            m_UserName = value
        End Set
    End Property

    Public Property Password As String Implements IProtocolClient.Password
        Get
            Return m_Password
        End Get
        Set(value As String)
            m_Password = value
        End Set
    End Property

    Public Overridable Property LoginState As LoginStates Implements IProtocolClient.LoginState
        Get
            Return m_LoginState
        End Get
        Set(value As LoginStates)
            ' Setting the same value again raises nothing. On a change, LoginStateChanged fires
            ' before the SAP property notice.
            If m_LoginState <> value Then
                m_LoginState = value
                RaiseEvent LoginStateChanged(Me, New LoginStateChangedEventArgs(Me, value))
                OnSapObjectPropertyChanged(sm_LoginState)
            End If
        End Set
    End Property

#End Region

#Region "Events"

    Public Event Connection_Disconnected As EventHandler Implements IProtocolClient.Connection_Disconnected
    Public Event Connection_Established As EventHandler Implements IProtocolClient.Connection_Established
    Public Event Connection_Lost As EventHandler Implements IProtocolClient.Connection_Lost
    Public Event Connection_Refused As EventHandler Implements IProtocolClient.Connection_Refused
    Public Event Connection_TimedOut As EventHandler Implements IProtocolClient.Connection_TimedOut
    Public Event ConnectedChanged As EventHandler(Of ConnectedChangedEventArgs) Implements IProtocolClient.ConnectedChanged
    Public Event LoginStateChanged As EventHandler(Of LoginStateChangedEventArgs) Implements IProtocolClient.LoginStateChanged

    ''' <summary>
    ''' ConnectedChanged comes first, when the connected flag really changed, then the event of
    ''' the new state. Leaving the connected state ends the login.
    ''' </summary>
    Private Sub m_Connection_LastConnectionStateChanged(sender As Object, e As LastConnectionStateChangedEventArgs)
        ' Reads the connection's live state, not e.ConnectionState, to decide whether the
        ' connected flag flipped.
        Dim nowConnected As Boolean = Connected
        If nowConnected <> m_WasConnected Then
            m_WasConnected = nowConnected
            If Not nowConnected Then
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' Cleared under the lock, so Login_Submitted reads False after the link drops
                    ' until m_Login_Submitted is set again.
                    m_Login_Submitted = False
                    m_ThreadLocker.ExitWriteLock()
                End If
                LoginState = LoginStates.None
                ' An accepted connection is never made again, so its sending thread ends.
                If Direction = ConnectionDirection.Inbound Then StopTransmitting()
            Else
                ' Wakes the transmit thread, so bytes queued while disconnected are sent on
                ' reconnect.
                m_TransmissionResetEvent.Set()
            End If
            RaiseEvent ConnectedChanged(Me, New ConnectedChangedEventArgs(Me, nowConnected))
            OnSapObjectPropertyChanged("Connected")
        End If
        ' Runs on every state event, even when the connected flag did not flip. A Lost event while
        ' already disconnected still raises Connection_Lost.
        Select Case e.ConnectionState
            Case ConnectionStates.Established
                RaiseEvent Connection_Established(Me, EventArgs.Empty)
            Case ConnectionStates.Disconnected, ConnectionStates.Closed
                RaiseEvent Connection_Disconnected(Me, EventArgs.Empty)
            Case ConnectionStates.Lost
                RaiseEvent Connection_Lost(Me, EventArgs.Empty)
            Case ConnectionStates.Refused
                RaiseEvent Connection_Refused(Me, EventArgs.Empty)
            Case ConnectionStates.TimedOut
                RaiseEvent Connection_TimedOut(Me, EventArgs.Empty)
        End Select
    End Sub

    ''' <summary>
    ''' Raised for every block of received bytes, after ParseBytes has seen it.
    ''' </summary>
    Public Event BytesRx(sender As Object, e As TimestampedBytesEventArgs)

    Private Sub m_Connection_BytesRx(sender As Object, e As ReceivedBytesEventArgs)
        ' ParseBytes and the BytesRx handlers get this same args object, so anything ParseBytes
        ' sets on it is visible to those handlers.
        Dim args As New TimestampedBytesEventArgs(e.Bytes)
        ParseBytes(args)
        RaiseEvent BytesRx(Me, args)
    End Sub

#End Region

#Region "Connecting"

    Public Sub Connect()
        ConnectBlocking()
    End Sub

    Public Overridable Sub StartConnect() Implements IProtocolClient.StartConnect
        If m_Connection IsNot Nothing Then m_Connection.StartConnect()
    End Sub

    ''' <summary>
    ''' Does nothing: StartConnect does not return an IAsyncResult, and there is nothing to wait
    ''' for.
    ''' </summary>
    Public Sub EndConnect(asyncResult As IAsyncResult) Implements IProtocolClient.EndConnect
    End Sub

    Public Overridable Sub ConnectBlocking() Implements IProtocolClient.ConnectBlocking
        If m_Connection IsNot Nothing Then m_Connection.ConnectBlocking()
    End Sub

    Public Overridable Sub DisconnectBlocking() Implements IProtocolClient.DisconnectBlocking
        If m_Connection IsNot Nothing Then m_Connection.DisconnectBlocking()
    End Sub

    Public Sub StartReceiving() Implements IProtocolClient.StartReceiving
        If m_Connection IsNot Nothing Then m_Connection.StartReceiving()
    End Sub

    Public Function GetLocalEndpointUri() As Uri Implements IProtocolClient.GetLocalEndpointUri
        Return If(m_Connection Is Nothing, New Uri("none://"), m_Connection.GetLocalEndpointUri())
    End Function

    Public Function GetRemoteEndpointUri() As Uri Implements IProtocolClient.GetRemoteEndpointUri
        Return If(m_Connection Is Nothing, New Uri("none://"), m_Connection.GetRemoteEndpointUri())
    End Function

    Public MustOverride Sub Submit_Login() Implements IProtocolClient.Submit_Login

#End Region

#Region "Sending and receiving"

    Protected MustOverride Sub ParseBytes(e As TimestampedBytesEventArgs)

    ''' <summary>
    ''' Queues the bytes; the transmit thread sends them once connected.
    ''' </summary>
    Public Sub Submit_Bytes(dataToSend() As Byte) Implements IProtocolClient.Submit_Bytes
        ' The queue is only touched under the write lock, because the transmit thread dequeues
        ' from it under the same lock.
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            m_TransmissionQueue.Enqueue(New TimestampedBytesEventArgs(dataToSend))
            m_ThreadLocker.ExitWriteLock()
        End If
        ' Signalled after the lock is released, because the woken thread needs the write lock to
        ' dequeue.
        m_TransmissionResetEvent.Set()
    End Sub

    ''' <summary>
    ''' Sends at once on the caller's thread, past the queue.
    ''' </summary>
    Protected Sub TransmitNow(e As ReceivedBytesEventArgs)
        ' While disconnected the bytes are dropped, not queued. Bytes sent here can land between
        ' items the transmit thread is sending.
        If m_Connection IsNot Nothing AndAlso m_Connection.Connected Then m_Connection.Transmit(e.Bytes)
    End Sub

    Private Sub StartTransmitThread()
        ' A background thread, so it does not keep the process alive at exit.
        m_TransmitThread = New Thread(AddressOf TransmitBytesLoop) With {.IsBackground = True, .Name = "ByteProtocolClient_TransmitBytesLoop"}
        m_TransmitThread.Start()
    End Sub

    ''' <summary>
    ''' Sends the queue in order while connected, and waits for more otherwise. Ends once
    ''' m_SpindownThreads is set.
    ''' </summary>
    Protected Overridable Sub TransmitBytesLoop()
        Dim noMoreData As Boolean = False
        Do
            Dim txDa As TimestampedBytesEventArgs = Nothing
            Dim conn As IConnection = Nothing
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                ' The spin-down flag is read in the same locked section as the queue, once per
                ' pass.
                noMoreData = m_SpindownThreads
                ' Takes at most one item per pass, and only while connected. While disconnected,
                ' items stay queued in order.
                If m_Connection IsNot Nothing AndAlso m_Connection.Connected AndAlso m_TransmissionQueue.Count > 0 Then
                    txDa = m_TransmissionQueue.Dequeue()
                    conn = m_Connection
                End If
                m_ThreadLocker.ExitWriteLock()
            End If
            If txDa IsNot Nothing Then
                Try
                    ' Sent outside the lock, so Submit_Bytes is not blocked by a slow send. A
                    ' failed send is logged at debug level and that item is gone.
                    conn.Transmit(txDa.Bytes)
                Catch ex As Exception
                    sm_Logger.Log(NLog.LogLevel.Debug, "Transmit failed: " & ex.Message)
                End Try
            ElseIf Not noMoreData Then
                m_TransmissionResetEvent.WaitOne()
            End If
        Loop Until noMoreData
    End Sub

    ''' <summary>
    ''' Ends the transmit thread; bytes still queued are not sent.
    ''' </summary>
    Public Sub StopTransmitting()
        If m_ThreadLocker.TryEnterWriteLock(-1) Then
            ' The pass that first sees this flag can still send one queued item before the loop
            ' ends. The rest stay in the queue.
            m_SpindownThreads = True
            m_ThreadLocker.ExitWriteLock()
        End If
        ' Wakes a waiting transmit thread so it can read the flag and exit.
        m_TransmissionResetEvent.Set()
    End Sub

#End Region

#Region "SAP object"

    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
        ' Changes nothing and returns an empty list, whatever name and value are given.
        Return New List(Of String)
    End Function

    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
        ' All lookups go to the base class's handling.
        Return GetBasePropertyValueByName(propertyName)
    End Function

#End Region

End Class

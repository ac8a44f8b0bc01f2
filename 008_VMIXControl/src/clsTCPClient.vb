' Keeps a TCP client link to the host and port held in the port settings, and rebuilds it when it
' fails or drops. Connect starts an asynchronous connect. On success the callback starts one
' thread that drains a locked send queue and one that reads the stream and reports data. On
' failure a two-second timer calls Connect again. When either thread ends it sets a shared flag,
' and a 250 ms timer picks that up to close the client, clear it and connect anew. Dispose sets a
' flag and stops both timers so none of this restarts.
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Friend Class clsTCPClient
    Inherits clsGenericPort
    Implements IDisposable
    ''' <summary>
    ''' Connect only builds a new client when it finds Nothing here, so the reconnect paths in
    ''' ConnectCallback and timTestOpen clear it first.
    ''' </summary>
    Friend WinsockClient As TcpClient

    Private threadReceive As Thread
    Private streamSocket As NetworkStream
    Private SocketID As Long

    Private threadSend As Thread
    ''' <summary>
    ''' Strings waiting to be written. SendData adds to it under SendLock's writer lock, and the
    ''' send thread empties it under the same lock.
    ''' </summary>
    Friend SendList As New Queue
    Friend SendLock As New ReaderWriterLock
    ''' <summary>
    ''' Set by the send or receive thread as it ends; timTestOpen reads it to tell that the link is
    ''' gone and must be rebuilt.
    ''' </summary>
    Private boolPortErrorOrRemoteClosed As Boolean
    Private boolDisposed As Boolean

    ''' <summary>
    ''' Once connected, this polls every 250 ms for a lost link, while timReconnect retries a failed
    ''' connect after 2000 ms.
    ''' </summary>
    Private WithEvents timTestOpen As New System.Timers.Timer(250)
    Private WithEvents timReconnect As New System.Timers.Timer(2000)

    Friend RemoteHost As String

    Friend Delegate Sub ProcessReceivedData(ByVal strData As String, ByVal lngID As Long)
    Friend ReceivedDataCallback As ProcessReceivedData

    Friend Event RemotePortClosed(ByVal ClientPort As TcpClient)

    Friend Delegate Sub ReportClosedClientConnection(ByVal ClientPort As clsTCPClient)
    Friend ClosedClientReport As ReportClosedClientConnection

    ''' <summary>
    ''' End-of-message pattern. When it is empty or Nothing, the receive thread passes each read on
    ''' raw; otherwise it splits reads into messages on it.
    ''' </summary>
    Friend strEOM As String

    Friend Overrides ReadOnly Property PortState() As String
        Get
            If Not WinsockClient Is Nothing Then
                If WinsockClient.Connected Then
                    ' The status text is followed by a tab and the port settings.
                    Return "TCPClient Connected" & vbTab & PortInfo.PortSettings
                Else
                    Return "TCPClient Not Connected" & vbTab & PortInfo.PortSettings
                End If
            Else
                Return "TCPClient Not Connected" & vbTab & PortInfo.PortSettings
            End If
        End Get
    End Property

    ''' <summary>
    ''' When the settings text differs from the old one, a connected client is closed before Connect
    ''' is called. The state change is reported in every case that gets through without an error.
    ''' </summary>
    Friend Overrides Sub PortInfoChanged(ByVal OldInfo As clsPortInfo)
        Try
            Dim boolNewClient As Boolean
            If Not WinsockClient Is Nothing Then
                If Not WinsockClient.Connected Then boolNewClient = True
                If PortInfo.PortSettings <> OldInfo.PortSettings Then
                    If WinsockClient.Connected Then WinsockClient.Close()
                    Connect()
                End If
            End If

            TripPortStateChanged(PortState, PortInfo.PortID)

        Catch ex As Exception
            Throw New Exception("TCP Client Port Port Info Changed Error - " & Err.Description)
        End Try
    End Sub

    Friend Overrides Property PortOpen() As Boolean
        Get
            Try
                If WinsockClient Is Nothing Then Return False

                If Not WinsockClient.Connected Then
                    Return False
                Else
                    Return True
                End If
            Catch ex As Exception
                Throw New Exception("TCP Client Port Get PortOpen Error - " & Err.Description)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                If Not WinsockClient Is Nothing Then
                    If WinsockClient.Connected Then
                        ' Closing stops timTestOpen first so that its tick does not treat the
                        ' close as a lost link. The state is reported before the client is
                        ' cleared.
                        If Value = False Then
                            timTestOpen.Enabled = False
                            WinsockClient.Close()
                            TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)
                            WinsockClient = Nothing
                        End If
                    Else
                        If Value = True Then
                            Connect()
                        End If
                    End If
                ElseIf Value = True Then
                    Connect()
                End If

            Catch ex As Exception
                Throw New Exception("TCP Client Port PortOpen Error - " & Err.Description)
            End Try
        End Set
    End Property

    Friend Sub Connect()
        Try
            ' A disposed port connects no more, even from a timer tick already under way.
            If WinsockClient Is Nothing AndAlso Not boolDisposed Then
                boolPortErrorOrRemoteClosed = False

                WinsockClient = New TcpClient()
                ' Settings are read as host,port: "server,8099" gives host "server" and port 8099.
                ' Fewer than two parts starts no connect.
                Dim strSettingsArr() As String = Split(PortInfo.PortSettings, ",")

                If strSettingsArr.GetUpperBound(0) < 1 Then Exit Sub
                WinsockClient.BeginConnect(strSettingsArr(0), CInt(strSettingsArr(1)), New AsyncCallback(AddressOf ConnectCallback), Nothing)
            End If
        Catch ex As Exception
            Throw New Exception("TCP Client Port Connect Error - " & Err.Description)
        End Try
    End Sub
    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        Try
            ' BeginConnect has completed by the time this runs, so Connected shows whether it
            ' succeeded. A port disposed meanwhile starts nothing and tries no more: its Dispose
            ' closes the link.
            If boolDisposed Then
            ElseIf WinsockClient.Connected Then
                streamSocket = WinsockClient.GetStream()
                ' Each successful connect starts a new pair of threads over the one stream. They
                ' end on their own when the link drops.
                threadSend = New Thread(New ThreadStart(AddressOf SendThreadEntry))
                threadSend.Start()

                threadReceive = New Thread(New ThreadStart(AddressOf ReceiveThreadEntry))
                threadReceive.Start()
                timTestOpen.Enabled = True
                ' The state is reported before the init data is queued. The send thread, already
                ' running, writes that data on a later pass.
                TripPortStateChanged(PortState, PortInfo.PortID)

                'Send initialization command if applicable
                If PortInfo.PortInitData <> Nothing Then SendData(PortInfo.PortInitData)
            Else
                ' Clearing the client lets Connect build a fresh one when timReconnect fires after
                ' 2000 ms.
                WinsockClient = Nothing
                timReconnect.Enabled = True
            End If
        Catch ex As Exception
            ' A Dispose that closes the link while this runs is no error.
            If Not boolDisposed Then Throw New Exception("TCP Client Port Connect Callback Error - " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Takes over a client that is already connected and starts the same two threads as a
    ''' successful connect; no state change is reported here.
    ''' </summary>
    Friend Sub AcceptConnection(ByRef objClient As TcpClient)
        Try
            If Not objClient Is Nothing Then
                WinsockClient = objClient
                streamSocket = WinsockClient.GetStream()
                threadSend = New Thread(New ThreadStart(AddressOf SendThreadEntry))
                threadSend.Start()
                threadReceive = New Thread(New ThreadStart(AddressOf ReceiveThreadEntry))
                threadReceive.Start()
                timTestOpen.Enabled = True
            End If
        Catch ex As Exception
            Throw New Exception("TCP Client Port Accept Connection Error - " & Err.Description)
        End Try
    End Sub

    Protected Sub SendThreadEntry()
        ' A local copy, so that the socket writes happen outside the lock and SendData is not held
        ' up by a slow write.
        Dim array As New Queue
        Dim strData As String
        Dim eEncoder As New ASCIIEncoding

        ' Any write error ends the thread silently through the empty Catch.
        Try
            While True
                Thread.Sleep(5)
                ' A dropped or cleared link ends the thread and raises the flag that timTestOpen
                ' acts on.
                If WinsockClient Is Nothing Or Not WinsockClient.Connected Then
                    boolPortErrorOrRemoteClosed = True
                    Exit Sub
                End If

                SendLock.AcquireWriterLock(Timeout.Infinite)
                array.Clear()
                For Each strData In SendList
                    array.Enqueue(strData)
                Next
                SendList.Clear()
                SendLock.ReleaseWriterLock()

                For Each strData In array
                    ' ASCII gives one byte per character, so Len(strData) is also the byte count.
                    ' Characters outside ASCII go out as question marks.
                    streamSocket.Write(eEncoder.GetBytes(strData), 0, Len(strData))
                Next
            End While

        Catch
        End Try

    End Sub

    Protected Sub ReceiveThreadEntry()
        ' See if there's any incoming Data.
        Dim strData As String
        ' Visual Basic array bounds make this buffer ReceiveBufferSize + 1 bytes long.
        Dim ReceiveBuffer(WinsockClient.ReceiveBufferSize) As Byte
        Dim intBufferSize As Integer
        Dim sbString As New System.Text.StringBuilder
        Dim strDelimiters() As String
        Dim lngPasses As Integer
        Dim intPass As Integer
        Dim BoolTripOnLastPass As Boolean

        While True
            Try
                ' The buffer's own length: ReceiveBufferSize can grow after the buffer was made.
                intBufferSize = streamSocket.Read(ReceiveBuffer, 0, ReceiveBuffer.Length)

                ' A read of zero bytes means the remote side closed the stream.
                If Not WinsockClient.Connected Or intBufferSize = 0 Then Exit While

                If strEOM <> Nothing Then
                    Try
                        'Put received data in string builder object
                        sbString.Append(System.Text.Encoding.ASCII.GetString(ReceiveBuffer, 0, intBufferSize))
                        ' Data with no EOM in it stays in the builder and is joined with later
                        ' reads until a pattern arrives.
                        strData = sbString.ToString

                        'See if we have an intact delimited string
                        If InStr(strData, strEOM) > 0 Then
                            'We have an EOM(End Of Message) pattern in there somewhere
                            'Clear StringBuilder
                            sbString.Length = 0

                            'Make sure that EOM pattern is not on the end of the string
                            BoolTripOnLastPass = False
                            ' Example with strEOM "|": "A|B|" loses its last "|" to become "A|B",
                            ' splits into A and B, and both are tripped.
                            If Right(strData, Len(strEOM)) = strEOM Then
                                BoolTripOnLastPass = True
                                strData = Left(strData, Len(strData) - Len(strEOM))
                            End If

                            'Trip an event for each delimited string in there
                            strDelimiters = Split(strData, strEOM)
                            ' With "A|B|C" the last piece C has no EOM yet. It goes back into the
                            ' builder for the next read, and only A and B are tripped (lngPasses
                            ' 1).
                            If Not BoolTripOnLastPass Then
                                lngPasses = strDelimiters.GetUpperBound(0) - 1
                                sbString.Append(strDelimiters(strDelimiters.GetUpperBound(0)))
                            Else
                                lngPasses = strDelimiters.GetUpperBound(0)
                            End If

                            ' Each message is passed on with its EOM put back, so "A" is reported
                            ' as "A|".
                            For intPass = 0 To lngPasses
                                'Signal data received
                                TripDataReceived(strDelimiters(intPass) & strEOM, PortInfo.PortID)
                            Next
                        End If

                    Catch ex As Exception
                        'Something weird going on
                        sbString.Length = 0
                    End Try
                Else
                    'Raw data is being fed thru here
                    strData = System.Text.Encoding.ASCII.GetString(ReceiveBuffer, 0, intBufferSize)
                    ' Each read is passed on as it arrived, so one message may be split across
                    ' calls or several joined in one.
                    TripDataReceived(strData, PortInfo.PortID)
                End If

            Catch ex As Exception
                ' A read error while the socket is still connected is ignored and the loop reads
                ' again; only a lost link ends the loop.
                If WinsockClient Is Nothing Then Exit While
                If Not WinsockClient.Client.Connected Then Exit While
            End Try
        End While

        ' Set only once the loop ends, so timTestOpen rebuilds the link after a drop.
        boolPortErrorOrRemoteClosed = True

    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' The timers stop first so that the close is not taken for a lost link and reconnected.
        ' Closing the socket ends the send and receive threads.
        boolDisposed = True
        timTestOpen.Enabled = False
        timReconnect.Enabled = False
        ' Close also ends a connect still under way, so Connected is not asked first.
        If Not WinsockClient Is Nothing Then WinsockClient.Close()
        Finalize()
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub timTestOpen_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timTestOpen.Elapsed
        Try
            ' Order matters here. The timer stops first so that no later tick repeats this. The
            ' flag is cleared, and the client is cleared so that Connect builds a new one.
            If boolPortErrorOrRemoteClosed Then
                timTestOpen.Enabled = False
                boolPortErrorOrRemoteClosed = False
                WinsockClient.Close()
                WinsockClient = Nothing
                Connect()
                TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)
            End If
        Catch ex As Exception
            Throw New Exception("TCP Client Test Open Timer Error - " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Only queues the text. The send thread writes it on its next 5 ms pass once connected; until
    ''' then it waits in the queue.
    ''' </summary>
    Friend Overrides Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)
        Try
            SendLock.AcquireWriterLock(Timeout.Infinite)
            SendList.Enqueue(strData)
            SendLock.ReleaseWriterLock()
        Catch ex As Exception
            Throw New Exception("TCP Client Port SendData Error - " & Err.Description)
        End Try
    End Sub

    Private Sub timReconnect_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timReconnect.Elapsed
        ' Stopped before Connect, so each tick makes a single attempt. A failed attempt enables
        ' the timer again from ConnectCallback.
        timReconnect.Enabled = False
        Connect()
    End Sub
End Class

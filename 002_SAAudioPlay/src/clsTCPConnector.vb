Imports System.Net.Sockets
Imports System.Collections.Queue
Imports System.Timers
Imports System.Text

''' <summary>
''' Wraps one accepted TcpClient with a send thread and a receive thread. Either thread flags
''' closure, and a timer reports it.
''' </summary>
Public Class clsTCPConnector
    Implements IDisposable

    Private WinsockClient As TcpClient
    Private threadReceive As System.Threading.Thread
    Private streamSocket As NetworkStream
    Friend SocketID As Long
    Private threadSend As System.Threading.Thread
    Private SendList As New Queue
    Private SendLock As New System.Threading.ReaderWriterLock
    Private boolPortErrorOrRemoteClosed As Boolean
    ' Set once the socket is closed: a closed socket may still report Connected.
    Private boolClosed As Boolean
    ''' <summary>
    ''' Every 250 ms this checks the closed flag, so close notifications come from the timer thread
    ''' rather than the I/O threads.
    ''' </summary>
    Private WithEvents timTestOpen As New Timers.Timer(250)
    Friend WinsockPort As Integer
    Friend RemoteHost As String
    Friend Delegate Sub ProcessReceivedData(ByVal strData As String, ByVal lngID As Long)
    Friend ReceivedDataCallback As ProcessReceivedData
    Friend Event RemotePortClosed(ByVal ClientPort As TcpClient)
    Friend Delegate Sub ReportClosedClientConnection(ByVal ClientPort As clsTCPConnector)
    Friend ClosedClientReport As ReportClosedClientConnection
    Friend strEOM As String

    Friend Sub Connect()

        If Not WinsockClient Is Nothing Then

        End If

    End Sub

    ''' <summary>
    ''' A Nothing client leaves the connector idle with no threads started. The receive loop reads
    ''' nothing while ReceivedDataCallback is Nothing, so set it, and strEOM, first.
    ''' </summary>
    Friend Sub AcceptConnection(ByRef objClient As TcpClient)

        Try

            'if winsockclient is not nothing then its already connecte to its client

            If Not objClient Is Nothing Then

                WinsockClient = objClient
                ' One stream is shared: the receive thread only reads and the send thread only
                ' writes.
                streamSocket = WinsockClient.GetStream

                'Create the send thread
                threadSend = New System.Threading.Thread(AddressOf SendThreadEntry)
                threadSend.Start()

                'Create the receive thread
                threadReceive = New System.Threading.Thread(AddressOf ReceiveThreadEntry)
                threadReceive.Start()

                'start timer which opens port
                timTestOpen.Enabled = True

            End If

        Catch ex As Exception
            Throw New Exception("TCP Connector AcceptConnection Error - " & Err.Description)
        End Try

    End Sub

    Protected Sub SendThreadEntry()
        'creates sending queue for this client which retains the data to be sent until the 
        'network communication thread polls and sends the data.

        Dim SendTempList As New Queue
        Dim StringToSend As String
        Dim Chosen As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding
        Dim exError As Exception

        Try
            Do While True

                'thread sleeps for 5 milliseconds every iteration to give resources to other threads
                Threading.Thread.Sleep(5)

                'if winsockclient is nolonger connected then exit the infinite loop and close the connection
                If boolClosed Or WinsockClient Is Nothing Or WinsockClient.Connected = False Then
                    boolPortErrorOrRemoteClosed = True
                    Exit Sub
                End If


                'the following operations lock/unlock the 
                'This is used to temporarily store send data to minimize the time which the locks are held
                SendLock.AcquireWriterLock(-1)

                SendTempList.Clear()

                'move entries from SendList to SendTempList

                Dim TmpStr As String
                For Each TmpStr In SendList
                    SendTempList.Enqueue(TmpStr)
                Next

                'clear SendList

                SendList.Clear()
                SendLock.ReleaseWriterLock()

                For Each StringToSend In SendTempList
                    ' ASCII gives one byte per character, so Len equals the byte count.
                    streamSocket.Write(Chosen.GetBytes(StringToSend), 0, Len(StringToSend))
                Next StringToSend

            Loop
        Catch ex As Exception

        End Try

    End Sub

    Protected Sub ReceiveThreadEntry()

        'creates receive queueu for the winsock connection which retains the received data for
        'polling information.

        Dim iUpper As Integer
        Dim strBuff() As String
        Dim ReceivedBytes As Integer
        Dim i As Integer
        Dim MyByt() As Byte
        Dim boolEndsInEOM As Boolean
        Dim sbMyStr As New System.Text.StringBuilder
        Dim TmpStr As String
        ' VB array bounds are upper bounds, so this holds ReceiveBufferSize + 1 bytes. Reads fill
        ' at most ReceiveBufferSize.
        MyByt = New [Byte](WinsockClient.ReceiveBufferSize) {}
        'process when port is not closed
        While (True)
            If ReceivedDataCallback Is Nothing Then

            Else
                ' Read any data coming from the socket
                Try


                    ' Read blocks until data arrives. A result of 0 bytes means the remote end
                    ' closed.
                    ReceivedBytes = streamSocket.Read(MyByt, 0, WinsockClient.ReceiveBufferSize)
                    'Retrieve number of characters in the Buffer
                    If (WinsockClient.Connected = False) Or (ReceivedBytes = 0) Then
                        'port has been closed from remote location so set out of loop flag to true
                        Exit While
                    End If

                    ' In VB an empty string equals Nothing, so an empty marker also selects the
                    ' raw pass-through path.
                    If strEOM <> Nothing Then
                        'port has defined EOM, loop for data until EOM is received

                        'build data into string builder

                        Try
                            sbMyStr.Append(System.Text.Encoding.ASCII.GetString(MyByt, 0, ReceivedBytes))

                            TmpStr = sbMyStr.ToString

                            ' Text without a marker stays in the builder until a later read
                            ' completes it.
                            If InStr(TmpStr, strEOM) > 0 Then
                                sbMyStr.Length = 0 'clear the contents of the string builder
                                'At least one EOM is in the buffer

                                'set flag for last loop

                                boolEndsInEOM = False

                                If Right(TmpStr, Len(strEOM)) = strEOM Then
                                    'since last two teste characters are crlf then buffer must end with EOM
                                    'Therefore no data follows last EOM so set flag for that condition
                                    'so loop know to clear the SBMYSTR if entire string is processed.
                                    boolEndsInEOM = True

                                    'then strip the EOM from the string then split into multiple strings 
                                    'if more than one EOM
                                    TmpStr = Left(TmpStr, Len(TmpStr) - Len(strEOM))
                                End If

                                ' Example with vbCrLf as marker: "A{CrLf}B{CrLf}C" splits to A, B,
                                ' C; A and B are delivered and C is kept. "A{CrLf}B{CrLf}" is
                                ' trimmed first, so A and B are both delivered.
                                strBuff = Split(TmpStr, strEOM)

                                If boolEndsInEOM = False Then
                                    'since the last split item is incomplete, save it to the string builder 
                                    'and then skip processing of last item in split
                                    iUpper = strBuff.GetUpperBound(0) - 1
                                    sbMyStr.Append(strBuff(strBuff.GetUpperBound(0)))

                                    
                                Else
                                    iUpper = strBuff.GetUpperBound(0)
                                    
                                End If


                                For i = 0 To iUpper
                                    ' Ok have WinsockConnecter do something with the data
                                    ReceivedDataCallback.Invoke(strBuff(i) & strEOM, SocketID)
                                Next i


                            End If

                        Catch

                            'if an error occures then assure that the stringbuilder is cleared
                            sbMyStr.Length = 0
                        End Try
                    Else

                        ' there is no EOM for this port so just pass characters into inputbuffer

                        Dim strToss As String = System.Text.Encoding.ASCII.GetString(MyByt, 0, ReceivedBytes)
                        ' Without a marker, text is delivered chunk by chunk as read. One message
                        ' may span several callbacks or share one.
                        ReceivedDataCallback.Invoke(strToss, SocketID)
                    End If

                Catch
                    'exits loop if connection loop    
                    If boolClosed OrElse Not WinsockClient.Client.Connected Then
                        ' A read error while the socket still reports connected loops back and
                        ' reads again.
                        Exit While
                    End If
                End Try
            End If

        End While

        'port has been closed from remote location so set out of loop flag to true

        boolClosed = True
        WinsockClient.Close()
        boolPortErrorOrRemoteClosed = True

    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Closing the socket ends both threads.
        Try
            boolClosed = True
            If Not WinsockClient Is Nothing Then WinsockClient.Close()
        Catch ex As Exception
        End Try
        Finalize()
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub timTestOpen_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timTestOpen.Elapsed
        Try
            If boolPortErrorOrRemoteClosed = True Then
                'stop timer from further elapsing
                timTestOpen.Enabled = False
                'set Port OrRemoteClosed readonly property to false so next retry attempt will work
                boolPortErrorOrRemoteClosed = False
                ' RemotePortClosed is raised before ClosedClientReport is invoked.
                RaiseEvent RemotePortClosed(WinsockClient)

                If ClosedClientReport Is Nothing Then

                Else
                    ClosedClientReport.Invoke(Me)
                End If

            End If
        Catch ex As Exception
            Throw New Exception("TCP Connector Test Open Timer Error - " & Err.Description)
        End Try
    End Sub

    Friend Sub SendData(ByVal strData As String)
        'sends data. the byte result of current encoding type is simply put on the stack to be processed
        'later by the send thread as a convenience for the user.

        Try
            ' Waits up to 100 ms. On timeout the lock raises an ApplicationException, rethrown
            ' below, and strData is not queued.
            SendLock.AcquireWriterLock(100)
            SendList.Enqueue(strData)
            SendLock.ReleaseWriterLock()

        Catch ex As Exception
            Throw New Exception("TCP Connector SendData Error - " & Err.Description)

        End Try

    End Sub

    Friend Function GetRemoteAddress() As String
        ' Needs a client stored by AcceptConnection. The result is the remote endpoint as text,
        ' address and port.
        Return WinsockClient.Client.RemoteEndPoint.ToString
    End Function

End Class

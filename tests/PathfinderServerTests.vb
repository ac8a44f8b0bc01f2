Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports SeltaVo.Pathfinder
Imports SeltaVo.Pathfinder.DeviceManagement.Devices.TORVAVO
Imports SeltaVo.Pathfinder.Sap2

''' <summary>
''' The core server's start (PathfinderCoreServer) on a loopback port, talked to over TCP.
''' Part of PathfinderSapTests, so both share the process-wide data directory and never run at once.
''' </summary>
Partial Public Class PathfinderSapTests

    ''' <summary>
    ''' Binding port 0 lets the system choose a free port, which is read back and released; it is
    ''' free only at that moment.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' A raw TCP client that reads the server's replies line by line.
    ''' </summary>
    Private Class LineClient
        Implements IDisposable
        Private ReadOnly m_Socket As Socket
        ''' <summary>
        ''' Holds text received after the last complete line, including any part line.
        ''' </summary>
        Private m_Pending As String = String.Empty

        Public Sub New(port As Integer, Optional localAddress As IPAddress = Nothing)
            ' Without a local address the client binds to loopback and counts as local.
            m_Socket = ConnectFrom(If(localAddress, IPAddress.Loopback), port)
        End Sub

        Public Sub Send(text As String)
            ' ASCII encoding, so any non-ASCII character is sent as '?'.
            m_Socket.Send(System.Text.Encoding.ASCII.GetBytes(text))
        End Sub

        Public Function ReadLine() As String
            Dim buffer(4095) As Byte
            ' One Receive can bring several lines or part of one: "indi NONE" & vbCrLf & "indi De"
            ' returns "indi NONE" and keeps "indi De" for the next call.
            Do Until m_Pending.Contains(vbCrLf)
                Dim count As Integer = m_Socket.Receive(buffer)
                ' Zero bytes means the server closed the connection; Nothing is returned and the
                ' pending text is kept.
                If count = 0 Then Return Nothing
                m_Pending &= System.Text.Encoding.ASCII.GetString(buffer, 0, count)
            Loop
            Dim line As String = m_Pending.Substring(0, m_Pending.IndexOf(vbCrLf))
            ' Adding 2 skips the CRLF that ends the line.
            m_Pending = m_Pending.Substring(line.Length + 2)
            Return line
        End Function

        ''' <summary>
        ''' Sends a get of Devices#0 Ping and reads up to its answer, so everything sent before
        ''' it has been handled.
        ''' </summary>
        Public Function ReadUntilPong() As List(Of String)
            ' The server answers in order, so when the pong arrives every earlier message has been
            ' handled.
            Send("get Devices#0 Ping" & vbCrLf)
            Dim lines As New List(Of String)
            Do
                lines.Add(ReadLine())
            Loop Until lines.Last() = "indi Devices#0 Ping=Pong"
            ' The pong itself is dropped, so only the lines before it are returned.
            lines.RemoveAt(lines.Count - 1)
            Return lines
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Socket.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Runs test against a core started as the server's start does, on a free loopback port.
    ''' </summary>
    Private Shared Sub WithCore(test As Action(Of Integer, PathfinderCore))
        Dim port As Integer = FreePort()
        ' Starts the core the way the server's start does, with an "address:port" string and the
        ' shared data folder.
        Dim core As PathfinderCore = PathfinderCoreServer.CoreServer.Start("127.0.0.1:" & port, sm_DataDir)
        ' The listener opens its port on its own thread; a client that comes sooner is refused.
        WaitFor(Function() NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners().Any(Function(e) e.Port = port))
        Try
            test(port, core)
        Finally
            ' Stopped in Finally, so a failed test does not leave the port open.
            core.StopListeners()
        End Try
    End Sub

    ''' <summary>
    ''' Polls every 10 ms for up to 5 seconds; the final Assert checks once more, so a condition
    ''' that never holds fails the test.
    ''' </summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim until As DateTime = DateTime.Now.AddSeconds(5)
        Do Until condition() OrElse DateTime.Now > until
            Thread.Sleep(10)
        Loop
        Assert.True(condition())
    End Sub

    <Fact>
    Public Sub LocalTcpClientIsServedWithoutLogin()
        WithCore(Sub(port, core)
            Using client As New LineClient(port)
                client.Send("get Devices#0 Ping" & vbCrLf)
                ' A loopback client is answered straight away, with no login step.
                Assert.Equal("indi Devices#0 Ping=Pong", client.ReadLine())
                client.Send("get Devices#0 AllServicesLoaded" & vbCrLf)
                Assert.Equal("indi Devices#0 AllServicesLoaded=True", client.ReadLine())
            End Using
        End Sub)
    End Sub

    <Fact>
    Public Sub SubscriberOnOneConnectionSeesTheSetOfAnother()
        WithCore(Sub(port, core)
            Using setter As New LineClient(port), watcher As New LineClient(port)
                setter.Send("init Users#0.SapUser username=fay, password=first" & vbCrLf)
                setter.ReadUntilPong()
                watcher.Send("sub Users#0.SapUser#fay" & vbCrLf)
                ' Both pongs make sure the user exists and the subscription is in place before the
                ' set is sent.
                watcher.ReadUntilPong()

                setter.Send("set Users#0.SapUser#fay Password=second $ACK" & vbCrLf)
                Assert.Equal("ack Users#0.SapUser#fay Password=second", setter.ReadLine())
                ' The watcher sees the stored password as a quoted $2y$ hash, not the plain text.
                Assert.StartsWith("indi Users#0.SapUser#fay Password=""$2y$", watcher.ReadLine())
            End Using
        End Sub)
    End Sub

    <Fact>
    Public Sub SapClientLogsInAndReceivesItsRepliesInOrder()
        WithCore(Sub(port, core)
            Dim client As New SapClient(IPAddress.Loopback, port, New SapProtocolSettings())
            Dim connected As New List(Of Boolean)
            Dim received As New List(Of String)
            ' Records each Connected value in order, so the test can check the exact sequence.
            AddHandler client.ConnectedChanged, Sub(s, e) connected.Add(e.Connected)
            AddHandler client.MessageRx, Sub(s, e)
                    SyncLock received
                        received.Add(e.Message.ToString().TrimEnd())
                    End SyncLock
                End Sub
            client.ConnectBlocking()
            Assert.Equal({True}, connected)
            ' The init gives no reply, which is why four replies are awaited for the five messages
            ' sent.
            client.Submit_Message(SapMessage.Parse("init Users#0.SapUser username=gus, password=pw, passwordIsHash=False, isAdmin=True, securityPaths=._5, menuitems=Devices" & vbCrLf))
            ' The $TRXI value sent with the login comes back on its ack.
            client.Submit_Message(SapMessage.Parse("login . user=gus, password=pw $TRXI=7" & vbCrLf))
            For Each line In {"get Devices#0 Ping", "get Devices#0 AllServicesLoaded", "get Nowhere#1"}
                client.Submit_Message(SapMessage.Parse(line & vbCrLf))
            Next
            WaitFor(Function() received.Count >= 4)
            ' The replies arrive in the order the messages were submitted.
            Assert.Equal({"ack . logged=TRUE $TRXI=7", "indi Devices#0 Ping=Pong", "indi Devices#0 AllServicesLoaded=True", "indi NONE"}, received)
            client.DisconnectBlocking()
        End Sub)
    End Sub

    <Fact>
    Public Sub SapClientReportsALostConnectionAndARefusedOne()
        WithCore(Sub(port, core)
            Dim client As New SapClient(IPAddress.Loopback, port, New SapProtocolSettings())
            Dim connected As New List(Of Boolean)
            Dim lost As Integer = 0
            AddHandler client.ConnectedChanged, Sub(s, e) connected.Add(e.Connected)
            AddHandler client.Connection_Lost, Sub(s, e) Interlocked.Increment(lost)
            client.ConnectBlocking()
            ' Waits until the server counts this client, so stopping the listeners has a
            ' connection to drop.
            WaitFor(Function() core.Interpreter.Clients.Count = 1)

            ' With disconnectClients set, the open connection is cut, which should raise
            ' Connection_Lost once and report Connected as False.
            core.StopListeners(disconnectClients:=True)
            WaitFor(Function() lost = 1)
            Assert.Equal({True, False}, connected)
            Assert.False(client.Connected)

            Dim refused As Integer = 0
            ' A fresh free port has no listener, so the connection is refused.
            Dim nobody As New SapClient(IPAddress.Loopback, FreePort(), New SapProtocolSettings())
            AddHandler nobody.Connection_Refused, Sub(s, e) Interlocked.Increment(refused)
            nobody.ConnectBlocking()
            ' ConnectBlocking returns only after the refusal, so the count can be checked at once.
            Assert.Equal(1, refused)
            Assert.False(nobody.Connected)
        End Sub)
    End Sub

    <Fact>
    Public Sub ListenersStopAndStartAgain()
        WithCore(Sub(port, core)
            Using client As New LineClient(port)
                client.ReadUntilPong()
            End Using
            core.StopListeners()
            ' Once stopped, nothing accepts connections on the port.
            Assert.Throws(Of SocketException)(Sub() Call New TcpClient().Connect(IPAddress.Loopback, port))

            core.StartListeners()
            Using client As New LineClient(port)
                ' Empty shows a new connection receives nothing before its own pong.
                Assert.Empty(client.ReadUntilPong())
            End Using
        End Sub)
    End Sub

    <Fact>
    Public Sub SplitAndJoinedMessagesAreEachHandledOnce()
        WithCore(Sub(port, core)
            Using client As New LineClient(port)
                ' The pauses make the pieces arrive as separate reads: a message cut mid-word,
                ' then its end joined with a whole message and the start of a third.
                client.Send("get Devi")
                Thread.Sleep(100)
                client.Send("ces#0 AllServicesLoaded" & vbCrLf & "get Nowhere#1" & vbCrLf & "get Devices#0 AllServ")
                Thread.Sleep(100)
                client.Send("icesLoaded" & vbCrLf)
                ' Each message is answered exactly once and in order, however it was split across
                ' reads.
                Assert.Equal({"indi Devices#0 AllServicesLoaded=True", "indi NONE", "indi Devices#0 AllServicesLoaded=True"}, client.ReadUntilPong())
            End Using
        End Sub)
    End Sub

End Class

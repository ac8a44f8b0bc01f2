Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports SeltaVo.Pathfinder.PcpComConversion

''' <summary>
''' 001: the PcpConnector as its COM host drives it. The connector always dials port
''' 9600, so each test has its own loopback addresses 127.0.197.x; a server there is a TCP listener
''' that accepts (the connector's login gets no answer), an address with none refuses.
''' </summary>
Public Class PcpConnectorTests

    Private Class Host
        Implements IDisposable
        Public WithEvents Connector As PcpConnector = CreateObject("SeltaVo.PcpConnector")
        Public ReadOnly Events As New BlockingCollection(Of String)
        Public ReadOnly Debug As New ConcurrentQueue(Of String)

        Private Sub Connector_ConnectedChanged(connected As Boolean) Handles Connector.ConnectedChanged
            Events.Add("Connected " & connected)
        End Sub
        Private Sub Connector_HuntSwitched(ip As String, name As String) Handles Connector.HuntSwitched
            Events.Add("Hunt " & ip)
        End Sub
        Private Sub Connector_MessageToClient(message As String) Handles Connector.MessageToClient
            Events.Add("Message " & message)
        End Sub
        Private Sub Connector_DebugMessage(message As String) Handles Connector.DebugMessage
            Debug.Enqueue(message)
        End Sub

        ''' <summary>
        ''' The next count events, sorted: a hunt step's HuntSwitched and the ConnectedChanged of
        ''' its connection come on different threads, in either order.
        ''' </summary>
        Public Function Take(count As Integer) As List(Of String)
            Dim taken As New List(Of String)
            Dim item As String = Nothing
            Do While taken.Count < count AndAlso Events.TryTake(item, 10000)
                taken.Add(item)
            Loop
            taken.Sort(StringComparer.Ordinal)
            Return taken
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Connector.ShutDown()
        End Sub
    End Class

    Private Shared Function Server(ip As String) As TcpListener
        Dim listener As New TcpListener(IPAddress.Parse(ip), 9600)
        listener.Start()
        Return listener
    End Function

    ''' <summary>
    ''' The host hunts over the one server, as user ann, and is connected; the server's end.
    ''' </summary>
    Private Shared Function Hunting(host As Host, server As TcpListener, password As String) As Socket
        Dim ip As String = CType(server.LocalEndpoint, IPEndPoint).Address.ToString
        host.Connector.AddServerToHunt(ip)
        host.Connector.StartHunting("ann", password)
        Assert.Equal({"Connected True", "Hunt " & ip}, host.Take(2))
        Return server.AcceptSocket()
    End Function

    Private Shared Function Frame(command As Integer, data As String, Optional routerId As String = "0001") As String
        Return Chr(2) & Chr(2) & Chr(command) & routerId & "00000000" & data & Chr(3) & Chr(3)
    End Function

    <Fact>
    Public Sub Hunt_TriesTheServerThatRefusesThenConnectsToTheNext()
        Dim alive = Server("127.0.197.2")
        Using host As New Host
            ' The direction is random; either way the first try refuses.
            For Each ip In {"127.0.197.1", "127.0.197.2", "127.0.197.3"}
                host.Connector.AddServerToHunt(ip)
            Next
            host.Connector.StartHunting("ann", "pw")
            Assert.Contains(host.Take(1).Single, {"Hunt 127.0.197.1", "Hunt 127.0.197.3"})
            Assert.Equal({"Connected True", "Hunt 127.0.197.2"}, host.Take(2))
        End Using
        alive.Stop()
    End Sub

    <Fact>
    Public Sub RefusedLogin_MovesTheHuntOn()
        Dim refusing = Server("127.0.197.11")
        Using host As New Host, socket = Hunting(host, refusing, "wrong")
            socket.Send(Text.Encoding.ASCII.GetBytes("login failed" & vbCrLf))
            ' Its only server refused: the round is over and the hunt pauses.
            Assert.Equal({"Connected False", "Hunt Paused"}, host.Take(2))
        End Using
        refusing.Stop()
    End Sub

    <Fact>
    Public Sub StartConnect_ConnectsToOneServer_AndDisconnect()
        Dim alive = Server("127.0.197.4")
        Using host As New Host
            host.Connector.StartConnect("127.0.197.4", "ann", "pw")
            Assert.Equal({"Connected True", "Hunt 127.0.197.4"}, host.Take(2))
            host.Connector.Disconnect()
            Assert.Equal({"Connected False"}, host.Take(1))
        End Using
        alive.Stop()
    End Sub

    <Fact>
    Public Sub LostServer_HuntsOn_ForceNextHuntMovesAtOnce_StopHuntingStops()
        Dim first = Server("127.0.197.5"), second = Server("127.0.197.6")
        Using host As New Host
            host.Connector.AddServerToHunt("127.0.197.5")
            host.Connector.AddServerToHunt("127.0.197.6")
            host.Connector.StartHunting("ann", "pw")
            Dim firstIp As String = host.Take(2).Last.Substring(5)
            Dim secondIp As String = If(firstIp = "127.0.197.5", "127.0.197.6", "127.0.197.5")
            ' The server closes the connection: the hunt goes on to the other one.
            Dim socket = If(firstIp = "127.0.197.5", first, second).AcceptSocket()
            socket.Close()
            Assert.Equal({"Connected False", "Connected True", "Hunt " & secondIp}, host.Take(3))

            ' The round is over, yet a forced hunt skips the pause.
            host.Connector.ForceNextHunt()
            Assert.Equal({"Connected False", "Connected True", "Hunt " & firstIp}, host.Take(3))

            host.Connector.StopHunting()
            Assert.Equal({"Connected False"}, host.Take(1))
            Dim more As String = Nothing
            Assert.False(host.Events.TryTake(more, 500), more)
        End Using
        first.Stop()
        second.Stop()
    End Sub

    <Fact>
    Public Sub HuntList_IgnoresRepeatsAndNonAddresses_RemoveAndClear()
        Using host As New Host
            For Each ip In {"127.0.197.7", "127.0.197.7", "not an address", "127.0.197.8"}
                host.Connector.AddServerToHunt(ip)
            Next
            host.Connector.RemoveServerFromHunt("127.0.197.8")
            host.Connector.StartHunting("ann", "pw")
            ' One server left: after its refusal the round is over and the hunt pauses.
            Assert.Equal({"Hunt 127.0.197.7", "Hunt Paused"}, host.Take(2))
        End Using
        Using host As New Host
            host.Connector.AddServerToHunt("127.0.197.7")
            host.Connector.ClearServerHuntList()
            host.Connector.StartHunting("ann", "pw")
            Threading.SpinWait.SpinUntil(Function() host.Debug.Contains("NextHuntFunctionCompleted"), 5000)
            Assert.Empty(host.Events)
        End Using
    End Sub

    <Fact>
    Public Sub FailuresDuringThePause_WaitForThePausedHunt()
        Using host As New Host
            host.Connector.AddServerToHunt("127.0.197.10")
            ' The pause may fall to the thread that starts the hunt, so that is not this one.
            Task.Run(Sub() host.Connector.StartHunting("ann", "pw"))
            Assert.Equal({"Hunt 127.0.197.10", "Hunt Paused"}, host.Take(2))
            host.Connector.ForceNextHunt()
            host.Connector.ForceNextHunt()
            Dim more As String = Nothing
            Assert.False(host.Events.TryTake(more, 1000), more)
        End Using
    End Sub

    <Fact>
    Public Sub PcpLoginAndRouterList_ComeBackAsMessagesToClient()
        ' The core server with the routing-server stand-in, in its own process, and a user made over SAP.
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Dim data As String = IO.Path.Combine(IO.Path.GetTempPath(), "pcp-connector-tests-" & Process.GetCurrentProcess.Id)
        Dim core = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" 127.0.197.10:9600 ""{1}"" ""{2}""", IO.Path.Combine(here, "PathfinderCoreServer.exe"), data, IO.Path.Combine(here, "routing.txt"))) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Try
            core.StandardOutput.ReadLine()
            Dim sap As New TcpClient
            Threading.SpinWait.SpinUntil(Function()
                                             Try
                                                 sap.Connect("127.0.197.10", 9600)
                                             Catch ex As SocketException
                                                 Threading.Thread.Sleep(100)
                                             End Try
                                             Return sap.Connected
                                         End Function, 5000)
            Using sap
                Dim init As Byte() = Text.Encoding.ASCII.GetBytes("init Users#0.SapUser username=op, password=pw, passwordIsHash=False, isAdmin=True, securityPaths=._5, menuitems=Devices" & vbCrLf & "get Users#0.SapUser#op Password" & vbCrLf)
                sap.GetStream.Write(init, 0, init.Length)
                sap.GetStream.ReadTimeout = 5000
                Assert.StartsWith("indi Users#0.SapUser#op Password=", New IO.StreamReader(sap.GetStream).ReadLine())
            End Using
            Using host As New Host
                ' Hunting: a server that reports itself not ready for clients would be left at once.
                host.Connector.AddServerToHunt("127.0.197.10")
                host.Connector.StartHunting("op", "pw")
                Assert.Equal({"Connected True", "Hunt 127.0.197.10"}, host.Take(2))
                host.Connector.SendPcpMessageToCore(Frame(40, "op" & Chr(30) & Chr(30) & "pw"))
                Assert.Equal({"Message " & Frame(40, "2", "0000")}, host.Take(1))
                ' The router list fills as the emulator syncs.
                Dim reply As String = String.Empty
                Dim until As DateTime = DateTime.Now.AddSeconds(10)
                Do Until reply.Contains("Virtual") OrElse DateTime.Now > until
                    host.Connector.SendPcpMessageToCore(Frame(41, String.Empty))
                    reply = host.Take(1).SingleOrDefault
                Loop
                Assert.Equal("Message " & Frame(41, "1_Studio|||Studio A router" & SeltaVo.Pathfinder.PCPConversion.PcpCommand.sm_End255 & "2_Virtual|||Virtual router", "0000"), reply)
            End Using
        Finally
            core.Kill()
            core.WaitForExit()
            IO.Directory.Delete(data, True)
        End Try
    End Sub

    <Fact>
    Public Sub ShutDown_EndsConnectionAndEmulator_DebugMessagesOfBoth()
        Dim listener = Server("127.0.197.9")
        Using host As New Host
            Dim socket = Hunting(host, listener, "pw")
            ' The emulator answers a ping and reports a command it does not know.
            host.Connector.SendPcpMessageToCore(Frame(37, String.Empty) & Frame(99, String.Empty))
            Assert.Equal({"Message " & Frame(37, String.Empty)}, host.Take(1))
            Threading.SpinWait.SpinUntil(Function() host.Debug.Any(Function(m) m.StartsWith("PCP command not handled")), 5000)
            Assert.Contains("NextHuntStarted", host.Debug)
            Assert.Contains(host.Debug, Function(m) m.StartsWith("PCP command not handled"))

            host.Connector.ShutDown()
            socket.ReceiveTimeout = 5000
            Dim buffer(4095) As Byte
            Do While socket.Receive(buffer) > 0
            Loop
            host.Connector.SendPcpMessageToCore(Frame(37, String.Empty))
            Dim more As String = Nothing
            Assert.False(host.Events.TryTake(more, 500), more)
        End Using
        listener.Stop()
    End Sub

End Class

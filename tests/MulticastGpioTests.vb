Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports MulticastGpioHome
Imports SeltaVo.Pathfinder
Imports SeltaVo.Pathfinder.MulticastGpio
Imports SeltaVo.Pathfinder.Net.Rudp
Imports SeltaVo.Pathfinder.Net.Rudp.CMessage2
Imports SeltaVo.Pathfinder.Sap2

''' <summary>
''' The multicast GPIO process (006) run from its Main against the home stand-in, one test a behaviour.
''' Multicast stays on this machine: .ci/run routes 239.192.0.0/16 to the loopback device. Main
''' keeps one process-wide instance, so these tests run one after another (one class); home's core
''' server keeps its data in the process-wide data directory, so they share a collection with 005's.
''' </summary>
<Collection("PathfinderCore data directory")>
Public Class MulticastGpioTests
    ''' <summary>
    ''' The ports of the two kinds of interpreter home can init: NODEPORT for nodes, CONSOLEPORT for
    ''' consoles; each Console binds one of them.
    ''' </summary>
    Private Const NODEPORT As Integer = 2055, CONSOLEPORT As Integer = 2060
    ''' <summary>
    ''' The one timeout for every wait in these tests, including Join and the deadline in
    ''' Console.Receive.
    ''' </summary>
    Private Shared ReadOnly sm_Wait As TimeSpan = TimeSpan.FromSeconds(5)
    ''' <summary>
    ''' Made once for the process, with a GUID in N format, so each test run gets a new folder;
    ''' every Run's home shares it.
    ''' </summary>
    Private Shared ReadOnly sm_DataDir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "pf006-" & Guid.NewGuid().ToString("N"))).FullName
    ''' <summary>
    ''' The GPO and GPI of channel 1 under port 1 of interpreter 0, the objects InitChannelOne
    ''' creates.
    ''' </summary>
    Private Shared ReadOnly sm_Gpo1 As String = HomeStandIn.DataPath(0) & ".MulticastGpioPort#1.Gpo#1"
    Private Shared ReadOnly sm_Gpi1 As String = HomeStandIn.DataPath(0) & ".MulticastGpioPort#1.Gpi#1"

    ''' <summary>Home on its own port, Main running against it, the manager's init acknowledged.</summary>
    Private Class Run
        Implements IDisposable
        Public ReadOnly Home As HomeStandIn
        Public ReadOnly Main As Thread
        Public ReadOnly Ack As SapMessage

        Public Sub New(ParamArray login() As String)
            ' Binding port 0 lets the system pick a free port; the listener is stopped so home can
            ' bind that port next.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)                   ' a free port of its own
            probe.Start()
            Dim port As Integer = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            Home = New HomeStandIn(port, sm_DataDir)
            ' Main gets the host, the probed port and any login arguments; the thread is a
            ' background one, so a Main that never returns cannot keep the test process alive.
            Main = New Thread(Sub() MulticastGpioManagement.Main({"-h", "127.0.0.1", "--port=" & port}.Concat(login).ToArray())) With {.IsBackground = True}
            Main.Start()
            ' The message carries Main's state and the exit code, so a Main that stopped early is
            ' told apart from one that never reached home.
            Assert.True(Home.WaitForProcess(sm_Wait), "no process; Main alive: " & Main.IsAlive & ", exit code: " & Environment.ExitCode)
            ' Home inits the manager; the constructor returns only after the process acknowledges,
            ' and keeps that ack for the first test.
            Home.InitManager()
            Ack = Home.WaitFor(Function(m) m.Operation = "ack", sm_Wait)
        End Sub

        ''' <summary>One interpreter on group:2055 with channel 1, not silent.</summary>
        Public Sub InitChannelOne(group As String)
            Home.InitInterpreter(0, group, NODEPORT)
            Home.InitPort(0, 1, False)
            ' The process answering a get for channel 1's GPO shows the interpreter and port exist
            ' before the test goes on.
            Home.Send("get " & sm_Gpo1)
            Assert.NotNull(Home.WaitFor(Function(m) m.ObjectPath = sm_Gpo1, sm_Wait))
        End Sub

        ''' <summary>Subscribes home to path; the answer to a get after it shows the process has it.</summary>
        Public Sub Subscribe(path As String)
            Home.Send("sub " & path)
            ' The get is sent after the sub on the same connection, so its answer shows the sub
            ' has been handled.
            Home.Send("get " & path)
            Assert.NotNull(Home.WaitFor(Function(m) m.ObjectPath = path, sm_Wait))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Shutdown runs only while Main still runs, as a test may already have shut it down;
            ' Join waits at most sm_Wait.
            If Main.IsAlive Then MulticastGpioManagement.Shutdown()
            Main.Join(sm_Wait)
            Home.Dispose()
            ' Main sets the process-wide exit code; resetting it keeps one test's code out of the
            ' next test's assertions.
            Environment.ExitCode = 0
        End Sub
    End Class

    ''' <summary>A console or node on the group: sends and receives RUDP packets with a CMessage2.</summary>
    Private Class Console
        Implements IDisposable
        Private ReadOnly m_Socket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Private ReadOnly m_Group As IPAddress
        Private ReadOnly m_Port As Integer

        Public Sub New(group As String, Optional port As Integer = NODEPORT)
            m_Group = IPAddress.Parse(group)
            m_Port = port
            ' ReuseAddress is set before Bind so more than one socket on this machine can bind the
            ' same port.
            m_Socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            ' Bound to every address on the port and then joined to the group, so the socket takes
            ' any datagram to that port; Receive filters by tag.
            m_Socket.Bind(New IPEndPoint(IPAddress.Any, port))
            m_Socket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, New MulticastOption(m_Group))
            ' Each Socket.Receive call blocks at most five seconds.
            m_Socket.ReceiveTimeout = 5000
        End Sub

        ''' <summary>A pin item: tag {0, channel high, channel low, circuit}, one raw byte.</summary>
        Public Shared Function Pin(channel As Short, circuit As Byte, data As Byte) As CMessage2Item
            ' Channel 258 splits into the bytes 1 and 2, giving the tag {0, 1, 2, circuit};
            ' circuit numbers follow the tests' comments, such as 12 for GPI pin 2.
            Return New CMessage2Item With {.ItemTag = {0, CByte(channel >> 8), CByte(channel And &HFF), circuit}, .DataType = ItemDataTypes.ByteArray, .Data = {data}}
        End Function

        Public Sub Send(tag As String, ParamArray items() As CMessage2Item)
            Dim message As New CMessage2 With {.MessageTag = Text.Encoding.ASCII.GetBytes(tag)}
            message.Items.AddRange(items)
            ' The CMessage2 bytes become the payload of one RUDP packet, sent as a single datagram
            ' to the group and port.
            Dim packet As New RudpPacket With {.Payload = message.ToBytes()}
            m_Socket.SendTo(packet.ToBytes(), New IPEndPoint(m_Group, m_Port))
        End Sub

        ''' <summary>The next message on the group with this tag, skipping others.</summary>
        Public Function Receive(tag As String) As CMessage2
            ' A 65536-byte buffer (VB's bound is the last index) holds any UDP datagram whole.
            Dim buffer(65535) As Byte
            Dim until As DateTime = DateTime.UtcNow + sm_Wait
            While DateTime.UtcNow < until
                Dim count As Integer = m_Socket.Receive(buffer)
                ' Only the count bytes received form the packet; the rest of the buffer may hold
                ' bytes of earlier datagrams.
                Dim packet As RudpPacket = RudpPacket.FromBytes(buffer.Take(count).ToArray())
                ' Payloads that do not parse as a CMessage2 give Nothing and are skipped, like
                ' messages with another tag.
                Dim message As CMessage2 = TryCast(packet.ParsedPayload, CMessage2)
                If message IsNot Nothing AndAlso Text.Encoding.ASCII.GetString(message.MessageTag) = tag Then Return message
            End While
            ' Nothing once sm_Wait has passed without a matching message.
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Socket.Close()
        End Sub
    End Class

    Private Shared Function PinStatesIndi(path As String, states As String) As Func(Of SapMessage, Boolean)
        ' Matches an indi for exactly this path whose text contains PinStates= with the given
        ' states, such as "hlhhh".
        Return Function(m) m.Operation = "indi" AndAlso m.ObjectPath = path AndAlso m.ToMessageString(False).Contains("PinStates=" & states)
    End Function

    <Fact>
    Public Sub StartsConnectsAndAcknowledgesTheManagerInit()
        Using run As New Run("-u", "mgpio", "/password=pw")
            ' The -u user and /password= arguments reach home as its login line.
            Assert.Contains("login mgpio pw", run.Home.Log)
            Assert.NotNull(run.Ack)
            ' The ack answers the manager init on multicastgpios#0.
            Assert.Equal("multicastgpios#0", run.Ack.ObjectPath)
            run.Home.Send("get multicastgpios#0")
            Assert.NotNull(run.Home.WaitFor(Function(m) m.ObjectPath = "multicastgpios#0" AndAlso m.Operation = "indi", sm_Wait))
        End Using
    End Sub

    <Fact>
    Public Sub InterpreterAndPortAppearInTheTree()
        Using run As New Run()
            run.InitChannelOne("239.192.66.2")
            run.Home.Send("get " & sm_Gpi1)
            ' A freshly made port reports all five GPI pins high.
            Assert.NotNull(run.Home.WaitFor(PinStatesIndi(sm_Gpi1, "hhhhh"), sm_Wait))
        End Using
    End Sub

    <Fact>
    Public Sub ConsoleMessageChangesPinsAndHomeSeesIt()
        Using run As New Run(), console As New Console("239.192.66.3")
            run.InitChannelOne("239.192.66.3")
            run.Subscribe(sm_Gpi1)
            console.Send("INDI", Console.Pin(1, 12, 1))                           ' GPI pin 2 low
            ' Home is subscribed, so the process's change shows as an indi with pin 2 low and the
            ' others high.
            Assert.NotNull(run.Home.WaitFor(PinStatesIndi(sm_Gpi1, "hlhhh"), sm_Wait))
        End Using
    End Sub

    <Fact>
    Public Sub HomeSetsGpoAndAWrniGoesOut()
        Using run As New Run(), node As New Console("239.192.66.4")
            run.InitChannelOne("239.192.66.4")
            ' Of "hhlhh" only pin 3 differs from the initial all high, and that pin is what the
            ' WRNI on the group must carry.
            run.Home.Send("set " & sm_Gpo1 & " PinStates=""hhlhh""")
            Dim wrni As CMessage2 = node.Receive("WRNI")
            Assert.NotNull(wrni)
            ' The pin item comes first, before the items tagged &HFF that are counted below.
            Dim pinItem As ICMessage2Item = wrni.Items.First()
            Assert.Equal(New Byte() {0, 0, 1, 6}, pinItem.ItemTag)                  ' channel 1, GPO pin 3
            Assert.Equal(New Byte() {&HC0}, pinItem.Data)                           ' low, x10, no pulse
            Assert.Equal(3, wrni.Items.Where(Function(i) i.ItemTag(0) = &HFF).Count())      ' class, aux, id
        End Using
    End Sub

    <Fact>
    Public Sub ReadGetsAnIndiReplyPerPin()
        Using run As New Run(), console As New Console("239.192.66.5")
            run.InitChannelOne("239.192.66.5")
            ' An item tagged &HFF &HFF &HFF &HFF with eight QWord bytes ending in 7; each reply
            ' must carry these bytes back in the item whose last tag byte is &HFE.
            Dim mid As New CMessage2Item With {.ItemTag = {&HFF, &HFF, &HFF, &HFF}, .DataType = ItemDataTypes.QWord, .Data = {0, 0, 0, 0, 0, 0, 0, 7}}
            console.Send("READ", Console.Pin(1, 8, 0), Console.Pin(1, 7, 0), mid)  ' GPO pins 1 and 2
            Dim replies As New Dictionary(Of Byte, CMessage2)                    ' by circuit; each is sent twice
            ' Loops until replies for two different circuits have arrived; a duplicate overwrites
            ' its entry and does not count twice.
            While replies.Count < 2
                Dim reply As CMessage2 = console.Receive("INDI")
                Assert.NotNull(reply)
                Assert.Equal(1, reply.Items.Where(Function(i) i.ItemTag(0) = 0).Count())     ' one pin each
                Assert.Equal(New Byte() {0, 0, 0, 0, 0, 0, 0, 7}, reply.Items.First(Function(i) i.ItemTag(3) = &HFE).Data)
                ' Keyed by the last tag byte of the reply's first item, the pin's circuit.
                replies(reply.Items(0).ItemTag(3)) = reply
            End While
            ' Circuits 7 and 8 are GPO pins 2 and 1, the two pins the READ asked for.
            Assert.Equal(New Byte() {7, 8}, replies.Keys.OrderBy(Function(k) k).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub PulseSetsThePinAndSetsItBack()
        Using run As New Run(), console As New Console("239.192.66.6")
            run.InitChannelOne("239.192.66.6")
            run.Subscribe(sm_Gpo1)
            ' &HC0 Or 20 is &HD4: the same &HC0 as the WRNI test's low, with 20 as the length in
            ' the 10 ms unit that test names as x10.
            console.Send("WRNI", Console.Pin(1, 8, &HC0 Or 20))                     ' GPO pin 1 low for 200 ms
            ' Timed from the send, so the range below covers the pin going low and coming back.
            Dim started As DateTime = DateTime.UtcNow
            Assert.NotNull(run.Home.WaitFor(PinStatesIndi(sm_Gpo1, "lhhhh"), sm_Wait))
            Assert.NotNull(run.Home.WaitFor(PinStatesIndi(sm_Gpo1, "hhhhh"), sm_Wait))
            ' At least 150 ms shows the pin was held rather than set back at once; 3000 ms leaves
            ' room for a slow machine.
            Assert.InRange((DateTime.UtcNow - started).TotalMilliseconds, 150, 3000)
        End Using
    End Sub

    <Fact>
    Public Sub GpiSet_GoesOutOnTheConsolesPort()
        ' Home inits an interpreter for each group:port, the nodes' 2055 and the consoles' 2060.
        Using run As New Run(), consoles As New Console("239.192.66.7", CONSOLEPORT)
            run.InitChannelOne("239.192.66.7")
            ' A second interpreter, index 1, on the same group but the consoles' port, with its
            ' own port 1.
            run.Home.InitInterpreter(1, "239.192.66.7", CONSOLEPORT)
            run.Home.InitPort(1, 1, False)
            Dim gpi As String = HomeStandIn.DataPath(1) & ".MulticastGpioPort#1.Gpi#1"
            run.Subscribe(gpi)
            ' Setting a GPI from home sends an INDI out through interpreter 1, to the consoles'
            ' port.
            run.Home.Send("set " & gpi & " PinStates=""hlhhh""")
            Dim indi As CMessage2 = consoles.Receive("INDI")
            Assert.NotNull(indi)
            Assert.Equal(New Byte() {0, 0, 1, 12}, indi.Items.First().ItemTag)      ' channel 1, GPI pin 2
        End Using
    End Sub

    <Fact>
    Public Sub ShutdownReleasesMainWithItsExitCode()
        Using run As New Run()
            ' Shut down directly; Run.Dispose then finds Main ended and skips its own Shutdown.
            MulticastGpioManagement.Shutdown()
            ' Join returns True only if Main ended within sm_Wait.
            Assert.True(run.Main.Join(sm_Wait))
            Assert.Equal(0, Environment.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub NoHome_MainEndsWithExitCodeOne()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)                       ' a port nothing listens on
        probe.Start()
        Dim port As Integer = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' Only a port is given; with nothing listening there, Main ends.
        Dim main As New Thread(Sub() MulticastGpioManagement.Main({"-p", port.ToString()})) With {.IsBackground = True}
        main.Start()
        Assert.True(main.Join(sm_Wait))
        Assert.Equal(1, Environment.ExitCode)
        ' Reset here because this test makes no Run whose Dispose would do it.
        Environment.ExitCode = 0
    End Sub

    <Fact>
    Public Sub PrepareUpdate_GivesEachPinChangeItsOwnPath()
        ' PrepareUpdate is tested on objects alone, without network or home.
        Dim root As New MulticastGpioDataRoot
        ' Port ids "1" and "2" match the channels of the two changes below, which is how each
        ' change finds its port.
        Dim one As New MulticastGpioPort("1", False), two As New MulticastGpioPort("2", False)
        root.Ports.TryAdd(one)
        root.Ports.TryAdd(two)
        Dim message As New MulticastGpioMessage
        message.PinChanges.Add(New PinChange With {.GpioType = PinChange.Gpio_Type.GPO_Type, .LivewireChannel = 1, .Pin = 1, .PinState = "l"})
        message.PinChanges.Add(New PinChange With {.GpioType = PinChange.Gpio_Type.GPI_Type, .LivewireChannel = 2, .Pin = 5, .PinState = "l"})
        ' One update per pin change, in the order of the message.
        Dim changes = root.PrepareUpdate(message)
        ' Each path runs root, then the port with the matching channel, then that port's Gpo or
        ' Gpi by the change's type.
        Assert.Equal(New Object() {root, one, one.Gpo}, changes(0).ObjectPath.ToArray())
        Assert.Equal(New Object() {root, two, two.Gpi}, changes(1).ObjectPath.ToArray())
        ' Pin 5 low becomes "xxxxl": x for the four pins before it, left as they are.
        Assert.Equal("xxxxl", changes(1).ProposedValue)
    End Sub

    <Fact>
    Public Sub Codec_RoundTripsPinsAndPulses()
        ' Channel 258 is used so its two bytes differ, 1 and 2.
        Dim change As New PinChange With {.GpioType = PinChange.Gpio_Type.GPO_Type, .LivewireChannel = 258, .Pin = 2, .PinState = "l"}
        change.SetPulseLength(2000)                                                   ' 8 x 250 ms
        Dim message As New MulticastGpioMessage With {.MessageType = "WRNI"}
        message.PinChanges.Add(change)
        Dim item As ICMessage2Item = message.ToCMessage2().Items(0)
        ' Channel 258 gives bytes 1 and 2, and circuit 7 is GPO pin 2, as in the READ test.
        Assert.Equal(New Byte() {0, 1, 2, 7}, item.ItemTag)
        Assert.Equal(New Byte() {&H48}, item.Data)                                   ' low, x250, 8
        Dim back As PinChange = MulticastGpioMessage.FromCMessage2(message.ToCMessage2()).PinChanges(0)
        ' The pulse comes back as the same 2000 ms, so 8 steps of 250 ms lose nothing.
        Assert.Equal(2000L, back.PulseLength)
        Assert.Equal("l", back.PinState)
        Assert.Equal(2, back.Pin)
    End Sub
End Class

Imports System.IO
Imports System.Threading
Imports SeltaVo.Pathfinder
Imports SeltaVo.Pathfinder.File.StackingEvents
Imports SeltaVo.Pathfinder.Internal.Routing
Imports SeltaVo.Pathfinder.Net
Imports SeltaVo.Pathfinder.Net.Rudp
Imports SeltaVo.Pathfinder.Net.Rudp.CMessage2
Imports SeltaVo.Pathfinder.Serial

''' <summary>
''' Stacking events, the serial port client, the RUDP codec, the UDP listener, the
''' process objects, the routing model and the poll timer (own ports 19500-19599, own temp folders).
''' </summary>
Public Class PathfinderPartsTests

    ''' <summary>
    ''' A new folder under the temp path for each call, named with a GUID, so tests never share
    ''' files.
    ''' </summary>
    Private Shared Function TempDir() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "pf005parts-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Polls every 20 ms until the condition holds or the time runs out, then returns the condition
    ''' evaluated once more, so a condition met right at the deadline still counts.
    ''' </summary>
    Private Shared Function WaitFor(condition As Func(Of Boolean), Optional milliseconds As Integer = 3000) As Boolean
        Dim until As DateTime = DateTime.UtcNow.AddMilliseconds(milliseconds)
        While Not condition() AndAlso DateTime.UtcNow < until
            Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' A group with one event holding one qualifier, one immediate action, one delayed action and
    ''' an empty not-met branch; Version is the one element the round trip leaves out of the
    ''' comparison.
    ''' </summary>
    Private Const GroupXml As String =
"<StackEvent>
  <Name>Morning</Name>
  <Description>Studio rules</Description>
  <Disabled>false</Disabled>
  <Version>2026-01-02 03:04:05</Version>
  <EventGroup>
    <Name>MicLive</Name>
    <Description>On air light</Description>
    <Disabled>False</Disabled>
    <IfAnyQualifier>True</IfAnyQualifier>
    <AbortDelayedMet>False</AbortDelayedMet>
    <AbortDelayedNotMet>True</AbortDelayedNotMet>
    <RunOnStart>False</RunOnStart>
    <Qualifiers>
      <GPIState>
        <Name>Mic1</Name>
        <Description>Fader open</Description>
        <Disabled>false</Disabled>
        <State>True</State>
        <Port>3</Port>
      </GPIState>
    </Qualifiers>
    <ActionsIfQualifiersMet>
      <GPOStateChange>
        <Name>Light</Name>
        <Description>Lamp on</Description>
        <Disabled>false</Disabled>
        <Pin>1</Pin>
      </GPOStateChange>
    </ActionsIfQualifiersMet>
    <DelayedActionsIfMet>
      <DelayTime>1500</DelayTime>
      <Route>
        <Name>Feed</Name>
        <Description>Studio to air</Description>
        <Disabled>true</Disabled>
        <Destination>12</Destination>
      </Route>
    </DelayedActionsIfMet>
    <ActionsIfQualifiersNotMet />
    <DelayedActionsIfNotMet>
      <DelayTime>5000</DelayTime>
    </DelayedActionsIfNotMet>
  </EventGroup>
</StackEvent>"

    ''' <summary>
    ''' Works on a copy, so the element it is given keeps its Version; only direct Version children
    ''' are removed.
    ''' </summary>
    Private Shared Function WithoutVersion(element As XElement) As XElement
        Dim copy As New XElement(element)
        copy.Elements("Version").Remove()
        Return copy
    End Function

    <Fact>
    Public Sub StackingEventGroupRoundTripsThroughFileCopyPasteAndDelayText()
        Dim file As String = Path.Combine(TempDir(), "group.xml")
        IO.File.WriteAllText(file, GroupXml)
        Dim group As StackingEventGroup = StackingEventGroup.Ingest_FromFile(New FileInfo(file))
        Assert.Equal("MicLive", group.StackingEvents(0).Name)
        ' IfAnyQualifier True in the file is read as Any logic.
        Assert.Equal(QualifierLogicType.Any, group.StackingEvents(0).Logic)
        ' The group written back to XML equals the file in every element except Version.
        Assert.True(XNode.DeepEquals(WithoutVersion(XElement.Parse(GroupXml)), WithoutVersion(group.ToXML())))

        ' ToCopy gives the text a paste reads; Single requires the paste to hold exactly one
        ' event.
        Dim pastedEvent As StackingEvent = StackingEvent.Ingest_FromPaste(group.StackingEvents(0).ToCopy()).Single()
        Assert.True(XNode.DeepEquals(group.StackingEvents(0).ToXML(), pastedEvent.ToXML()))
        Dim pastedGroup As StackingEventGroup = StackingEventGroup.Ingest_FromPaste(group.ToCopy()).Single()
        Assert.True(XNode.DeepEquals(WithoutVersion(group.ToXML()), WithoutVersion(pastedGroup.ToXML())))

        ' A pasted event whose name is taken gets a unique one in the group.
        group.StackingEvents.Add(pastedEvent)
        ' The name taken by the first event, MicLive, gets the suffix _2, and the event becomes
        ' the second in the group, index 1.
        Assert.Equal("MicLive_2", pastedEvent.Name)
        Assert.Equal(1, pastedEvent.Index)

        Dim delays As New StackingEvent()
        ' Traced through the expected values: "500 ms" gives 500, "0.5 minutes" 30000, "five" 1,
        ' and both "3 minutes" and "2 hours" 60000 milliseconds.
        For Each caption In {"500 ms", "0.5 minutes", "3 minutes", "2 hours", "five"}
            delays.IfMetDelay_Caption = caption
            Assert.Equal(If(caption = "500 ms", 500, If(caption = "five", 1, If(caption = "0.5 minutes", 30000, 60000))), delays.IfMetDelay.TotalMilliseconds)
        Next
    End Sub

    ''' <summary>
    ''' A pseudo-terminal has no modem lines. Opening a port, Mono sets DTR and RTS through
    ''' MonoPosixHelper's set_signal, which forgives the EINVAL of older kernels but not the ENOTTY
    ''' this kernel answers; so, in this test process only, set_signal is mapped to a function of
    ''' the same library that never answers -1 and touches nothing (is_baud_rate_legal), which leaves
    ''' the modem lines alone as Mono means to on a pty.
    ''' </summary>
    <Runtime.InteropServices.DllImport("__Internal")>
    Private Shared Sub mono_dllmap_insert(assembly As IntPtr, dll As String, func As String, tdll As String, tfunc As String)
    End Sub

    <Fact>
    Public Sub SerialPortClientSendsAndReceivesOverAPseudoTerminalPair()
        ' Done before either client opens its port.
        mono_dllmap_insert(IntPtr.Zero, "MonoPosixHelper", "set_signal", "libMonoPosixHelper.so", "is_baud_rate_legal")
        Dim dir As String = TempDir()
        Dim a As String = Path.Combine(dir, "a"), b As String = Path.Combine(dir, "b")
        ' socat makes two linked pseudo-terminals in raw mode without echo, with symlinks a and b;
        ' what one side writes the other reads.
        Using socat As Process = Process.Start(New ProcessStartInfo("socat", String.Format("pty,raw,echo=0,link={0} pty,raw,echo=0,link={1}", a, b)) With {.UseShellExecute = False})
            Try
                ' The links appear only once socat has set them up.
                Assert.True(WaitFor(Function() IO.File.Exists(a) AndAlso IO.File.Exists(b)))
                Dim sender As New SerialPortClient(New SerialPortSettings With {.ComPortName = a, .BaudRate = 19200})
                Dim receiver As New SerialPortClient(New SerialPortSettings With {.ComPortName = b, .BaudRate = 19200})
                ' SetPropertyValueByName returns the names it changed, here only ReadTimeout.
                Assert.Equal(New List(Of String) From {"ReadTimeout"}, receiver.SetPropertyValueByName("ReadTimeout", "2000"))
                Assert.Equal(2000, receiver.ReadTimeout)
                ' The property lookup answers with the Integer baud rate the settings gave.
                Assert.Equal(19200, receiver.GetPropertyValueByName("BaudRate"))
                sender.ConnectBlocking()
                receiver.ConnectBlocking()
                Assert.Equal(ConnectionStates.Established, receiver.LastConnectionState)

                ' Receive fills at most the buffer it is given and returns the count.
                sender.Transmit(Text.Encoding.ASCII.GetBytes("HELLO"))
                ' Waits until all five bytes are in the receiver's buffer, so both reads below
                ' find data.
                Assert.True(WaitFor(Function() receiver.BytesToRead = 5))
                Dim buffer(2) As Byte
                ' A three-byte buffer takes "HEL"; the next call takes the remaining "LO" and
                ' returns 2.
                Assert.Equal(3, receiver.Receive(buffer))
                Assert.Equal("HEL", Text.Encoding.ASCII.GetString(buffer))
                Assert.Equal(2, receiver.Receive(buffer))

                ' (Mono never raises SerialPort.DataReceived, so BytesRx after StartReceiving cannot be tried here.)
                sender.DisconnectBlocking()
                receiver.DisconnectBlocking()
                Assert.Equal(ConnectionStates.Disconnected, receiver.LastConnectionState)
            Finally
                ' Killed in Finally so socat and its pseudo-terminals go away even when an
                ' assertion fails.
                socat.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RudpPacketWithCMessage2RoundTrips()
        Dim message As New CMessage2 With {.MessageTag = Text.Encoding.ASCII.GetBytes("INDI")}
        ' Three items with different data types: a UInteger, a ULong under an ASCII tag, and a raw
        ' byte array.
        message.Items.Add(CMessage2Item.GetCMessage2Item({0, 1, 2, 3}, CUInt(&H1020304)))
        message.Items.Add(CMessage2Item.GetCMessage2Item(Text.Encoding.ASCII.GetBytes("NAME"), CULng(&H1122334455667788UL)))
        message.Items.Add(CMessage2Item.GetCMessage2Item({9, 9, 9, 9}, New Byte() {7, 8, 9}))
        Dim packet As New RudpPacket With {.MessageTransactionId = 123456, .ResultPort = 4001, .Payload = message.ToBytes()}

        Dim back As RudpPacket = RudpPacket.FromBytes(packet.ToBytes())
        ' MessageType was not set, yet the parsed packet reports MESSGE.
        Assert.Equal(RudpMessageType.MESSGE, back.MessageType)
        Assert.Equal(123456, back.MessageTransactionId)
        Assert.Equal(CShort(4001), back.ResultPort)
        Dim backMessage As CMessage2 = DirectCast(back.ParsedPayload, CMessage2)
        Assert.Equal("INDI", Text.Encoding.ASCII.GetString(backMessage.MessageTag))
        ' Each item serializes to the same bytes after the round trip, in the same order.
        Assert.Equal(message.Items.Select(Function(i) i.ToBytes()), backMessage.Items.Select(Function(i) i.ToBytes()))
        ' FindDataItem finds the item by its four tag bytes.
        Assert.Equal(New Byte() {7, 8, 9}, backMessage.FindDataItem({9, 9, 9, 9}).Data)
    End Sub

    <Fact>
    Public Sub UdpListenerReceivesADatagram()
        ' Port 19501 lies in the range these tests keep to themselves.
        Dim listener As New Net.Udp.UdpListener(19501)
        Dim received As Byte() = Nothing
        ' Attached before ConnectBlocking so the first datagram is not missed; the handler keeps
        ' the bytes of the last one.
        AddHandler listener.BytesRx, Sub(s, e) received = e.Bytes
        listener.ConnectBlocking()
        Try
            Assert.True(listener.Connected)
            Using client As New System.Net.Sockets.UdpClient()
                client.Send(New Byte() {5, 6, 7}, 3, "127.0.0.1", 19501)
            End Using
            Assert.True(WaitFor(Function() received IsNot Nothing))
            Assert.Equal(New Byte() {5, 6, 7}, received)
        Finally
            ' Disconnect in Finally so the port is released for later tests even when an assertion
            ' fails.
            listener.DisconnectBlocking()
        End Try
        Assert.False(listener.Connected)
    End Sub

    <Fact>
    Public Sub ProcessStartsAndEndsItsBinaryAndInternalProcessAsksItsHost()
        Dim pidFile As String = Path.Combine(TempDir(), "pid")
        ' The shell writes its own pid to pidFile and then execs sleep, so the pid stays that of
        ' the running sleep.
        Dim binary As New SeltaVo.Pathfinder.Diagnostics.Process("/bin/sh", String.Format("-c ""echo $$ > {0}; exec sleep 30""", pidFile))
        Assert.Equal(New List(Of String) From {"Active"}, binary.SetPropertyValueByName("Active", "True"))
        Assert.True(WaitFor(Function() IO.File.Exists(pidFile) AndAlso IO.File.ReadAllText(pidFile).Trim() <> ""))
        ' /proc/<pid>/stat exists while the process exists, zombie or not.
        Dim stat As String = "/proc/" & IO.File.ReadAllText(pidFile).Trim() & "/stat"
        Assert.True(IO.File.Exists(stat))
        binary.Active = False
        Assert.True(WaitFor(Function()
                                Try
                                    ' In /proc stat the state follows the command name in
                                    ' parentheses; Z means the process has ended but not been
                                    ' reaped yet.
                                    Return IO.File.ReadAllText(stat).Contains(") Z ")
                                Catch ex As IOException
                                    Return True                                        ' gone
                                End Try
                            End Function))

        Dim requests As New List(Of SeltaVo.Pathfinder.Diagnostics.InternalProcessStartStop)
        ' InternalProcess runs nothing itself; setting Active asks its host through
        ' NeedInternalProcessStartStop.
        Dim internal As New SeltaVo.Pathfinder.Diagnostics.InternalProcess("/bin/true")
        AddHandler internal.NeedInternalProcessStartStop, Sub(s, e) requests.Add(e.ToStopStart)
        internal.Active = True
        internal.Active = False
        ' One request per change of Active, in order: start, then stop.
        Assert.Equal(New SeltaVo.Pathfinder.Diagnostics.InternalProcessStartStop() {SeltaVo.Pathfinder.Diagnostics.InternalProcessStartStop.ToStart, SeltaVo.Pathfinder.Diagnostics.InternalProcessStartStop.ToStop}, requests.ToArray())
    End Sub

    <Fact>
    Public Sub RoutingDestinationFollowsARouteBetweenVirtualPaths()
        Dim source As New RoutingSource()
        Dim sourcePath As PathIO = RoutingSource.CreateVirtualSourcePath("3", "7")
        Assert.Equal("tcp://127.0.0.1:9600?l=3&d=src&i=7&t=Virtual", sourcePath.ToString())
        Assert.Equal(New List(Of String) From {"Path"}, source.SetPropertyValueByName("Path", sourcePath.ToString()))
        source.SetPropertyValueByName("Name", "Mic_1")
        Assert.Equal(sourcePath, source.Path)
        ' The friendly name joins SRC_ and the host, padded, with the source number as three
        ' digits and the name Mic_1.
        Assert.Equal("SRC_127.0.0.1          007    Mic_1", source.FriendlyName)

        Dim destination As New RoutingDestination()
        ' Built as a string and parsed back, so the PathIO constructor must read the direction
        ' dst.
        destination.Path = New PathIO(RoutingDestination.CreateVirtualDestinationPath("3", "12").ToString())
        Assert.Equal(PathIO.PathIODirectionType.dst, destination.Path.Direction)
        ' The local routing address is the i value of the path, "12".
        Assert.Equal("12", destination.GetLocalRoutingAddress())

        ' Route source 7 to destination 12, as a SAP set of CurrentSource does.
        Assert.Equal(New List(Of String) From {"CurrentSource"}, destination.SetPropertyValueByName("CurrentSource", source.GetLocalRoutingAddress()))
        ' The set alone changes CurrentSource; the test builds CurrentSourcePath itself from the
        ' destination's level and that source.
        destination.CurrentSourcePath = RoutingSource.CreateVirtualSourcePath(destination.Path.Level, destination.CurrentSource)
        Assert.Equal("7", destination.GetPropertyValueByName("CurrentSource"))
        Assert.Equal(source.Path, destination.CurrentSourcePath)
        ' Setting the same source again returns no names, as nothing changed.
        Assert.Equal(0, destination.SetPropertyValueByName("CurrentSource", "7").Count)
    End Sub

    <Fact>
    Public Sub PollCommandTimerSendsOnTimeAndStopsWhenRemoved()
        Dim timer As New PollCommandTimer()
        ' A 100 ms interval, so three sends arrive well within the ten-second wait.
        Dim item As New PollCommandItem("VER", TimeSpan.FromMilliseconds(100))
        Dim sent As New Concurrent.ConcurrentQueue(Of DateTime)
        ' The client sends each command and marks the item polled.
        AddHandler timer.PollCommand, Sub(s, e)
                                          ' Each VER send is timed, then the item is marked polled
                                          ' as a client would after sending.
                                          If e.Command = "VER" Then sent.Enqueue(DateTime.UtcNow) : item.Polled()
                                      End Sub
        timer.PollItems.TryAdd(item)
        Assert.True(WaitFor(Function() sent.Count >= 3, 10000))
        Dim times As DateTime() = sent.ToArray()
        ' Between the second and third sends at least 90 ms pass, close to the 100 ms interval.
        Assert.InRange((times(2) - times(1)).TotalMilliseconds, 90, 3000)

        timer.PollItems.TryRemove(item)
        ' 150 ms lets any poll already under way land before the count is taken.
        Thread.Sleep(150)
        Dim countAfterRemoval As Integer = sent.Count
        Thread.Sleep(400)
        ' No send in 400 ms, four intervals, shows the removed item is no longer polled.
        Assert.Equal(countAfterRemoval, sent.Count)
        ' Added again, the item is polled again.
        timer.PollItems.TryAdd(item)
        ' Two more sends after re-adding show polling resumes.
        Assert.True(WaitFor(Function() sent.Count >= countAfterRemoval + 2, 10000))
    End Sub
End Class

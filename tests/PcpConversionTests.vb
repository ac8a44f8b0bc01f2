Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports SeltaVo.Pathfinder.PCPConversion

Public Class PcpConversionTests

    ''' <summary>
    ''' Every frame the tests build or wait for ends in these two Chr(3) characters, so ReadFrame
    ''' can tell that a whole frame has arrived by checking only the end of the text.
    ''' </summary>
    Private Shared ReadOnly sm_Tailer As String = Chr(3) & Chr(3)

    ''' <summary>
    ''' Builds the expected wire text by hand: two Chr(2) characters, the command as a single
    ''' character, then the three ids as four-character strings given literally, the data and the
    ''' tailer. Because the ids are passed as text, a test can compare this byte for byte with what
    ''' PcpCommand.ToString or the emulator produces.
    ''' </summary>
    Private Shared Function Frame(command As Integer, routerId As String, sourceId As String, destinationId As String, data As String) As String
        Return Chr(2) & Chr(2) & Chr(command) & routerId & sourceId & destinationId & data & sm_Tailer
    End Function

    ''' <summary>
    ''' Reads from the stream until a whole frame has arrived.
    ''' </summary>
    Private Shared Function ReadFrame(stream As NetworkStream) As String
        ' Collects the text across reads, because one Read may return only part of a frame.
        Dim received As New StringBuilder
        Dim buffer(255) As Byte
        stream.ReadTimeout = 5000
        ' Stops as soon as the text received so far ends with the tailer. If two frames arrive in
        ' one read, both are returned together.
        Do Until received.ToString.EndsWith(sm_Tailer)
            Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
            ' A count of 0 means the peer closed the connection, so whatever has arrived is
            ' returned. A peer that stays silent makes Read throw once the 5000 ms ReadTimeout
            ' runs out, so the test fails instead of hanging.
            If count = 0 Then Exit Do
            received.Append(Encoding.ASCII.GetString(buffer, 0, count))
        Loop
        Return received.ToString
    End Function

    Private Shared Function ClientCount(emulator As PathfinderClassicEmulator) As Integer
        ' Reads the emulator's private client collection through reflection. If the field is
        ' renamed, GetField returns Nothing and the next line throws.
        Dim field = GetType(PathfinderClassicEmulator).GetField("cm_PcpClients", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' Counts the collection's items by enumerating them, which works for any collection type
        ' the field may hold.
        Return CType(field.GetValue(emulator), IEnumerable).Cast(Of Object).Count
    End Function

    Private Shared Function StartEmulator(port As Integer) As PathfinderClassicEmulatorWithListener
        ' Listens on IPAddress.Loopback at the given port. Each test passes its own port (30711,
        ' 30712) so that the tests do not collide.
        Dim emulator As New PathfinderClassicEmulatorWithListener(Nothing, IPAddress.Loopback, port)
        ' As a SAP "set PFCEmulator Ready=true" does: the listener starts on Ready.
        emulator.SetPropertyValueByName("Ready", "true")
        Return emulator
    End Function

    <Fact>
    Public Sub PcpCommand_FramesAndParses_KeepingAPartialFrame()
        Dim data As String = "Mic 1" & PcpCommand.sm_End255 & "Studio"
        ' Router 3, source 10 and destination 300 go on the wire as four hex digits each: "0003",
        ' "000A" and "012C". That is why the expected frame below spells them that way.
        Dim wire As String = New PcpCommand(PcpClientToServerCommands.hdrCToS_ChangeRoute, 3, 10, 300, data).ToString
        Assert.Equal(Frame(8, "0003", "000A", "012C", data), wire)

        Dim leftOver As String = Nothing
        ' Feeds one whole frame followed by its first 9 characters: two header characters, the
        ' command character, the 4-digit router id and 2 digits of the source id. Only the whole
        ' frame is parsed, and the 9 characters come back through leftOver.
        Dim commands = PcpCommand.ParseMessage(wire & wire.Substring(0, 9), leftOver)
        Dim parsed As PcpCommand = Assert.Single(commands)
        Assert.Equal({8, 3, 10, 300}, {parsed.Command, parsed.RouterId, parsed.SourceId, parsed.DestinationId})
        Assert.Equal(data, parsed.Data)
        ' The partial frame is handed back unchanged, so the caller can put it in front of the
        ' next read.
        Assert.Equal(wire.Substring(0, 9), leftOver)

        ' Prepending leftOver to the rest of the frame completes it. The frame then parses, and
        ' nothing is left over.
        commands = PcpCommand.ParseMessage(leftOver & wire.Substring(9), leftOver)
        Assert.Equal(300, Assert.Single(commands).DestinationId)
        Assert.Equal(String.Empty, leftOver)
    End Sub

    <Fact>
    Public Sub EngineFaders_GainChangeAndMeterSubscription()
        ' Builds the engine device from a SAP indi line whose properties include
        ' DeviceType=Engine, so the faders below have an engine as their routing device.
        Dim engine = SapDevices.BaseDevice.GetNewDevice(SeltaVo.Pathfinder.Sap2.SapMessage.Parse("indi Devices#0.AxiaRoutingAudioDevice#2 DeviceType=Engine, PathId=2, HasAudio=True" & vbCrLf))
        Dim fader As New Routers.Livewire.IOs.LivewireAudioDestination With {.Name = "Channel 1", .RoutingDevice = engine}
        ' A gain of "-20" passes through unchanged as Fader_Gain=-20.
        Assert.Equal({"Fader_Gain=-20"}, fader.GetGainControlChangeMessage("Devices#0.AxiaRoutingAudioDevice#2", "-20").PropertyList)
        ' A gain of "-80" does not pass through: the message carries Fader_Gain=-3276.8, as
        ' asserted here.
        Assert.Equal({"Fader_Gain=-3276.8"}, fader.GetGainControlChangeMessage("Devices#0.AxiaRoutingAudioDevice#2", "-80").PropertyList)
        ' A VMIX input's meter follows its object under the device's LWCP interpreter.
        Dim vmixInput As New Routers.Livewire.IOs.LivewireAudioDestination With {.Name = "VMIX 1 IN 3", .RoutingDevice = engine}
        Assert.Equal("Devices#0.AxiaRoutingAudioDevice#2.LwcpInterpreter#0.LwcpRoot#0.VMIX#0.SUB#1.IN#3", vmixInput.GenerateGainSubscriptionMessage.ObjectPath)
    End Sub

    <Fact>
    Public Sub Listener_CarriesFramesBetweenClientAndEmulator()
        Using emulator = StartEmulator(30711), client As New TcpClient
            client.Connect(IPAddress.Loopback, 30711)
            Dim stream = client.GetStream
            ' A ping in two pieces: the client keeps the first piece until the rest arrives.
            Dim ping As Byte() = Encoding.ASCII.GetBytes(Frame(PcpClientToServerCommands.hdrCToS_UserPanelPing, "0005", "0000", "0000", String.Empty))
            ' Sends only the first 6 bytes of the ping, then the rest after a 100 ms pause. The
            ' emulator therefore has to keep a partial frame and join it with the next read.
            stream.Write(ping, 0, 6)
            stream.Flush()
            Threading.Thread.Sleep(100)
            stream.Write(ping, 6, ping.Length - 6)

            ' The answer echoes router id "0005" from the ping, which shows that the reply belongs
            ' to this request.
            Assert.Equal(Frame(PcpServerToClientCommands.hdrSToC_IsAliveResponse, "0005", "0000", "0000", String.Empty), ReadFrame(stream))
        End Using
    End Sub

    <Fact>
    Public Sub Emulator_DropsAClientThatDisconnects()
        Using emulator = StartEmulator(30712)
            Using client As New TcpClient
                client.Connect(IPAddress.Loopback, 30712)
                Dim ping As Byte() = Encoding.ASCII.GetBytes(Frame(PcpClientToServerCommands.hdrCToS_UserPanelPing, "0001", "0000", "0000", String.Empty))
                client.GetStream.Write(ping, 0, ping.Length)
                ' Waiting for the ping's answer makes sure the emulator has registered the client
                ' before the count is read.
                ReadFrame(client.GetStream)
                ' Exactly one client while the connection is open.
                Assert.Equal(1, ClientCount(emulator))
            End Using
            ' Polls the client count every 20 ms for at most 5000 ms after the client's Using
            ' block has closed the connection, because the emulator notices the close on its own
            ' thread.
            Dim waited As Integer = 0
            Do While ClientCount(emulator) > 0 AndAlso waited < 5000
                Threading.Thread.Sleep(20)
                waited += 20
            Loop
            Assert.Equal(0, ClientCount(emulator))
        End Using
    End Sub

End Class

''' <summary>
''' The core server (its own process) with the routing-server stand-in and two users, and the
''' emulator started as its start does, logged in as op; shared by PcpEmulatorTests.
''' </summary>
Public Class PcpEmulatorFixture
    Implements IDisposable

    ''' <summary>
    ''' The fixture's core and emulator listen on these fixed ports. RefusedLogin_EndsTheStart uses
    ''' PCP_PORT + 1 so that it does not clash with the fixture's emulator.
    ''' </summary>
    Public Const CORE_PORT As Integer = 30715
    Public Const PCP_PORT As Integer = 30716
    ''' <summary>
    ''' Stay Nothing until started. Dispose checks for Nothing because the constructor can fail
    ''' before the emulator exists.
    ''' </summary>
    Private ReadOnly m_Core, m_Emulator As Process

    Public Sub New()
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        ' The data folder is named after the test process id, so separate runs keep separate core
        ' data.
        Dim data As String = IO.Path.Combine(IO.Path.GetTempPath(), "pcp-emulator-tests-" & Process.GetCurrentProcess.Id)
        IO.Directory.CreateDirectory(data)
        m_Core = Start(here, "PathfinderCoreServer.exe", String.Format("127.0.0.1:{0} ""{1}"" ""{2}""", CORE_PORT, data, IO.Path.Combine(here, "routing.txt")))
        Try
            ' Both users are created before the emulator starts. The emulator logs in as op, and
            ' the login test also checks guest.
            Sap("init Users#0.SapUser username=op, password=pw, passwordIsHash=False, isAdmin=True, securityPaths=._5, menuitems=Devices",
                "init Users#0.SapUser username=guest, password=gg, passwordIsHash=False, isAdmin=False, securityPaths=._5, menuitems=Devices")
            ' "Ready; PCP clients on port ..." once it has logged in, synced and listens.
            m_Emulator = Start(here, "PcpEmulator.exe", String.Format("127.0.0.1:{0} op pw {1} 127.0.0.1", CORE_PORT, PCP_PORT))
            ' The routers' IOs and the scene's steps come with their own syncs after Ready.
            Using client As New PcpTestClient
                ' Waits up to 30 seconds for data that arrives in syncs after Ready. Each pass
                ' asks for router 1's names, virtual router 2's info and the Morning scene's
                ' steps.
                Dim until As DateTime = DateTime.Now.AddSeconds(30)
                Do
                    client.Send(PcpClientToServerCommands.hdrCToS_GetPatchNames, 1)
                    Dim names As String = client.Receive(PcpServerToClientCommands.hdrSToC_PatchNames).Data
                    client.Send(PcpClientToServerCommands.hdrCToS_GetVirtFullRouterInfo, 2)
                    names &= client.Receive(PcpServerToClientCommands.hdrSToC_FullPbayInfo).Data
                    ' The ping sent right after this request bounds its answers. The next reply is
                    ' either the scene's steps or, if there are none, the ping's own answer.
                    client.Send(PcpClientToServerCommands.hdrCToS_GetSceneRoutingInfo, data:="Morning")
                    client.Send(PcpClientToServerCommands.hdrCToS_UserPanelPing)
                    Dim steps As PcpCommand = client.Receive(Nothing)
                    ' Leaves the loop only when the scene steps are not empty and the collected
                    ' names include both Out2 and VMic. If(names, "") covers the case where both
                    ' replies carried no data.
                    If steps.Command = PcpServerToClientCommands.hdrSToC_RtsMadeInScene AndAlso Not String.IsNullOrEmpty(steps.Data) AndAlso If(names, "").Contains("Out2") AndAlso names.Contains("VMic") Then Exit Do
                    Threading.Thread.Sleep(100)
                Loop Until DateTime.Now > until
            End Using
        Catch
            ' A constructor that throws gives no object for anyone to dispose, so the processes
            ' already started are killed here before the exception is rethrown.
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Runs a program of the output folder under mono and waits for its first line (it listens);
    ''' the port may still be held by an ending run, so it tries again.
    ''' </summary>
    Private Shared Function Start(here As String, program As String, arguments As String) As Process
        ' Keeps the last process started, which is returned even if all five attempts fail.
        Dim started As Process = Nothing
        For attempt As Integer = 1 To 5
            ' Runs the program under mono, with its full path quoted. Standard output and standard
            ' error are redirected so that the first line can be read.
            started = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1}", IO.Path.Combine(here, program), arguments)) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            ' Reads standard error asynchronously so that it keeps being drained while the test
            ' only reads standard output.
            started.BeginErrorReadLine()
            ' ReadLine returns Nothing only when standard output closes without a line, for
            ' example when the program ended because its port was still held. Any first line
            ' counts as started.
            If started.StandardOutput.ReadLine() IsNot Nothing Then Exit For
            ' Waits 1 second before the next of at most 5 attempts.
            Threading.Thread.Sleep(1000)
        Next
        Return started
    End Function

    ''' <summary>
    ''' Sends SAP lines to the core and returns the lines it answers within half a second.
    ''' </summary>
    Public Function Sap(ParamArray lines() As String) As String
        ' Each call opens a new connection, so answers from earlier calls cannot mix in.
        Using client As New TcpClient
            ' The listener may still be starting.
            For attempt As Integer = 1 To 50
                ' Retries the connection up to 50 times, 100 ms apart. The When filter lets the
                ' 50th SocketException escape to the caller.
                Try
                    client.Connect(IPAddress.Loopback, CORE_PORT)
                    Exit For
                Catch ex As SocketException When attempt < 50
                    Threading.Thread.Sleep(100)
                End Try
            Next
            ' Each line gets CR LF appended, so several commands can be sent in one write.
            Dim bytes As Byte() = Encoding.ASCII.GetBytes(String.Concat(lines.Select(Function(l) l & vbCrLf)))
            client.GetStream.Write(bytes, 0, bytes.Length)
            ' Waits a fixed half second, then reads only what has already arrived. An answer that
            ' comes later is missed, which is why AssertSap asks again.
            Threading.Thread.Sleep(500)
            Dim received As New StringBuilder
            Dim buffer(65535) As Byte
            ' Available is checked before every read, so the loop ends once the received data has
            ' been drained and never blocks on Read.
            Do While client.Available > 0
                received.Append(Encoding.ASCII.GetString(buffer, 0, client.GetStream.Read(buffer, 0, buffer.Length)))
            Loop
            Return received.ToString
        End Using
    End Function

    ' Asks the core again until its answer holds expected (the emulator's set may still be on
    ' its way).
    Public Sub AssertSap(line As String, expected As String)
        ' Each Sap call takes at least 500 ms, so within the 5-second limit the core is asked
        ' about ten times at most.
        Dim answer As String = Sap(line)
        Dim until As DateTime = DateTime.Now.AddSeconds(5)
        Do Until answer.Contains(expected) OrElse DateTime.Now > until
            answer = Sap(line)
        Loop
        Assert.Contains(expected, answer)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the emulator before the core, so the emulator does not see its core vanish while
        ' it is still running.
        For Each started In {m_Emulator, m_Core}
            If started IsNot Nothing AndAlso Not started.HasExited Then
                Try
                    started.Kill()
                Catch ex As InvalidOperationException
                    ' It ended between the check and the kill.
                End Try
                ' Waits until the process has really ended, so its port is free for a later start.
                started.WaitForExit()
            End If
        Next
    End Sub
End Class

''' <summary>
''' A PCP client on loopback: sends commands and reads the framed replies.
''' </summary>
Public Class PcpTestClient
    Implements IDisposable

    ''' <summary>
    ''' One connection per client. Several clients can be open at once against the same emulator.
    ''' </summary>
    Private ReadOnly m_Client As New TcpClient
    ''' <summary>
    ''' Holds the text of a frame that is not yet complete between reads. It is passed back into
    ''' ParseMessage together with the next bytes.
    ''' </summary>
    Private m_LeftOver As String = String.Empty
    ''' <summary>
    ''' Commands already parsed but not yet returned, since one read can bring several frames.
    ''' </summary>
    Private ReadOnly m_Received As New Queue(Of PcpCommand)

    Public Sub New()
        ' Ready is told just before the listener starts.
        For attempt As Integer = 1 To 50
            ' Retries up to 50 times, 100 ms apart. The 50th failure escapes because of the When
            ' filter.
            Try
                m_Client.Connect(IPAddress.Loopback, PcpEmulatorFixture.PCP_PORT)
                Exit For
            Catch ex As SocketException When attempt < 50
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' Any Read that gets no data for 15 seconds throws, so a reply that never comes fails the
        ' test instead of hanging it.
        m_Client.GetStream.ReadTimeout = 15000
    End Sub

    Public Sub Send(command As PcpClientToServerCommands, Optional routerId As Integer = 0, Optional sourceId As Integer = 0, Optional destinationId As Integer = 0, Optional data As String = "")
        ' PcpCommand.ToString builds the wire frame, with the ids written as four hex digits.
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(New PcpCommand(command, routerId, sourceId, destinationId, data).ToString)
        m_Client.GetStream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' The next reply with that command (Nothing: any command); the ones before it are skipped.
    ''' </summary>
    Public Function Receive(command As PcpServerToClientCommands?) As PcpCommand
        ' Allocated on each call, and only used when the queue holds no match.
        Dim buffer(65535) As Byte
        Do
            Do While m_Received.Count > 0
                Dim item As PcpCommand = m_Received.Dequeue
                ' Queued commands that do not match are dropped for good, so a later Receive
                ' cannot find them again.
                If Not command.HasValue OrElse item.Command = command.Value Then Return item
            Loop
            Dim count As Integer = m_Client.GetStream.Read(buffer, 0, buffer.Length)
            ' The connection was closed by the emulator, so Nothing is returned. A caller that
            ' reads .Data then throws.
            If count = 0 Then Return Nothing
            ' The concatenation is evaluated before the call, so ParseMessage can safely overwrite
            ' m_LeftOver with the incomplete tail of this read.
            For Each item In PcpCommand.ParseMessage(m_LeftOver & Encoding.ASCII.GetString(buffer, 0, count), m_LeftOver)
                m_Received.Enqueue(item)
            Next
        Loop
    End Function

    ''' <summary>
    ''' Asks again (a ping after each ask marks the end of its answers) until the answer holds
    ''' expected, for what the routing server makes and the emulator then syncs; the last answer.
    ''' </summary>
    Public Function AskUntil(command As PcpClientToServerCommands, routerId As Integer, data As String, answer As PcpServerToClientCommands, expected As String) As String
        Dim last As String = String.Empty
        ' At most 50 asks, 100 ms apart, for data that first has to come from the routing server
        ' through the emulator's sync.
        For attempt As Integer = 1 To 50
            Send(command, routerId, data:=data)
            ' The ping's answer arrives after every answer to the ask, so the inner loop knows
            ' where this round ends.
            Send(PcpClientToServerCommands.hdrCToS_UserPanelPing)
            Dim reply As PcpCommand = Receive(Nothing)
            Do Until reply.Command = PcpServerToClientCommands.hdrSToC_IsAliveResponse
                ' If the answer comes several times in one round, the last one counts. A missing
                ' Data becomes an empty string.
                If reply.Command = answer Then last = If(reply.Data, String.Empty)
                reply = Receive(Nothing)
            Loop
            If last.Contains(expected) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Returns the last answer even if it never held expected, so the caller's assertion shows
        ' what actually came back.
        Return last
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the client ends the connection, which the emulator then drops from its client
        ' list.
        m_Client.Close()
    End Sub
End Class

''' <summary>
''' The PCP commands, each run with PCP clients against the started emulator.
''' </summary>
Public Class PcpEmulatorTests
    Implements IClassFixture(Of PcpEmulatorFixture)

    Private ReadOnly m_Fixture As PcpEmulatorFixture
    ''' <summary>
    ''' A shortcut for the separator that the replies use between fields.
    ''' </summary>
    Private Shared ReadOnly E255 As String = PcpCommand.sm_End255

    ''' <summary>
    ''' xUnit passes the one shared fixture instance to every test of this class. Routes, locks and
    ''' scenes changed by one test therefore stay in place for the tests after it.
    ''' </summary>
    Public Sub New(fixture As PcpEmulatorFixture)
        m_Fixture = fixture
    End Sub

    <Fact>
    Public Sub Login_ChecksThePasswordAndTellsTheLevel()
        Using client As New PcpTestClient
            client.Send(PcpClientToServerCommands.hdrCToS_NeedPassword)
            Assert.NotNull(client.Receive(PcpServerToClientCommands.hdrSToC_LoginApproval))
            ' Each tuple pairs a user name and password with the level expected back: "2" for op,
            ' "1" for guest, and "0" for a wrong password or an unknown user.
            For Each attempt In {({"op", "pw"}, "2"), ({"guest", "gg"}, "1"), ({"op", "wrong"}, "0"), ({"nobody", "pw"}, "0")}
                ' The user name and password are joined with sm_LoginBreaker into one data field.
                client.Send(PcpClientToServerCommands.hdrCToS_RequestLogin, data:=String.Join(PcpCommand.sm_LoginBreaker, attempt.Item1))
                Assert.Equal(attempt.Item2, client.Receive(PcpServerToClientCommands.hdrSToC_LoginLvl).Data)
            Next
            client.Send(PcpClientToServerCommands.hdrCToS_GetLicenseType)
            Assert.True(String.IsNullOrEmpty(client.Receive(PcpServerToClientCommands.hdrSToC_LicType).Data))
        End Using
    End Sub

    <Fact>
    Public Sub RouterList_OpenAndNamesAndStats()
        Using client As New PcpTestClient
            client.Send(PcpClientToServerCommands.hdrCToS_GetPBayList)
            Assert.StartsWith("1_Studio|||Studio A router" & E255 & "2_Virtual|||Virtual router", client.Receive(PcpServerToClientCommands.hdrSToC_PBayList).Data)

            client.Send(PcpClientToServerCommands.hdrCToS_RegisterRouterOpen, 1)
            Assert.StartsWith("Name,#,Description", client.Receive(PcpServerToClientCommands.hdrSToC_PatchColNames).Data)
            ' The names data splits on sm_EOE: the first part lists the sources and the second the
            ' destinations, as the asserts below show.
            Dim names() As String = client.Receive(PcpServerToClientCommands.hdrSToC_PatchNames).Data.Split({PcpCommand.sm_EOE}, StringSplitOptions.None)
            Assert.StartsWith("|||1_Mic1|||Studio mic", names(0))
            Assert.Contains(E255 & "|||2_CD1|||CD player", names(0))
            Assert.StartsWith("|||1_Out1|||Air out", names(1))
            ' One "source␟destination␟lock␟..." stat per destination (the routes change in the route test).
            Dim stats() As String = client.Receive(PcpServerToClientCommands.hdrSToC_PatchStats).Data.Split({PcpCommand.sm_EOE}, StringSplitOptions.None)
            ' Field 1 of each stat is its destination number, so router 1 has exactly two
            ' destinations, 1 and 2.
            Assert.Equal({"1", "2"}, stats.Select(Function(stat) stat.Split({E255}, StringSplitOptions.None)(1)))
            ' The router's scenes: those whose route steps are on it.
            Assert.Contains("Morning", client.Receive(PcpServerToClientCommands.hdrSToC_SceneChangeList).Data.Split({E255}, StringSplitOptions.None))

            client.Send(PcpClientToServerCommands.hdrCToS_GetPatchNames, 1)
            Assert.Contains("2_Out2", client.Receive(PcpServerToClientCommands.hdrSToC_PatchNames).Data)
            client.Send(PcpClientToServerCommands.hdrCToS_RegisterRouterClose, 1)
            client.Send(PcpClientToServerCommands.hdrCToS_GetPatchStat, 1)
            ' Even after the router is closed, a direct stat request answers. Destination 2 shows
            ' up unlocked, with F.
            Assert.Contains(E255 & "2" & E255 & "F", client.Receive(PcpServerToClientCommands.hdrSToC_PatchStats).Data)
        End Using
    End Sub

    <Fact>
    Public Sub RouteChange_ReachesTheRoutingServerAndEveryClientWithTheRouterOpen()
        Using changer As New PcpTestClient, watcher As New PcpTestClient
            For Each client In {changer, watcher}
                client.Send(PcpClientToServerCommands.hdrCToS_RegisterRouterOpen, 1)
                client.Receive(PcpServerToClientCommands.hdrSToC_SceneChangeList)
            Next
            ' Router 1, source 2, destination 1. The stat awaited below therefore starts with "2",
            ' then "1", then F.
            changer.Send(PcpClientToServerCommands.hdrCToS_ChangeRoute, 1, 2, 1)
            ' Stats of an earlier change may come first.
            For Each client In {changer, watcher}
                ' Skips stats until one shows source 2 on destination 1. Both the changer and the
                ' watcher must see it.
                Do Until client.Receive(PcpServerToClientCommands.hdrSToC_PatchStats).Data.StartsWith("2" & E255 & "1" & E255 & "F")
                Loop
            Next
            ' The core must hold the new route: destination i=1 now takes source i=2.
            m_Fixture.AssertSap("get Routers#0.AxiaAudioRouter#1.AxiaAudioDestination#[tcp://127.0.0.1:93?l=DST&d=dst&i=1&t=undefined] CurrentSourcePath", "i=1&t=undefined] CurrentSourcePath=""tcp://127.0.0.1:93?l=SRC&d=src&i=2")

            ' A lock comes back in the stats (T), and a locked destination's route is not cleared.
            Dim destination2 As String = "get Routers#0.AxiaAudioRouter#1.AxiaAudioDestination#[tcp://127.0.0.1:93?l=DST&d=dst&i=2&t=undefined] "
            ' Locks destination 2 of router 1. The source id plays no part, so 0 is sent.
            changer.Send(PcpClientToServerCommands.hdrCToS_LockRoute, 1, 0, 2)
            m_Fixture.AssertSap(destination2 & "LockState", "LockState=LockedUser")
            Do Until watcher.Receive(PcpServerToClientCommands.hdrSToC_PatchStats).Data.Contains(E255 & "2" & E255 & "T")
            Loop
            ' Sent while destination 2 is still locked: the route must survive, as checked after
            ' the unlock.
            changer.Send(PcpClientToServerCommands.hdrCToS_SetClearRouteFlag, 1, 0, 2)
            changer.Send(PcpClientToServerCommands.hdrCToS_UnlockRoute, 1, 0, 2)
            m_Fixture.AssertSap(destination2 & "LockState", "LockState=Unlocked")
            Do Until watcher.Receive(PcpServerToClientCommands.hdrSToC_PatchStats).Data.Contains(E255 & "2" & E255 & "F")
            Loop
            ' After the unlock the route is still set: CurrentSourcePath is not empty.
            Assert.DoesNotContain("CurrentSourcePath=""""", m_Fixture.Sap(destination2 & "CurrentSourcePath"))
            ' Cleared: the clients see no source routed to it.
            changer.Send(PcpClientToServerCommands.hdrCToS_SetClearRouteFlag, 1, 0, 2)
            ' This clear comes with the destination unlocked, so it takes effect and
            ' CurrentSourcePath becomes empty.
            m_Fixture.AssertSap(destination2 & "CurrentSourcePath", "CurrentSourcePath=""""")
            ' The stat now begins with source 0 for destination 2, which means nothing is routed
            ' there.
            Do Until watcher.Receive(PcpServerToClientCommands.hdrSToC_PatchStats).Data.Contains("0" & E255 & "2" & E255 & "F")
            Loop

            changer.Send(PcpClientToServerCommands.hdrCToS_SearchRouters, data:="out")
            ' "out" matches both destinations. Each hit is router, "D", number and name joined by
            ' sm_CHR252, and the hits are separated by E255.
            Assert.Equal(String.Join(E255, String.Join(PcpCommand.sm_CHR252, 1, "D", 1, "Out1"), String.Join(PcpCommand.sm_CHR252, 1, "D", 2, "Out2")), changer.Receive(PcpServerToClientCommands.hdrSToC_SearchResults).Data)
            changer.Send(PcpClientToServerCommands.hdrCToS_getLocationDetails, 1, 0, 1)
            Assert.Contains("Destination - Out1", changer.Receive(PcpServerToClientCommands.hdrSToC_PointLocationData).Data)
            changer.Send(PcpClientToServerCommands.hdrCToS_IoAddress, 1, 0, 2)
            ' The IO address is the destination's own path, exactly as the core knows it.
            Assert.Equal("tcp://127.0.0.1:93?l=DST&d=dst&i=2&t=undefined", changer.Receive(PcpServerToClientCommands.hdrSToC_IoAddress).Data)
        End Using
    End Sub

    <Fact>
    Public Sub Scenes_ListStepsAndActivation()
        Using client As New PcpTestClient
            client.Send(PcpClientToServerCommands.hdrCToS_GetSceneList, 1)
            Assert.Contains("Morning", client.Receive(PcpServerToClientCommands.hdrSToC_SceneChangeList).Data.Split({E255}, StringSplitOptions.None))
            client.Send(PcpClientToServerCommands.hdrCToS_GetSceneRoutingInfo, data:="Morning")
            Assert.StartsWith("1" & PcpCommand.sm_CHR252 & "set Routers#0.AxiaAudioRouter#1.AxiaAudioDestination#[tcp://127.0.0.1:93?l=DST&d=dst&i=2", client.Receive(PcpServerToClientCommands.hdrSToC_RtsMadeInScene).Data)

            ' Silently: nothing comes back before the answer to the ping.
            client.Send(PcpClientToServerCommands.hdrCToS_ActivateSceneSilent, data:="Morning")
            client.Send(PcpClientToServerCommands.hdrCToS_UserPanelPing)
            ' The first reply is the ping's answer, which proves the silent activation sent the
            ' client nothing.
            Assert.Equal(PcpServerToClientCommands.hdrSToC_IsAliveResponse, CType(client.Receive(Nothing).Command, PcpServerToClientCommands))
            ' The silent activation still applied Morning's step: destination i=2 now takes source
            ' i=1.
            m_Fixture.AssertSap("get Routers#0.AxiaAudioRouter#1.AxiaAudioDestination#[tcp://127.0.0.1:93?l=DST&d=dst&i=2&t=undefined] CurrentSourcePath", "CurrentSourcePath=""tcp://127.0.0.1:93?l=SRC&d=src&i=1")
            client.Send(PcpClientToServerCommands.hdrCToS_ActivateScene, data:="Morning")
            Assert.Equal("Scene Morning activated", client.Receive(PcpServerToClientCommands.hdrSToC_MessageToDisplay).Data)

            ' A route added to a new scene: the routing server makes the scene and its step, and
            ' they come back to the emulator.
            client.Send(PcpClientToServerCommands.hdrCToS_AddSceneChange, 1, 2, 1, "Evening")
            ' Asks until the Evening steps contain "set", because the scene is made by the routing
            ' server and reaches the emulator only through its sync.
            Dim steps As String = client.AskUntil(PcpClientToServerCommands.hdrCToS_GetSceneRoutingInfo, 1, "Evening", PcpServerToClientCommands.hdrSToC_RtsMadeInScene, "set")
            Assert.Equal("1" & PcpCommand.sm_CHR252 & "set Routers#0.AxiaAudioRouter#1.AxiaAudioDestination#[tcp://127.0.0.1:93?l=DST&d=dst&i=1&t=undefined] CurrentSourcePath=""tcp://127.0.0.1:93?l=SRC&d=src&i=2&t=undefined""", steps)
        End Using
    End Sub

    <Fact>
    Public Sub VirtualRouter_PointsInfoDetailsAndAStoreOfUnknownPoints()
        Dim C252 As String = PcpCommand.sm_CHR252
        Using client As New PcpTestClient
            client.Send(PcpClientToServerCommands.hdrCToS_GetVirtRoutePoints, 1)
            ' Point 00010001 is paired with Mic1 and 00010002 with CD1. The sources end with
            ' sm_EOE.
            Assert.StartsWith("00010001" & C252 & "1_Mic1" & E255 & "00010002" & C252 & "2_CD1" & PcpCommand.sm_EOE, client.Receive(PcpServerToClientCommands.hdrSToC_VirtRoutePoints).Data)
            ' The virtual source's base point is found by its path: Mic1 of router 1.
            client.Send(PcpClientToServerCommands.hdrCToS_GetVirtFullRouterInfo, 2)
            ' Virtual router 2 has one point, VMic, whose base point 00010001 is the same as
            ' Mic1's.
            Assert.Equal(String.Join(C252, "1_VMic", "00010001", "Mic via virtual") & PcpCommand.sm_EOE, client.Receive(PcpServerToClientCommands.hdrSToC_FullPbayInfo).Data)
            client.Send(PcpClientToServerCommands.hdrCToS_GetVirtPointDetails, 2, 1)
            ' Point 1 of virtual router 2: the base point and the path of Mic1's source.
            Assert.Equal(String.Join(C252, 0, "00010001", "tcp://127.0.0.1:93?l=SRC&d=src&i=1&t=undefined"), client.Receive(PcpServerToClientCommands.hdrSToC_VPPointDetails).Data)
            ' 00090002 pairs with none of the points listed above, so the whole store is refused
            ' with a message.
            client.Send(PcpClientToServerCommands.hdrCToS_StoreVirtualRouter, data:="Bad" & PcpCommand.sm_EOE & String.Join(C252, "1_VX", "00090002", "x") & PcpCommand.sm_EOE)
            Assert.Equal("Virtual router Bad not stored: unknown points", client.Receive(PcpServerToClientCommands.hdrSToC_MessageToDisplay).Data)
            ' A router of known points is made over SAP, then its points under the id it was given;
            ' it comes back with them.
            client.Send(PcpClientToServerCommands.hdrCToS_StoreVirtualRouter, data:="Night" & PcpCommand.sm_EOE & String.Join(C252, "1_VN", "00010001", "Night mic") & PcpCommand.sm_EOE)
            ' Asks for router 3 until its info holds the point, because the new router and its
            ' points arrive through syncs.
            Assert.Equal(String.Join(C252, "1_VN", "00010001", "Night mic") & PcpCommand.sm_EOE, client.AskUntil(PcpClientToServerCommands.hdrCToS_GetVirtFullRouterInfo, 3, "", PcpServerToClientCommands.hdrSToC_FullPbayInfo, "00010001"))
            client.Send(PcpClientToServerCommands.hdrCToS_GetPBayList)
            ' The stored router shows in the list under id 3 with its name, Night.
            Assert.Contains(E255 & "3_Night", client.Receive(PcpServerToClientCommands.hdrSToC_PBayList).Data)
        End Using
    End Sub

    <Fact>
    Public Sub Meters_ListOpenAndAGainChangeReachesTheDevice()
        Using client As New PcpTestClient
            client.Send(PcpClientToServerCommands.hdrCToS_GetVirtMeterPoints, 1)
            Assert.Equal(String.Join(PcpCommand.sm_CHR252, "S", 1, "Mic1"), client.Receive(PcpServerToClientCommands.hdrSToC_VirtualMeter).Data)
            ' Opening shows the gain the device holds (tenths of a dB).
            m_Fixture.Sap("set Devices#0.AxiaRoutingAudioDevice#1.LwrpInterpreter#0.LwrpRoot#0.Src#1 InputGain=-55")
            ' Opens the meter for router 1, source 1, the point whose InputGain was set to -55
            ' just above.
            client.Send(PcpClientToServerCommands.hdrCToS_OpenMeter, 1, 1)
            ' -55 in tenths is shown as -5.5.
            Assert.Equal(String.Join(E255, "Mic1", -5.5, "GainMin=-120,GainMax=120,HasOnOff=False"), client.Receive(PcpServerToClientCommands.hdrSToC_MeterInfo).Data)
            ' The data "-30" reaches the device as InputGain=-30, as checked next.
            client.Send(PcpClientToServerCommands.hdrCToS_GainChange, 1, 1, data:="-30")
            ' The emulator's set may still be on its way to the core, so AssertSap asks again
            ' until the value shows.
            m_Fixture.AssertSap("get Devices#0.AxiaRoutingAudioDevice#1.LwrpInterpreter#0.LwrpRoot#0.Src#1 InputGain", "InputGain=-30")
            ' The device's new gain comes back to the client with the meter open.
            Do Until client.Receive(PcpServerToClientCommands.hdrSToC_MeterInfo).Data = String.Join(E255, "Mic1", -3, "GainMin=-120,GainMax=120,HasOnOff=False")
            Loop
            ' An LWRP point has no buttons: a meter-fader button sends nothing.
            client.Send(PcpClientToServerCommands.hdrCToS_MeterFaderButton, 1, 1, data:=String.Join(E255, "ChannelOn", "True"))
            ' Gives the button command time to arrive. The gain read next must still be -30,
            ' because nothing was sent.
            Threading.Thread.Sleep(500)
            Assert.Contains("InputGain=-30", m_Fixture.Sap("get Devices#0.AxiaRoutingAudioDevice#1.LwrpInterpreter#0.LwrpRoot#0.Src#1 InputGain"))
            ' A device command goes to the point's device.
            client.Send(PcpClientToServerCommands.hdrCToS_SendDeviceCommand, 1, 1, data:="SRC 1 NAME:Mic")
            m_Fixture.AssertSap("get Devices#0.AxiaRoutingAudioDevice#1.LwrpInterpreter#0 SendLwrpCommand", "SendLwrpCommand=""SRC 1 NAME:Mic""")
            ' The routing server holds no events: the list is empty.
            client.Send(PcpClientToServerCommands.hdrCToS_GetEvents)
            ' An empty or missing Data both count as an empty list.
            Assert.True(String.IsNullOrEmpty(client.Receive(PcpServerToClientCommands.hdrSToC_EventList).Data))
        End Using
    End Sub

    <Fact>
    Public Sub EmptyData_IsAnsweredAsAWrongValueAndTheEmulatorRunsOn()
        Using client As New PcpTestClient
            ' A login with no data is answered with level "0".
            client.Send(PcpClientToServerCommands.hdrCToS_RequestLogin)
            Assert.Equal("0", client.Receive(PcpServerToClientCommands.hdrSToC_LoginLvl).Data)
            client.Send(PcpClientToServerCommands.hdrCToS_SearchRouters)
            Assert.True(String.IsNullOrEmpty(client.Receive(PcpServerToClientCommands.hdrSToC_SearchResults).Data))
            ' These two get no answer that the test waits for. The ping after them proves that the
            ' emulator still serves this connection.
            client.Send(PcpClientToServerCommands.hdrCToS_DeleteScene)
            client.Send(PcpClientToServerCommands.hdrCToS_ChangeSilenceSubscrip, 1)
            client.Send(PcpClientToServerCommands.hdrCToS_UserPanelPing)
            Assert.Equal(PcpServerToClientCommands.hdrSToC_IsAliveResponse, CType(client.Receive(Nothing).Command, PcpServerToClientCommands))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedLogin_EndsTheStart()
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        ' Starts a second emulator with a wrong password on PCP_PORT + 1, so that it cannot clash
        ' with the fixture's emulator.
        Using refused As Process = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" 127.0.0.1:{1} op wrong {2} 127.0.0.1", IO.Path.Combine(here, "PcpEmulator.exe"), PcpEmulatorFixture.CORE_PORT, PcpEmulatorFixture.PCP_PORT + 1)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Waits up to 30 seconds. If the process has to be killed, the exit code is not 1 and
            ' the test fails.
            If Not refused.WaitForExit(30000) Then refused.Kill()
            ' The first line on standard output must be the refusal, and the process must end with
            ' exit code 1.
            Assert.Equal("Login refused.", refused.StandardOutput.ReadLine)
            Assert.Equal(1, refused.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub UserPanel_OpensWithItsPropertiesAndAControlActionReachesSap()
        Using client As New PcpTestClient
            client.Send(PcpClientToServerCommands.hdrCToS_OpenUserPanel, data:="Desk")
            Dim properties As New List(Of String)
            ' The panel's three properties can come in any order, so they are collected first and
            ' sorted for the comparison.
            For i As Integer = 1 To 3
                properties.Add(client.Receive(PcpServerToClientCommands.hdrSToC_PanelProperty).Data)
            Next
            ' Each property is the panel name, then the control name where there is one, then the
            ' property name and its value, joined by E255.
            Assert.Equal({String.Join(E255, "Desk", "Color", "Blue"), String.Join(E255, "Desk", "MicButton", "Label", "Mic"), String.Join(E255, "Desk", "MicButton", "Lit", "False")}, properties.OrderBy(Function(p) p))

            ' The control action uses the same layout as a property and ends in SAP as Lit=True on
            ' the control's object.
            client.Send(PcpClientToServerCommands.hdrCToS_PanelControlAction, data:=String.Join(E255, "Desk", "MicButton", "Lit", "True"))
            m_Fixture.AssertSap("get LegacyPanels#0.LegacyPanel#Desk.UserControl#MicButton Lit", "Lit=True")
        End Using
    End Sub

    <Fact>
    Public Sub UserPanel_ButtonPressStoreAndSilenceSubscription()
        Using client As New PcpTestClient
            client.Send(PcpClientToServerCommands.hdrCToS_UserPanelButtonPress, data:=String.Join(E255, "Booth", "TalkButton", "True"))
            m_Fixture.AssertSap("get LegacyPanels#0.LegacyPanel#Booth.UserControl#TalkButton Pressed", "Pressed=True")
            ' The stored definition comes back over SAP and its control is on the panel.
            client.Send(PcpClientToServerCommands.hdrCToS_StoreUserPanel, data:=String.Join(E255, "Booth", "<Panel><Control><Type>Label</Type><Name>OnAir</Name></Control></Panel>"))
            ' The core holds the stored XML, but the emulator learns of it through its own sync.
            m_Fixture.AssertSap("get LegacyPanels#0.LegacyPanel#Booth PanelFileXml", "<Name>OnAir</Name>")
            ' Gives the emulator time to take in the new definition before the panel is opened.
            Threading.Thread.Sleep(500)
            client.Send(PcpClientToServerCommands.hdrCToS_OpenUserPanel, data:="Booth")
            Dim properties As New List(Of String)
            ' Keeps every property received and stops once the new control's Type=Label appears.
            Do Until properties.Contains(String.Join(E255, "Booth", "OnAir", "Type", "Label"))
                properties.Add(client.Receive(PcpServerToClientCommands.hdrSToC_PanelProperty).Data)
            Loop
            ' A new panel is made over SAP and then opens with its control; a comment among the
            ' control's properties is passed over.
            client.Send(PcpClientToServerCommands.hdrCToS_StoreUserPanel, data:=String.Join(E255, "Lobby", "<Panel><Control><!-- lobby --><Type>Label</Type><Name>Sign</Name></Control></Panel>"))
            m_Fixture.AssertSap("get LegacyPanels#0.LegacyPanel#Lobby PanelFileXml", "<Name>Sign</Name>")
            ' The same pause for the Lobby panel, which the core first has to create.
            Threading.Thread.Sleep(500)
            client.Send(PcpClientToServerCommands.hdrCToS_OpenUserPanel, data:="Lobby")
            Do Until properties.Contains(String.Join(E255, "Lobby", "Sign", "Type", "Label"))
                properties.Add(client.Receive(PcpServerToClientCommands.hdrSToC_PanelProperty).Data)
            Loop

            ' Silence on router 1's source 1: a change of its device object comes to the client.
            client.Send(PcpClientToServerCommands.hdrCToS_ChangeSilenceSubscrip, 1, data:="1_0")
            ' Lets the subscription take hold before the device object changes. Otherwise the
            ' change could come before anyone is subscribed.
            Threading.Thread.Sleep(500)
            m_Fixture.Sap("set Devices#0.AxiaRoutingAudioDevice#1.LwrpInterpreter#0.LwrpRoot#0.Src#1 Silence=True")
            ' Waits for the state change, skipping any other replies that come first.
            Dim change As PcpCommand = client.Receive(PcpServerToClientCommands.hdrSToC_UnitStateChange)
            ' The change is reported as router 1, source 1, destination 0.
            Assert.Equal({1, 1, 0}, {change.RouterId, change.SourceId, change.DestinationId})
            Assert.Equal("Silence=True", change.Data)
        End Using
    End Sub

End Class

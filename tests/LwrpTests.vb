Imports System.Net
Imports System.Threading
Imports EngineStub
Imports SeltaVo.Pathfinder
Imports SeltaVo.Pathfinder.DeviceManagement.Devices.TORVAVO
Imports SeltaVo.Pathfinder.Lwrp
Imports SeltaVo.Pathfinder.Sap2

''' <summary>
''' A device as the program that holds LWRP devices adds it to the Devices manager (that program is not in
''' the repository; the README's example does the same): its sub-object is the LWRP interpreter (LwcpDevice
''' in LwcpTests.vb holds an LWCP one).
''' </summary>
<SapObject("LwrpDevice")>
Public Class LwrpDevice
    Inherits SapObject
    Implements DeviceManagement.IDevice

    ''' <summary>
    ''' Declared WithEvents so the two Handles methods below can pass the interpreter's
    ''' SubObjectAdded and SubObjectRemoved on through the base class's _SubObjectAdded and
    ''' _SubObjectRemoved, under this device.
    ''' </summary>
    Private WithEvents m_Interpreter As InterpreterBase
    ''' <summary>
    ''' Returned as SapId; the tests pass "1", which is the LwrpDevice#1 segment of every path they
    ''' query.
    ''' </summary>
    Private ReadOnly m_Id As String

    Public Sub New(interpreter As InterpreterBase, id As String)
        m_Interpreter = interpreter
        m_Id = id
    End Sub

    ''' <summary>
    ''' Required by IDevice; nothing in this class sets or reads it.
    ''' </summary>
    Public Property DeviceId As Guid Implements DeviceManagement.IDevice.DeviceId

    Public Overrides ReadOnly Property SapId As String
        Get
            Return m_Id
        End Get
    End Property

    ''' <summary>
    ''' Both flags are ignored: the list always holds exactly the interpreter, so the interpreter is
    ''' the only branch under the device in the SAP tree.
    ''' </summary>
    Public Overrides Function GetSapSubObjects(includeSubObjectLists As Boolean, includeMounts As Boolean) As List(Of ISapObject)
        Return New List(Of ISapObject) From {m_Interpreter}
    End Function

    Private Sub Interpreter_SubObjectAdded(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Interpreter.SubObjectAdded
        _SubObjectAdded(sender, e)
    End Sub

    Private Sub Interpreter_SubObjectRemoved(sender As Object, e As SubObjectAddRemoveEventArgs) Handles m_Interpreter.SubObjectRemoved
        _SubObjectRemoved(sender, e)
    End Sub

    ''' <summary>
    ''' The device has no properties of its own, so any name is answered by the base class's lookup.
    ''' </summary>
    Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
        Return GetBasePropertyValueByName(propertyName)
    End Function

    ''' <summary>
    ''' An empty list of changed names: a set on the device changes nothing, whatever name or value
    ''' it carries.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(propertyName As String, value As String) As List(Of String)
        Return New List(Of String)
    End Function
End Class

''' <summary>
''' The LWRP device interpreter against the engine stand-in as an LWRP device (127.0.9.x),
''' reached over SAP through the core server. Part of PathfinderSapTests (process-wide data directory).
''' </summary>
Partial Public Class PathfinderSapTests

    ''' <summary>
    ''' The interpreter's data root as SAP addresses it: the first Devices manager, the device whose
    ''' SapId is "1", then its interpreter and root; tests append segments such as .Src#2 or
    ''' .Gpo#1.GpioPinState#3.
    ''' </summary>
    Private Const LWRP_ROOT As String = "Devices#0.LwrpDevice#1.LwrpInterpreter#0.LwrpRoot#0"

    ''' <summary>
    ''' Runs test with the engine stand-in as an LWRP device on address (password "secret"; prepare fills
    ''' its state), and an LwrpInterpreter with an LwrpClient over a Net.Tcp.TcpClient to it, logging in
    ''' with password, added to the Devices manager of a started core (not yet connected).
    ''' </summary>
    Private Shared Sub WithLwrpDevice(address As String, password As String, prepare As Action(Of Engine), test As Action(Of Integer, Engine, LwrpInterpreter))
        ' The engine's own password is always "secret", so a test that hands the interpreter
        ' another password gets a refused login; the wrong-password test's client path shows 19302
        ' as the port the LWRP client reaches.
        Dim engine As New Engine(address, 19301, 19302) With {.Password = "secret"}
        ' prepare runs before Start, so sources, destinations and pins are in place before any
        ' client can connect.
        prepare(engine)
        ' Each test passes its own 127.0.9.x address while the ports stay fixed; the factories are
        ' lambdas, so the interpreter and its TCP client are only made once the core is running.
        WithEngineDevice(engine,
                         Function() New LwrpInterpreter(New LwrpClient(New Net.Tcp.TcpClient(Nothing, 0, IPAddress.Parse(address), engine.LwrpPort))) With {.Password = password},
                         Function(interpreter) New LwrpDevice(interpreter, "1"),
                         Sub(port, interpreter) test(port, engine, interpreter))
    End Sub

    ''' <summary>
    ''' Starts the engine stand-in and a core, makes the interpreter once the core runs, adds it to the
    ''' core's Devices manager in the device makeDevice gives, and runs test with the SAP port and the
    ''' interpreter; then disposes the interpreter, empties the Devices manager and stops the engine.
    ''' </summary>
    Private Shared Sub WithEngineDevice(Of TInterpreter As InterpreterBase)(engine As Engine, makeInterpreter As Func(Of TInterpreter), makeDevice As Func(Of TInterpreter, LwrpDevice), test As Action(Of Integer, TInterpreter))
        engine.Start()
        Try
            WithCore(Sub(port, core)
                         ' The Devices manager is found by type among the core's root objects;
                         ' First throws if the core has none.
                         Dim devices As DeviceManager = DirectCast(core.SapDataRoot, IEnumerable).OfType(Of DeviceManager)().First()
                         Dim interpreter As TInterpreter = makeInterpreter()
                         ' Adding the device puts the interpreter's tree under Devices#0 for SAP
                         ' clients; the interpreter is not connected yet, so each test decides
                         ' when to connect.
                         devices.TryAdd(makeDevice(interpreter), Nothing)
                         Try
                             test(port, interpreter)
                         Finally
                             ' In Finally, so that a failing assertion still disposes the
                             ' interpreter and empties the manager before the core stops, leaving
                             ' the next test an empty Devices manager.
                             interpreter.Dispose()
                             devices.SilentClear()
                         End Try
                     End Sub)
        Finally
            ' Stopped last, after the core, and even when starting the core or the test throws.
            engine.Stop()
        End Try
    End Sub

    Private Shared Sub ConnectAndSync(interpreter As InterpreterBase)
        ' The handler is attached before BackgroundConnectAndSync starts, so a sync that completes
        ' at once is not missed.
        Dim synced As New ManualResetEventSlim()
        AddHandler interpreter.LevelTwo_SyncComplete, Sub(s, e) synced.Set()
        interpreter.BackgroundConnectAndSync()
        ' Wait returns False after five seconds without LevelTwo_SyncComplete, which fails the
        ' test.
        Assert.True(synced.Wait(5000))
    End Sub

    ''' <summary>
    ''' Reads what the server sends sap until a line fits, for at most five seconds.
    ''' </summary>
    Private Shared Function WaitForLine(sap As LineClient, fits As Func(Of String, Boolean)) As Boolean
        ' Do ... Loop Until checks the deadline only after a read, so at least one read happens
        ' and a line arriving just before five seconds still counts.
        Dim until As DateTime = DateTime.Now.AddSeconds(5)
        Do
            ' ReadUntilPong returns a batch of lines; any fitting line in the batch ends the wait,
            ' and the rest of the batch is dropped.
            If sap.ReadUntilPong().Any(fits) Then Return True
            Thread.Sleep(20)
        Loop Until DateTime.Now > until
        Return False
    End Function

    Private Shared Sub FillDevice(engine As Engine)
        engine.SetAttribute("SRC", 1, "PSNM", "Studio A")
        engine.SetAttribute("SRC", 2, "PSNM", "Studio B")
        engine.SetDestination(1, "239.192.0.1")
        engine.SetPins("GPI", 1, "hhhhh")
        engine.SetPins("GPO", 1, "hhhhh")
    End Sub

    <Fact>
    Public Sub LwrpInterpreterLogsInSyncsAndShowsTheDeviceOverSap()
        WithLwrpDevice("127.0.9.1", "secret",
            Sub(engine)
                FillDevice(engine)
                engine.DeviceName = "xnode.sdi"
            End Sub,
            Sub(port, engine, interpreter)
                Dim levelOne As Integer = 0
                ' Counted with Interlocked because the event may be raised on another thread than
                ' the test's.
                AddHandler interpreter.LevelOne_SyncComplete, Sub(s, e) Interlocked.Increment(levelOne)
                ' The name the device announces in its VER reply reaches the interpreter's listeners.
                Dim named As New ManualResetEventSlim()
                ' Attached before connecting; the name arrives in the device's VER reply during
                ' the sync.
                AddHandler interpreter._devNewDeviceName, Sub(s, e) named.Set()
                ConnectAndSync(interpreter)
                Assert.True(named.Wait(5000))
                ' The first two lines the engine received must be exactly the login with the
                ' interpreter's password, then VER.
                Assert.Equal({"LOGIN secret", "VER"}, engine.ReceivedLines().Take(2))
                ' Subset only asks that each of these commands arrived at some point, in any order
                ' and among any others.
                Assert.Subset(New HashSet(Of String)(engine.ReceivedLines()), New HashSet(Of String) From {"IP", "SET", "CFG GPO", "ADD GPO", "ADD GPI", "SRC", "DST"})
                ' The type follows from the name "xnode.sdi" that prepare gave the engine.
                Assert.Equal(DeviceTypes.axiaxnode_sdi, interpreter.GetDeviceType())
                Using sap As New LineClient(port)
                    sap.Send("get " & LWRP_ROOT & ".Src#2 PrimarySourceName" & vbCrLf)
                    ' A get answers with one indi line, the value quoted, before the pong.
                    Assert.Equal({"indi " & LWRP_ROOT & ".Src#2 PrimarySourceName=""Studio B"""}, sap.ReadUntilPong())
                    sap.Send("get " & LWRP_ROOT & ".Dst#1 Address" & vbCrLf)
                    Assert.Equal({"indi " & LWRP_ROOT & ".Dst#1 Address=""239.192.0.1"""}, sap.ReadUntilPong())
                End Using
                ' Another VER reply leaves level one complete: no second LevelOne_SyncComplete.
                interpreter.SendLwrpCommand = "VER"
                ' Waits until the engine has a second VER, the one sent through SendLwrpCommand;
                ' the 300 ms pause then gives its reply time to be handled before the counter is
                ' read.
                WaitFor(Function() engine.ReceivedLines().Count(Function(l) l = "VER") = 2)
                Thread.Sleep(300)
                Assert.Equal(1, levelOne)
            End Sub)
    End Sub

    <Fact>
    Public Sub LwrpWrongPasswordReportsTheLoginFailure()
        ' The interpreter logs in with "wrong" while the engine expects "secret".
        WithLwrpDevice("127.0.9.2", "wrong", AddressOf FillDevice,
            Sub(port, engine, interpreter)
                ' Taken before connecting, so the test can watch this client's LoginState.
                Dim client As LwrpClient = interpreter.Clients.OfType(Of LwrpClient)().First()
                interpreter.BackgroundConnectAndSync()
                WaitFor(Function() client.LoginState = LoginStates.LoginFailed)
                Thread.Sleep(2200)   ' past the client's 2 s "no error, so accepted" timer
                Using sap As New LineClient(port)
                    ' The client's path segment is its connection URI in brackets, built from the
                    ' test's address and the LWRP port.
                    sap.Send("get Devices#0.LwrpDevice#1.LwrpInterpreter#0.LwrpClient#[tcp://127.0.9.2:19302/] LoginState" & vbCrLf)
                    Assert.Equal({"indi Devices#0.LwrpDevice#1.LwrpInterpreter#0.LwrpClient#[tcp://127.0.9.2:19302/] LoginState=LoginFailed"}, sap.ReadUntilPong())
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub LwrpSapSetOfADestinationRoutesItOnTheDevice()
        WithLwrpDevice("127.0.9.3", "secret", AddressOf FillDevice,
            Sub(port, engine, interpreter)
                ConnectAndSync(interpreter)
                Using watcher As New LineClient(port), setter As New LineClient(port)
                    ' The watcher subscribes first; reading to the pong consumes the subscribe's
                    ' own reply, so later reads only carry changes.
                    watcher.Send("sub " & LWRP_ROOT & ".Dst#1" & vbCrLf)
                    watcher.ReadUntilPong()
                    ' $ACK makes the server answer the setter with an ack line carrying the new
                    ' value, checked next.
                    setter.Send("set " & LWRP_ROOT & ".Dst#1 Address=""239.192.0.9"" $ACK" & vbCrLf)
                    Assert.Equal({"ack " & LWRP_ROOT & ".Dst#1 Address=""239.192.0.9"""}, setter.ReadUntilPong())
                    Assert.True(WaitForLine(watcher, Function(l) l = "indi " & LWRP_ROOT & ".Dst#1 Address=""239.192.0.9"""))
                    ' The interpreter turns the SAP set into a DST command with the address
                    ' quoted, and the engine's own destination then holds it.
                    Assert.Contains("DST 1 ADDR:""239.192.0.9""", engine.ReceivedLines())
                    Assert.Equal("239.192.0.9", engine.GetDestination(1))

                    ' IP pairs its key and value with a space, as the device reads and prints them.
                    setter.Send("set " & LWRP_ROOT & ".Ip#0 Hostname=Studio7" & vbCrLf)
                    ' WaitFor polls until the interpreter reports the new hostname.
                    WaitFor(Function() interpreter.GetHostname() = "Studio7")
                    Assert.Contains("IP hostname Studio7", engine.ReceivedLines())
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub LwrpChangeOnTheDeviceReachesTheTreeAndSubscribers()
        WithLwrpDevice("127.0.9.4", "secret", AddressOf FillDevice,
            Sub(port, engine, interpreter)
                ConnectAndSync(interpreter)
                Using watcher As New LineClient(port)
                    ' Subscribed before the device changes, so the change reaches the watcher as
                    ' an indi.
                    watcher.Send("sub " & LWRP_ROOT & ".Src#1" & vbCrLf)
                    watcher.ReadUntilPong()
                    ' The change starts on the engine side, not from SAP.
                    engine.SetAttribute("SRC", 1, "PSNM", "News Desk")
                    Assert.True(WaitForLine(watcher, Function(l) l = "indi " & LWRP_ROOT & ".Src#1 PrimarySourceName=""News Desk"""))
                    ' The interpreter's own Src item holds the new name too.
                    Assert.Equal("News Desk", interpreter.LwrpDataRoot.Src.GetItem("1").PrimarySourceName)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub LwrpGpoPinsFromSapAndGpiChangesFromTheDevice()
        WithLwrpDevice("127.0.9.5", "secret", AddressOf FillDevice,
            Sub(port, engine, interpreter)
                ConnectAndSync(interpreter)
                Using sap As New LineClient(port)
                    ' GpioPinState#3 is the third pin: setting it low turns the engine's "hhhhh"
                    ' into "hhlhh", sent as "GPO 1 xxl", with x for the two pins before it left as
                    ' they are and nothing after it.
                    sap.Send("set " & LWRP_ROOT & ".Gpo#1.GpioPinState#3 PinState=l" & vbCrLf)
                    WaitFor(Function() engine.GetPins("GPO", 1) = "hhlhh")
                    Assert.Contains("GPO 1 xxl", engine.ReceivedLines())
                    ' The interpreter's PinStates for channel 1 follows once the device has the
                    ' change.
                    WaitFor(Function() interpreter.LwrpDataRoot.Gpo.GetItem("1").PinStates = "hhlhh")

                    sap.Send("sub " & LWRP_ROOT & ".Gpi#1.GpioPinState#2" & vbCrLf)
                    sap.ReadUntilPong()
                    ' The x pins stay as they are, so only pin 2 drops: the engine's GPI 1 goes
                    ' from "hhhhh" to "hlhhh".
                    engine.SetPins("GPI", 1, "xlxxx")
                    ' Only the subscribed pin 2 is checked for an indi; the whole string is
                    ' checked on the interpreter next.
                    Assert.True(WaitForLine(sap, Function(l) l = "indi " & LWRP_ROOT & ".Gpi#1.GpioPinState#2 PinState=l"))
                    Assert.Equal("hlhhh", interpreter.LwrpDataRoot.Gpi.GetItem("1").PinStates)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub GpioWithNoStateYetTakesASinglePinWrite()
        ' A Gpi made directly has no pins until a string is written.
        Dim gpi As New Lwrp.Elements.Gpi()
        gpi.PinStates = "l"
        Assert.Equal("l", gpi.PinStates)
        ' Single asserts that the one-character write created exactly one pin, holding "l".
        Assert.Equal("l", gpi.Pins.Cast(Of Lwrp.Elements.GpioPinState)().Single().PinState)
    End Sub

    <Fact>
    Public Sub LwrpRawCommandAndConfigString()
        WithLwrpDevice("127.0.9.6", "secret", AddressOf FillDevice,
            Sub(port, engine, interpreter)
                ConnectAndSync(interpreter)
                Using sap As New LineClient(port)
                    ' SendLwrpCommand is a property of the interpreter itself: a SAP set of it
                    ' passes the raw text to the device.
                    sap.Send("set Devices#0.LwrpDevice#1.LwrpInterpreter#0 SendLwrpCommand=""SRC 2 PSNM:Talk""" & vbCrLf)
                    sap.ReadUntilPong()
                End Using
                ' The name changes in the tree only through the device's reply to the raw command.
                WaitFor(Function() interpreter.LwrpDataRoot.Src.GetItem("2").PrimarySourceName = "Talk")
                Assert.Contains("SRC 2 PSNM:Talk", engine.ReceivedLines())

                ' Setting Passwd is what adds the final [passwd] section checked below.
                interpreter.LwrpDataRoot.Passwd = "pw"
                Dim config As String = LwrpRoot.ToConfigString(DirectCast(interpreter.LwrpDataRoot, LwrpRoot))
                ' The config starts with the [lwcap.conf] section: the device name and NSRC=2, for
                ' the two sources FillDevice named.
                Assert.StartsWith("[lwcap.conf]" & vbCrLf & "device=Engine" & vbCrLf & "NSRC=2" & vbCrLf, config)
                Assert.Contains(vbCrLf & "[lwr.conf]" & vbCrLf & "SET" & vbCrLf, config)
                ' Although the raw command sent Talk unquoted, the config writes the name quoted.
                Assert.Contains("SRC 2 PSNM:""Talk""", config)
                ' Destination 1 has no name, so NAME is written as an empty quoted string next to
                ' the address.
                Assert.Contains("DST 1 NAME:"""" ADDR:""239.192.0.1""", config)
                Assert.EndsWith(vbCrLf & "[passwd]" & vbCrLf & "pw" & vbCrLf, config)
            End Sub)
    End Sub
End Class

Imports System.Net
Imports System.Threading
Imports SeltaVo.Pathfinder
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

''' <summary>
''' A device of the Devices manager holding an LWCP interpreter, as LwrpDevice holds an LWRP one.
''' </summary>
<SapObject("LwcpDevice")>
Public Class LwcpDevice
    Inherits LwrpDevice
    ''' <summary>
    ''' The SapObject name "LwcpDevice" and id "1" give the path segment LwcpDevice#1 that the SAP
    ''' tests address.
    ''' </summary>
    Public Sub New(interpreter As LwcpInterpreter, id As String)
        MyBase.New(interpreter, id)
    End Sub
End Class

''' <summary>
''' The LWCP interpreter against the engine stand-in (stubs/Engine, LWCP on 127.0.10.1,
''' ports 19400-19499). Part of PathfinderSapTests, which owns the process-wide data directory.
''' </summary>
Partial Public Class PathfinderSapTests

    ''' <summary>
    ''' The engine stand-in, and an interpreter for it in a device of the core server's Devices manager,
    ''' as the README's example creates them; test gets the SAP port, the interpreter and the engine.
    ''' </summary>
    Private Shared Sub WithInterpreter(enginePort As Integer, test As Action(Of Integer, LwcpInterpreter, EngineStub.Engine), Optional template As Templates.ILwcpTemplate = Nothing, Optional element As Boolean = False)
        Dim engine As New EngineStub.Engine("127.0.10.1", enginePort, enginePort + 50)
        WithEngineDevice(engine,
                         Function()
                             Dim client As New LwcpClient(New Net.Tcp.TcpClient(Nothing, 0, IPAddress.Parse("127.0.10.1"), enginePort))
                             ' element selects the LwcpInterpreter_Element variant, which the
                             ' AppControl test needs.
                             Dim interpreter As LwcpInterpreter = If(element, New LwcpInterpreter_Element(client), New LwcpInterpreter(client))
                             If template Is Nothing Then template = New Templates.Generic.Engine.Engine(1, 1)
                             ' Seeding runs before the interpreter is returned, so the template's
                             ' objects and GET lines exist before any connection.
                             template.SeedUpdates(interpreter.LwcpDataRoot)
                             Return interpreter
                         End Function,
                         Function(interpreter) New LwcpDevice(interpreter, "1"),
                         Sub(port, interpreter) test(port, interpreter, engine))
    End Sub

    <Fact>
    Public Sub LwcpConnectsLogsInAndSyncsBothLevels()
        WithInterpreter(19400, Sub(port, interpreter, engine)
            ' The value is set on the engine before syncing, so it can only reach the tree through
            ' the sync's GET.
            engine.SetValue("VMIX.SUB#1.IN#2", "GAIN", "-35")
            Dim levelOne As New ManualResetEventSlim()
            AddHandler interpreter.LevelOne_SyncComplete, Sub(s, e) levelOne.Set()
            ConnectAndSync(interpreter)
            ' Checked right after ConnectAndSync, so the test requires level one to be complete by
            ' the time it returns.
            Assert.True(levelOne.IsSet)
            Dim lines = engine.ReceivedLines()
            ' Login is the first line and the supervisor state query the second, before any object
            ' GET.
            Assert.StartsWith("LOGIN unit user=""user""", lines(0))
            Assert.Equal("GET SUPV STATE", lines(1))
            Assert.Equal("Engine", interpreter.LwcpDataRoot.GetLwcpPropertyValue("supv", "device_type"))
            WaitFor(Function() interpreter.LwcpDataRoot.GetLwcpPropertyValue("VMIX.SUB#1.IN#2", "GAIN") = "-35")
            ' The default template asks for an input's five properties in one GET, joined by
            ' commas.
            Assert.Contains("GET VMIX.SUB#1.IN#2 State,GAIN,TimeUp,TimeDown,IN_SELECT", engine.ReceivedLines())
        End Sub)
    End Sub

    <Fact>
    Public Sub LwcpDeviceTreeIsReadableOverSap()
        WithInterpreter(19401, Sub(port, interpreter, engine)
            engine.SetValue("VMIX.SUB#1.IN#1", "State", "ON")
            ConnectAndSync(interpreter)
            WaitFor(Function() interpreter.LwcpDataRoot.GetLwcpPropertyValue("VMIX.SUB#1.IN#1", "State") = "ON")
            Using client As New LineClient(port)
                client.Send("get Devices#0.LwcpDevice#1.LwcpInterpreter#0.LwcpRoot#0.supv#0" & vbCrLf)
                ' Dotted LWCP names become SAP segments, and a segment without a number gets #0:
                ' supv becomes supv#0, VMIX.SUB#1.IN#1 becomes VMIX#0.SUB#1.IN#1.
                Assert.Equal("indi Devices#0.LwcpDevice#1.LwcpInterpreter#0.LwcpRoot#0.supv#0 state=READY, device_type=Engine, version=""4.2.0"", FriendlyName=supv", client.ReadLine())
                client.Send("get Devices#0.LwcpDevice#1.LwcpInterpreter#0.LwcpRoot#0.VMIX#0.SUB#1.IN#1 State" & vbCrLf)
                Assert.Equal("indi Devices#0.LwcpDevice#1.LwcpInterpreter#0.LwcpRoot#0.VMIX#0.SUB#1.IN#1 State=ON", client.ReadLine())
            End Using
        End Sub)
    End Sub

    <Fact>
    Public Sub LwcpSapSetGoesToTheEngineAndItsIndiComesBack()
        WithInterpreter(19402, Sub(port, interpreter, engine)
            ConnectAndSync(interpreter)
            Const path As String = "Devices#0.LwcpDevice#1.LwcpInterpreter#0.LwcpRoot#0.VMIX#0.SUB#1.IN#3"
            Using setter As New LineClient(port), watcher As New LineClient(port)
                watcher.Send("sub " & path & vbCrLf)
                ' The subscription is answered before the set is sent, so the indi the set causes
                ' is not missed.
                watcher.ReadUntilPong()
                ' A SAP set travels as "SET VMIX.SUB#1.IN#3 GAIN=-12" to the engine, whose answer
                ' reaches both the subscriber and the tree.
                setter.Send("set " & path & " GAIN=-12" & vbCrLf)
                WaitFor(Function() engine.ReceivedLines().Contains("SET VMIX.SUB#1.IN#3 GAIN=-12"))
                Assert.Equal("-12", engine.GetValue("VMIX.SUB#1.IN#3", "GAIN"))
                Assert.True(WaitForLine(watcher, Function(l) l = "indi " & path & " GAIN=-12"))
                Assert.Equal("-12", interpreter.LwcpDataRoot.GetLwcpPropertyValue("VMIX.SUB#1.IN#3", "GAIN"))
            End Using
        End Sub)
    End Sub

    <Fact>
    Public Sub LwcpFaderGainChangedOnTheEngineReachesTheTree()
        WithInterpreter(19403, Sub(port, interpreter, engine)
            ConnectAndSync(interpreter)
            Using watcher As New LineClient(port)
                watcher.Send("sub Devices#0.LwcpDevice#1.LwcpInterpreter#0.LwcpRoot#0.VMIX#0.SUB#1" & vbCrLf)
                watcher.ReadUntilPong()
                ' Changed on the engine side, with the subscription on the parent SUB#1 rather
                ' than the property's own object.
                engine.SetValue("VMIX.SUB#1", "Master_Gain", "-6")
                Assert.True(WaitForLine(watcher, Function(l) l = "indi Devices#0.LwcpDevice#1.LwcpInterpreter#0.LwcpRoot#0.VMIX#0.SUB#1 Master_Gain=-6"))
            End Using
            Assert.Equal("-6", interpreter.LwcpDataRoot.GetLwcpPropertyValue("VMIX.SUB#1", "Master_Gain"))
        End Sub)
    End Sub

    <Fact>
    Public Sub LwcpObjectDropsAPropertyOfAnotherTypeAndTakesTheRest()
        Dim vmode As New Lwcp.DataRoot.Generic.Engine.VMODE("2")
        ' FullName names vmode#9, but the object keeps Id "2" from its constructor and still takes
        ' gain=-6.
        vmode.UpdateProperties(LwcpMessageBase.Parse(Of LwcpMessage)("indi vmode#2 FullName=vmode#9,gain=-6"))
        Assert.Equal("2", vmode.Id)
        Assert.Equal("-6", vmode.Properties.Single(Function(p) p.Name = "gain").Value)
    End Sub

    <Fact>
    Public Sub LwcpElementVariantSyncsAppControl()
        WithInterpreter(19404, Sub(port, interpreter, engine)
            engine.SetValue("AppControl", "ShowProfID", "7")
            ConnectAndSync(interpreter)
            ' The Element template asks for ShowProfID on AppControl.
            Assert.Contains("GET AppControl ShowProfID", engine.ReceivedLines())
            WaitFor(Function() interpreter.LwcpDataRoot.GetLwcpPropertyValue("AppControl", "ShowProfID") = "7")
        End Sub, New Templates.Specific.Element(), element:=True)
    End Sub

    <Fact>
    Public Sub LwcpTemplateSeedsATreeThatSyncsAgainstTheEngine()
        WithInterpreter(19405, Sub(port, interpreter, engine)
            engine.SetValue("VMODE#16", "AUDIO_MODE", "STEREO")
            ' The Specific Engine template creates objects up to SUB#16.IN#5 before any
            ' connection.
            Assert.NotNull(interpreter.LwcpDataRoot.GetLwcpObject("VMIX.SUB#16.IN#5"))
            ConnectAndSync(interpreter)
            WaitFor(Function() interpreter.LwcpDataRoot.GetLwcpPropertyValue("VMODE#16", "AUDIO_MODE") = "STEREO")
            Assert.Contains("GET VMODE#16 AUDIO_MODE,IN_SELECT", engine.ReceivedLines())
        End Sub, New Templates.Specific.Engine())
    End Sub

    ''' <summary>
    ''' Objects the tree holds only by name (LwcpObject, LwcpProperty) keep level two open until the
    ''' engine has answered for them; Sync(Nothing) syncs every connected client again.
    ''' </summary>
    <Fact>
    Public Sub LwcpLevelTwoWaitsForUnverifiedObjectsAndSyncNothingSyncsAll()
        WithInterpreter(19406, Sub(port, interpreter, engine)
            engine.SetValue("VMIX.SUB#1.METER#1", "PEAK", "-20")
            ' Seeded by name only, so the tree holds the meter object and its PEAK without having
            ' verified them; the engine must then get the exact line "GET VMIX.SUB#1.METER#1".
            interpreter.LwcpDataRoot.SeedUpdate("GET VMIX.SUB#1.METER#1 PEAK")
            Dim levelTwo As Integer
            ' Interlocked, as the event may be raised on another thread than the test's.
            AddHandler interpreter.LevelTwo_SyncComplete, Sub(s, e) Interlocked.Increment(levelTwo)
            ConnectAndSync(interpreter)
            Assert.Equal("-20", interpreter.LwcpDataRoot.GetLwcpPropertyValue("VMIX.SUB#1.METER#1", "PEAK"))
            Assert.Contains("GET VMIX.SUB#1.METER#1", engine.ReceivedLines())

            interpreter.Sync(Nothing)
            ' A second "GET SUPV STATE" and a second level-two event show Sync(Nothing) ran the
            ' whole sync once more.
            WaitFor(Function() engine.ReceivedLines().Count(Function(l) l = "GET SUPV STATE") = 2)
            WaitFor(Function() levelTwo = 2)
        End Sub)
    End Sub

    <Fact>
    Public Sub LwcpLevelTwoCompletesOnlyAfterAnObjectWithoutPropertiesIsAnswered()
        WithInterpreter(19407, Sub(port, interpreter, engine)
            engine.SetValue("VMIX.SUB#1.METER#1", "PEAK", "-20")
            interpreter.LwcpDataRoot.SeedUpdate("GET VMIX.SUB#1.METER#1")
            ' Stays Nothing if level two never completes, and then Assert.True fails.
            Dim verifiedAtCompletion As Boolean? = Nothing
            AddHandler interpreter.LevelTwo_SyncComplete,
                Sub(s, e) verifiedAtCompletion = DirectCast(interpreter.LwcpDataRoot.GetLwcpObject("VMIX.SUB#1.METER#1"), DataRoot.LwcpObject).Verified
            ConnectAndSync(interpreter)
            Assert.True(verifiedAtCompletion)
        End Sub)
    End Sub

End Class

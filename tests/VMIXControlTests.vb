Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports EngineStub
Imports RoutingServerStub
Imports VMIXControl

''' <summary>
''' Every class marked with this collection name runs in one xUnit collection, without parallelism,
''' sharing one VMIXControlProgram fixture created once for all of them.
''' </summary>
<CollectionDefinition("VMIXControl", DisableParallelization:=True)>
Public Class VMIXControlCollection
    Implements ICollectionFixture(Of VMIXControlProgram)
End Class

''' <summary>
''' Starts both stand-ins and then the program through DataMod.Main on its own UI thread, in a
''' folder of its own (the program reads Graphics\ and MasterSettings.xml from the current
''' directory). Closing Form1 ends the process, so the one program stays open for all the tests.
''' </summary>
Public Class VMIXControlProgram
    Implements IDisposable

    ' The engine's ports are fixed (4010, 93), so each run takes loopback addresses of its own.
    Private Shared ReadOnly Net As String = "127." & New Random().Next(16, 250) & "." & New Random().Next(1, 250) & "."
    Public Shared ReadOnly EngineIP As String = Net & "1", OtherEngineIP As String = Net & "2", DeadServerIP As String = Net & "9"
    ''' <summary>
    ''' The engine on EngineIP is the one named in the baseline settings; OtherEngine is the target
    ''' the edit tests switch to.
    ''' </summary>
    Public ReadOnly Engine As New Engine(EngineIP, 4010, 93)
    Public ReadOnly OtherEngine As New Engine(OtherEngineIP, 4010, 93)
    ''' <summary>
    ''' Created in Start on port 0; its actual port is then written into the settings.
    ''' </summary>
    Public Server As RoutingServer
    ''' <summary>
    ''' A new temp folder for every run, so the program's files never mix with the test output
    ''' folder.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "vmix-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The settings XML as written at start; Restart deserializes it again each time to return to
    ''' this state.
    ''' </summary>
    Public Baseline As String
    ''' <summary>
    ''' Filled by polling DataMod's MasterForm field, not created here.
    ''' </summary>
    Public Form As Form1
    ''' <summary>
    ''' Captured at construction, before Start changes the current directory, so Dispose can restore
    ''' it.
    ''' </summary>
    Private ReadOnly OldFolder As String = Environment.CurrentDirectory
    Private UIThread As Threading.Thread

    Public Sub New()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        ' The graphics are copied before anything starts, because the program reads them from its
        ' current directory.
        Directory.CreateDirectory(Path.Combine(Folder, "Graphics"))
        For Each f In Directory.GetFiles(Path.Combine(bin, "Graphics"))
            File.Copy(f, Path.Combine(Folder, "Graphics", Path.GetFileName(f)))
        Next
        ' On failure, Dispose stops whatever did start before the exception is rethrown.
        Try
            Start(bin)
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Private Sub Start(ByVal bin As String)
        ' Port 0 lets the system choose a free port, which Server.Port then reports.
        Server = New RoutingServer("127.0.0.1", 0, Path.Combine(bin, "users.txt"), Path.Combine(bin, "lists.txt"))
        Baseline = File.ReadAllText(Path.Combine(bin, "MasterSettings.xml")).Replace("IP>127.0.0.1<", "IP>" & EngineIP & "<").Replace(">9500<", ">" & Server.Port & "<")
        File.WriteAllText(Path.Combine(Folder, "MasterSettings.xml"), Baseline)
        ' Values the first test expects on screen: gain -125 shows as -12.5, TimeUp 35 as 3.5, and
        ' Master_Gain -60 as -6.
        Engine.HostName = "Mixer7"
        Engine.SetValue("VMIX.SUB#1.IN#2", "Gain", "-125")
        Engine.SetValue("VMIX.SUB#1.IN#2", "State", "ON")
        Engine.SetValue("VMIX.SUB#1.IN#2", "TimeUp", "35")
        Engine.SetValue("VMIX.SUB#1", "Master_Gain", "-60")
        ' Both engines are listening before the program starts, so its first connect attempt can
        ' succeed.
        Engine.Start()
        OtherEngine.Start()

        ' Must be set before the UI thread runs Main, because the program opens its files by
        ' relative path.
        Environment.CurrentDirectory = Folder
        ' Background, so a message loop that never ends cannot keep the test process alive.
        UIThread = New Threading.Thread(AddressOf DataMod.Main) With {.IsBackground = True}
        ' Windows Forms needs a single-threaded apartment on the thread that runs its message
        ' loop.
        UIThread.SetApartmentState(Threading.ApartmentState.STA)
        UIThread.Start()
        ' One 20-second deadline covers both waits below, form creation and connection together.
        Dim until As Date = Now.AddSeconds(20)
        Do While Form Is Nothing OrElse Not Form.IsHandleCreated
            If Now > until Then Throw New TimeoutException("Form1 did not start")
            Threading.Thread.Sleep(50)
            ' Read by reflection until Main has stored the form and its handle exists, so Invoke
            ' can be used on it.
            Form = VMIXControlTests.Member(GetType(DataMod), "MasterForm")
        Loop
        ' The tests start once the program has logged in and opened the engine ports.
        Do Until arrLWCPPorts(0).PortOpen AndAlso arrLWRPPorts(0).PortOpen
            If Now > until Then Throw New TimeoutException("VMIXControl did not connect")
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing or finalizing Form1 ends the process, and aborting a running message loop when the
        ' test domain unloads can hang: end the loop with Mono's quit message and keep the form.
        ' Sockets left blocking in a read can also hang it, so the stand-ins close theirs.
        Dim quit As MethodInfo = GetType(System.Windows.Forms.Form).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("PostQuitMessage", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        If Form IsNot Nothing Then
            ' Invoke runs the quit call on the UI thread, whose message queue it has to reach.
            Form.Invoke(Sub() quit.Invoke(Nothing, {0}))
            ' Gives the loop up to 5 seconds to end; being a background thread, it cannot hold up
            ' process exit either way.
            UIThread.Join(5000)
            GC.SuppressFinalize(Form)
        End If
        Environment.CurrentDirectory = OldFolder
        ' The engines exist from construction, so they are stopped even when Start failed early.
        Engine.Stop()
        OtherEngine.Stop()
        ' Server is Nothing if Start failed before creating it.
        Server?.Stop()
    End Sub
End Class

''' <summary>
''' Tests in the shared collection drive the same running program one at a time, and the tests that
''' change settings restore the baseline in their Finally blocks.
''' </summary>
<Collection("VMIXControl")>
Public Class VMIXControlTests
    Private ReadOnly P As VMIXControlProgram
    Private ReadOnly Form As Form1

    ''' <summary>
    ''' xUnit passes the collection fixture in through this constructor.
    ''' </summary>
    Public Sub New(ByVal program As VMIXControlProgram)
        P = program
        Form = program.Form
    End Sub

    ''' <summary>
    ''' Tries a field first, then a property of that name, ignoring visibility; it reads statics
    ''' when given a Type and the instance otherwise, on the calling thread.
    ''' </summary>
    Friend Shared Function Member(ByVal target As Object, ByVal name As String) As Object
        Dim t As Type = If(TypeOf target Is Type, target, target.GetType())
        Dim instance As Object = If(TypeOf target Is Type, Nothing, target)
        Dim flags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim f As FieldInfo = t.GetField(name, flags)
        If f IsNot Nothing Then Return f.GetValue(instance)
        Return t.GetProperty(name, flags).GetValue(instance)
    End Function

    ''' <summary>Calls a handler or other private method of the program on its UI thread.</summary>
    Private Function [Call](ByVal target As Object, ByVal name As String, ParamArray args() As Object) As Object
        ' Only nonpublic instance methods are looked up, and the call is marshalled to the UI
        ' thread through Form.Invoke.
        Return UI(Function() target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args))
    End Function

    Private Function UI(Of T)(ByVal f As Func(Of T)) As T
        ' Blocks until the UI thread has run f and returns its result.
        Return Form.Invoke(f)
    End Function

    Private Sub UI(ByVal a As Action)
        Form.Invoke(a)
    End Sub

    ''' <summary>
    ''' Polls the condition on the UI thread every 50 ms and returns True the first time it holds;
    ''' it always checks at least once, even if the deadline has already passed.
    ''' </summary>
    Private Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 10) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Do
            If UI(condition) Then Return True
            Threading.Thread.Sleep(50)
        Loop While Now < until
        Return False
    End Function

    ''' <summary>Applies changed settings the way Edit/Apply does: store, reset, rebuild the tree.</summary>
    Private Sub Restart(Optional ByVal change As Action(Of clsStoreMasterSettings) = Nothing)
        UI(Sub()
               ' Always starts from a fresh copy of the baseline, so changes from earlier tests do
               ' not carry over.
               MasterSettings = New XmlSerializer(GetType(clsStoreMasterSettings)).Deserialize(New StringReader(P.Baseline))
               If change IsNot Nothing Then change(MasterSettings)
               boolInEdit = False
               StoreMasterSettings()
               ResetApplication()
               Form.ClearEditParams()
           End Sub)
    End Sub

    ''' <summary>
    ''' Logged in, both status boxes green and both engine ports open, all within WaitFor's default
    ''' 10 seconds.
    ''' </summary>
    Private Function Connected() As Boolean
        Return WaitFor(Function() boolLoggedIn AndAlso Form.pictPFS.BackColor = Drawing.Color.Green AndAlso Form.pictEngine.BackColor = Drawing.Color.Green AndAlso arrLWCPPorts(0).PortOpen AndAlso arrLWRPPorts(0).PortOpen)
    End Function

    ''' <summary>
    ''' Reads the text of a fader panel's named control, found by reflection.
    ''' </summary>
    Private Shared Function Text(ByVal panel As clsFaderPanel, ByVal control As String) As String
        Return CType(Member(panel, control), Control).Text
    End Function

    ''' <summary>
    ''' CSng parses the label text, so "-12.5" becomes -12.5.
    ''' </summary>
    Private Function Gain(ByVal panel As clsFaderPanel) As Single
        Return CSng(Text(panel, "lblGain"))
    End Function

    ''' <summary>
    ''' Searches only the top-level nodes and their direct children, matching on the Tag string;
    ''' returns Nothing when no node matches.
    ''' </summary>
    Private Function Node(ByVal tag As String) As TreeNode
        Return UI(Function() Form.ElementTree.Nodes.Cast(Of TreeNode)().SelectMany(Function(n) {n}.Concat(n.Nodes.Cast(Of TreeNode)())).FirstOrDefault(Function(n) CStr(n.Tag) = tag))
    End Function

    ''' <summary>
    ''' Drives the panel's own handlers the way a user would: click the label to open entry, type
    ''' the value, then press Enter in the entry box.
    ''' </summary>
    Private Sub Enter(ByVal panel As clsFaderPanel, ByVal label As String, ByVal value As String)
        [Call](panel, label & "_Click", panel, EventArgs.Empty)
        Dim entry As Control = Member(panel, "DataEntry")
        UI(Sub() entry.Text = value)
        [Call](panel, "DataEntry_KeyDown", entry, New KeyEventArgs(Keys.Enter))
    End Sub

    <Fact>
    Public Sub Job01_StartLogsInLoadsSourcesAndShowsTheEngineValues()
        Assert.True(Connected())
        ' An upper bound of 2 matches the three rows the selector grid shows in Job08.
        Assert.True(WaitFor(Function() SourceAddresses.RowUpperBound = 2 AndAlso SourceNames.RowUpperBound = 2 AndAlso RouterList.RowUpperBound = 0))
        Assert.Equal("PFServer - 127.0.0.1", UI(Function() Form.lblPFServer.Text))
        ' Engine gains are in tenths of a dB, so -125 reads as -12.5 and -60 as -6; fader 5 is the
        ' submaster.
        Assert.True(WaitFor(Function() Gain(arrFaders(1)) = -12.5 AndAlso arrFaders(1).FaderOn AndAlso Text(arrFaders(1), "lblFadeUp") = "3.5" AndAlso Gain(arrFaders(5)) = -6))
        ' Fader tags number the faders from 1, while arrFaders counts from 0.
        Assert.EndsWith("_SUB1_Fader1", arrFaders(0).FaderInfo.strTag)
    End Sub

    <Fact>
    Public Sub Job02_LicenceRefusedCountsDownAndKeepsTheEnginePortsClosed()
        ' Set before Restart, so the next login meets a refused licence.
        P.Server.LicenseText = "License PathfinderPC Server"
        Try
            Restart()
            ' Parses the number shown on the countdown window's label.
            Dim countdown As Func(Of Integer) = Function() CInt(CType(Member(GetType(DataMod), "LicFailForm"), frmLicenseFail).lblCountdown.Text)
            Assert.True(WaitFor(Function() Application.OpenForms.OfType(Of frmLicenseFail)().Any(Function(f) f.Visible)))
            Dim first As Integer = UI(countdown)
            ' Shows the countdown is running: the number must drop within 5 seconds.
            Assert.True(WaitFor(Function() countdown() < first, 5))
            ' Or, not OrElse, so both ports are read, and either one being open fails the test.
            Assert.False(arrLWCPPorts(0).PortOpen Or arrLWRPPorts(0).PortOpen)
            Assert.Equal(0, P.Engine.LinkCount)
        Finally
            ' The countdown ends the process at zero: stop it and close its window before going on.
            UI(Sub()
                   CType(Member(GetType(DataMod), "LicFailTimer"), Timer).Enabled = False
                   ' Puts the program's counter back to 30, so a later refusal starts a full
                   ' countdown.
                   GetType(DataMod).GetField("licFailCountDown", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, 30)
                   For Each f In Application.OpenForms.OfType(Of frmLicenseFail)().ToList()
                       f.Close()
                   Next
               End Sub)
            ' Restores the licence text that lets the login through, then Restart logs in again
            ' for the next test.
            P.Server.LicenseText = "License No License - Demo Mode"
            Restart()
        End Try
    End Sub

    <Fact>
    Public Sub Job03_WrongPasswordShowsLoginFailureAndKeepsTheEnginePortsClosed()
        Try
            ' The second restart closes ports that never opened: that must not open them.
            For i = 1 To 2
                ' PFPassword "Wrong" makes the server refuse the login on each of the two passes.
                Restart(Sub(s) s.PFPassword = "Wrong")
                Assert.True(WaitFor(Function() Form.lblPFServer.Text = "Login Failure"))
            Next
            ' Links opened before the first restart must all have closed.
            Assert.True(WaitFor(Function() P.Engine.LinkCount = 0))
            ' A pause, so any late reopening of the ports would show in the checks below.
            Threading.Thread.Sleep(500)
            Assert.False(arrLWCPPorts(0).PortOpen Or arrLWRPPorts(0).PortOpen)
            Assert.Equal(0, P.Engine.LinkCount)
        Finally
            Restart()
        End Try
    End Sub

    <Fact>
    Public Sub Job04_SelectingASubmixerShowsItsInputsAndSubmaster()
        Assert.True(Connected())
        For i = 1 To 5
            ' Gains of -110 to -150 on inputs 1 to 5, so each fader shows a value of its own.
            P.Engine.SetValue("VMIX.SUB#3.IN#" & i, "Gain", CStr(-100 - i * 10))
        Next
        P.Engine.SetValue("VMIX.SUB#3", "Master_Gain", "-45")
        Try
            ' Selecting the node for submixer 3 moves the six faders onto that submixer.
            UI(Sub() Form.ElementTree.SelectedNode = Node(VMIXControlProgram.EngineIP & "_Sub3"))
            For i = 0 To 4
                Dim fader As clsFaderPanel = arrFaders(i)
                Assert.EndsWith("_SUB3_Fader" & i + 1, fader.FaderInfo.strTag)
                ' Fader i shows input i + 1: for i = 2 the engine holds -130, which displays as
                ' -13.
                Assert.True(WaitFor(Function() Gain(fader) = (-100 - (i + 1) * 10) / 10))
                Assert.True(UI(Function() fader.Visible))
            Next
            Assert.EndsWith("_SUB3_Master", arrFaders(5).FaderInfo.strTag)
            Assert.True(WaitFor(Function() Gain(arrFaders(5)) = -4.5))
        Finally
            ' Puts submixer 1 back on the faders, which later tests rely on.
            UI(Sub() Form.ElementTree.SelectedNode = Node(VMIXControlProgram.EngineIP & "_Sub1"))
        End Try
    End Sub

    <Fact>
    Public Sub Job05_SliderTypedGainOnAndFadeTimesReachTheEngine()
        Assert.True(Connected())
        Dim sub1 As String = "VMIX.SUB#1"
        ' Sets -200 (-20 dB) first, so the double-click has a visible change to make when it
        ' resets the gain to 0.
        P.Engine.SetValue(sub1 & ".IN#1", "Gain", "-200")
        Assert.True(WaitFor(Function() arrFaders(0).FaderGain(True) = -20))
        [Call](arrFaders(0), "Slider_DoubleClick", Nothing, EventArgs.Empty)
        Assert.True(WaitFor(Function() P.Engine.GetValue(sub1 & ".IN#1", "Gain") = "0"))

        ' The typed text "- 6.5" contains a space; the engine must still receive -65, in tenths.
        Enter(arrFaders(2), "lblGain", "- 6.5")
        Assert.True(WaitFor(Function() P.Engine.GetValue(sub1 & ".IN#3", "Gain") = "-65"))
        Assert.Equal(-6.5!, arrFaders(2).FaderGain(True))
        ' The slider's Top must equal the position the panel computes for -6.5, so the slider
        ' moved along with the typed value.
        Assert.Equal(CInt([Call](arrFaders(2), "PositionFromGain", -6.5!)), UI(Function() CType(Member(arrFaders(2), "Slider"), Control).Top))

        ' The current state is read first, so the check holds whichever way the toggle goes.
        Dim wasOn As Boolean = arrFaders(3).FaderOn
        [Call](arrFaders(3), "ONButton_Click", Nothing, EventArgs.Empty)
        Assert.True(WaitFor(Function() P.Engine.GetValue(sub1 & ".IN#4", "State") = If(wasOn, "OFF", "ON")))
        Assert.Equal(Not wasOn, arrVMIXHosts(0).arrFaderInfo(3).boolFaderOn)
        Assert.False(arrVMIXHosts(0).arrFaderInfo(0).boolFaderOn)

        Enter(arrFaders(4), "lblFadeUp", " 3.5")
        ' Fade times are sent in tenths with one decimal place: 3.5 s goes out as "35.0".
        Assert.True(WaitFor(Function() P.Engine.GetValue(sub1 & ".IN#5", "TimeUp") = "35.0"))
        Enter(arrFaders(5), "lblFadeDown", " 1.5")
        ' Fader 5 is the submaster, so its fade-down lands on the submixer itself rather than on
        ' an input.
        Assert.True(WaitFor(Function() P.Engine.GetValue(sub1, "TimeDown") = "15.0"))
    End Sub

    <Fact>
    Public Sub Job06_EngineSideChangesMoveTheFadersOnScreen()
        Assert.True(Connected())
        Dim input As ClsFaderInfo = arrVMIXHosts(0).arrFaderInfo(0)
        ' Remembered so the last check can show that TimeUp on the submixer leaves the input's
        ' fade-up unchanged.
        Dim fadeUp As Single = input.sngFadeUp
        P.Engine.SetValue("VMIX.SUB#1.IN#5", "Gain", "-85")
        P.Engine.SetValue("VMIX.SUB#1", "Master_Gain", "-30")
        P.Engine.SetValue("VMIX.SUB#1", "TimeUp", "40")
        ' Master_Gain -30 shows as -3, and TimeUp 40 on the submixer shows as 4.0 on the submaster
        ' panel.
        Assert.True(WaitFor(Function() Gain(arrFaders(4)) = -8.5 AndAlso Gain(arrFaders(5)) = -3 AndAlso Text(arrFaders(5), "lblFadeUp") = "4.0"))
        Assert.Equal(CInt([Call](arrFaders(4), "PositionFromGain", -8.5!)), UI(Function() CType(Member(arrFaders(4), "Slider"), Control).Top))
        Assert.Equal(fadeUp, input.sngFadeUp)
    End Sub

    <Fact>
    Public Sub Job07_MetersAndSourceNameComeFromTheEngine()
        Assert.True(Connected())
        ' Channel 66 belongs to the third fader, just as destination 64 belongs to the first in
        ' Job08; the levels -300 and -10 show as -30 and -1.
        P.Engine.SetMeter("OCH 66", -300, -10)
        P.Engine.SetDestination(66, "239.192.0.3 <CD 1>")
        Dim fader As clsFaderPanel = arrFaders(2)
        Assert.True(WaitFor(Function() fader.MeterLevel(0) = -30 AndAlso fader.MeterLevel(1) = -1))
        Dim clips() As PictureBox = Member(fader, "ClipOff")
        ' Only the second channel, at -1, lights its clip mark; the first channel's clip-off
        ' picture stays visible.
        Assert.True(UI(Function() clips(0).Visible AndAlso Not clips(1).Visible))
        ' The name inside the angle brackets of the destination string becomes the source label.
        Assert.True(WaitFor(Function() Text(fader, "lblSource") = "CD 1"))
        Assert.Equal("239.192.0.3 <CD 1>", fader.FaderInfo.strSourcePath)
        Assert.Equal("Mixer7", arrVMIXHosts(0).strEngineHostName)
    End Sub

    ''' <summary>The first fader's source selector, opened once the sources are loaded.</summary>
    Private Function OpenSourceSelector() As frmSourceSelector
        Assert.True(Connected())
        Assert.True(WaitFor(Function() SourceAddresses.RowUpperBound = 2))
        [Call](arrFaders(0), "lblSource_Click", Nothing, EventArgs.Empty)
        ' Single throws if no selector or more than one is open, so a leftover from an earlier
        ' test shows up here.
        Return UI(Function() Application.OpenForms.OfType(Of frmSourceSelector)().Single())
    End Function

    <Fact>
    Public Sub Job08_TakingASourceRoutesItOnTheEngine()
        Dim selector As frmSourceSelector = OpenSourceSelector()
        ' One grid row per loaded source.
        Assert.Equal(3, UI(Function() selector.DataGridSources.Rows.Count))
        UI(Sub()
               selector.DataGridSources.ClearSelection()
               ' Row 1 is "Mic 2", routed to destination 64, which belongs to the first fader.
               selector.DataGridSources.Rows(1).Selected = True
               selector.butTake.PerformClick()
           End Sub)
        Assert.True(WaitFor(Function() P.Engine.GetDestination(64) = "239.192.0.2 <Mic 2>"))
        Assert.True(WaitFor(Function() Text(arrFaders(0), "lblSource") = "Mic 2"))
    End Sub

    <Fact>
    Public Sub Job09_EditAsAdminStoresTheSettingsAndReconnects()
        Assert.True(Connected())
        Assert.True(boolIsAdmin)
        Try
            UI(Sub() Form.butEdit.PerformClick())
            UI(Sub() Form.ElementTree.SelectedNode = Node("MainEngine_" & VMIXControlProgram.EngineIP))
            Dim box As TextBox = Member(Form, "EditBox")
            UI(Sub() box.Text = VMIXControlProgram.OtherEngineIP)
            ' Character 13 is Enter, which commits the edit box into the selected node.
            [Call](Form, "EditBox_KeyPress", box, New KeyPressEventArgs(ChrW(13)))
            ' Unchecking a submixer's node marks it as not visible in the stored settings.
            UI(Sub() Node(VMIXControlProgram.EngineIP & "_Sub2").Checked = False)
            ' The second click leaves edit mode and writes the settings file that is read below.
            UI(Sub() Form.butEdit.PerformClick())

            Dim stored As clsStoreMasterSettings
            Using file As New StreamReader(Path.Combine(P.Folder, "MasterSettings.xml"))
                stored = New XmlSerializer(GetType(clsStoreMasterSettings)).Deserialize(file)
            End Using
            Assert.Equal(VMIXControlProgram.OtherEngineIP, stored.arrEngines(0).strLWRPIP)
            Assert.False(stored.arrEngines(0).arrVMIXers(1).boolIsVisible)
            ' Both of the program's links move to the other engine, and the first engine is left
            ' with none.
            Assert.True(WaitFor(Function() P.OtherEngine.LinkCount = 2 AndAlso P.Engine.LinkCount = 0))
            Assert.True(Connected())
            ' The hidden submixer gets no tree node, while a visible one does.
            Assert.Null(Node(VMIXControlProgram.OtherEngineIP & "_Sub2"))
            Assert.NotNull(Node(VMIXControlProgram.OtherEngineIP & "_Sub3"))
        Finally
            Restart()
        End Try
    End Sub

    <Fact>
    Public Sub Job09_EditingTheSecondEngineStoresItsAddressOnThatEngine()
        Try
            Restart(Sub(s)
                        ' The second engine is built from a fresh copy of the baseline's first
                        ' engine, so changing its addresses leaves s.arrEngines(0) alone.
                        Dim other As clsStoreEngine = CType(New XmlSerializer(GetType(clsStoreMasterSettings)).Deserialize(New StringReader(P.Baseline)), clsStoreMasterSettings).arrEngines(0)
                        other.strLWCPIP = VMIXControlProgram.OtherEngineIP
                        other.strLWRPIP = VMIXControlProgram.OtherEngineIP
                        s.arrEngines = {s.arrEngines(0), other}
                    End Sub)
            Assert.True(Connected())
            UI(Sub() Form.butEdit.PerformClick())
            UI(Sub() Form.ElementTree.SelectedNode = Node("MainEngine_" & VMIXControlProgram.OtherEngineIP))
            Dim box As TextBox = Member(Form, "EditBox")
            UI(Sub() box.Text = VMIXControlProgram.DeadServerIP)
            [Call](Form, "EditBox_KeyPress", box, New KeyPressEventArgs(ChrW(13)))
            UI(Sub() Form.butEdit.PerformClick())

            Dim stored As clsStoreMasterSettings
            Using file As New StreamReader(Path.Combine(P.Folder, "MasterSettings.xml"))
                stored = New XmlSerializer(GetType(clsStoreMasterSettings)).Deserialize(file)
            End Using
            ' The first engine keeps its address and only the second engine's LWRP address takes
            ' the edit, so the edit went to the selected engine.
            Assert.Equal(VMIXControlProgram.EngineIP, stored.arrEngines(0).strLWCPIP)
            Assert.Equal(VMIXControlProgram.DeadServerIP, stored.arrEngines(1).strLWRPIP)
        Finally
            Restart()
        End Try
    End Sub

    <Fact>
    Public Sub Job10_EditWhenNotAdminAsksForAnAdminLogin()
        Try
            Restart(Sub(s)
                        ' A user who can log in but is not an admin.
                        s.PFUserName = "Operator"
                        s.PFPassword = "Operator"
                    End Sub)
            Assert.True(Connected())
            Assert.False(boolIsAdmin)
            UI(Sub() Form.butEdit.PerformClick())
            Dim login As frmAdminLogin = UI(Function() Application.OpenForms.OfType(Of frmAdminLogin)().Single())
            ' No engine node exists yet, because a non-admin does not enter edit mode.
            Assert.Null(Node("MainEngine_" & VMIXControlProgram.EngineIP))
            UI(Sub()
                   login.txtUserName.Text = "Admin"
                   login.txtPassword.Text = "Admin"
                   login.butLogin.PerformClick()
               End Sub)
            Assert.True(WaitFor(Function() boolIsAdmin AndAlso Node("MainEngine_" & VMIXControlProgram.EngineIP) IsNot Nothing))
            ' Leaves edit mode again before the restart.
            UI(Sub() Form.butEdit.PerformClick())
        Finally
            Restart()
        End Try
    End Sub

    <Fact>
    Public Sub Job11_SilentPrimaryServerSwitchesToTheBackup()
        Try
            Restart(Sub(s)
                        ' The primary points at an address where nothing listens, and the backup
                        ' at the real server.
                        s.PathfinderPrimary = VMIXControlProgram.DeadServerIP
                        s.PathfinderSecondary = "127.0.0.1"
                    End Sub)
            ' Only 2 seconds, while the label still names the primary being tried.
            Assert.True(WaitFor(Function() Form.lblPFServer.Text = "PFServer - " & VMIXControlProgram.DeadServerIP, 2))
            ' Within 15 seconds the port settings must name the backup address and the server's
            ' port, with the login complete.
            Assert.True(WaitFor(Function() prtPFServer.PortInfo.PortSettings = "127.0.0.1," & P.Server.Port AndAlso boolLoggedIn AndAlso Form.pictPFS.BackColor = Drawing.Color.Green, 15))
            Assert.Equal("PFServer - 127.0.0.1", UI(Function() Form.lblPFServer.Text))
        Finally
            Restart()
        End Try
    End Sub

    <Fact>
    Public Sub Job12_DoubleClickTakesTheSourceClosesTheSelectorAndTheWindowRunsOn()
        Dim selector As frmSourceSelector = OpenSourceSelector()
        ' The grid's own double-click, as a mouse gives it.
        UI(Sub()
               selector.DataGridSources.ClearSelection()
               selector.DataGridSources.Rows(2).Selected = True
               ' OnDoubleClick is protected, so it is reached through reflection on DataGridView.
               GetType(DataGridView).GetMethod("OnDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(selector.DataGridSources, {EventArgs.Empty})
           End Sub)
        ' After the take, the selector closes itself and is disposed.
        Assert.True(WaitFor(Function() selector.IsDisposed))
        Assert.True(WaitFor(Function() P.Engine.GetDestination(64) = "239.192.0.3 <CD 1>"))
        ' The main window keeps working after the selector closes: the source label still updates.
        Assert.True(WaitFor(Function() Text(arrFaders(0), "lblSource") = "CD 1"))
    End Sub
End Class

''' <summary>
''' VMIXControl.exe in a process of its own, started from its folder with its settings as shipped,
''' against a routing server whose licence text is refused: the countdown's end ends the program.
''' </summary>
Public Class VMIXControlEndTests
    <Fact>
    Public Sub LicenceCountdownEndsTheProgram()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        ' Port 9500 is the one in the settings as shipped, because this process is not given
        ' rewritten settings.
        Dim server As New RoutingServer("127.0.0.1", 9500, Path.Combine(bin, "users.txt"), Path.Combine(bin, "lists.txt")) With {.LicenseText = "License PathfinderPC Server"}
        Try
            ' Runs under mono with the bin folder as its working directory, where the program's
            ' files are.
            Using program As Process = Process.Start(New ProcessStartInfo("mono", "VMIXControl.exe") With {.UseShellExecute = False, .WorkingDirectory = bin})
                ' 30 s of countdown, then the end.
                If Not program.WaitForExit(50000) Then program.Kill()
                ' The program must have exited and also returned exit code 0.
                Assert.True(program.HasExited AndAlso program.ExitCode = 0)
            End Using
        Finally
            server.Stop()
        End Try
    End Sub
End Class

Public Class VMIXControlPortTests
    <Fact>
    Public Sub DisposedPortClosesItsLinkAndDoesNotReconnect()
        ' Port 0 lets the system choose a port, which is read back from LocalEndpoint.
        Dim server As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        server.Start()
        Try
            Dim port As New clsTCPClient()
            port.PortInfo.PortSettings = "127.0.0.1," & DirectCast(server.LocalEndpoint, Net.IPEndPoint).Port
            ' Opening the port makes the client connect to the listener.
            port.PortOpen = True
            Using peer As Net.Sockets.Socket = server.AcceptSocket()
                ' A 30-second timeout, so the test fails instead of blocking if the link is never
                ' closed.
                peer.ReceiveTimeout = 30000
                port.Dispose()
                ' Receive returns 0 once the other end has closed the connection.
                Assert.Equal(0, peer.Receive(New Byte(0) {}))
            End Using
            ' Waits a second to give any reconnect attempt time to reach the listener.
            Threading.Thread.Sleep(1000)
            ' No pending connection means the disposed port did not dial again.
            Assert.False(server.Pending())
        Finally
            server.Stop()
        End Try
    End Sub
End Class

Imports System.IO
Imports System.Net.Sockets
Imports System.Drawing
Imports System.Windows.Forms

' The jobs of 002 (the SA_AudioPlay service, run by mono-service, with a TCP client on loopback)
' and 003 (the SA_AudioPlayConfig window). Both programs share one settings file, so the two
' classes share one collection and never run at the same time.

Friend Module AudioPlayHelpers
    ' The service runs in its own output folder: mono-service would load the System.ServiceProcess
    ' stand-in (for 003) that lies beside the tests.
    Friend ReadOnly ServiceExe As String = GetServiceExe(New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory))

    ''' <summary>
    ''' Walks four folders up from the tests' output folder and reuses its last two folder names
    ''' under the service's project, so /r/tests/bin/Debug/net48 gives
    ''' /r/002_SAAudioPlay/src/bin/Debug/net48/SA_AudioPlay.exe.
    ''' </summary>
    Private Function GetServiceExe(ByVal dirTests As DirectoryInfo) As String
        Return Path.Combine(dirTests.Parent.Parent.Parent.Parent.FullName, "002_SAAudioPlay", "src", "bin", dirTests.Parent.Name, dirTests.Name, "SA_AudioPlay.exe")
    End Function
    ' Where both programs keep AudioPlaySettings.xml on Mono (the all-users data folder).
    Friend ReadOnly SettingsPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SA_AudioPlay", "SA_AudioPlay", "AudioPlaySettings.xml")

    ''' <summary>
    ''' The 32-digit GUID ("N" has no dashes) makes each folder unique per call; the caller deletes
    ''' it when done.
    ''' </summary>
    Friend Function NewFolder() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath, "AudioPlayTests_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strFolder)
        Return strFolder
    End Function

    ''' <summary>
    ''' Overwrites the one settings file both programs read; only password and audio folder vary,
    ''' and the folder is created first for a machine where neither program has run yet.
    ''' </summary>
    Friend Sub WriteSettings(ByVal strPassword As String, ByVal strFolder As String)
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsPath))
        File.WriteAllText(SettingsPath, "<?xml version=""1.0""?><clsStoreData><UserName>Admin</UserName><Password>" & strPassword &
            "</Password><Voice>English_(America)</Voice><AudioFolder>" & strFolder & "</AudioFolder></clsStoreData>")
    End Sub

    ' A silent 8 kHz, 16-bit mono WAV file.
    Friend Sub MakeWave(ByVal strPath As String, ByVal dblSeconds As Double)
        ' Two bytes per sample at 8000 samples a second, so 0.6 s gives CInt(4800) * 2 = 9600 data
        ' bytes and a RIFF size of 36 + 9600 = 9636.
        Dim intBytes As Integer = CInt(8000 * dblSeconds) * 2
        Using w As New BinaryWriter(File.Create(strPath))
            w.Write(System.Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + intBytes) : w.Write(System.Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            ' fmt chunk: 16-byte body, PCM (1), one channel, 8000 Hz, 16000 bytes a second (8000 *
            ' 2), 2-byte blocks, 16 bits.
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(16000) : w.Write(CShort(2)) : w.Write(CShort(16))
            ' New Byte(intBytes - 1) holds intBytes zeros, which is silence for signed 16-bit
            ' samples.
            w.Write(System.Text.Encoding.ASCII.GetBytes("data")) : w.Write(intBytes) : w.Write(New Byte(intBytes - 1) {})
        End Using
    End Sub

    ''' <summary>
    ''' Polls every 20 ms and pumps this thread's message queue between polls; on timeout it returns
    ''' False instead of throwing, so a caller that ignores the result just goes on.
    ''' </summary>
    Friend Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal dblSeconds As Double = 8) As Boolean
        Dim dtEnd As Date = Now.AddSeconds(dblSeconds)
        Do Until condition()
            If Now > dtEnd Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Only a completed connect counts as listening; a SocketException means no listener, and the
    ''' connection is closed at once by Using.
    ''' </summary>
    Friend Function Answers(ByVal intPort As Integer) As Boolean
        Try
            Using tcp As New TcpClient("127.0.0.1", intPort)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ' --debug keeps mono-service in the foreground, so the test owns the service's process.
    Friend Function StartService(ByVal intPort As Integer, ByVal strLock As String, Optional ByVal boolPortFree As Boolean = True) As Process
        ' Checking first keeps a service left from an earlier run from passing for the new one.
        If boolPortFree Then Assert.False(Answers(intPort), "port " & intPort & " is already in use")
        ' A lock naming a process with no /proc folder is left from a process that ended and is
        ' removed so mono-service will start; a lock naming a living process is kept.
        If File.Exists(strLock) AndAlso Not Directory.Exists("/proc/" & File.ReadAllText(strLock).Trim) Then File.Delete(strLock)
        ' The port goes to the service as its only argument, and -d makes the service's own folder
        ' the working folder.
        Dim psi As New ProcessStartInfo("mono-service", "--debug -d:" & Path.GetDirectoryName(ServiceExe) & " -l:" & strLock & " """ & ServiceExe & """ " & intPort)
        psi.UseShellExecute = False
        Dim proc As Process = Process.Start(psi)
        ' With boolPortFree False nothing is awaited, since the port is held by another listener
        ' and Answers would reach that one.
        If boolPortFree Then Assert.True(WaitFor(Function() Answers(intPort)), "the service does not listen on " & intPort)
        Return proc
    End Function

    Friend Sub StopService(ByVal proc As Process)
        ' kill with no signal option sends SIGTERM to the mono-service process the test started.
        Process.Start("kill", proc.Id.ToString).WaitForExit()
        Assert.True(proc.WaitForExit(8000), "the service did not end")
    End Sub
End Module

''' <summary>
''' Line client for the services: ASCII text, one request line ended by CRLF.
''' </summary>
Friend Class LineClient
    Implements IDisposable
    Private tcp As TcpClient
    Private reader As StreamReader

    Friend Sub New(ByVal intPort As Integer)
        tcp = New TcpClient("127.0.0.1", intPort)
        ' After 8 s without data a read raises IOException, which ReadLine turns into "<no reply>"
        ' so the failing assertion shows that text.
        tcp.ReceiveTimeout = 8000
        reader = New StreamReader(tcp.GetStream, System.Text.Encoding.ASCII)
    End Sub

    Friend Sub Send(ByVal strLine As String)
        Dim bytData() As Byte = System.Text.Encoding.ASCII.GetBytes(strLine & vbCrLf)
        tcp.GetStream.Write(bytData, 0, bytData.Length)
    End Sub

    ' Nothing once the service has closed the connection.
    Friend Function ReadLine() As String
        Try
            Return reader.ReadLine()
        Catch ex As IOException
            Return "<no reply>"
        End Try
    End Function

    ''' <summary>
    ''' Assumes exactly one reply line per request.
    ''' </summary>
    Friend Function Ask(ByVal strLine As String) As String
        Send(strLine)
        Return ReadLine()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        tcp.Close()
    End Sub
End Class

''' <summary>
''' xUnit class fixture: one service on port 18231 with settings and two WAV files, made before the
''' first test of AudioPlayServiceTests and stopped after its last.
''' </summary>
Public Class RunningAudioPlay
    Implements IDisposable
    Friend Const Port As Integer = 18231
    ''' <summary>
    ''' Field initializers run before the constructor body, so the folder exists when WriteSettings
    ''' names it.
    ''' </summary>
    Friend ReadOnly Folder As String = NewFolder()
    Private proc As Process

    Public Sub New()
        WriteSettings("secret", Folder)
        ' 0.6 s and 0.3 s: the timing test expects at least 550 ms for long.wav, and the
        ' two-client test needs short.wav to end first.
        MakeWave(Path.Combine(Folder, "long.wav"), 0.6)
        MakeWave(Path.Combine(Folder, "short.wav"), 0.3)
        proc = StartService(Port, Path.Combine(Folder, "service.lock"))
    End Sub

    Friend Function LoggedIn() As LineClient
        Dim client As New LineClient(Port)
        ' The password matches the "secret" written by the constructor; the caller disposes the
        ' returned client.
        Assert.Equal("Login Successful", client.Ask("Login Admin secret"))
        Return client
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopped before the folder is deleted, because the folder holds the lock file and the
        ' audio the service plays.
        StopService(proc)
        Directory.Delete(Folder, True)
    End Sub
End Class

<Collection("AudioPlay")>
Public Class AudioPlayServiceTests
    Implements IClassFixture(Of RunningAudioPlay)
    Private service As RunningAudioPlay

    Public Sub New(ByVal fixture As RunningAudioPlay)
        service = fixture
    End Sub

    <Fact>
    Public Sub Start_ListensAndAnswersAClientAtOnce()
        Using client As New LineClient(RunningAudioPlay.Port)
            Assert.Equal("Not Logged In - Hello", client.Ask("Hello"))
        End Using
    End Sub

    <Fact>
    Public Sub Login_ChecksThePasswordAndGuardsPlay()
        Using client As New LineClient(RunningAudioPlay.Port)
            ' Play before login is refused with the command echoed; a failed login does not
            ' prevent a later correct one on the same connection.
            Assert.Equal("Not Logged In - Play long.wav", client.Ask("Play long.wav"))
            Assert.Equal("Login Failed", client.Ask("Login Admin wrong"))
            Assert.Equal("Login Successful", client.Ask("Login Admin secret"))
        End Using
    End Sub

    <Fact>
    Public Sub Play_ReportsCompletionAfterTheFilesLength()
        Using client As LineClient = service.LoggedIn()
            Dim watch As Stopwatch = Stopwatch.StartNew
            ' The reply comes only after playback and carries the full path in the configured
            ' folder; 550 to 3000 ms brackets the 600 ms file.
            Assert.Equal("Playback Complete - " & Path.Combine(service.Folder, "long.wav"), client.Ask("Play long.wav"))
            Assert.InRange(watch.ElapsedMilliseconds, 550, 3000)
        End Using
    End Sub

    <Fact>
    Public Sub Play_MissingFile_ReportsTheError()
        Using client As LineClient = service.LoggedIn()
            Assert.Equal("Error playing audio - " & Path.Combine(service.Folder, "none.wav"), client.Ask("Play none.wav"))
        End Using
    End Sub

    <Fact>
    Public Sub Speak_WithTheConfiguredVoice_ReportsCompletion()
        Using client As LineClient = service.LoggedIn()
            Assert.Equal("Speech Complete - Good morning", client.Ask("Speak Good morning"))
        End Using
    End Sub

    <Fact>
    Public Sub Play_TwoClientsAtOnce_EachGetsOnlyItsOwnCompletion()
        ' Both requests are sent before either reply is read, so the 0.3 s file must complete on
        ' the second connection while the 0.6 s one still plays on the first.
        Using first As LineClient = service.LoggedIn(), second As LineClient = service.LoggedIn()
            first.Send("Play long.wav")
            second.Send("Play short.wav")
            Assert.Equal("Playback Complete - " & Path.Combine(service.Folder, "short.wav"), second.ReadLine())
            Assert.Equal("Playback Complete - " & Path.Combine(service.Folder, "long.wav"), first.ReadLine())
        End Using
    End Sub

    <Fact>
    Public Sub Stop_DisconnectsClientsAndClosesThePort_ANewStartListens()
        ' Own port and lock file, so stopping this service leaves the fixture's service running.
        Const PORT As Integer = 18232
        Dim strLock As String = Path.Combine(service.Folder, "stop.lock")
        Dim proc As Process = StartService(PORT, strLock)
        Using client As New LineClient(PORT)
            Assert.Equal("Login Successful", client.Ask("Login Admin secret"))
            StopService(proc)
            ' Nothing, not "<no reply>", shows the service closed the connection rather than going
            ' silent.
            Assert.Null(client.ReadLine())
        End Using
        Assert.False(Answers(PORT))
        ' The second start reuses the port and the lock of the stopped process; StartService
        ' asserts the port is free again and then listening.
        StopService(StartService(PORT, strLock))
    End Sub

    <Fact>
    Public Sub Start_OnABusyPort_RunsOnUntilStopped()
        Const PORT As Integer = 18234
        ' Binding on every address keeps the service from listening on the port; the service must
        ' still not exit within 3 s.
        Dim busy As New TcpListener(Net.IPAddress.Any, PORT)
        busy.Start()
        Try
            Dim proc As Process = StartService(PORT, Path.Combine(service.Folder, "busy.lock"), False)
            Assert.False(proc.WaitForExit(3000), "the service ended")
            StopService(proc)
        Finally
            busy.Stop()
        End Try
    End Sub
End Class

''' <summary>
''' No fixture: xUnit makes a new instance per test, so each test starts its own copy of the config
''' program and Dispose closes it.
''' </summary>
<Collection("AudioPlay")>
Public Class AudioPlayConfigTests
    Implements IDisposable
    Private Const PORT As Integer = 18233
    ''' <summary>
    ''' Temp folder plus exe file name plus ".lock", the same path ServiceController derives from
    ''' the quoted exe in SA_AudioPlay_SERVICE.
    ''' </summary>
    Private ReadOnly strLock As String = Path.Combine(Path.GetTempPath, "SA_AudioPlay.exe.lock")
    Private form As Form
    Private program As Threading.Thread

    ''' <summary>
    ''' The variable is process-wide, so the program's ServiceController in this process sees it and
    ''' starts the service on 18233.
    ''' </summary>
    Public Sub New()
        ' The service stand-in starts this command.
        Environment.SetEnvironmentVariable("SA_AudioPlay_SERVICE", """" & ServiceExe & """ " & PORT)
    End Sub

    ' Runs the program from its Main on a thread of its own. As the entry assembly it also gives
    ' the settings folder its name.
    Private Sub StartProgram()
        ' ExecuteAssembly runs the program's Main in this AppDomain, which makes its form visible
        ' to Application.OpenForms here.
        program = New Threading.Thread(Sub() AppDomain.CurrentDomain.ExecuteAssembly(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SA_AudioPlayConfig.exe")))
        ' WinForms needs a single-threaded apartment for the thread that runs the form.
        program.SetApartmentState(Threading.ApartmentState.STA)
        program.Start()
        Assert.True(WaitFor(Function() Application.OpenForms.Count > 0 AndAlso Application.OpenForms(0).Visible))
        ' OpenForms(0) is this program's form, as the previous test's form was closed in Dispose.
        form = Application.OpenForms(0)
        ' The program's message loop goes idle once the form has loaded.
        Dim boolIdle As Boolean
        Dim idleHandler As EventHandler = Sub() boolIdle = True
        AddHandler Application.Idle, idleHandler
        WaitFor(Function() boolIdle)
        RemoveHandler Application.Idle, idleHandler
    End Sub

    ''' <summary>
    ''' Searches nested controls as well; indexing (0) throws when no control has that name.
    ''' </summary>
    Private Function Find(ByVal strName As String) As Control
        Return form.Controls.Find(strName, True)(0)
    End Function

    Private Sub OnForm(ByVal action As Action)
        ' Invoke runs the action on the program's thread and blocks until it ends, so clicks and
        ' edits raise their events there.
        form.Invoke(action)
    End Sub

    <Fact>
    Public Sub FirstStart_WritesAndShowsTheDefaults()
        ' Without the file the program takes its first-start path and writes its defaults.
        File.Delete(SettingsPath)
        StartProgram()
        Assert.Equal("Admin", Find("txtUserName").Text)
        Assert.Equal("Admin", Find("txtPassword").Text)
        Assert.Equal("", Find("txtAudioFolder").Text)
        Dim strVoice As String = Find("cmbVoice").Text
        Assert.NotEqual("", strVoice)
        Assert.Contains("<Voice>" & strVoice & "</Voice>", File.ReadAllText(SettingsPath))
    End Sub

    <Fact>
    Public Sub VoiceList_HoldsTheEspeakVoices()
        StartProgram()
        Dim cmbVoice As ComboBox = Find("cmbVoice")
        Assert.Contains("English_(America)", cmbVoice.Items.Cast(Of String))
        Assert.True(cmbVoice.Items.Count > 50)
    End Sub

    <Fact>
    Public Sub Apply_WritesTheSettingsThatTheServiceReadsAtItsNextStart()
        Dim strFolder As String = NewFolder()
        ' Writing "Admin" as the password makes "changed" a real edit, which is what enables
        ' Apply.
        WriteSettings("Admin", strFolder)
        StartProgram()
        Assert.False(Find("butApply").Enabled)
        OnForm(Sub() Find("txtPassword").Text = "changed")
        Assert.True(Find("butApply").Enabled)
        OnForm(Sub() CType(Find("butApply"), Button).PerformClick())
        Assert.Contains("<Password>changed</Password>", File.ReadAllText(SettingsPath))
        ' A service started only after Apply reads the new file, so logging in with "changed"
        ' proves the write.
        Dim proc As Process = StartService(18234, Path.Combine(strFolder, "service.lock"))
        Try
            Using client As New LineClient(18234)
                Assert.Equal("Login Successful", client.Ask("Login Admin changed"))
            End Using
        Finally
            StopService(proc)
            Directory.Delete(strFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub StatusLabel_ShowsTheServiceState()
        StartProgram()
        Dim lblState As Control = Find("lblServiceState")
        Assert.True(WaitFor(Function() lblState.Text = "Stopped" AndAlso lblState.BackColor = Color.Red))
        ' Started with the same lock path the form's ServiceController reads, so the label can see
        ' it.
        Dim proc As Process = StartService(PORT, strLock)
        Try
            Assert.True(WaitFor(Function() lblState.Text = "Running" AndAlso lblState.BackColor = Color.GreenYellow))
        Finally
            StopService(proc)
        End Try
        ' The lock file remains, but its pid has no /proc folder any more, so the form reports
        ' Stopped.
        Assert.True(WaitFor(Function() lblState.Text = "Stopped"))
    End Sub

    <Fact>
    Public Sub StartButton_StartsAndStopsTheService()
        StartProgram()
        Dim butStart As Button = Find("butStart")
        Try
            Assert.True(WaitFor(Function() butStart.Enabled AndAlso butStart.Text = "Start"))
            OnForm(Sub() butStart.PerformClick())
            ' The first click runs mono-service with the command in SA_AudioPlay_SERVICE; the
            ' second sends SIGTERM to the pid in the lock.
            Assert.True(WaitFor(Function() Answers(PORT) AndAlso butStart.Text = "Stop"))
            OnForm(Sub() butStart.PerformClick())
            Assert.True(WaitFor(Function() Not Answers(PORT) AndAlso butStart.Text = "Start"))
        Finally
            ' Kills whatever the lock names so a failed test leaves no service running for the
            ' next one.
            If File.Exists(strLock) Then Process.Start("kill", File.ReadAllText(strLock).Trim).WaitForExit()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing Then OnForm(Sub() form.Close())
        ' Waits up to 5 s for the program's Main to return after its form closes.
        If program IsNot Nothing Then program.Join(5000)
    End Sub
End Class

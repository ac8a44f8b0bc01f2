Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The port interface, the settings and the service's TCP server with its line commands. A client
''' sends "Login user password" first; after that "Play file" and "Speak text". Each command's
''' result goes back to that client only.
''' </summary>
Module DataMod

    Friend Interface IPort
        Event DataReceived(ByRef strData As String, ByVal lngPortID As Long, ByVal lngSubID As Long)
        Event PortStateChanged(ByRef strState As String, ByVal lngPortID As Long)
        Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)
        ReadOnly Property PortState() As String
        Property PortInfo() As clsPortInfo
    End Interface

    Friend Settings As clsStoreData
    Friend WithEvents prtServer As clsTCPServer
    Private collClientStates As New Dictionary(Of Long, clsClientState)

    ''' <summary>
    ''' strPort Nothing listens on the server's default port, 8000.
    ''' </summary>
    Friend Sub OpenServer(ByVal strPort As String)
        Dim objInfo As New clsPortInfo

        Settings = ReadSettings()
        objInfo.PortType = clsPortInfo.enumPortType.enmTCPServer
        objInfo.PortSettings = strPort
        objInfo.PortEOM = vbCrLf
        prtServer = New clsTCPServer
        prtServer.PortInfo = objInfo
        prtServer.PortOpen = True
    End Sub

    Friend Sub CloseServer()
        prtServer.PortOpen = False
        ' CloseAll raises no ClientDisconnected, so the states are dropped here.
        SyncLock collClientStates
            collClientStates.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The file that SA_AudioPlayConfig writes (its GetSettingsPath): the all-users data folder
    ''' without its version part.
    ''' </summary>
    Friend Function GetSettingsPath() As String
        Dim strPath As String = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData
        ' InStrRev gives the 1-based position of the last separator, or 0 when there is none; the
        ' next check compares a dot's position against it.
        Dim intLastSeparator As Integer = InStrRev(strPath, Path.DirectorySeparatorChar)

        If InStrRev(strPath, ".") > intLastSeparator Then
            strPath = strPath.Substring(0, intLastSeparator - 1)
        End If
        ' Makes sure the folder exists before ReadSettings writes a default file into it.
        My.Computer.FileSystem.CreateDirectory(strPath)
        Return Path.Combine(strPath, "AudioPlaySettings.xml")
    End Function

    ''' <summary>
    ''' A missing file is created with the defaults, as SA_AudioPlayConfig does.
    ''' </summary>
    Friend Function ReadSettings() As clsStoreData
        Dim exSerializer As New XmlSerializer(GetType(clsStoreData))
        Dim strPath As String = GetSettingsPath()

        ' Defaults are written and then read back, so a first start and later starts both go
        ' through the same deserialize path.
        If Not File.Exists(strPath) Then
            Using xmlStream As New StreamWriter(strPath)
                exSerializer.Serialize(xmlStream, New clsStoreData)
            End Using
        End If
        Using objStream As New FileStream(strPath, FileMode.Open, FileAccess.Read)
            ' Deserialize returns Object; it becomes a clsStoreData here by late conversion.
            Return exSerializer.Deserialize(objStream)
        End Using
    End Function

    Private Function GetClientState(ByVal lngSubID As Long) As clsClientState
        SyncLock collClientStates
            ' A client first seen through data rather than through ClientConnected still gets its
            ' state. SocketID is set only once, when the entry is created.
            If Not collClientStates.ContainsKey(lngSubID) Then
                collClientStates(lngSubID) = New clsClientState
                collClientStates(lngSubID).SocketID = lngSubID
            End If
            Return collClientStates(lngSubID)
        End SyncLock
    End Function

    Private Sub prtServer_ClientConnected(ByVal lngSubID As Long) Handles prtServer.ClientConnected
        ' Creates the state at connect time, so it exists before the client's first line arrives.
        GetClientState(lngSubID)
    End Sub

    Private Sub prtServer_ClientDisconnected(ByVal lngSubID As Long) Handles prtServer.ClientDisconnected
        SyncLock collClientStates
            ' Removing a client that has no entry does nothing.
            collClientStates.Remove(lngSubID)
        End SyncLock
    End Sub

    Private Sub prtServer_DataReceived(ByRef strData As String, ByVal lngPortID As Long, ByVal lngSubID As Long) Handles prtServer.DataReceived
        Dim objState As clsClientState = GetClientState(lngSubID)
        Dim strLine As String = strData
        Dim strWords() As String

        ' Only one trailing end-of-message is removed; text without it is used as it is.
        If strLine.EndsWith(prtServer.PortInfo.PortEOM) Then
            strLine = strLine.Substring(0, strLine.Length - prtServer.PortInfo.PortEOM.Length)
        End If
        ' A limit of 2 keeps the rest of the line whole, e.g. "Speak hello world" gives "Speak"
        ' and "hello world".
        strWords = Split(strLine, " ", 2)
        ' A bare command such as "Login" yields one element, so the argument is padded with "" and
        ' strWords(1) is always readable.
        If strWords.Length < 2 Then
            ReDim Preserve strWords(1)
            strWords(1) = ""
        End If

        ' Commands match in any case. Login is accepted at any time, and a failed one clears a
        ' login that earlier succeeded.
        If LCase(strWords(0)) = "login" Then
            ' A limit of 2 lets the password contain spaces: "Login bob my pass" gives user "bob"
            ' and password "my pass". Both are compared case-sensitively.
            Dim strLogin() As String = Split(strWords(1), " ", 2)
            objState.HasLoggedIn = strLogin.Length = 2 AndAlso strLogin(0) = Settings.UserName AndAlso strLogin(1) = Settings.Password
            Reply(If(objState.HasLoggedIn, "Login Successful", "Login Failed"), lngSubID)
        ElseIf Not objState.HasLoggedIn Then
            Reply("Not Logged In - " & strLine, lngSubID)
        Else
            Select Case LCase(strWords(0))
                Case "play"
                    ' A busy clsPlayer refuses a second file, so each play gets its own.
                    Dim objPlayer As New clsPlayer
                    ' The completion reply goes to sender.SubscriberID, which PlayAudio received
                    ' as lngSubID.
                    AddHandler objPlayer.PlaybackComplete, AddressOf Player_PlaybackComplete
                    objPlayer.PlayAudio(GetAudioPath(strWords(1)), lngSubID)
                Case "speak"
                    Dim strText As String = strWords(1)
                    ' Speaking runs on the thread pool so this handler returns at once; strText
                    ' and lngSubID are captured for the work item.
                    Threading.ThreadPool.QueueUserWorkItem(Sub() SpeakText(strText, lngSubID))
                Case Else
                    Reply("Unknown Command - " & strLine, lngSubID)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' A relative name is taken from the AudioFolder setting.
    ''' </summary>
    Private Function GetAudioPath(ByVal strFile As String) As String
        ' In Visual Basic, Nothing equals "", so an empty AudioFolder also leaves the name
        ' unchanged, as does a rooted path. Example: folder "C:\Audio" with "bell.wav" gives
        ' "C:\Audio\bell.wav".
        If Settings.AudioFolder = Nothing OrElse Path.IsPathRooted(strFile) Then
            Return strFile
        End If
        Return Path.Combine(Settings.AudioFolder, strFile)
    End Function

    Private Sub Player_PlaybackComplete(ByRef sender As clsPlayer, ByVal strMessages As String)
        Reply(strMessages, sender.SubscriberID)
    End Sub

    Private Sub SpeakText(ByVal strText As String, ByVal lngSubID As Long)
        Dim strMessage As String
        Try
            Using sptTTS As New Speech.Synthesis.SpeechSynthesizer
                ' Nothing or empty leaves the synthesizer's default voice.
                If Settings.Voice <> Nothing Then
                    sptTTS.SelectVoice(Settings.Voice)
                End If
                ' Speak returns when speech ends, so the reply follows the speech. Any exception,
                ' such as an unknown voice, becomes a "Speech Failed" reply.
                sptTTS.Speak(strText)
            End Using
            strMessage = "Speech Complete - " & strText
        Catch ex As Exception
            strMessage = "Speech Failed - " & strText & "   " & ex.Message
        End Try
        Reply(strMessage, lngSubID)
    End Sub

    Private Sub Reply(ByVal strMessage As String, ByVal lngSubID As Long)
        Try
            ' The end-of-message is appended so each reply reaches the client as one line.
            prtServer.SendData(strMessage & prtServer.PortInfo.PortEOM, lngSubID)
        Catch ex As Exception
            ' The client or the server is gone.
        End Try
    End Sub

End Module

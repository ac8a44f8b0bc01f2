Imports System.IO
Imports System.Xml.Serialization


''' <summary>
''' Lets the user edit the settings kept in AudioPlaySettings.xml and start or stop the service
''' behind SAAudioPlay. The Load handler fills the voice list before it reads the settings, because
''' a saved voice can only be matched against voices already in cmbVoice.Items.
''' </summary>
Public Class frmConfig

    ''' <summary>
    ''' Backing field for boolChanged. Assign through the property instead, so that butApply stays
    ''' in step with it.
    ''' </summary>
    Private prvtChanged As Boolean


    ''' <summary>
    ''' The setter touches butApply.Enabled only when the value really changes, so Apply is enabled
    ''' exactly while unsaved edits exist. The change handlers set it True; ReadSettings and a
    ''' completed write in StoreSettings set it False.
    ''' </summary>
    Private Property boolChanged() As Boolean
        Get
            Return prvtChanged
        End Get

        Set(ByVal Value As Boolean)
            If prvtChanged <> Value Then
                prvtChanged = Value

                butApply.Enabled = prvtChanged
            End If
        End Set
    End Property

    ''' <summary>
    ''' Polls the service on each tick. Refresh is called first so that the Status reads below
    ''' reflect the current state. When any step throws, the error is swallowed and the label and
    ''' button keep whatever they showed on the last good tick.
    ''' </summary>
    Private Sub timCheckState_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timCheckState.Tick
        Try
            SAAudioPlay.Refresh()

            lblServiceState.Text = SAAudioPlay.Status.ToString

            butStart.Enabled = True        'Got a status so assume can use it. Safer this way.

            ' Every state other than Running, pending states included, shows Start. Comparing the
            ' caption first means the caption and tooltip are only rewritten when the state
            ' actually flips.
            If Not SAAudioPlay.Status = ServiceProcess.ServiceControllerStatus.Running Then
                If Not butStart.Text = "Start" Then
                    butStart.Text = "Start"
                    ToolTips.SetToolTip(butStart, "Start SA_AudioPlay Service")
                End If
            Else
                If Not butStart.Text = "Stop" Then
                    butStart.Text = "Stop"
                    ToolTips.SetToolTip(butStart, "Stop SA_AudioPlay Service")
                End If
            End If

            ' Yellow marks paused or moving-forward states, green marks Running, and red marks
            ' stopped or stopping. PausePending has no case, so it falls to Case Else and shows
            ' red.
            Select Case SAAudioPlay.Status
                Case ServiceProcess.ServiceControllerStatus.ContinuePending
                    lblServiceState.BackColor = Color.Yellow
                Case ServiceProcess.ServiceControllerStatus.Paused
                    lblServiceState.BackColor = Color.Yellow
                Case ServiceProcess.ServiceControllerStatus.Running
                    lblServiceState.BackColor = Color.GreenYellow
                Case ServiceProcess.ServiceControllerStatus.StartPending
                    lblServiceState.BackColor = Color.Yellow
                Case ServiceProcess.ServiceControllerStatus.Stopped
                    lblServiceState.BackColor = Color.Red
                Case ServiceProcess.ServiceControllerStatus.StopPending
                    lblServiceState.BackColor = Color.Red
                Case Else           'None of the listed states
                    lblServiceState.BackColor = Color.Red
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The action depends on the status at click time, not on the caption. Running, StartPending
    ''' and StopPending lead to Stop. Stopped, ContinuePending and PausePending lead to Start.
    ''' Paused leads to Continue. Errors raised by the service call are shown to the user.
    ''' </summary>
    Private Sub butStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butStart.Click
        Try
            Select Case SAAudioPlay.Status()
                Case ServiceProcess.ServiceControllerStatus.ContinuePending
                    SAAudioPlay.Start()
                Case ServiceProcess.ServiceControllerStatus.Paused
                    SAAudioPlay.Continue()
                Case ServiceProcess.ServiceControllerStatus.PausePending
                    SAAudioPlay.Start()
                Case ServiceProcess.ServiceControllerStatus.Running
                    SAAudioPlay.Stop()
                Case ServiceProcess.ServiceControllerStatus.StartPending
                    SAAudioPlay.Stop()                              'May not want to do this
                Case ServiceProcess.ServiceControllerStatus.Stopped
                    SAAudioPlay.Start()
                Case ServiceProcess.ServiceControllerStatus.StopPending
                    SAAudioPlay.Stop()
            End Select

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)

        End Try

    End Sub

    ''' <summary>
    ''' Builds the full path of AudioPlaySettings.xml and returns Nothing on any failure, so callers
    ''' must check the result before using it.
    ''' </summary>
    Private Function GetSettingsPath() As String
        Dim strBaseDir As String
        Dim strPath As String
        Dim strData() As String
        Dim intFirstDot As Integer
        Dim intLastBackslash As Integer


        GetSettingsPath = Nothing                           'If we have a failure return nothing

        Try
            strPath = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData
            strData = Split(strPath, Path.DirectorySeparatorChar)
            intFirstDot = InStrRev(strPath, ".")
            intLastBackslash = InStrRev(strPath, Path.DirectorySeparatorChar)
            If intFirstDot > 0 And intLastBackslash < intFirstDot Then
                ' InStrRev is 1-based, so a length of intLastBackslash - 1 keeps everything before
                ' that separator.
                strPath = strPath.Substring(0, intLastBackslash - 1)         'This should remove everything after the base directory
            End If

            ' Points this configuration tool at the service's folder, so both programs read and
            ' write the same settings file.
            strPath = Replace(strPath, "SA_AudioPlayConfig", "SA_AudioPlay")    'Should not be able to assume config exists if SAAudioplay is not running

            ' Creates the folder when it is missing, so that StoreSettings can create the file
            ' inside it.
            If Not My.Computer.FileSystem.DirectoryExists(strPath) Then
                My.Computer.FileSystem.CreateDirectory(strPath)
            End If

            ' Avoids a doubled separator when the folder path already ends with one.
            If Not strPath.EndsWith(Path.DirectorySeparatorChar) Then
                strBaseDir = strPath & Path.DirectorySeparatorChar & "AudioPlaySettings.xml"
            Else
                strBaseDir = strPath & "AudioPlaySettings.xml"
            End If

            GetSettingsPath = strBaseDir
        Catch ex As Exception
            AssertDebug("DataMod_GetMasterSettingsPath Error - " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Shows the saved settings in the controls. When no file exists, a new clsStoreData supplies
    ''' the values, and they are written at once so that the file exists afterwards.
    ''' </summary>
    Private Sub ReadSettings()
        Dim expSerializer As XmlSerializer
        Dim exData As clsStoreData
        Dim objStream As FileStream
        Dim strPath As String
        Dim boolNewSetting As Boolean
        Dim intIDX As Integer

        Try
            strPath = GetSettingsPath()
            If Not My.Computer.FileSystem.FileExists(strPath) Then          'Missing file., create
                exData = New clsStoreData
                boolNewSetting = True
            Else
                expSerializer = New XmlSerializer(GetType(clsStoreData))        'Deserialie data for saved settings 
                objStream = New FileStream(strPath, FileMode.Open)
                ' The stream is closed even when Deserialize throws. The outer Catch then reports
                ' the error and leaves the controls unchanged.
                Try
                    exData = expSerializer.Deserialize(objStream)
                Finally
                    objStream.Close()
                End Try
            End If

            With exData
                txtUserName.Text = .UserName
                txtPassword.Text = .Password

                'Added a check on the below cases.
                'If can't match up the voice, select the first one
                'If no voices, then keep the combo box empty.
                If .Voice = Nothing Then        'This is small in size so should be OK
                    If cmbVoice.Items.Count > 0 Then
                        cmbVoice.SelectedItem = 0
                        cmbVoice.Text = cmbVoice.Items.Item(0).ToString
                    Else
                        cmbVoice.Text = Nothing
                    End If
                Else
                    ' IndexOf returns -1 when the saved voice is not among the installed voices.
                    ' In that case the first installed voice is shown instead, or an empty box
                    ' when there are none.
                    intIDX = cmbVoice.Items.IndexOf(.Voice) 'Good idea to add check for valid in list
                    If intIDX = -1 Then
                        If cmbVoice.Items.Count > 0 Then
                            cmbVoice.SelectedItem = 0
                            cmbVoice.Text = cmbVoice.Items.Item(0).ToString
                        Else
                            cmbVoice.Text = Nothing
                        End If
                    Else
                        cmbVoice.SelectedItem = intIDX
                        cmbVoice.Text = cmbVoice.Items.Item(intIDX).ToString
                    End If
                End If

                txtAudioFolder.Text = .AudioFolder
            End With

            If boolNewSetting Then
                StoreSettings()
            End If

            ' Filling the controls above fired their change handlers, which left boolChanged True.
            ' It is cleared here so that Apply starts disabled.
            boolChanged = False

        Catch ex As Exception
            AssertDebug("DataMod_ReadPortSettings Error - " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The inner Try keeps a failure to show the message from escaping the callers' Catch blocks.
    ''' </summary>
    Private Sub AssertDebug(ByVal strData As String)
        Try
            MsgBox(strData, MsgBoxStyle.Exclamation)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub butApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butApply.Click
        If boolChanged Then
            StoreSettings()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds a fresh clsStoreData from the controls, trimming the user name but keeping the
    ''' password as typed, and writes it as XML. boolChanged is cleared only after the write
    ''' finishes. If the path is Nothing or serialization throws, Apply stays enabled.
    ''' </summary>
    Private Sub StoreSettings()
        Dim xmlStream As StreamWriter
        Dim exSerialize As XmlSerializer
        Dim strPath As String
        Dim exData As clsStoreData

        Try
            exData = New clsStoreData
            exSerialize = New XmlSerializer(GetType(clsStoreData))

            With exData
                .UserName = Trim(txtUserName.Text)
                .Password = txtPassword.Text
                'Need to vet the voice since if voices not installed this may not be OK
                If cmbVoice.Text = Nothing Then       'If nothing there then do not try to trim
                    'Want to force one to be selected, so assume first one
                    If cmbVoice.Items.Count > 0 Then
                        cmbVoice.SelectedItem = 0
                        cmbVoice.Text = cmbVoice.Items.Item(0).ToString
                        .Voice = cmbVoice.Items.Item(0).ToString
                    Else
                        .Voice = Nothing
                    End If
                Else
                    'Vett the voice is OK
                    If cmbVoice.Items.Contains(cmbVoice.Text) Then
                        .Voice = cmbVoice.Text
                    Else
                        'Cannot find this voice in the list, so set to a valid one
                        If cmbVoice.Items.Count > 0 Then
                            cmbVoice.SelectedItem = 0
                            cmbVoice.Text = cmbVoice.Items.Item(0).ToString
                            .Voice = cmbVoice.Items.Item(0).ToString
                        Else
                            .Voice = Nothing
                        End If
                    End If
                End If
                .AudioFolder = txtAudioFolder.Text
            End With

            strPath = GetSettingsPath()
            If Not strPath = Nothing Then
                ' Creates the file or overwrites an existing one, replacing all earlier settings.
                xmlStream = New StreamWriter(strPath)
                Try
                    exSerialize.Serialize(xmlStream, exData)
                Finally
                    xmlStream.Close()
                End Try
                ' Setting the combo's Text above can fire its change handler, so the flag is
                ' cleared only after the write.
                boolChanged = False
            End If

        Catch ex As Exception
            AssertDebug("DataMod_StoreSettings Error - " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The voices must be loaded first, because ReadSettings looks up the saved voice in
    ''' cmbVoice.Items.
    ''' </summary>
    Private Sub frmConfig_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LoadVoices()
        ReadSettings()
    End Sub

    ''' <summary>
    ''' Adds the name of each installed speech voice to cmbVoice and then disposes the synthesizer.
    ''' Errors are swallowed, which can leave the list empty. ReadSettings and StoreSettings handle
    ''' an empty list by saving Voice as Nothing.
    ''' </summary>
    Private Sub LoadVoices()
        Dim sptTTS As Speech.Synthesis.SpeechSynthesizer
        Dim oneVoice As Speech.Synthesis.InstalledVoice

        Try
            sptTTS = New Speech.Synthesis.SpeechSynthesizer()

            For Each oneVoice In sptTTS.GetInstalledVoices
                cmbVoice.Items.Add(oneVoice.VoiceInfo.Name)
            Next
            cmbVoice.SelectedItem = 0
            oneVoice = Nothing
            sptTTS.Dispose()
            sptTTS = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each edit marks the form dirty, which enables Apply through the boolChanged setter.
    ''' </summary>
    Private Sub txtUserName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUserName.TextChanged
        boolChanged = True
    End Sub

    Private Sub txtPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged
        boolChanged = True
    End Sub

    ''' <summary>
    ''' This handler can also fire when ReadSettings or StoreSettings changes the selection from
    ''' code. That is why both clear the flag afterwards.
    ''' </summary>
    Private Sub cmbVoice_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbVoice.SelectedIndexChanged
        boolChanged = True
    End Sub

    Private Sub txtAudioFolder_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAudioFolder.TextChanged
        boolChanged = True
    End Sub


End Class

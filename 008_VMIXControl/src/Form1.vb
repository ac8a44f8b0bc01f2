''' <summary>
''' Main window that lists engines and their VMIX submixers in a tree on the left and shows a row of
''' fader panels on the right. Each fader gain, on/off or fade-time change is stored in the host's
''' fader data and sent as a text command to the client whose settings name that host and port 4010.
''' The constructor builds panels held in arrFaders slots 0 to 5, wires their events to shared
''' handlers, fills the tree with SetTree and starts two poll timers. Selecting a submixer node
''' rebinds the panels to that submixer's stored data and lays them out again. The Edit button
''' toggles an edit mode in which the tree shows visibility checks and editable server settings,
''' CancelEditBox commits typed values into MasterSettings, and Apply saves and resets the
''' application when something changed.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Label of the node being edited as it was before the edit box opened; CancelEditBox restores
    ''' it when input is rejected and compares against it to decide whether anything changed.
    ''' </summary>
    Dim strPreEdit As String
    ''' <summary>
    ''' Set while SetTree and SetEditParams rebuild the tree so that ElementTree_AfterCheck ignores
    ''' the Checked values the code itself assigns; both clear it in a Finally.
    ''' </summary>
    Dim boolInitSet As Boolean
    ''' <summary>
    ''' Set by BeforeExpand and BeforeCollapse so the NodeMouseClick raised by the same click on the
    ''' expander is swallowed instead of toggling a check.
    ''' </summary>
    Dim boolExpandInProg As Boolean
    ''' <summary>
    ''' True once any setting edited in edit mode differs from what was shown; on Apply it decides
    ''' whether settings are saved and the application reset.
    ''' </summary>
    Dim boolEditChanged As Boolean
    ''' <summary>
    ''' One text box hosted inside ElementTree and moved over whichever node is being edited;
    ''' WithEvents lets EditBox_KeyPress handle Enter and Escape.
    ''' </summary>
    Dim WithEvents EditBox As TextBox
    ''' <summary>
    ''' Node last handed to EditNode; CancelEditBox reads its Tag to choose which setting to commit.
    ''' </summary>
    Dim SelectedNode As Windows.Forms.TreeNode

    ''' <summary>
    ''' Builds the window in a fixed order: tree and images, then the application path and master
    ''' settings, then the fader panels, which read arrVMIXHosts filled by LoadMasterSettings, then
    ''' the tree contents and layout, and last the poll timers, so polling starts only after the
    ''' panels exist.
    ''' </summary>
    Public Sub New()

        Dim strVMIXaddress As String
        Dim intVMIXNumber As Integer
        Dim intVMIXerID As Integer
        Dim FaderPanel As clsFaderPanel

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Created hidden and added to the tree's own controls below, so node Bounds, which are in
        ' tree coordinates, can position it directly.
        EditBox = New System.Windows.Forms.TextBox()
        EditBox.Visible = False

        ' HideSelection False keeps the selected submixer highlighted while focus is on the fader
        ' panels.
        With ElementTree
            .BackColor = System.Drawing.SystemColors.Control
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            .Location = New System.Drawing.Point(-2, -2)
            .Name = "ElementTree"
            .Size = New System.Drawing.Size(168, 329)
            .TabIndex = 0
            .HideSelection = False
            .Scrollable = True
            .HotTracking = False
            .ShowNodeToolTips = False

            .Controls.Add(EditBox)
            .Show()
        End With

        SplitMain.Panel1.Controls.Add(ElementTree)

        ' Images load from a Graphics folder relative to the current working directory, not
        ' strApplicationPath, and Image.FromFile throws if a file is missing; the Add order gives
        ' them indexes 0, 1 and 2 in the list later used as the tree's state images.
        TreeImageList.Images.Add("UnChecked", Image.FromFile("Graphics" & IO.Path.DirectorySeparatorChar & "UnChecked.png"))
        TreeImageList.Images.Add("Checked", Image.FromFile("Graphics" & IO.Path.DirectorySeparatorChar & "Checked.png"))
        TreeImageList.Images.Add("Blank", Image.FromFile("Graphics" & IO.Path.DirectorySeparatorChar & "Blank.png"))

        SourceAddresses = New clsSATable(vbTab, 4)
        strApplicationPath = System.Reflection.Assembly.GetExecutingAssembly().Location
        ' intVMIXerID briefly holds the 1-based position of the last path separator: for
        ' C:\app\x.exe that is 7, and Substring(0, 7) keeps C:\app\ with its trailing separator.
        ' Zero, when no separator is found, leaves the path as it is.
        intVMIXerID = InStrRev(strApplicationPath, IO.Path.DirectorySeparatorChar)
        If intVMIXerID > 0 Then strApplicationPath = strApplicationPath.Substring(0, intVMIXerID)

        ' Must run before the fader loop, which walks arrVMIXHosts and each host's fader arrays.
        Call LoadMasterSettings()

        'Instantiate all the Subfaders
        For intVMIXerID = 0 To UBound(arrVMIXHosts)
            ' Each host's first five input faders go to arrFaders slots 0 to 4. With more than one
            ' host the same slots are assigned again, so arrFaders ends up holding the last host's
            ' panels while every panel created stays in Panel2 with its handlers attached.
            For intVMIXNumber = 0 To UBound(arrVMIXHosts(intVMIXerID).arrFaderInfo)
                If intVMIXNumber < 5 Then 'because there is data for that many
                    FaderPanel = New clsFaderPanel
                    SplitMain.Panel2.Controls.Add(FaderPanel)
                    FaderPanel.Show()
                    ' All four events of every panel go to the same handlers, which find the
                    ' target host and fader from FaderInfo.strTag rather than from the panel's
                    ' slot.
                    FaderPanel.FaderInfo = arrVMIXHosts(intVMIXerID).arrFaderInfo(intVMIXNumber)
                    arrFaders(intVMIXNumber) = FaderPanel
                    AddHandler FaderPanel.GainChanged, AddressOf Fader_GainChanged
                    AddHandler FaderPanel.OnOffButton, AddressOf Fader_OnButtonPress
                    AddHandler FaderPanel.AutoButtonPushed, AddressOf Automation_ButtonPress
                    AddHandler FaderPanel.FadeTimeChanged, AddressOf Fader_FadeTimeChanged
                End If
            Next
            ' Only the submaster entry at index 1 becomes a panel, and it always lands in slot 5,
            ' after the input panels.
            For intVMIXNumber = 0 To UBound(arrVMIXHosts(intVMIXerID).arrSubMasterFaderInfo)
                If intVMIXNumber = 1 Then 'ONLY SHOWING THE SUBMASTER ON A DIGICO ENGINE
                    FaderPanel = New clsFaderPanel
                    SplitMain.Panel2.Controls.Add(FaderPanel)
                    FaderPanel.Show()
                    FaderPanel.FaderInfo = arrVMIXHosts(intVMIXerID).arrSubMasterFaderInfo(intVMIXNumber)
                    arrFaders(5) = FaderPanel
                    AddHandler FaderPanel.GainChanged, AddressOf Fader_GainChanged
                    AddHandler FaderPanel.OnOffButton, AddressOf Fader_OnButtonPress
                    AddHandler FaderPanel.AutoButtonPushed, AddressOf Automation_ButtonPress
                    AddHandler FaderPanel.FadeTimeChanged, AddressOf Fader_FadeTimeChanged
                End If
            Next
        Next

        ' Builds the view-mode tree: no checkboxes and only the submixers IsVMIXERVisible accepts.
        Call SetTree(False, False)

        'Position the faders into the proper place on the screen...depends on how many are visible......
        'Set visibility of the each fader based on VMIXerInfo(X).boolIsVisible and VMIXerInputInfo(Y).boolIsVisible
        Call PositionFaders()

        'Start the polls
        timLWCP.Interval = 1000
        ' timLWCP's Tick handler manages its own interval for burst polling; timLWRP simply fires
        ' every 90 ms.
        timLWCP.Start()
        timLWRP.Interval = 90
        timLWRP.Start()

    End Sub

    ''' <summary>
    ''' Ends the whole process when the window closes, unless boolIsResetting marks the close as
    ''' part of an application restart, in which case the process keeps running.
    ''' </summary>
    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        If boolIsResetting = True Then
            'DO NOTHING...NOT THE END.  IT'S AN APPLICATION RESTART
        Else
            End
        End If
       
    End Sub

    ''' <summary>
    ''' Stores a panel's new gain for later recall, then sends it to the host. The tag is read as
    ''' host_SUBn_FaderM or host_SUBn_Master: host_SUB2_Fader3 gives submaster 2, input 3 and data
    ''' index (2 - 1) * 5 + (3 - 1) = 7, while host_SUB2_Master becomes input 0 and writes submaster
    ''' entry 1.
    ''' </summary>
    Private Sub Fader_GainChanged(ByRef Fader As clsFaderPanel, ByVal sngGain As Single)

        'NOTE: THE SUBMASTER ONLY HAS AN INPUT FADER

        Dim strArray() As String
        Dim boolKnownFader As Boolean
        Dim i As Integer
        Dim strPFServer As String
        Dim strSubMaster As String
        Dim strInput As String
        Dim VMIXport As clsTCPClient
        Dim VMIXerInfo As clsVMIXHost
        
        Try

            'MAKE SURE THIS IS A KNOWN FADER
            For i = 0 To UBound(arrFaders)
                ' Events from panels not currently held in arrFaders are ignored.
                If arrFaders(i) Is Fader Then
                    boolKnownFader = True
                    Exit For
                End If
            Next

            If boolKnownFader = True Then

                'DETERMINE THE VMIXER (VMIX, VMIX SUB#)
                strArray = Split(Fader.FaderInfo.strTag, "_")
                ' At least three tag parts are needed; a shorter tag is dropped without storing or
                ' sending.
                If UBound(strArray) > 1 Then

                    strPFServer = strArray(0)
                    ' Replace with Nothing and vbTextCompare strips the prefix regardless of case,
                    ' so SUB2 and sub2 both give 2.
                    strSubMaster = Replace(strArray(1), "SUB", Nothing, 1, , vbTextCompare)

                    If LCase(strArray(2)) = "master" Then
                        strInput = "0"
                    Else
                        strInput = Replace(strArray(2), "Fader", Nothing, 1, , vbTextCompare)
                    End If

                    'THIS IS WHERE I NEED TO STORE THE GAIN CHANGE FOR RECALL
                    For Each VMIXerInfo In arrVMIXHosts
                        ' Hosts are matched by strIP against the tag's first part and only the
                        ' first match is updated; with no match nothing is stored, but the send
                        ' below is still attempted.
                        If strPFServer = VMIXerInfo.strIP Then
                            If strInput = "0" Then
                                ' Submaster data is indexed by submaster number minus one, input
                                ' data by five entries per submaster.
                                VMIXerInfo.arrSubMasterFaderInfo((CInt(strSubMaster) - 1)).sngGain = sngGain
                            Else
                                VMIXerInfo.arrFaderInfo(((CInt(strSubMaster) - 1) * 5) + (CInt(strInput) - 1)).sngGain = sngGain
                            End If

                            Exit For
                        End If
                    Next

                    'FOR EACH CLIENT
                    For Each VMIXport In arrLWCPPorts
                        'TARGET THE VMIX UNIT (PORT 4010)
                        If VMIXport.PortInfo.PortSettings = strArray(0) & "," & 4010 Then
                            'SEND UP THE COMMAND
                            If CDbl(strInput) = 0 Then
                                ' The client is found by its PortSettings text, host and port
                                ' joined by a comma, as in host,4010. Gain goes out multiplied by
                                ' ten through CStr, so -3.5 is sent as -35, and each command ends
                                ' with CR LF.
                                VMIXport.SendData("SET VMIX.SUB#" & strSubMaster & " Master_Gain=" & CStr(sngGain * 10) & vbCrLf, -1)
                            Else
                                VMIXport.SendData("SET VMIX.SUB#" & strSubMaster & ".IN#" & strInput & " Gain=" & CStr(sngGain * 10) & vbCrLf, -1)
                            End If
                            Exit For
                        End If
                    Next

                End If

            End If



        Catch ex As Exception
            ' Any failure, such as a tag part that CInt or CDbl cannot convert or an index outside
            ' the fader arrays, is replaced by a plain exception carrying only this handler's
            ' name.
            Throw (New Exception("Fader_GainChanged Error"))
        End Try

    End Sub

    ''' <summary>
    ''' Toggles a panel's on state: the panel is set to the opposite of the state it reported, that
    ''' result is stored in the host's fader data at the panel's FaderInfo.intID, and State=ON or
    ''' State=OFF goes to the host's port 4010 client.
    ''' </summary>
    Private Sub Fader_OnButtonPress(ByRef Fader As clsFaderPanel, ByVal boolCurrentState As Boolean)

        'THIS BRANCH IS BEING CHECKED FOR BY: clsFaderPanel.OnButton_Click

        Dim strArray() As String
        Dim VMIXport As clsTCPClient
        Dim strPFServer As String
        Dim strSubMaster As String
        Dim strInput As String
        Dim boolIsInInfo As Boolean
        Dim i As Integer, z As Integer
        Dim VMIXerInfo As New clsVMIXHost

        ' Any failure in this handler is swallowed with no message.
        Try

            strArray = Split(Fader.FaderInfo.strTag, "_")
            If UBound(strArray) > 1 Then

                'THIS IS WHERE I NEED TO STORE THE ON/OFF SETTING FOR RECALL
                For Each VMIXerInfo In arrVMIXHosts
                    ' In a single-line If both statements after Then belong to it, so Exit For
                    ' leaves VMIXerInfo on the matching host that the store below writes into.
                    If VMIXerInfo.strIP = strArray(0) Then boolIsInInfo = True : Exit For
                Next

                If boolIsInInfo Then
                    For i = 0 To UBound(arrFaders)
                        If arrFaders(i) Is Fader Then

                            strPFServer = strArray(0)
                            strSubMaster = Replace(strArray(1), "SUB", Nothing, 1, , vbTextCompare)
                            ' Text other than the Fader prefix is kept, so a Master part stays
                            ' Master and is skipped by the check below; master faders get no
                            ' on/off command.
                            strInput = Replace(strArray(2), "Fader", Nothing, 1, , vbTextCompare)

                            If LCase(strInput) <> "master" Then

                                ' The stored value and the command both come from the panel after
                                ' the toggle, so they match what the panel shows.
                                arrFaders(i).FaderOn = Not boolCurrentState
                                VMIXerInfo.arrFaderInfo(arrFaders(i).FaderInfo.intID).boolFaderOn = arrFaders(i).FaderOn

                                For Each VMIXport In arrLWCPPorts
                                    'TARGET THE VMIX UNIT (PORT 4010)
                                    If VMIXport.PortInfo.PortSettings = strArray(0) & "," & 4010 Then
                                        'SEND UP THE COMMAND
                                        If arrFaders(i).FaderOn = False Then
                                            VMIXport.SendData("SET VMIX.SUB#" & strSubMaster & ".IN#" & strInput & " State=OFF" & vbCrLf, -1)
                                        Else
                                            VMIXport.SendData("SET VMIX.SUB#" & strSubMaster & ".IN#" & strInput & " State=ON" & vbCrLf, -1)
                                        End If
                                        Exit For
                                    End If
                                Next

                            End If

                            Exit For
                        End If
                    Next
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Stores and sends a fade-up or fade-down time, with the same tag parsing, host lookup and
    ''' port matching as Fader_GainChanged; boolFadeUp picks sngFadeUp or sngFadeDown and TimeUp or
    ''' TimeDown.
    ''' </summary>
    Private Sub Fader_FadeTimeChanged(ByRef Fader As clsFaderPanel, ByVal boolFadeUp As Boolean, ByVal sngTime As Single)

        Dim strArray() As String
        Dim boolKnownFader As Boolean
        Dim i As Integer
        Dim strPFServer As String
        Dim strSubMaster As String
        Dim strInput As String
        Dim VMIXport As clsTCPClient
        Dim VMIXerInfo As clsVMIXHost

        Try
            'MAKE SURE THIS IS A KNOWN FADER
            For i = 0 To UBound(arrFaders)
                If arrFaders(i) Is Fader Then
                    boolKnownFader = True
                    Exit For
                End If
            Next

            If boolKnownFader = True Then

                'DETERMINE THE VMIXER (VMIX, VMIX SUB#)
                strArray = Split(Fader.FaderInfo.strTag, "_")
                If UBound(strArray) > 1 Then

                    strPFServer = strArray(0)
                    strSubMaster = Replace(strArray(1), "SUB", Nothing, 1, , vbTextCompare)

                    ' A Master tag part becomes input 0, which selects the submaster entry and the
                    ' submaster-level command.
                    If LCase(strArray(2)) = "master" Then
                        strInput = "0"
                    Else
                        strInput = Replace(strArray(2), "Fader", Nothing, 1, , vbTextCompare)
                    End If

                    For Each VMIXerInfo In arrVMIXHosts
                        If strPFServer = VMIXerInfo.strIP Then
                            ' Submaster 3's master writes arrSubMasterFaderInfo(2); submaster 3
                            ' input 4 writes arrFaderInfo((3 - 1) * 5 + (4 - 1)) =
                            ' arrFaderInfo(13).
                            If strInput = "0" Then
                                If boolFadeUp Then
                                    VMIXerInfo.arrSubMasterFaderInfo(CInt(strSubMaster) - 1).sngFadeUp = sngTime
                                Else
                                    VMIXerInfo.arrSubMasterFaderInfo(CInt(strSubMaster) - 1).sngFadeDown = sngTime
                                End If
                            Else
                                If boolFadeUp Then
                                    VMIXerInfo.arrFaderInfo(((CInt(strSubMaster) - 1) * 5) + (CInt(strInput) - 1)).sngFadeUp = sngTime
                                Else
                                    VMIXerInfo.arrFaderInfo(((CInt(strSubMaster) - 1) * 5) + (CInt(strInput) - 1)).sngFadeDown = sngTime
                                End If
                            End If
                            Exit For
                        End If
                    Next

                    'FOR EACH CLIENT
                    For Each VMIXport In arrLWCPPorts
                        'TARGET THE VMIX UNIT (PORT 4010)
                        If VMIXport.PortInfo.PortSettings = strArray(0) & "," & 4010 Then
                            'SEND UP THE COMMAND
                            If CDbl(strInput) = 0 Then
                                If boolFadeUp Then
                                    ' The #0.0 format gives at least one integer digit and exactly
                                    ' one decimal, so a time of 0.05 goes out as 0.5.
                                    VMIXport.SendData("SET VMIX.SUB#" & strSubMaster & " TimeUp=" & Format(sngTime * 10, "#0.0") & vbCrLf, -1)
                                Else
                                    VMIXport.SendData("SET VMIX.SUB#" & strSubMaster & " TimeDown=" & Format(sngTime * 10, "#0.0") & vbCrLf, -1)
                                End If
                            Else
                                If boolFadeUp Then
                                    ' Fade times go out scaled by ten with one decimal, so 1.25 is
                                    ' sent as "12.5", for submasters above as for inputs here.
                                    VMIXport.SendData("SET VMIX.SUB#" & strSubMaster & ".IN#" & strInput & " TimeUp=" & Format(sngTime * 10, "#0.0") & vbCrLf, -1)
                                Else
                                    VMIXport.SendData("SET VMIX.SUB#" & strSubMaster & ".IN#" & strInput & " TimeDown=" & Format(sngTime * 10, "#0.0") & vbCrLf, -1)
                                End If
                            End If
                            Exit For
                        End If
                    Next

                End If

            End If


        Catch ex As Exception
            ' As in Fader_GainChanged, the original error is replaced by a plain exception
            ' carrying only a name.
            Throw (New Exception("Fader_FaderTimeChanged Error"))
        End Try


    End Sub

    ''' <summary>
    ''' Copies the automation state a panel raised back onto that same panel; nothing is stored or
    ''' sent to the host.
    ''' </summary>
    Private Sub Automation_ButtonPress(ByRef Fader As clsFaderPanel, ByVal AutoButton As ClsFaderInfo.enmAutoState)

        'THIS BRANCH FROM: FEEDBACK FROM THE VMIXER

        Fader.AutoState = AutoButton

    End Sub

    ''' <summary>
    ''' Each tick sends SendPoll with the count plus one, so polls 1 to 16 go out a second apart.
    ''' The tick that finds the count at 16 resets it, sends poll 1 and sets a 60-second wait; after
    ''' that the count is 1, so poll 2 follows at one-second spacing and the cycle repeats.
    ''' </summary>
    Private Sub timLWCP_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timLWCP.Tick

        'SET THE TIMER TO STOP
        timLWCP.Enabled = False
        ' Disabling first and re-enabling after SendPoll restarts the countdown, so the chosen
        ' interval is measured from the end of this poll.
        If intLWCPPollCount = 16 Then
            intLWCPPollCount = 0
            'SET A NEW INTERVAL (1 minute)
            timLWCP.Interval = 60000
        Else
            'SET A NEW INTERVAL
            timLWCP.Interval = 1000
        End If

        ' POLL FADER DATA THAT IS ON-SCREEN
        Call SendPoll((intLWCPPollCount + 1), Nothing)

        'SET THE TIMER TO START AGAIN
        timLWCP.Enabled = True
        ' Advanced after the poll, so the stored count equals the number of the poll just sent.
        intLWCPPollCount = intLWCPPollCount + 1

    End Sub

    ''' <summary>
    ''' Sends the LWRP poll on every tick, with no burst or pause logic.
    ''' </summary>
    Private Sub timLWRP_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timLWRP.Tick
        Call SendLWRPPoll(Nothing)
    End Sub

    ''' <summary>
    ''' Ports open only once the window is shown, after the constructor has built the panels and
    ''' started the timers.
    ''' </summary>
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        Call OpenPorts()

    End Sub

    ''' <summary>
    ''' Fills a fresh MasterSettings with defaults: server settings, and for the first engine its
    ''' addresses, its main master and every submixer, submixer master and input marked visible with
    ''' LWCP and LWRP addresses. It then saves through StoreMasterSettings. It is Shared and touches
    ''' no form state.
    ''' </summary>
    Friend Shared Sub GenerateBootStrap()

        Dim evar As Integer, i As Integer
        Dim VMixSetting As clsStoreVMixer
        Dim VMIXFader As clsStoreFaderSettings

        MasterSettings = New clsStoreMasterSettings
        With MasterSettings
            .PathfinderPrimary = "127.0.0.1"
            .PathfinderSecondary = "127.0.0.1"
            .intPFSourceRouter = 1
            .intPFPort = 9500
            .PFUserName = "Admin"
            .PFPassword = "Admin"
            With .arrEngines(0)
                .strLWCPIP = "172.16.1.60" 'CHANNEL LIST PNL-CONSOLE
                .strLWRPIP = "172.16.1.60" 'CHANNEL LIST PNL-CONSOLE
                With .MainMaster
                    .boolIsVisible = True
                    .strFaderLWCPAddress = "VMIX.Main"
                    .strFaderLWRPAddress = "ICH_68"
                End With

                ' Addresses follow the loop indexes, with + binding tighter than &: submixer i = 2
                ' gets VMIX.SUB#3 and ICH_62, and its input evar = 3 gets VMIX.SUB#3.IN#4 and OCH_
                ' followed by 2 * 5 + 3 + 64 = 77.
                For i = .arrVMIXers.GetLowerBound(0) To .arrVMIXers.GetUpperBound(0)
                    VMixSetting = .arrVMIXers(i)
                    With VMixSetting
                        .boolIsVisible = True
                        With .VMIXMasterFader
                            .boolIsVisible = True
                            .strFaderLWCPAddress = "VMIX.SUB#" & i + 1
                            .strFaderLWRPAddress = "ICH_" & i + 60
                        End With
                        For evar = .arrVMIXInputFaders.GetLowerBound(0) To .arrVMIXInputFaders.GetUpperBound(0)
                            VMIXFader = .arrVMIXInputFaders(evar)
                            With VMIXFader
                                .boolIsVisible = True
                                .strFaderLWCPAddress = "VMIX.SUB#" & i + 1 & ".IN#" & evar + 1
                                .strFaderLWRPAddress = "OCH_" & i * 5 + evar + 64
                            End With
                        Next
                    End With
                Next
            End With
        End With
        Call StoreMasterSettings()

    End Sub

    ''' <summary>
    ''' Decides whether submixer intVMIXNum, 0-based, of the engine whose LWCP or LWRP address
    ''' equals strHostIP should be listed. It counts as active when any of inputs 0 to 4 or its
    ''' master is visible, but a submixer marked hidden returns False regardless. The first matching
    ''' engine decides; no match returns False, and any exception, such as an index outside
    ''' arrVMIXers, returns True.
    ''' </summary>
    Private Function IsVMIXERVisible(ByVal strHostIP As String, ByVal intVMIXNum As Integer) As Boolean

        'USE THIS FUNCTION TO SCREEN ALL THE FADERS ON THE HOST THAT ARE 
        'NOT NEEDED...BASED ON DIGIBOARD SOFTKEYS.  THE DATA WILL BE THERE
        'BUT THE FADERS WILL ALREADY SCREENED IN THE USER SETTINGS

        Dim boolVMIXActive As Boolean
        Dim VMixSetting As clsStoreVMixer
        Dim evar As Integer
        Dim engineSetting As clsStoreEngine
        Dim ex As Exception

        Try
            boolVMIXActive = False
            For Each engineSetting In MasterSettings.arrEngines
                If engineSetting.strLWCPIP = strHostIP Or engineSetting.strLWRPIP = strHostIP Then
                    VMixSetting = engineSetting.arrVMIXers(intVMIXNum)
                    boolVMIXActive = False
                    For evar = 0 To 4
                        If VMixSetting.arrVMIXInputFaders(evar).boolIsVisible = True Then
                            boolVMIXActive = True
                            Exit For
                        End If
                    Next
                    ' A visible master alone is enough, even with all five inputs hidden.
                    If VMixSetting.VMIXMasterFader.boolIsVisible = True Then boolVMIXActive = True
                    If VMixSetting.boolIsVisible = False Then
                        Return False
                    Else
                        Return boolVMIXActive
                    End If
                End If
            Next
            Return False
        Catch ex
            Return True
        End Try
        

    End Function

    ''' <summary>
    ''' Lays visible panels left to right with a 1-pixel gap and leaves hidden ones where they are,
    ''' then sizes the form. Six visible panels 60 wide give intPos = 6 * 61 = 366 and a width of
    ''' 366 + 60 + 74 = 500; height is panel 0's plus 30. Every arrFaders slot must hold a panel,
    ''' since each one's FaderInfo is read.
    ''' </summary>
    Private Sub PositionFaders()

        Dim intPos As Integer
        
        intPos = 0
        Dim FadePanel As clsFaderPanel

        For Each FadePanel In arrFaders
            If FadePanel.FaderInfo.boolIsVisisble = True Then
                FadePanel.Left = intPos
                intPos = intPos + FadePanel.Width + 1
            End If
        Next FadePanel

        Me.Height = arrFaders(0).Height + 30
        Me.Width = intPos + arrFaders(0).Width + 55 + 19
        Me.SplitMain.SplitterDistance = 170
    End Sub

    ''' <summary>
    ''' Centers PanelControls in Panel1; the Double from / is rounded when stored in Left, so widths
    ''' 170 and 100 give 35.
    ''' </summary>
    Private Sub SplitMain_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles SplitMain.SplitterMoved
        Me.PanelControls.Left = (Me.Panel1.Width - Me.PanelControls.Width) / 2

    End Sub

    ''' <summary>
    ''' Toggles edit mode. CancelEditBox runs first so text still open in the edit box is committed
    ''' before the mode changes. Leaving edit mode restores the view tree and, only when
    ''' boolEditChanged is set, saves the settings and resets the application. Entering it shows the
    ''' admin login to a non-admin only while prtPFServer is open; Show does not wait, so
    ''' SetEditParams builds the edit tree with boolIsAdmin as it is at that moment.
    ''' </summary>
    Private Sub butEdit_Click(sender As Object, e As EventArgs) Handles butEdit.Click

        'ASSUME WE ARE EDITING
        'APPLY --> REPAINT TREEVIEW WITH EDITS
        'EDIT --> REPAINT TREEVIEW WITH VALUES

        Dim ex As Exception

        Call CancelEditBox(False)

        Try

            If boolInEdit Then
                boolInEdit = False
                Call ClearEditParams()
                If boolEditChanged Then
                    boolEditChanged = False
                    Call StoreMasterSettings()
                    Call ResetApplication()
                End If
                ' ClearEditParams has already rebuilt the tree; this call rebuilds it again after
                ' any save and reset.
                Call SetTree(False, False)
            Else
                boolInEdit = True
                boolEditChanged = False
                If boolIsAdmin Then
                    'DO NOTHING
                Else
                    If prtPFServer.PortOpen Then
                        Call frmAdminLogin.Show()
                    End If
                End If
                Call SetEditParams()
            End If

        Catch ex

        End Try

    End Sub

    ''' <summary>
    ''' Records a checkbox change in MasterSettings. The node path looks like Engine   host\VMIX
    ''' Submixer 3\VMIXFader 2: the engine label's part after the three spaces gives the host, the
    ''' submixer's last word 3 gives index 2, and the fader's last word 2 gives input index 1, while
    ''' Master selects the master fader. Only a real change sets boolEditChanged.
    ''' </summary>
    Private Sub ElementTree_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles ElementTree.AfterCheck

        'THE NODE ALREADY CHANGED

        Dim strEngineNum(), arrPath(), arrSingleInstance() As String
        Dim intVMIXNum, intVMIXInputNum As Integer
        Dim engineSetting As clsStoreEngine
        Dim strEngine As String
        Dim strSubMaster As String
        Dim strFader As String
        Dim strIP As String
        Dim ex As Exception

        Try

            strEngine = Nothing
            strSubMaster = Nothing
            strFader = Nothing
            strIP = Nothing
            intVMIXInputNum = -1
            intVMIXNum = -1

            ' Skipped while boolInitSet is set, so checks assigned while building the tree are not
            ' read back as edits.
            If Not boolInitSet Then
                arrPath = Split(e.Node.FullPath, "\")
                ' A checked engine node has a one-part path and changes nothing.
                If arrPath.GetUpperBound(0) > 0 Then
                    strEngine = arrPath(0)
                    strSubMaster = arrPath(1)
                    If arrPath.GetUpperBound(0) > 1 Then strFader = arrPath(2)

                    strEngineNum = Split(strEngine, "   ")
                    ' The engine label must split into exactly name and address; the server
                    ' settings branch label has no three-space separator, so its nodes stop here.
                    If strEngineNum.GetUpperBound(0) = 1 Then
                        strIP = Trim(strEngineNum(1))
                        For Each engineSetting In MasterSettings.arrEngines
                            If engineSetting.strLWCPIP = strIP Then
                                If strSubMaster = Nothing Then
                                    'NO CHANGE
                                Else
                                    arrSingleInstance = Split(strSubMaster, " ")
                                    If IsNumeric(arrSingleInstance(arrSingleInstance.GetUpperBound(0))) Then
                                        'GET THE SUBMASTER NUMBER
                                        intVMIXNum = arrSingleInstance(arrSingleInstance.GetUpperBound(0)) - 1
                                        If strFader = Nothing Then
                                            'THE SUBMASTER IS TO GO AWAY
                                            If intVMIXNum <= engineSetting.arrVMIXers.GetUpperBound(0) Then
                                                ' Indexes are checked against the stored arrays
                                                ' before use; numbers beyond them are ignored.
                                                With engineSetting.arrVMIXers(intVMIXNum)
                                                    If .boolIsVisible = e.Node.Checked Then
                                                        'NO CHANGE
                                                    Else
                                                        .boolIsVisible = e.Node.Checked
                                                        boolEditChanged = True
                                                    End If
                                                End With
                                            End If
                                        Else
                                            arrSingleInstance = Split(strFader, " ")
                                            If IsNumeric(arrSingleInstance(arrSingleInstance.GetUpperBound(0))) Then
                                                'GET THE FADER NUMBER
                                                intVMIXInputNum = arrSingleInstance(arrSingleInstance.GetUpperBound(0)) - 1
                                                If intVMIXNum <= engineSetting.arrVMIXers.GetUpperBound(0) Then
                                                    With engineSetting.arrVMIXers(intVMIXNum)
                                                        If intVMIXInputNum <= .arrVMIXInputFaders.GetUpperBound(0) Then
                                                            If .arrVMIXInputFaders(intVMIXInputNum).boolIsVisible = e.Node.Checked Then
                                                                'NO CHANGE
                                                            Else
                                                                .arrVMIXInputFaders(intVMIXInputNum).boolIsVisible = e.Node.Checked
                                                                boolEditChanged = True
                                                            End If
                                                        End If
                                                    End With
                                                End If
                                            ElseIf arrSingleInstance(arrSingleInstance.GetUpperBound(0)) = "Master" Then
                                                'MUST BE A MASTER FADER
                                                If intVMIXNum <= engineSetting.arrVMIXers.GetUpperBound(0) Then
                                                    With engineSetting.arrVMIXers(intVMIXNum)
                                                        If .VMIXMasterFader.boolIsVisible = e.Node.Checked Then
                                                            'NO CHANGE
                                                        Else
                                                            .VMIXMasterFader.boolIsVisible = e.Node.Checked
                                                            boolEditChanged = True
                                                        End If
                                                    End With
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                ' Only the first engine whose LWCP address matches is considered.
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If

        Catch ex

        End Try

    End Sub

    ''' <summary>
    ''' Commits any open edit, then acts on the selected node. In edit mode, the server address,
    ''' user name, password, router and engine nodes open the edit box with the value after the
    ''' three-space separator; the PFSServerIP parent does not start with PFServer and is not
    ''' editable. Outside edit mode a tag such as host_Sub3 binds panels 0 to 4 to that host's
    ''' arrFaderInfo 10 to 14 and panel 5 to submaster entry 2, sends poll 3, sets each panel's
    ''' visibility and repositions them.
    ''' </summary>
    Private Sub ElementTree_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles ElementTree.AfterSelect

        If Me.EditBox.Visible Then Call CancelEditBox(False)

        Dim strArray() As String, strFader As String, intFaderStart, intFaderNum, intFaderID As Integer
        Dim VMIXerInfo As clsVMIXHost
        Dim ex As Exception

        Try
            If e.Node.Tag Is Nothing Then Exit Sub
            If boolInEdit Then
                If e.Node.Tag.ToString.StartsWith("PFServer") Then
                    strPreEdit = e.Node.Text
                    strArray = Split(e.Node.Text, "   ")
                    If UBound(strArray) > 0 Then
                        Me.EditNode(e.Node, strArray(1))
                    Else
                        Me.EditNode(e.Node, Nothing)
                    End If

                ElseIf e.Node.Tag = "PFSUserName" Or e.Node.Tag = "PFSPassword" Or e.Node.Tag = "PFRouterNum" Then
                    strPreEdit = e.Node.Text
                    strArray = Split(e.Node.Text, "   ")
                    If UBound(strArray) > 0 Then
                        Me.EditNode(e.Node, strArray(1))
                    Else
                        Me.EditNode(e.Node, Nothing)
                    End If

                ElseIf e.Node.Tag.ToString.StartsWith("MainEngine_") Then
                    strPreEdit = e.Node.Text
                    strArray = Split(e.Node.Text, "   ")
                    If UBound(strArray) > 0 Then
                        Me.EditNode(e.Node, strArray(1))
                    Else
                        Me.EditNode(e.Node, Nothing)
                    End If
                End If
            Else
                'SET THE MAX TOTAL FADERS FOR NON-EDIT, SO THAT BASED ON THE NUMBER OF SUBMASTERS IN THE VMIXER,
                'THE NUMBER OF FADERS ON SCREEN WILL BE ACCORDING
                strArray = Split(e.Node.Tag.ToString, "_") 'VMIX_SUB1 (SELECTED NODE)
                ' A tag with no underscore, or a host not found in arrVMIXHosts, leaves the panels
                ' bound as they were and only repositions them.
                If UBound(strArray) > 0 Then
                    For Each VMIXerInfo In arrVMIXHosts
                        'IF SELECTED ENGINE CONTAINS AN INSTANCE OF THE VMIXER--
                        'THIS ISN'T NECESSARY UNLESS THERE IS AN OVERLOAD OF INSTANCES FROM MULTIPLE VMIXERS
                        If VMIXerInfo.strIP = strArray(0) Then
                            ' Each submixer owns five consecutive entries of arrFaderInfo, so the
                            ' start is (n - 1) * 5; a name outside sub1 to sub16 leaves the start
                            ' at 0.
                            Select Case LCase(strArray(1))
                                Case "sub1"
                                    intFaderStart = 0
                                Case "sub2"
                                    intFaderStart = 5
                                Case "sub3"
                                    intFaderStart = 10
                                Case "sub4"
                                    intFaderStart = 15
                                Case "sub5"
                                    intFaderStart = 20
                                Case "sub6"
                                    intFaderStart = 25
                                Case "sub7"
                                    intFaderStart = 30
                                Case "sub8"
                                    intFaderStart = 35
                                Case "sub9"
                                    intFaderStart = 40
                                Case "sub10"
                                    intFaderStart = 45
                                Case "sub11"
                                    intFaderStart = 50
                                Case "sub12"
                                    intFaderStart = 55
                                Case "sub13"
                                    intFaderStart = 60
                                Case "sub14"
                                    intFaderStart = 65
                                Case "sub15"
                                    intFaderStart = 70
                                Case "sub16"
                                    intFaderStart = 75
                            End Select

                            If Len(e.Node.Tag) > 4 Then
                                intFaderNum = 0
                                For intFaderID = intFaderStart To intFaderStart + 4
                                    ' The panels stay the same objects and only their FaderInfo
                                    ' changes, so the handlers wired in the constructor keep
                                    ' working.
                                    arrFaders(intFaderID - intFaderStart).FaderInfo = VMIXerInfo.arrFaderInfo(intFaderID)
                                Next
                                strFader = strArray(1)
                                ' Substring(3) drops the Sub prefix, so Sub3 gives 3, submaster
                                ' entry 2 and SendPoll(3), the same 1-based numbering the LWCP
                                ' timer passes.
                                If strFader.Length > 3 Then
                                    If IsNumeric(strFader.Substring(3)) Then
                                        intFaderID = CInt(strFader.Substring(3))
                                        arrFaders(5).FaderInfo = VMIXerInfo.arrSubMasterFaderInfo(intFaderID - 1)
                                        SendPoll(intFaderID, Nothing)
                                    End If
                                End If
                            End If
                            ' Visibility follows each panel's newly bound FaderInfo, before
                            ' PositionFaders packs the visible ones.
                            For intFaderID = arrFaders.GetLowerBound(0) To arrFaders.GetUpperBound(0)
                                If arrFaders(intFaderID).FaderInfo.boolIsVisisble = False Then
                                    arrFaders(intFaderID).Visible = False
                                Else
                                    arrFaders(intFaderID).Visible = True
                                End If
                            Next
                            Exit For
                        End If
                    Next

                End If
                Call PositionFaders()
            End If

        Catch ex

        End Try

    End Sub

    ''' <summary>
    ''' Builds the edit-mode tree: SetTree with every submixer and fader plus checks, then a server
    ''' settings branch whose child labels use the Label   value form that AfterSelect and
    ''' CancelEditBox split on three spaces. The router node is added only for admins. Each node's
    ''' Tag is the name CancelEditBox switches on.
    ''' </summary>
    Friend Sub SetEditParams()

        Dim tnSub, tnObj As Windows.Forms.TreeNode

        Try

            If boolInEdit Then
                boolInitSet = True
                butEdit.Text = "Apply"

                Call SetTree(True, True)
                ' SetTree's Finally clears boolInitSet, so it is set again before the server nodes
                ' are added.
                boolInitSet = True

                tnSub = ElementTree.Nodes.Add("PFSServerIP", "PathfinderPC Server")
                tnSub.Tag = "PFSServerIP"

                'PRIMARY
                tnObj = tnSub.Nodes.Add("PFServerPrimary", "Primary" & "   " & MasterSettings.PathfinderPrimary)
                tnObj.Tag = "PFServerPrimary"

                'SECONDARY
                tnObj = tnSub.Nodes.Add("PFServerSecondary", "Backup" & "   " & MasterSettings.PathfinderSecondary)
                tnObj.Tag = "PFServerSecondary"

                'USERNAME
                tnObj = tnSub.Nodes.Add("PFSUserName", "Username" & "   " & MasterSettings.PFUserName)
                tnObj.Tag = "PFSUserName"

                'PASSWORD
                tnObj = tnSub.Nodes.Add("PFSPassword", "Password" & "   " & MasterSettings.PFPassword)
                tnObj.Tag = "PFSPassword"

                If boolIsAdmin Then
                    'SWITCHER ROUTER NUMBER
                    tnObj = tnSub.Nodes.Add("PFRouterNum", "Router" & "   " & MasterSettings.intPFSourceRouter)
                    tnObj.Tag = "PFRouterNum"
                End If

                tnSub.Expand()
            End If

        Catch ex As Exception

        Finally
            ' Cleared even after a failure, so later user checks are still recorded.
            boolInitSet = False
        End Try

    End Sub

    ''' <summary>
    ''' Only acts once boolInEdit has been cleared, restoring the Edit label and the view tree.
    ''' </summary>
    Friend Sub ClearEditParams()

        Try
            If boolInEdit = False Then
                butEdit.Text = "Edit"
                Call SetTree(False, False)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the tree from MasterSettings. boolViewAll lists all sixteen submixers of each
    ''' engine, each with five input nodes and a master node; otherwise only submixers
    ''' IsVMIXERVisible accepts, without children. boolShowChecks sets each submixer's check from
    ''' that visibility. A non-admin in edit mode gets no engine nodes, leaving only the server
    ''' branch SetEditParams adds. The first submixer added across all engines becomes the selected
    ''' node.
    ''' </summary>
    Friend Sub SetTree(ByVal boolViewAll As Boolean, ByVal boolShowChecks As Boolean)

        Dim VMIXerObjFaders, VMIXerObjVMIXer, VMIXerObjSubmix As TreeNode
        Dim engineSetting As clsStoreEngine
        Dim boolFirst As Boolean, VMIXerVisible As Boolean
        Dim intVMIXer, i, intVMIX As Integer
        Dim boolIsRead As Boolean
        Dim ex As Exception

        Try
            boolInitSet = True

            ElementTree.Nodes.Clear()
            If boolShowChecks Then
                ElementTree.StateImageList = TreeImageList
            Else
                ElementTree.CheckBoxes = False

            End If

            boolIsRead = False
            If boolIsAdmin = False And boolInEdit Then
                boolIsRead = True
            End If

            If boolIsRead = False Then
                boolFirst = False
                For Each engineSetting In MasterSettings.arrEngines
                    VMIXerObjFaders = ElementTree.Nodes.Add(engineSetting.strLWCPIP & "_Main", GetEngineName(engineSetting.strLWCPIP) & "   " & engineSetting.strLWCPIP)
                    VMIXerObjFaders.Tag = "MainEngine_" & engineSetting.strLWCPIP

                    ' Submixer numbers here are 1-based while IsVMIXERVisible and arrVMIXers take
                    ' 0-based indexes, hence intVMIXer - 1.
                    For intVMIXer = 1 To 16 'NORMAL MAX IS 16 PER VMIX
                        VMIXerVisible = IsVMIXERVisible(engineSetting.strLWCPIP, intVMIXer - 1)
                        If VMIXerVisible = True Or boolViewAll = True Then
                            'VMIXER
                            VMIXerObjVMIXer = VMIXerObjFaders.Nodes.Add("VMIX Submixer " & intVMIXer)
                            If boolShowChecks Then
                                If VMIXerVisible = False Then
                                    VMIXerObjVMIXer.Checked = False
                                Else
                                    VMIXerObjVMIXer.Checked = True
                                End If
                            End If
                            ' Tags set here are what other handlers parse: host_SubN for
                            ' submixers, MainEngine_host for engines, VMIXFader_N and
                            ' VMIXFader_Master_N for fader nodes.
                            VMIXerObjVMIXer.Tag = engineSetting.strLWCPIP & "_Sub" & intVMIXer
                            If boolViewAll Then
                                For intVMIX = 1 To 5 'NORMAL MAX IS 5
                                    'INDIVIDUAL FADERS
                                    VMIXerObjSubmix = VMIXerObjVMIXer.Nodes.Add("VMIXFader " & intVMIX)
                                    VMIXerObjSubmix.Tag = "VMIXFader_" & intVMIX
                                    ' Fader node checks come from stored visibility whether or not
                                    ' boolShowChecks is set.
                                    If engineSetting.arrVMIXers(intVMIXer - 1).arrVMIXInputFaders(intVMIX - 1).boolIsVisible = True Then
                                        VMIXerObjSubmix.Checked = True
                                    Else
                                        VMIXerObjSubmix.Checked = False
                                    End If
                                Next

                                VMIXerObjSubmix = VMIXerObjVMIXer.Nodes.Add("VMIXFader Master")
                                VMIXerObjSubmix.Tag = "VMIXFader_Master_" & intVMIXer
                                If engineSetting.arrVMIXers(intVMIXer - 1).VMIXMasterFader.boolIsVisible = True Then
                                    VMIXerObjSubmix.Checked = True
                                Else
                                    VMIXerObjSubmix.Checked = False
                                End If
                            End If
                            ' Only the first submixer added is selected; that selection is what
                            ' AfterSelect uses to bind the fader panels.
                            If boolFirst = False Then
                                Me.ElementTree.SelectedNode = VMIXerObjVMIXer
                                boolFirst = True
                            End If
                        End If 'IF SUBMIXER IS VISIBLE
                    Next 'NEXT intVMIXer
                Next
            End If

        Catch ex

        Finally
            boolInitSet = False
        End Try

    End Sub

    ''' <summary>
    ''' Parses a node path of the form Name   host\...N: the part after the three spaces up to the
    ''' first backslash is the host, and only the last character is the submixer number. Engine
    ''' host\VMIX Submixer 3 returns arrVMIXers(2).boolIsVisible; Submixer 10 reads as 0 and returns
    ''' False, and Submixer 12 reads as 2. A missing separator or backslash, an unknown host or a
    ''' number past arrVMIXers all return False, the last two by falling out of the function.
    ''' </summary>
    Private Function IsVMIXVisible(ByVal strNodePath As String) As Boolean

        'USE THIS TO SCREEN ALL THE FADERS FROM BEING VIEWED
        'THAT ARE NO NECESSARY TO DISPLAY.. AS DEFINED IN THE 
        'VIEW MODE.

        'THE FADERS ARE BASED ON THE NUMBER OF SUBMASTERS WITHIN A VMIXER

        Dim strLineArray(), strPathArray(), strTarget As String
        Dim strText, strValue As String
        Dim intVMIXNum As Integer
        Dim VMIXSetting As clsStoreEngine
        Dim P As Integer


        strText = Nothing
        ' strValue holds the text 0 until a numeric last character replaces it, so a non-numeric
        ' ending returns False.
        strValue = 0

        If strNodePath = Nothing Then
            Return False 'NOTHING TO ANALYZE
        Else
            'GET WHAT WE WANT
            strLineArray = Split(strNodePath, "   ") 'DEVICE & IP
            If strLineArray.GetUpperBound(0) = 1 Then
                strPathArray = Split(strLineArray(1), "\") 'PATH
                If strPathArray.GetUpperBound(0) > 0 Then
                    'DATA HERE SHOULD ALWAYS BE THE ENGINE IP
                    strText = Trim(strPathArray(0))
                End If
            End If

            strTarget = Trim(strNodePath.Substring(strNodePath.Length - 1))

            If IsNumeric(strTarget) Then strValue = CInt(strTarget)

            If strText = Nothing Or CDbl(strValue) <= 0 Then
                Return False
            Else
                For P = 0 To MasterSettings.arrEngines.Length - 1
                    VMIXSetting = MasterSettings.arrEngines(P)
                    If VMIXSetting.strLWCPIP = strText Then
                        If CDbl(strValue) - 1 <= VMIXSetting.arrVMIXers.GetUpperBound(0) Then
                            'ALWAYS RETURN AS IF SUBMIXER IS VISIBLE AS THE BASIS OF THE FADERS VISIBLE
                            Return VMIXSetting.arrVMIXers(CInt(strValue) - 1).boolIsVisible
                        Else
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

    End Function

    ''' <summary>
    ''' This handler and BeforeExpand mark the next node click as coming from the expander, so
    ''' NodeMouseClick swallows it instead of toggling a check.
    ''' </summary>
    Private Sub ElementTree_BeforeCollapse(sender As Object, e As TreeViewCancelEventArgs) Handles ElementTree.BeforeCollapse
        boolExpandInProg = True
    End Sub

    Private Sub ElementTree_BeforeExpand(sender As Object, e As TreeViewCancelEventArgs) Handles ElementTree.BeforeExpand
        boolExpandInProg = True
    End Sub

    ''' <summary>
    ''' In edit mode only, a click on a submixer node flips its check and copies the new state to
    ''' every child fader node, and a click on a fader node flips just that node; each change raises
    ''' AfterCheck, which records it in MasterSettings. The first click after an expand or collapse
    ''' only clears boolExpandInProg. The server nodes' tags contain neither Sub nor VMIXFader_, so
    ''' clicks on them do nothing here.
    ''' </summary>
    Private Sub ElementTree_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles ElementTree.NodeMouseClick

        Dim i As Integer

        If boolExpandInProg Then
            boolExpandInProg = False
        ElseIf boolInEdit = False Then 'EXIT THE MODULE
            'NO ACTION
        ElseIf e.Node.Tag.ToString.Contains("Sub") Then
            e.Node.Checked = Not e.Node.Checked
            For i = 0 To e.Node.Nodes.Count - 1
                e.Node.Nodes(i).Checked = e.Node.Checked
            Next
        ElseIf e.Node.Tag.ToString.Contains("VMIXFader_") Then
            e.Node.Checked = Not e.Node.Checked
        End If

    End Sub

    ''' <summary>
    ''' Lays the shared edit box over the node's bounds, one pixel higher and two pixels shorter,
    ''' fills it with strValue and focuses it; SelectedNode records the node so CancelEditBox knows
    ''' what to commit.
    ''' </summary>
    Private Sub EditNode(ByRef SelNode As TreeNode, ByVal strValue As String)

        'DISPLAY THE EDIT BOX, THEN "EDIT" THE NODE.
        SelectedNode = SelNode
        With Me.EditBox
            .Left = SelNode.Bounds.Left
            .Top = SelNode.Bounds.Top - 1
            .Width = SelNode.Bounds.Width
            .Height = SelNode.Bounds.Height - 2
            .Text = strValue
            .Show()
            .Focus()
        End With

    End Sub

    ''' <summary>
    ''' Hides the edit box and, unless boolCancel is set, commits its text into the selected node
    ''' and MasterSettings. Each case rebuilds the label as Label   value or restores strPreEdit
    ''' when input is rejected, and a setting is written, with boolEditChanged set, only when the
    ''' label ends up different from strPreEdit. Escape passes True, so label and settings stay as
    ''' they were.
    ''' </summary>
    Private Sub CancelEditBox(ByVal boolCancel As Boolean)

        Dim strValue As String
        Dim ex As Exception

        Me.EditBox.Visible = False
        If boolCancel Then
            'DO NOTHING...JUST END IT.
        Else
            ' Errors while committing are swallowed, leaving the label and settings as far as they
            ' got.
            Try
                If SelectedNode IsNot Nothing Then
                    Select Case SelectedNode.Tag
                        Case "PFServerPrimary", "PFServerSecondary"
                            ' strValue starts as the old label but is written to the settings only
                            ' when the label changed, which needs an address IsIPAddress accepted.
                            strValue = strPreEdit
                            If IsIPAddress(Me.EditBox.Text) Then
                                strValue = Me.EditBox.Text
                                If Trim(Me.EditBox.Text) = Nothing Then
                                    Me.SelectedNode.Text = strPreEdit
                                Else
                                    Select Case SelectedNode.Tag
                                        Case "PFServerPrimary"
                                            Me.SelectedNode.Text = "Primary" & "   " & Me.EditBox.Text
                                        Case "PFServerSecondary"
                                            Me.SelectedNode.Text = "Backup" & "   " & Me.EditBox.Text
                                    End Select
                                End If
                            Else
                                Me.SelectedNode.Text = strPreEdit
                            End If
                            If Not Me.SelectedNode.Text = strPreEdit Then
                                boolEditChanged = True
                                Select Case Me.SelectedNode.Tag
                                    Case "PFServerPrimary"
                                        MasterSettings.PathfinderPrimary = strValue
                                    Case "PFServerSecondary"
                                        MasterSettings.PathfinderSecondary = strValue
                                End Select
                            End If

                        Case "PFSUserName"
                            strValue = Me.EditBox.Text
                            ' A blank or all-space entry restores the old label, so an empty user
                            ' name is never stored.
                            If Trim(Me.EditBox.Text) = Nothing Then
                                Me.SelectedNode.Text = strPreEdit
                            Else
                                Me.SelectedNode.Text = "Username" & "   " & Me.EditBox.Text
                            End If
                            If Not Me.SelectedNode.Text = strPreEdit Then
                                boolEditChanged = True
                                MasterSettings.PFUserName = strValue
                            End If

                        Case "PFSPassword"
                            strValue = Me.EditBox.Text
                            If Trim(Me.EditBox.Text) = Nothing Then
                                Me.SelectedNode.Text = strPreEdit
                            Else
                                Me.SelectedNode.Text = "Password" & "   " & Me.EditBox.Text
                            End If
                            If Not Me.SelectedNode.Text = strPreEdit Then
                                boolEditChanged = True
                                MasterSettings.PFPassword = strValue
                            End If

                        Case "PFRouterNum"
                            ' Non-numeric text restores the old label here and is passed over
                            ' again below, so only numeric text reaches intPFSourceRouter,
                            ' converted implicitly.
                            If Not IsNumeric(Me.EditBox.Text) Then
                                Me.SelectedNode.Text = strPreEdit
                            End If

                            strValue = Me.EditBox.Text
                            If Trim(Me.EditBox.Text) = Nothing Then
                                Me.SelectedNode.Text = strPreEdit
                            Else
                                If IsNumeric(Me.EditBox.Text) Then
                                    Me.SelectedNode.Text = "Router" & "   " & Me.EditBox.Text
                                End If

                            End If
                            If Not Me.SelectedNode.Text = strPreEdit Then
                                boolEditChanged = True
                                If IsNumeric(strValue) Then
                                    MasterSettings.intPFSourceRouter = strValue
                                End If
                            End If

                        Case Else
                            ' The label takes the name GetEngineName finds for the new address,
                            ' falling back to Engine.
                            If SelectedNode.Tag.ToString.StartsWith("MainEngine_") Then
                                If IsIPAddress(EditBox.Text) Then
                                    strValue = EditBox.Text
                                    Me.SelectedNode.Text = GetEngineName(EditBox.Text) & "   " & EditBox.Text
                                    If Not Me.SelectedNode.Text = strPreEdit Then
                                        boolEditChanged = True
                                        ' The new address goes to the engine named in the node tag,
                                        ' for both the LWCP and the LWRP address.
                                        For intEng As Integer = 0 To MasterSettings.arrEngines.Length - 1
                                            ' The lookup compares the tag's text after
                                            ' MainEngine_, so retagging the node with the new
                                            ' address, as in MainEngine_b after editing a to b,
                                            ' lets a later edit of the same node find this engine
                                            ' again.
                                            If MasterSettings.arrEngines(intEng).strLWCPIP = SelectedNode.Tag.ToString.Substring("MainEngine_".Length) Then
                                                MasterSettings.arrEngines(intEng).strLWCPIP = strValue
                                                MasterSettings.arrEngines(intEng).strLWRPIP = strValue
                                                SelectedNode.Tag = "MainEngine_" & strValue
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            End If

                    End Select
                End If

            Catch ex

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Enter commits and Escape discards; other keys are typed into the box as usual.
    ''' </summary>
    Private Sub EditBox_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles EditBox.KeyPress
        Select Case e.KeyChar
            Case Chr(13) 'ENTER HIT
                Call CancelEditBox(False)
            Case Chr(27) 'ESC HIT
                Call CancelEditBox(True)
        End Select

    End Sub


    ''' <summary>
    ''' Finds an engine's display name by matching strEngineIP in arrVMIXHosts; the first match
    ''' wins, and a blank name, no match or an error all give Engine. Tree labels join this name to
    ''' the address with three spaces, which AfterCheck and AfterSelect later split on.
    ''' </summary>
    Private Function GetEngineName(ByVal IPAddress As String) As String

        Dim VMIXerInfo As clsVMIXHost
        Dim ex As Exception

        Try

            For Each VMIXerInfo In arrVMIXHosts
                If VMIXerInfo.strEngineIP = IPAddress Then
                    If VMIXerInfo.strEngineHostName = Nothing Then
                        Return "Engine"
                    Else
                        Return VMIXerInfo.strEngineHostName
                    End If
                End If
            Next
            Return "Engine"

        Catch ex
            Return "Engine"
        End Try

    End Function

End Class

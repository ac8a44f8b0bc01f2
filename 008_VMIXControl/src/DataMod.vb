Partial Module DataMod

    Friend Interface IPort
        Event DataReceived(ByVal strData As String, ByVal lngPortID As Long, ByVal lngSubID As Long)
        Event PortStateChanged(ByVal strState As String, ByVal lngPortID As Long)
        Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)
    End Interface

    ''' <summary>
    ''' TCP clients for the LWCP links. LWCPPortDataReceived uses the incoming lngPortID as an index
    ''' into this array and into arrLWCPData, and ProcessLWCPCommand indexes it again by
    ''' PortInfo.PortID. Each client's PortID must therefore equal its array position.
    ''' </summary>
    Friend arrLWCPPorts() As clsTCPClient
    ''' <summary>
    ''' One receive buffer per LWCP port, at the same index as its client. Between DataReceived
    ''' calls it holds only the trailing text that has not yet ended in CRLF.
    ''' </summary>
    Friend arrLWCPData() As System.Text.StringBuilder
    ''' <summary>
    ''' TCP clients for the LWRP links. SendLWRPPoll pairs each one with a host by comparing its
    ''' PortSettings to the host's strEngineIP followed by ",93".
    ''' </summary>
    Friend arrLWRPPorts() As clsTCPClient
    Friend arrLWRPData() As System.Text.StringBuilder
    ''' <summary>
    ''' Each host has two addresses. strIP plus ",4010" must equal the PortSettings of an LWCP
    ''' client. strEngineIP plus ",93" must equal the PortSettings of an LWRP client. The host also
    ''' owns the input and submaster fader info arrays that incoming values are written into.
    ''' </summary>
    Friend arrVMIXHosts() As clsVMIXHost

    ''' <summary>
    ''' The upper bound is 5, so there are six panel slots. The tag-matching loops read
    ''' Fader.FaderInfo for every slot. An empty slot would throw there and end the enclosing Try
    ''' early.
    ''' </summary>
    Friend arrFaders(5) As clsFaderPanel

    ''' <summary>
    ''' Client for the PF server connection. OpenPorts opens it, and RollServerTimer_Tick swaps its
    ''' PortSettings between the primary and secondary server.
    ''' </summary>
    Friend prtPFServer As clsTCPClient
    ''' <summary>
    ''' Holds the unfinished tail of PF server data between calls. Transactions are ended by
    ''' "&gt;&gt;".
    ''' </summary>
    Friend PFPortData As System.Text.StringBuilder

    ''' <summary>
    ''' Port numbers are joined to a host IP as "IP,port". The result is compared as text against
    ''' PortInfo.PortSettings, so the format must match exactly.
    ''' </summary>
    Friend Const LWCPPORT As Integer = 4010
    Friend Const LWRPPORT As Integer = 93
    Friend Const PFSCLIENTPORT As Integer = 5200

    Friend THEADER As String = Chr(253) & Chr(253)
    Friend TTAILER As String = Chr(254) & Chr(254)
    Friend Const NULLXY As String = "00000000"
    Friend Const NULLBAYXY As String = "000000000000"

    Friend MasterSettings As New clsStoreMasterSettings
    Public strApplicationPath As String
    ''' <summary>
    ''' Reset to 0 by LWCPPortStateChanged when an LWCP port connects while the form's timLWCP is
    ''' running.
    ''' </summary>
    Friend intLWCPPollCount As Integer = 0

    Friend Const VMIXCOUNT As Integer = 16
    ''' <summary>
    ''' Inputs per submixer. SendPoll polls IN#1 to IN#5 from this constant. The index formula in
    ''' ProcessLWCPCommand uses a literal 5 that must stay equal to it.
    ''' </summary>
    Friend Const VMIXFADERCOUNT As Integer = 5
    Friend Const ENGINECOUNT As Integer = 1
    Friend Const FADERINFOTOPCOUNT As Integer = 79
    Friend Const MASTERFADERTOPCOUNT As Integer = 15

    ''' <summary>
    ''' Tables filled from the PF server's lists. RouterList has 6 columns: column 1 is the router
    ''' number and column 4 its type text. Each table has a matching version string, taken from the
    ''' last word of the list header.
    ''' </summary>
    Friend RouterList As New clsSATable
    Friend RouterListVersion As String
    Friend SourceNames As New clsSATable
    Friend SourceNamesVersion As String
    Friend SourceAddresses As New clsSATable
    Friend SourceAddressesVersion As String
    Friend SourceAddressesVirtual As New clsSATable
    Friend SourceAddressesVirtualVersion As String
    ''' <summary>
    ''' Router number from column 1 of the first RouterList row whose type is "AxiaAudio".
    ''' GotRouterList sets it.
    ''' </summary>
    Friend lngAxiaAudioRouter As Long

    ''' <summary>
    ''' Distinct 8-character points read from the virtual router's address table. The first 4
    ''' characters are the router number in hex and the last 4 the source number in hex.
    ''' </summary>
    Friend VirtualPointList As New ArrayList

    ''' <summary>
    ''' Staging table for the address rows of a real router when the configured source router is
    ''' virtual. SetLimitedSources copies only the rows it needs into SourceAddresses.
    ''' </summary>
    Private TempHolderAddresses As New clsSATable

    Private MasterForm As Form1
    ''' <summary>
    ''' True only while ResetApplication runs. The Finally block clears it even if a step throws.
    ''' </summary>
    Friend boolIsResetting As Boolean

    Friend boolInEdit, boolIsAdmin, boolLoggedIn As Boolean
    ''' <summary>
    ''' One-shot delay timer. Its Tick stops it first and then calls OpenPorts.
    ''' </summary>
    Friend WithEvents timReOpen As New Timer
    Private LicFailForm As frmLicenseFail
    ''' <summary>
    ''' Ticks once per second after a login whose license text is not accepted. Each tick lowers
    ''' licFailCountDown by one, so the application ends on the 30th tick.
    ''' </summary>
    Private WithEvents LicFailTimer As New Timer
    Private licFailCountDown As Integer = 30

    ''' <summary>
    ''' Server fail-over timer. Its Tick closes the PF port, switches between the primary and
    ''' secondary server, and reopens through timReOpen. Any PF data arriving in AnalyzePFSData
    ''' disables it, so it fires only when the server stays silent.
    ''' </summary>
    Private WithEvents RollServerTimer As New Timer
    ''' <summary>
    ''' Counts SendLWRPPoll calls from 0 to 299 and then wraps. Only when it is 0 do the polls add
    ''' the "IP" and "DST" requests. LWRPPortStateChanged resets it so a fresh connection gets them
    ''' at once.
    ''' </summary>
    Private lngLWRPPollCounter As Long

    ''' <summary>
    ''' Set by GotRouterList from the type of MasterSettings.intPFSourceRouter in RouterList. It
    ''' stays enmRTRTypNotInitialized if that router is not listed.
    ''' </summary>
    Friend SelectedRouterType As enmSelectedRouterType = enmSelectedRouterType.enmRTRTypNotInitialized

    Friend Enum enmSelectedRouterType
        enmRTRTypNotInitialized = 0
        enmRTRTypAxiaAudio = 1
        enmRTRTypVirtual = 2
        enmRTRTypOther = 3
    End Enum

    ''' <summary>
    ''' Entry point. The Form1 instance becomes MasterForm, which every handler below uses for
    ''' Invoke checks and for its status controls. It must exist before any port event fires.
    ''' </summary>
    Public Sub Main()
        Application.EnableVisualStyles()
        MasterForm = New Form1
        Application.Run(MasterForm)
    End Sub

    ''' <summary>
    ''' Applies one parsed LWCP message to the host's fader data and any panel showing it. First it
    ''' finds the host whose strIP plus ",4010" matches the settings of the port at PortIndex. Then
    ''' each "key=value" property is split. Only objects starting with VMIX.SUB change state, and
    ''' only for the keys gain, master_gain, state, timeup/timup and timedown/timdown. Any
    ''' conversion error is swallowed, which drops the rest of that message.
    ''' </summary>
    Friend Sub ProcessLWCPCommand(ByVal PortIndex As Long, ByVal LWCPCommand As clsLWCPCommand)
        Try
            Dim intInstr As Integer

            Dim ObjectArray() As String

            Dim VMIXHost As clsVMIXHost
            Dim strConnexion As String
            Dim boolFound As Boolean
            Dim MyKey As String
            Dim MyItem As String
            Dim I As Integer
            Dim FaderIndex As Integer
            Dim boolFaderIsActive As Boolean
            Dim Fader As clsFaderPanel
            ' If no host matches, boolFound stays False and the whole message is ignored.
            For Each VMIXHost In arrVMIXHosts
                strConnexion = VMIXHost.strIP & "," & LWCPPORT
                If strConnexion = arrLWCPPorts(PortIndex).PortInfo.PortSettings Then
                    boolFound = True
                    Exit For
                End If
            Next

            If boolFound Then
                ' collProperties is a VB Collection, so its items run from 1 to Count.
                For I = 1 To LWCPCommand.collProperties.Count
                    MyKey = Nothing
                    MyItem = LWCPCommand.collProperties.Item(I)
                    intInstr = InStr(MyItem, "=")
                    If intInstr > 0 Then
                        MyKey = Left$(MyItem, intInstr - 1)
                    End If
                    ' With no "=", intInstr is 0. The whole item is then kept as the value and
                    ' MyKey stays Nothing, which matches none of the key cases.
                    MyItem = Right$(MyItem, Len(MyItem) - intInstr)

                    Select Case LCase(LWCPCommand.strObject)
                        Case "appcontrol"
                            Select Case UCase(LWCPCommand.strOperation)
                                Case "EVENT", "INDI"
                                    Select Case LCase(MyKey)
                                        Case "showprofid"
                                        Case "showprofname"
                                        Case "showprofstat"
                                        Case "showproflist"
                                    End Select
                            End Select

                        Case Else
                            ' Objects longer than 8 characters are sorted by their first 8
                            ' characters in upper case. For example, "vmix.sub#2.in#3" becomes
                            ' "VMIX.SUB".
                            If Len(LWCPCommand.strObject) > 8 Then
                                Select Case UCase(Left(LWCPCommand.strObject, 8))
                                    Case "MOD_USER", "MOD_ACCE"
                                        Select Case UCase(LWCPCommand.strOperation)
                                            Case "EVENT"
                                                Select Case LWCPCommand.collProperties.Item(I)
                                                    Case "KEY=DOWN"
                                                    Case "KEY=UP"
                                                End Select
                                        End Select
                                    Case "VMIX.SUB"
                                        ' Splitting on "." and then on "#" reads the numbers.
                                        ' "VMIX.SUB#2.IN#3" gives the parts "SUB#2" and "IN#3", so
                                        ' intSub=2 and intIn=3. Without an IN part, intIn stays 0
                                        ' and the message targets the submaster.
                                        Dim arrObjects() As String = Split(LWCPCommand.strObject, ".")

                                        Dim Obj As Integer
                                        Dim intSub As Integer = 0
                                        Dim intIn As Integer = 0
                                        Dim boolAllFollow As Boolean = False
                                        For Obj = 0 To UBound(arrObjects)
                                            ObjectArray = Split(arrObjects(Obj), "#")
                                            If UBound(ObjectArray) > 0 Then
                                                Select Case UCase(ObjectArray(0))
                                                    Case "SUB"
                                                        ' Implicit string-to-Integer conversion. A
                                                        ' non-numeric value throws into the outer Catch, and
                                                        ' the remaining properties are not applied.
                                                        intSub = ObjectArray(1)
                                                    Case "IN"
                                                        intIn = ObjectArray(1)
                                                End Select
                                            End If
                                        Next
                                        ' intSub of 0 means no SUB# part was found, so the
                                        ' property is skipped.
                                        If intSub > 0 Then
                                            boolFaderIsActive = False
                                            ' Starts with the submaster array and switches to the
                                            ' input array only when an IN number is present.
                                            Dim arrFaderInfo() As ClsFaderInfo = VMIXHost.arrSubMasterFaderInfo
                                            If intIn > 0 Then
                                                arrFaderInfo = VMIXHost.arrFaderInfo
                                                ' The inputs sit in one flat array with 5 per
                                                ' submixer. For example, SUB#2 IN#3 gives (2-1)*5 +
                                                ' (3-1) = 7.
                                                FaderIndex = ((intSub - 1) * 5) + (intIn - 1)
                                                ' A panel is live for this input if it shows the
                                                ' same tag. On Exit For, Fader keeps that panel, and
                                                ' the cases below write to it only when
                                                ' boolFaderIsActive is True.
                                                For Each Fader In arrFaders
                                                    If Fader.FaderInfo.strTag = VMIXHost.arrFaderInfo(FaderIndex).strTag Then
                                                        boolFaderIsActive = True
                                                        Exit For
                                                    End If
                                                Next
                                            Else
                                                ' Submasters are indexed by submixer alone, so SUB#1
                                                ' is index 0.
                                                FaderIndex = intSub - 1
                                                For Each Fader In arrFaders
                                                    If Fader.FaderInfo.strTag = VMIXHost.arrSubMasterFaderInfo(FaderIndex).strTag Then
                                                        boolFaderIsActive = True
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                            Select Case LCase(MyKey)
                                                Case "gain"
                                                    ' Values arrive in tenths, so "Gain=-125" is stored
                                                    ' as -12.5. The panel is updated only when the
                                                    ' stored value actually changes.
                                                    If arrFaderInfo(FaderIndex).sngGain <> CSng(MyItem) / 10 Then
                                                        arrFaderInfo(FaderIndex).sngGain = CSng(MyItem) / 10
                                                        If boolFaderIsActive Then
                                                            Fader.FaderGain(True, True) = arrFaderInfo(FaderIndex).sngGain
                                                        End If
                                                    End If
                                                ' Always reads and writes arrSubMasterFaderInfo at
                                                ' FaderIndex. SendPoll asks for Master_Gain on the
                                                ' SUB object without an IN part, where FaderIndex is
                                                ' intSub-1.
                                                Case "master_gain"
                                                    If VMIXHost.arrSubMasterFaderInfo(FaderIndex).sngGain <> CSng(MyItem) / 10 Then
                                                        VMIXHost.arrSubMasterFaderInfo(FaderIndex).sngGain = CSng(MyItem) / 10
                                                        If boolFaderIsActive Then
                                                            Fader.FaderGain(True, True) = VMIXHost.arrSubMasterFaderInfo(FaderIndex).sngGain
                                                        End If
                                                    End If
                                                Case "state"
                                                    ' Any value other than ON, in any case, is treated
                                                    ' as off. Unlike the other keys, a live panel is
                                                    ' refreshed even when the state did not change.
                                                    If UCase(MyItem) = "ON" Then
                                                        If arrFaderInfo(FaderIndex).boolFaderOn = False Then
                                                            arrFaderInfo(FaderIndex).boolFaderOn = True
                                                        End If
                                                    Else
                                                        If arrFaderInfo(FaderIndex).boolFaderOn = True Then
                                                            arrFaderInfo(FaderIndex).boolFaderOn = False
                                                        End If
                                                    End If
                                                    If boolFaderIsActive Then
                                                        Fader.FaderOn = arrFaderInfo(FaderIndex).boolFaderOn
                                                    End If
                                                ' Both spellings of the key are accepted, and both
                                                ' are stored in tenths like the gain.
                                                Case "timeup", "timup"
                                                    If arrFaderInfo(FaderIndex).sngFadeUp <> CSng(MyItem) / 10 Then
                                                        arrFaderInfo(FaderIndex).sngFadeUp = CSng(MyItem) / 10
                                                        If boolFaderIsActive Then
                                                            Fader.FadeUp = arrFaderInfo(FaderIndex).sngFadeUp
                                                        End If
                                                    End If
                                                Case "timedown", "timdown"
                                                    If arrFaderInfo(FaderIndex).sngFadeDown <> CSng(MyItem) / 10 Then
                                                        arrFaderInfo(FaderIndex).sngFadeDown = CSng(MyItem) / 10
                                                        If boolFaderIsActive Then
                                                            Fader.FadeDown = arrFaderInfo(FaderIndex).sngFadeDown
                                                        End If
                                                    End If
                                            End Select
                                        End If
                                End Select
                            End If
                    End Select
                Next
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Writes MasterSettings as XML to "MasterSettings.xml", a relative path resolved against the
    ''' process's current directory. An InvalidOperationException from XmlSerializer is replaced by
    ''' a plain Exception carrying a hint. Other exceptions reach the caller unchanged.
    ''' </summary>
    Friend Sub StoreMasterSettings()
        Try
            Dim writer As New System.Xml.Serialization.XmlSerializer(GetType(clsStoreMasterSettings))
            Using file As New System.IO.StreamWriter("MasterSettings.xml")
                writer.Serialize(file, MasterSettings)
            End Using
        Catch ex As InvalidOperationException
            Throw New Exception("Check class cItem, all derrived classes must be listed with the [ XmlInclude(GetType(derrivedClass)) ] attribute!")
        End Try
    End Sub

#Region " LWCPPort Event Handlers "

    ''' <summary>
    ''' The delegates mirror the handler signatures, so each handler can re-invoke itself on
    ''' MasterForm's UI thread with the same argument array.
    ''' </summary>
    Private Delegate Sub dgtLWCPPortStateChanged(ByVal strState As String, ByVal lngPortID As Long)
    Private Delegate Sub dgtLWRPPortDataReceived(ByVal strData As String, ByVal lngPortID As Long, ByVal lngSubID As Long)
    Private Delegate Sub dgtLWRPPortStateChanged(ByVal strState As String, ByVal lngPortID As Long)
    ''' <summary>
    ''' Handles LWRP connection state on the UI thread, re-entering itself through Invoke when
    ''' called from a socket thread. On a connect it refreshes the engine indicator. It then sends
    ''' "IP" to the port that connected and calls SendLWRPPoll for that port's IP. Because the
    ''' counter is reset first, that poll also sends IP and DST.
    ''' </summary>
    Friend Sub LWRPPortStateChanged(ByVal strState As String, ByVal lngPortID As Long)
        Dim MyArray() As Object = {strState, lngPortID}
        If MasterForm.InvokeRequired Then
            MasterForm.Invoke(New dgtLWRPPortStateChanged(AddressOf LWRPPortStateChanged), MyArray)
        Else
            Try
                Dim tcpPort As clsTCPClient
                ' InStr returning 1 means the state text starts with this phrase, compared without
                ' regard to case. Any other state turns the indicator gray.
                If InStr(strState, "TCPClient Connected", CompareMethod.Text) = 1 Then
                    ' The engine indicator turns green only when the first LWCP port is open as
                    ' well. Either link alone leaves it gray.
                    If arrLWCPPorts(0).PortOpen Then
                        MasterForm.pictEngine.BackColor = System.Drawing.Color.Green
                    Else
                        MasterForm.pictEngine.BackColor = System.Drawing.Color.Gray
                    End If
                    For Each tcpPort In arrLWRPPorts
                        If tcpPort.PortInfo.PortID = lngPortID Then
                            ' PortSettings has the form "IP,port", so element 0 is the IP used to
                            ' limit the poll to this port.
                            Dim stArray() As String = Split(tcpPort.PortInfo.PortSettings, ",")
                            lngLWRPPollCounter = 0
                            Dim str As String = "IP" & vbCrLf
                            tcpPort.SendData(str)
                            SendLWRPPoll(stArray(0))
                            Exit For
                        End If
                    Next
                Else
                    MasterForm.pictEngine.BackColor = System.Drawing.Color.Gray
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends 21 GET lines to each chosen LWCP port for one submixer: State, Gain, TimeUp and
    ''' TimeDown for inputs 1 to VMIXFADERCOUNT, then Master_Gain. An example line is "GET
    ''' VMIX.SUB#1.IN#3 Gain". The replies come back through LWCPPortDataReceived into
    ''' ProcessLWCPCommand.
    ''' </summary>
    Friend Sub SendPoll(ByVal intSubmixer As Integer, Optional ByVal strIP As String = Nothing)
        Try
            Dim tcpPort As clsTCPClient
            Dim strData As String
            Dim strConnexion As String
            Dim I As Integer
            For Each tcpPort In arrLWCPPorts
                strConnexion = strIP & "," & LWCPPORT
                ' VB treats Nothing and "" as equal in string comparison. An omitted or empty
                ' strIP therefore polls every LWCP port; otherwise only the port whose settings
                ' equal strIP plus ",4010" is polled.
                If strIP = Nothing Or strConnexion = tcpPort.PortInfo.PortSettings Then
                    For I = 1 To VMIXFADERCOUNT
                        strData = "GET VMIX.SUB#" & intSubmixer & ".IN#" & I & " State" & vbCrLf
                        tcpPort.SendData(strData)
                        strData = "GET VMIX.SUB#" & intSubmixer & ".IN#" & I & " Gain" & vbCrLf
                        tcpPort.SendData(strData)
                        strData = "GET VMIX.SUB#" & intSubmixer & ".IN#" & I & " TimeUp" & vbCrLf
                        tcpPort.SendData(strData)
                        strData = "GET VMIX.SUB#" & intSubmixer & ".IN#" & I & " TimeDown" & vbCrLf
                        tcpPort.SendData(strData)
                    Next
                    strData = "GET VMIX.SUB#" & intSubmixer & " Master_Gain" & vbCrLf
                    tcpPort.SendData(strData)
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' For each chosen LWRP port, finds the hosts whose engine IP matches it. It sends one "MTR"
    ''' line per pairing of a panel with an input or submaster fader info that has the same tag. In
    ''' the audio map, underscores become spaces, so "a_b" is sent as "MTR a b". A tag shown on two
    ''' panels is requested twice.
    ''' </summary>
    Friend Sub SendLWRPPoll(Optional ByVal strIP As String = Nothing)
        Try
            Dim tcpPort As clsTCPClient
            Dim strData As String
            Dim strConnexion As String

            Dim VMIXhost As clsVMIXHost
            Dim FaderInfo As ClsFaderInfo
            Dim Fader As clsFaderPanel

            ' Built once before the loop. With strIP omitted, the Nothing comparison below is true
            ' and every LWRP port is polled.
            strConnexion = strIP & "," & LWRPPORT
            For Each tcpPort In arrLWRPPorts
                If strIP = Nothing Or strConnexion = tcpPort.PortInfo.PortSettings Then
                    For Each VMIXhost In arrVMIXHosts
                        If VMIXhost.strEngineIP & "," & LWRPPORT = tcpPort.PortInfo.PortSettings Then
                            For Each FaderInfo In VMIXhost.arrFaderInfo
                                For Each Fader In arrFaders
                                    If Fader.FaderInfo.strTag = FaderInfo.strTag Then
                                        tcpPort.SendData("MTR " & Replace(FaderInfo.strAudioMap, "_", " ") & vbCrLf)
                                    End If
                                Next
                            Next
                            For Each FaderInfo In VMIXhost.arrSubMasterFaderInfo
                                For Each Fader In arrFaders
                                    If Fader.FaderInfo.strTag = FaderInfo.strTag Then
                                        tcpPort.SendData("MTR " & Replace(FaderInfo.strAudioMap, "_", " ") & vbCrLf)
                                    End If
                                Next
                            Next
                        End If
                    Next
                    ' Only calls made while the shared counter is 0 add the IP and DST requests,
                    ' which is once every 300 calls.
                    If lngLWRPPollCounter = 0 Then
                        strData = "IP" & vbCrLf & "DST" & vbCrLf
                        tcpPort.SendData(strData)
                    End If
                End If
            Next
            ' The counter advances once per call, not once per port, so all ports share the same
            ' 300-call cycle.
            lngLWRPPollCounter += 1
            If lngLWRPPollCounter = 300 Then
                lngLWRPPollCounter = 0
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Delegate Sub dgtLWCPPortDataReceived(ByVal strData As String, ByVal lngPortID As Long, ByVal lngSubID As Long)
    ''' <summary>
    ''' Handles LWCP connection state on the UI thread. On a connect it sets the engine indicator
    ''' from the first LWRP port's state. It then polls submixer 1 on the port that connected. If
    ''' the form's timLWCP is already running, it restarts it at a 1000 ms interval with
    ''' intLWCPPollCount back at 0.
    ''' </summary>
    Friend Sub LWCPPortStateChanged(ByVal strState As String, ByVal lngPortID As Long)
        Dim MyArray() As Object = {strState, lngPortID}
        If MasterForm.InvokeRequired Then
            MasterForm.Invoke(New dgtLWCPPortStateChanged(AddressOf LWCPPortStateChanged), MyArray)
        Else
            Try
                Dim tcpPort As clsTCPClient
                If InStr(strState, "TCPClient Connected", CompareMethod.Text) = 1 Then
                    If arrLWRPPorts(0).PortOpen Then
                        MasterForm.pictEngine.BackColor = System.Drawing.Color.Green
                    Else
                        MasterForm.pictEngine.BackColor = System.Drawing.Color.Gray
                    End If
                    For Each tcpPort In arrLWCPPorts
                        If Not tcpPort Is Nothing Then
                            If tcpPort.PortInfo.PortID = lngPortID Then
                                Dim stArray() As String = Split(tcpPort.PortInfo.PortSettings, ",")
                                SendPoll(1, stArray(0))
                                ' The timer is restarted only if it was already enabled. A stopped
                                ' timLWCP is left stopped.
                                If MasterForm.timLWCP.Enabled = True Then
                                    MasterForm.timLWCP.Enabled = False
                                    intLWCPPollCount = 0
                                    MasterForm.timLWCP.Interval = 1000
                                    MasterForm.timLWCP.Enabled = True
                                End If
                                Exit For
                            End If
                        End If
                    Next
                Else
                    MasterForm.pictEngine.BackColor = System.Drawing.Color.Gray
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Turns the raw LWCP stream into commands on the UI thread. Text is buffered per port and
    ''' split on CRLF. Lines between %beginencap% and %endencap% are merged into one response, and
    ''' lines starting with "ack " are skipped. Each remaining line is split into operation, object
    ''' and comma-separated properties, and each command goes to ProcessLWCPCommand.
    ''' </summary>
    Friend Sub LWCPPortDataReceived(ByVal strData As String, ByVal lngPortID As Long, ByVal lngSubID As Long)
        Dim MyArray() As Object = {strData, lngPortID, lngSubID}
        If MasterForm.InvokeRequired Then
            MasterForm.Invoke(New dgtLWCPPortDataReceived(AddressOf LWCPPortDataReceived), MyArray)
        Else
            Try

                Dim ResponseCollection As New Collection
                Dim intPosition As Integer
                Dim lngLastLimit As Long
                Dim lngCount As Long
                Dim LWCPCommand As clsLWCPCommand
                Dim lngIndex As Long
                Dim strLine As String
                Dim strProperty As String
                Dim strCompleteProperty As String
                Dim boolInProperty As Boolean
                Dim strProperties() As String
                Dim boolInEncapsulated As Boolean

                ' lngPortID is used directly as the index into both arrLWCPData and arrLWCPPorts.
                arrLWCPData(CInt(lngPortID)).Append(strData)
                strCompleteProperty = Nothing
                Dim LineArray() As String

                Dim strTotalData As String
                strTotalData = arrLWCPData(CInt(lngPortID)).ToString
                LineArray = Split(strTotalData, vbCrLf)
                ' If the data ends in CRLF, Split leaves an empty last element and every line is
                ' complete. Otherwise the last fragment is saved for the next call and excluded;
                ' for example, "a<CRLF>b" processes "a" and keeps "b". Buffered text shorter than
                ' 2 characters makes Substring throw before the buffer is cleared, so that text
                ' waits for more data.
                If strTotalData.Substring(Len(strTotalData) - 2) = vbCrLf Then
                    arrLWCPData(CInt(lngPortID)).Length = 0
                    lngLastLimit = UBound(LineArray)
                Else
                    arrLWCPData(CInt(lngPortID)).Length = 0
                    arrLWCPData(CInt(lngPortID)).Append(LineArray(UBound(LineArray)))
                    lngLastLimit = UBound(LineArray) - 1
                End If

                strLine = Nothing
                For lngCount = 0 To lngLastLimit
                    ' Blank and whitespace-only lines are dropped, because VB compares Nothing as
                    ' "".
                    If Trim(LineArray(lngCount)) <> Nothing Then
                        strLine &= LineArray(lngCount) & vbCrLf
                        ' After a line containing the begin marker, lines pile up in strLine until
                        ' a later line holds the end marker. The whole block, joined by CRLF, then
                        ' becomes one response. The marker search ignores case. The block state is
                        ' local to this call.
                        If InStr(LCase(LineArray(lngCount)), "%beginencap%") > 0 Then
                            boolInEncapsulated = True
                        Else
                            If boolInEncapsulated Then
                                If InStr(LCase(LineArray(lngCount)), "%endencap%") > 0 Then
                                    ' Removes the final CRLF added during accumulation, so each
                                    ' response holds no trailing line break.
                                    If Len(strLine) > 2 And strLine.Substring(Len(strLine) - 2) = vbCrLf Then
                                        strLine = strLine.Substring(0, Len(strLine) - 2)
                                    End If
                                    ResponseCollection.Add(strLine)
                                    strLine = Nothing
                                    boolInEncapsulated = False
                                End If
                            Else
                                If Len(strLine) > 2 And strLine.Substring(Len(strLine) - 2) = vbCrLf Then
                                    strLine = strLine.Substring(0, Len(strLine) - 2)
                                End If
                                ResponseCollection.Add(strLine)
                                strLine = Nothing
                            End If
                        End If
                    End If
                Next

                For lngCount = 1 To ResponseCollection.Count
                    strLine = ResponseCollection.Item(lngCount)
                    If Len(strLine) > 0 Then
                        ' The "ack " test is case-sensitive. Matching lines are not parsed or
                        ' passed on.
                        If Not strLine.StartsWith("ack ") Then
                            LWCPCommand = New clsLWCPCommand

                            ' Splits on single spaces. Token 0 is the operation, token 1 the
                            ' object, and the rest are properties. For example, "INDI
                            ' VMIX.SUB#1.IN#2 Gain=-50" yields INDI, VMIX.SUB#1.IN#2 and
                            ' "Gain=-50".
                            Dim strSpaceLimit() As String = Split(strLine, " ")
                            LWCPCommand.strOperation = strSpaceLimit(0)

                            If UBound(strSpaceLimit) > 0 Then LWCPCommand.strObject = strSpaceLimit(1)
                            If UBound(strSpaceLimit) > 1 Then
                                boolInEncapsulated = False
                                strProperty = Nothing
                                ' The lngSubID parameter is reused here as the token index. Tokens
                                ' before the first one ending in "$" are joined into
                                ' strProperties. From that token on, the rest is gathered
                                ' separately and is not added to strProperties.
                                If Right(strSpaceLimit(2), 1) <> "$" Then
                                    For lngSubID = 2 To UBound(strSpaceLimit)
                                        If Right(strSpaceLimit(lngSubID), 1) = "$" Then
                                            boolInEncapsulated = True
                                            If Len(strProperty) > 0 Then
                                                LWCPCommand.strProperties = Trim(strProperty)
                                            End If
                                            Exit For
                                        End If
                                        strProperty = strProperty & Trim(strSpaceLimit(lngSubID)) & " "
                                    Next
                                Else
                                    boolInEncapsulated = True
                                    lngSubID = 2
                                End If

                                If boolInEncapsulated Then
                                    boolInEncapsulated = False
                                    strProperty = Nothing
                                    ' Continues from the first "$" token, gathering the remaining
                                    ' non-empty tokens with single spaces between them.
                                    For lngSubID = lngSubID To UBound(strSpaceLimit)
                                        If Trim(strSpaceLimit(lngSubID)) <> Nothing Then
                                            strProperty &= strSpaceLimit(lngSubID) & " "
                                        End If
                                    Next
                                    If Len(strProperty) > 0 Then
                                        If strProperty.Substring(Len(strProperty) - 1) = "$" Then
                                            LWCPCommand.strSystem = Trim(strProperty)
                                        End If
                                    End If
                                ElseIf Len(strProperty) > 0 Then
                                    LWCPCommand.strProperties = Trim(strProperty)
                                End If
                            End If

                            boolInProperty = False
                            strCompleteProperty = Nothing
                            strProperties = Nothing
                            If Len(Trim(LWCPCommand.strProperties)) > 0 Then
                                ' Splits the properties on commas, then rejoins the pieces while
                                ' inside encap markers. For example,
                                ' "A=1,B=%BEGINENCAP%x,y%ENDENCAP%,C=2" gives "A=1",
                                ' "B=%BEGINENCAP%x,y%ENDENCAP%" and "C=2". A begin marker that is
                                ' never closed leaves its text unadded.
                                strProperties = Split(LWCPCommand.strProperties, ",")
                                For lngIndex = 0 To UBound(strProperties)
                                    If Len(strCompleteProperty) > 0 Then
                                        strCompleteProperty &= "," & strProperties(lngIndex)
                                    Else
                                        strCompleteProperty = strProperties(lngIndex)
                                    End If
                                    If Not boolInProperty Then
                                        intPosition = InStr(1, strProperties(lngIndex), "%beginencap%", CompareMethod.Text)
                                    Else
                                        intPosition = InStr(1, strProperties(lngIndex), "%endencap%", CompareMethod.Text)
                                    End If
                                    If intPosition > 0 Then
                                        boolInProperty = Not boolInProperty
                                        ' Walks any further markers in the same piece, alternating
                                        ' between end and begin. A piece holding both markers
                                        ' therefore closes itself.
                                        Do While intPosition <> 0
                                            If boolInProperty Then
                                                intPosition = InStr(intPosition + 1, strProperties(lngIndex), "%endencap%", CompareMethod.Text)
                                            Else
                                                intPosition = InStr(intPosition + 1, strProperties(lngIndex), "%beginencap%", CompareMethod.Text)
                                            End If
                                            If intPosition > 0 Then
                                                boolInProperty = Not boolInProperty
                                            End If
                                        Loop
                                    End If
                                    If Not boolInProperty Then
                                        LWCPCommand.collProperties.Add(Trim(strCompleteProperty))
                                        strCompleteProperty = Nothing
                                    End If
                                Next
                            End If

                            ' Passes the PortID of the port at this index, which
                            ' ProcessLWCPCommand uses to find the port again and match it to a
                            ' host.
                            ProcessLWCPCommand(arrLWCPPorts(CInt(lngPortID)).PortInfo.PortID, LWCPCommand)
                        End If

                    End If
                Next
            Catch ex As Exception
            End Try
        End If

    End Sub

    Friend Sub LWCPPortRemoteClosed(ByVal ClientPort As System.Net.Sockets.TcpClient)
    End Sub

    Friend Sub LWRPPortRemoteClosed(ByVal ClientPort As System.Net.Sockets.TcpClient)
    End Sub

#End Region

#Region " Local Functions and Procedures "

    ''' <summary>
    ''' Splits a line on spaces but keeps quoted phrases together. A token with an odd number of
    ''' quote characters starts a group that runs to the next token containing a quote; the tokens
    ''' are joined by spaces, and the quotes are kept. For example, SET "my name" 5 gives SET, "my
    ''' name" and 5. Empty tokens are skipped outside groups. On any exception an empty Collection
    ''' is returned.
    ''' </summary>
    Friend Function ParseLine(ByVal strLineData As String) As Collection
        Try
            Dim arrData() As String
            Dim lngA As Long
            Dim lngB As Long
            Dim strTotal As String
            Dim lngD As Long

            Dim objCollection As New Collection
            arrData = Split(strLineData, " ")
            For lngA = 0 To UBound(arrData)
                If Len(arrData(lngA)) > 0 Then
                    If Not OddQuotations(arrData(lngA)) Then
                        objCollection.Add(arrData(lngA))
                    Else
                        lngB = lngA + 1
                        ' If the odd-quote token is the last one, no group is formed and that
                        ' token is not added.
                        If lngB <= UBound(arrData) Then
                            Do While InStr(arrData(lngB), Chr(34)) <= 0
                                lngB = lngB + 1
                                ' With no closing quote, the group runs to the last token.
                                If lngB > UBound(arrData) Then
                                    lngB = lngB - 1
                                    Exit Do
                                End If
                            Loop
                            strTotal = Nothing
                            For lngD = lngA To lngB
                                If Len(strTotal) = 0 Then
                                    strTotal = arrData(lngD)
                                Else
                                    strTotal &= " " & arrData(lngD)
                                End If
                            Next
                            ' Jumps the outer index past the tokens already used in the group.
                            lngA = lngB
                            objCollection.Add(strTotal)
                        End If
                    End If
                End If
            Next

            Return objCollection

        Catch ex As Exception
            Return New Collection
        End Try
    End Function

    ''' <summary>
    ''' Counts the quote characters (Chr 34) in the text and returns True only when the count is
    ''' odd. Zero or an even count returns False. On a runtime error the handler returns the
    ''' function's default value, False.
    ''' </summary>
    Private Function OddQuotations(ByVal strData As Object) As Boolean
        On Error GoTo Err_OddQuote
        Dim intQuoted As Integer
        Dim intA As Integer

        intQuoted = 0
        intA = InStr(strData, Chr(34))
        Do While intA <> 0
            intQuoted += 1
            intA = InStr(intA + 1, strData, Chr(34))
        Loop
        If intQuoted = 0 Then Return False
        If intQuoted Mod 2 = 1 Then Return True
        Return False

Err_OddQuote:
        Return OddQuotations

    End Function

    ''' <summary>
    ''' Starts the PF connection. RollServerTimer is restarted at 5000 ms so that fail-over happens
    ''' if no PF data arrives in time. The PF port is opened and the form shows its host. LWCP and
    ''' LWRP ports are opened later, in OpenLWRPLWCP, after a good login.
    ''' </summary>
    Friend Sub OpenPorts()
        If RollServerTimer.Enabled Then RollServerTimer.Enabled = False
        RollServerTimer.Interval = 5000
        RollServerTimer.Enabled = True


        prtPFServer.PortOpen = True
        Dim strPortSettings As String
        strPortSettings = prtPFServer.PortInfo.PortSettings
        ' Shows the text before the first comma in PortSettings. Settings without a comma make
        ' Substring throw, and there is no Try here to catch it.
        MasterForm.lblPFServer.Text = "PFServer - " & strPortSettings.Substring(0, strPortSettings.IndexOf(","))

    End Sub

#End Region

#Region " PF Pathfinder Communications "

    Friend Sub PFSPortRemoteClosed(ByVal ClientPort As System.Net.Sockets.TcpClient)
    End Sub

    ''' <summary>
    ''' Sends PF data to AnalyzePFSData on the UI thread. Invoke's argument array here is just
    ''' strData.
    ''' </summary>
    Friend Sub PFSPortDataReceived(ByVal strData As String, ByVal lngPortID As Long, ByVal lngSubID As Long)
        If MasterForm.InvokeRequired Then
            MasterForm.Invoke(New dgtProcessPFSData(AddressOf AnalyzePFSData), strData)
        Else
            AnalyzePFSData(strData)
        End If
    End Sub

    Private Delegate Sub dgtProcessPFSData(ByVal strData As String)
    Private Delegate Sub dgtPFSPortStateChanged(ByVal strState As String, ByVal lngPortID As Long)
    ''' <summary>
    ''' Handles PF connection state on the UI thread. On a connect it sends Login with the stored
    ''' user name, password and "True", then requests the router list. On a disconnect after a
    ''' connection, it clears boolIsAdmin and starts a 1 s fail-over through RollServerTimer. A link
    ''' that never connected relies on the 5 s timer from OpenPorts instead.
    ''' </summary>
    Friend Sub PFSPortStateChanged(ByVal strState As String, ByVal lngPortID As Long)
        Dim lngPortIDObj As Object = lngPortID
        Dim MyArray() As Object = {strState, lngPortIDObj}
        If MasterForm.InvokeRequired Then
            MasterForm.Invoke(New dgtPFSPortStateChanged(AddressOf PFSPortStateChanged), MyArray)
        Else
            Try
                Dim strSend As String
                Dim boolDisconnect As Boolean
                If InStr(strState, "TCPClient Connected", CompareMethod.Text) = 1 Then
                    MasterForm.pictPFS.BackColor = System.Drawing.Color.Green

                    With MasterSettings
                        strSend = "Login " & .PFUserName & " " & .PFPassword & " " & "True" & " " & vbCrLf
                        prtPFServer.SendData(strSend)
                    End With
                    strSend = "GetList Routers" & vbCrLf
                    prtPFServer.SendData(strSend)
                Else
                    ' The indicator color is the only record that the link had been connected.
                    ' Gray means this state change was not a drop.
                    If MasterForm.pictPFS.BackColor = System.Drawing.Color.Green Then boolDisconnect = True
                    MasterForm.pictPFS.BackColor = System.Drawing.Color.Gray
                    boolIsAdmin = False
                    If boolDisconnect Then
                        If Not RollServerTimer.Enabled Then
                            RollServerTimer.Interval = 1000
                            RollServerTimer.Enabled = True
                        End If
                    End If
                End If

            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs after a full router list has been parsed. It records the first AxiaAudio router's
    ''' number. It then reads the configured source router's type from column 4 and requests that
    ''' router's source names and addresses, unless the type is anything else. If the configured
    ''' router is not in the list, SelectedRouterType is left unchanged.
    ''' </summary>
    Private Sub GotRouterList()
        Dim lngRow As Long = RouterList.FindRow(4, "AxiaAudio")
        lngAxiaAudioRouter = RouterList.GetCell(1, lngRow)

        lngRow = RouterList.FindRow(1, MasterSettings.intPFSourceRouter)
        If lngRow > -1 Then
            Dim routerType As String
            routerType = RouterList.GetCell(4, lngRow)
            Select Case routerType
                Case "AxiaAudio"
                    prtPFServer.SendData("GetList SourceNames " & MasterSettings.intPFSourceRouter & vbCrLf)
                    prtPFServer.SendData("GetList SourceAddresses " & MasterSettings.intPFSourceRouter & vbCrLf)
                    SelectedRouterType = enmSelectedRouterType.enmRTRTypAxiaAudio

                Case "Virtual"
                    SelectedRouterType = enmSelectedRouterType.enmRTRTypVirtual
                    prtPFServer.SendData("GetList SourceNames " & MasterSettings.intPFSourceRouter & vbCrLf)
                    prtPFServer.SendData("GetList SourceAddresses " & MasterSettings.intPFSourceRouter & vbCrLf)
                Case Else
                    SelectedRouterType = enmSelectedRouterType.enmRTRTypOther
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Looks up a router number in column 1 of RouterList and maps its column 4 type text to the
    ''' enum. A missing row or any exception returns enmRTRTypNotInitialized.
    ''' </summary>
    Private Function GetRouterType(ByVal intRouterNum As Integer) As enmSelectedRouterType
        Try
            Dim lngPos As Long = RouterList.FindRow(1, intRouterNum)

            If lngPos > -1 Then
                Select Case RouterList.GetCell(4, lngPos)
                    Case "AxiaAudio"
                        Return enmSelectedRouterType.enmRTRTypAxiaAudio
                    Case "Virtual"
                        Return enmSelectedRouterType.enmRTRTypVirtual
                    Case Else
                        Return enmSelectedRouterType.enmRTRTypOther
                End Select
            Else
                Return enmSelectedRouterType.enmRTRTypNotInitialized
            End If
        Catch ex As Exception
            Return enmSelectedRouterType.enmRTRTypNotInitialized
        End Try
    End Function

    ''' <summary>
    ''' Runs after the configured virtual router's address table arrives. It resets VirtualPointList
    ''' and SourceAddresses and collects every 8-character point from column 2 of that table. It
    ''' then requests names and addresses for each AxiaAudio router the points refer to. For
    ''' example, point "00640005" refers to router &amp;H64, so it sends "GetList SourceAddresses
    ''' 100".
    ''' </summary>
    Private Sub GotMainVirtual()
        Try
            Dim TempArray() As String

            Dim intA As Integer

            Dim TempString As SortedList

            Dim strCellData As String
            Dim strData As String
            Dim strVirtualRouterList As New ArrayList
            Dim strVirtualInput As String
            Dim itmInputVirtualPoint As String

            VirtualPointList = New ArrayList
            SourceAddresses = New clsSATable("" & vbTab & "", 4)

            TempString = SourceAddressesVirtual.arrColumns(2)
            For intA = 0 To TempString.Count - 1
                strCellData = TempString.GetByIndex(intA)
                If strCellData <> Nothing Then
                    ' Each cell may list several points separated by commas. Spaces are removed
                    ' before splitting, and entries that are not exactly 8 characters are ignored.
                    TempArray = Split(strCellData.Replace(" ", Nothing), ",")
                    For Each strData In TempArray
                        If strData.Length = 8 Then
                            strVirtualInput = strData.Substring(0, 4)
                            If Not strVirtualRouterList.Contains(strVirtualInput) Then strVirtualRouterList.Add(strVirtualInput)
                            If Not VirtualPointList.Contains(strData) Then VirtualPointList.Add(strData)
                        End If
                    Next
                End If
            Next
            Dim lngPos As Integer
            For Each itmInputVirtualPoint In strVirtualRouterList
                ' Converts the 4-digit hex router part to a number. A non-hex value throws into
                ' the Catch, which stops any remaining requests.
                lngPos = "&H" & itmInputVirtualPoint
                If GetRouterType(lngPos) = enmSelectedRouterType.enmRTRTypAxiaAudio Then
                    prtPFServer.SendData("GetList SourceNames " & CLng("&H" & itmInputVirtualPoint) & vbCrLf)
                    prtPFServer.SendData("GetList SourceAddresses " & CLng("&H" & itmInputVirtualPoint) & vbCrLf)
                End If
            Next

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Copies into SourceAddresses only the rows of TempAddresses that VirtualPointList refers to
    ''' for router lngRtrNum. Each row is rebuilt as its columns joined by tabs. For example, point
    ''' "00640005" with lngRtrNum 100 looks up source 5 in column 1. Points without a matching row
    ''' are skipped.
    ''' </summary>
    Private Sub SetLimitedSources(ByVal lngRtrNum As Long, ByVal TempAddresses As clsSATable)
        Dim lngOut As Long
        Dim intA As Integer
        Dim strPoint As String
        Dim strData As String
        For Each strPoint In VirtualPointList
            If CLng("&H" & strPoint.Substring(0, 4)) = lngRtrNum Then
                lngOut = TempAddresses.FindRow(1, CLng("&H" & strPoint.Substring(4)))
                If lngOut > -1 Then
                    strData = Nothing
                    ' Joins columns 0 through the last column index, keeping the same column
                    ' layout as the source table.
                    For intA = 0 To TempAddresses.arrColumns.GetUpperBound(0)
                        If intA = 0 Then
                            strData = TempAddresses.GetCell(intA, lngOut)
                        Else
                            strData = strData & vbTab & TempAddresses.GetCell(intA, lngOut)
                        End If
                    Next
                    SourceAddresses.AddRow(strData)
                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' Pads a string with zeros on the left to 4 characters, so "7" becomes "0007" and empty
    ''' becomes "0000". Strings of 4 or more characters are returned unchanged.
    ''' </summary>
    Private Function Fill4(ByVal strData As String) As String
        Select Case Len(strData)
            Case 0
                Return "0000"
            Case 1
                Return "000" & strData
            Case 2
                Return "00" & strData
            Case 3
                Return "0" & strData

            Case Else
                Return strData
        End Select
    End Function

    Friend Function IsIPAddress(ByVal strCheckAddress As String) As Boolean
        Dim strAddress() As String
        Dim boolOK As Boolean = True
        Dim i As Integer
        If Len(strCheckAddress) > 0 Then
            strAddress = Split(strCheckAddress, ".")
            If strAddress.GetUpperBound(0) = 3 Then
                For i = 0 To 3
                    If Not IsNumeric(strAddress(i)) Then
                        boolOK = False
                        Exit For
                    End If
                Next
            Else
                boolOK = False
            End If
        Else
            boolOK = False
        End If
        Return boolOK
    End Function

    ''' <summary>
    ''' Parses PF server data on the UI thread. Any arrival stops the fail-over timer. Transactions
    ''' end in "&gt;&gt;", and the command word picks the handling: login checks rights and license,
    ''' while beginlist fills router and source tables. Follow-up steps run after the whole batch:
    ''' GotRouterList, GotMainVirtual and SetLimitedSources.
    ''' </summary>
    Private Sub AnalyzePFSData(ByVal strData As String)
        Try
            If RollServerTimer.Enabled Then RollServerTimer.Enabled = False

            Dim lngLastLimit As Long
            Dim lngCount As Long
            Dim boolRoutersGot As Boolean
            Dim TransArray() As String
            Dim strFirstLine As String
            Dim strCommand As String
            Dim lngSourceRouterNum As Long
            Dim intTransCount As Integer
            Dim boolHasGotVirtual As Boolean
            Dim boolIsVirtual As Boolean
            Dim ListRouterType As enmSelectedRouterType

            PFPortData.Append(strData)
            strFirstLine = PFPortData.ToString
            TransArray = Split(strFirstLine, ">>")
            ' Same buffering rule as the LWCP stream, but on ">>". For example, "abc>>de"
            ' processes "abc" and keeps "de". Buffered text shorter than 2 characters makes
            ' Substring throw before the buffer is cleared.
            If strFirstLine.Substring(Len(strFirstLine) - 2) = ">>" Then
                PFPortData.Length = 0
                lngLastLimit = UBound(TransArray)
            Else
                PFPortData.Length = 0
                PFPortData.Append(TransArray(UBound(TransArray)))
                lngLastLimit = UBound(TransArray) - 1
            End If

            For intTransCount = 0 To lngLastLimit
                ' Transactions with no space are ignored. The command is the first word, with CR
                ' and LF removed.
                lngCount = InStr(TransArray(intTransCount), " ")
                If lngCount > 0 Then
                    strCommand = Left(TransArray(intTransCount), lngCount - 1)
                    strCommand = Replace(strCommand, Chr(13), Nothing)
                    strCommand = Replace(strCommand, Chr(10), Nothing)

                    Select Case LCase(strCommand)

                        Case "login"
                            Dim boolLicenseOK As Boolean = False
                            ' Login outcome is found by substring matches. Success sets
                            ' boolLoggedIn, and "Administrator Rights" decides boolIsAdmin.
                            If TransArray(intTransCount).Contains("Login Successful") Then
                                boolLoggedIn = True

                                If TransArray(intTransCount).Contains("Administrator Rights") Then
                                    boolIsAdmin = True
                                Else
                                    boolIsAdmin = False
                                End If

                                Dim newstr As String
                                If TransArray(intTransCount).Contains("License ") Then
                                    With TransArray(intTransCount)
                                        newstr = .Substring(.IndexOf("License "))
                                    End With
                                    ' lngSourceRouterNum is reused here for the position of the
                                    ' first CR after "License ". The license text runs up to that
                                    ' CR, so a reply without a CR throws into the Catch.
                                    lngSourceRouterNum = newstr.IndexOf(vbCr)
                                    newstr = newstr.Substring(0, lngSourceRouterNum)
                                    ' Only exact matches of the listed license texts can set
                                    ' boolLicenseOK to True. Any other text leaves it False.
                                    Select Case newstr
                                        Case "License No License - Demo Mode"
                                            boolLicenseOK = True
                                        Case "License PathfinderPC Server Legacy"
                                            boolLicenseOK = True
                                        Case "License PathfinderPC Server"
                                            boolLicenseOK = False
                                        Case "License PathfinderPC Pro"
                                            boolLicenseOK = True
                                        Case "License PathfinderPC Pro (Upgraded From Standard)"
                                            boolLicenseOK = True
                                    End Select
                                Else
                                    boolLicenseOK = False
                                End If
                                ' Called on every successful login, before the license outcome is
                                ' acted on.
                                MasterForm.SetEditParams()
                            Else
                                boolLoggedIn = False
                            End If
                            ' A failed login only updates the label. A login with an unaccepted
                            ' license starts the countdown form. Only a good login with an
                            ' accepted license opens the LWCP and LWRP ports.
                            If Not boolLoggedIn Then
                                MasterForm.lblPFServer.Text = "Login Failure"
                            ElseIf Not boolLicenseOK Then
                                LicFailTimer.Interval = 1000
                                LicFailTimer.Enabled = True
                                LicFailForm = New frmLicenseFail

                                LicFailForm.Show()
                            Else
                                OpenLWRPLWCP()
                            End If

                        Case "beginlist"

                            Dim strRouterNum As String = Nothing
                            Dim strVersion As String = Nothing
                            Dim strTextType As String = Nothing
                            Dim strLine As String
                            Dim args() As String
                            ' LF characters are removed and the text is split on CR, so each
                            ' element is one line of the list.
                            Dim arrLine() As String = Split(Replace(TransArray(intTransCount), Chr(10), Nothing), Chr(13))
                            For Each strLine In arrLine
                                ' A header needs at least three words. The router number is read
                                ' from word 3 only when there are four or more. Without a numeric
                                ' router, ListRouterType becomes enmRTRTypOther. The version is
                                ' always the last word.
                                If strLine.IndexOf("BeginList") = 0 Then

                                    args = Split(strLine, " ")
                                    If args.GetUpperBound(0) > 1 Then
                                        If args.GetUpperBound(0) > 2 Then
                                            strRouterNum = args(2)
                                        End If
                                        If IsNumeric(strRouterNum) Then
                                            lngSourceRouterNum = CLng(strRouterNum)
                                            ListRouterType = GetRouterType(lngSourceRouterNum)
                                        Else
                                            ListRouterType = enmSelectedRouterType.enmRTRTypOther
                                        End If
                                        strTextType = args(1)
                                        Select Case LCase(strTextType)
                                            Case "routers"
                                                ' A new Routers list replaces RouterList completely
                                                ' and flags GotRouterList to run after the batch.
                                                RouterList = New clsSATable("" & vbTab & "", 6)
                                                RouterListVersion = args(args.GetUpperBound(0))
                                                boolRoutersGot = True
                                            Case "sourcenames"
                                                If ListRouterType = enmSelectedRouterType.enmRTRTypAxiaAudio Then
                                                    SourceNames = New clsSATable("" & vbTab & "", 3)
                                                    SourceNamesVersion = args(args.GetUpperBound(0))
                                                End If
                                            Case "sourceaddresses"
                                                Select Case ListRouterType
                                                    Case enmSelectedRouterType.enmRTRTypAxiaAudio
                                                        ' When the configured source router is virtual,
                                                        ' address rows from real routers go to the staging
                                                        ' table for SetLimitedSources. Otherwise only rows
                                                        ' for the configured router reach SourceAddresses.
                                                        If GetRouterType(MasterSettings.intPFSourceRouter) = enmSelectedRouterType.enmRTRTypVirtual Then
                                                            boolHasGotVirtual = True
                                                            TempHolderAddresses = New clsSATable("" & vbTab & "", 4)
                                                        Else
                                                            SourceAddresses = New clsSATable("" & vbTab & "", 4)
                                                            SourceAddressesVersion = args(args.GetUpperBound(0))
                                                        End If
                                                    Case enmSelectedRouterType.enmRTRTypVirtual
                                                        ' Only the configured virtual router's addresses are
                                                        ' kept, and boolIsVirtual makes GotMainVirtual run
                                                        ' after the batch.
                                                        If lngSourceRouterNum = MasterSettings.intPFSourceRouter Then
                                                            SourceAddressesVirtual = New clsSATable("" & vbTab & "", 4)
                                                            SourceAddressesVirtualVersion = args(args.GetUpperBound(0))
                                                            boolIsVirtual = True
                                                        End If
                                                End Select
                                            Case Else
                                                strVersion = args(args.GetUpperBound(0))
                                        End Select
                                    End If
                                ElseIf Not strLine.IndexOf("Avail") = 0 And Not strLine.IndexOf("EndList") = 0 And Len(strLine) > 2 And Not strLine = ">>" Then
                                    Select Case LCase(strTextType)
                                        Case "routers"
                                            RouterList.AddRow(strLine)
                                        Case "sourcenames"
                                            SourceNames.AddRow(strLine)
                                        Case "sourceaddresses"
                                            Select Case ListRouterType
                                                Case enmSelectedRouterType.enmRTRTypAxiaAudio
                                                    If boolHasGotVirtual Then
                                                        TempHolderAddresses.AddRow(strLine)
                                                    Else
                                                        If lngSourceRouterNum = MasterSettings.intPFSourceRouter Then
                                                            SourceAddresses.AddRow(strLine)
                                                        End If
                                                    End If
                                                Case enmSelectedRouterType.enmRTRTypVirtual
                                                    If lngSourceRouterNum = MasterSettings.intPFSourceRouter Then
                                                        SourceAddressesVirtual.AddRow(strLine)
                                                    End If
                                            End Select
                                    End Select
                                End If
                            Next

                        Case "listversion"

                    End Select
                End If

            Next

            ' Deferred until all transactions in this batch are parsed, so the tables are complete
            ' before the follow-up requests are sent.
            If boolRoutersGot Then GotRouterList()

            If boolIsVirtual Then
                GotMainVirtual()
            End If

            If boolHasGotVirtual Then
                ' Uses lngSourceRouterNum as last set during this batch, so the most recent
                ' numeric header decides which virtual points match.
                SetLimitedSources(lngSourceRouterNum, TempHolderAddresses)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Opens each LWCP port and then each LWRP port that is not already open. Their
    ''' PortStateChanged handlers then start the polls.
    ''' </summary>
    Private Sub OpenLWRPLWCP()

        Try
            Dim intSub As Integer
            For intSub = 0 To UBound(arrLWCPPorts)
                If Not arrLWCPPorts(intSub).PortOpen Then
                    arrLWCPPorts(intSub).PortOpen = True
                End If
            Next
            For intSub = 0 To UBound(arrLWRPPorts)
                If Not arrLWRPPorts(intSub).PortOpen Then
                    arrLWRPPorts(intSub).PortOpen = True
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Closes every LWRP, LWCP and PF port and clears all router and source tables with their
    ''' versions. It reloads the settings and schedules OpenPorts 200 ms later through timReOpen. If
    ''' any step throws, the timer is not started, and boolIsResetting is still cleared in Finally.
    ''' </summary>
    Friend Sub ResetApplication()
        boolIsResetting = True
        Try
            Dim ClientPort As clsTCPClient
            For Each ClientPort In arrLWRPPorts
                ClientPort.PortOpen = False
            Next

            For Each ClientPort In arrLWCPPorts
                ClientPort.PortOpen = False
            Next

            prtPFServer.PortOpen = False

            ' New tables use the same column counts as in AnalyzePFSData: 6 for routers, 3 for
            ' names and 4 for addresses.
            RouterList = New clsSATable("" & vbTab & "", 6)
            RouterListVersion = Nothing
            SourceNames = New clsSATable("" & vbTab & "", 3)
            SourceNamesVersion = Nothing
            SourceAddresses = New clsSATable("" & vbTab & "", 4)
            SourceAddressesVersion = Nothing
            SourceAddressesVirtual = New clsSATable("" & vbTab & "", 4)
            SourceAddressesVirtualVersion = Nothing
            ' Assigning Nothing to a Long sets it to 0.
            lngAxiaAudioRouter = Nothing
            VirtualPointList = New ArrayList
            TempHolderAddresses = New clsSATable
            SelectedRouterType = enmSelectedRouterType.enmRTRTypNotInitialized

            LoadMasterSettings()

            timReOpen.Interval = 200
            timReOpen.Start()
        Catch ex As Exception

        Finally
            boolIsResetting = False
        End Try

    End Sub

    Private Sub timReOpen_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timReOpen.Tick
        ' Stopping first makes each Start produce exactly one OpenPorts call.
        timReOpen.Stop()
        OpenPorts()
    End Sub
    Private Sub LicFailTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LicFailTimer.Tick
        ' Lowers the count before the check, so starting from 30 the application ends on the 30th
        ' tick. Until then the form's label shows the remaining seconds.
        licFailCountDown -= 1
        If licFailCountDown = 0 Then End
        Try
            If Not LicFailForm Is Nothing Then LicFailForm.lblCountdown.Text = licFailCountDown
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Switches the PF server and reconnects. If the current settings equal the primary server plus
    ''' the PF port, it moves to the secondary. Any other value returns to the primary. timReOpen
    ''' then calls OpenPorts, which restarts this timer at 5 s, so the two servers alternate until
    ''' one sends data.
    ''' </summary>
    Private Sub RollServerTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles RollServerTimer.Tick
        Try
            RollServerTimer.Enabled = False
            prtPFServer.PortOpen = False

            If prtPFServer.PortInfo.PortSettings = MasterSettings.PathfinderPrimary & "," & MasterSettings.intPFPort Then
                prtPFServer.PortInfo.PortSettings = MasterSettings.PathfinderSecondary & "," & MasterSettings.intPFPort
            Else
                prtPFServer.PortInfo.PortSettings = MasterSettings.PathfinderPrimary & "," & MasterSettings.intPFPort
            End If
            timReOpen.Enabled = True
        Catch ex As Exception

        End Try
    End Sub

End Module

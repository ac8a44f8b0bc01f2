Partial Module DataMod

    ''' <summary>
    ''' Reads MasterSettings.xml from the current directory, or stores the defaults of
    ''' Form1.GenerateBootStrap when it is missing, then builds the hosts with their fader infos and
    ''' the LWCP, LWRP and server ports with their handlers. Each port's ID is its array index.
    ''' </summary>
    Friend Sub LoadMasterSettings()
        Dim intEngine, intSub, intIn As Integer
        Dim VMIXHost As clsVMIXHost
        Dim FaderInfo As ClsFaderInfo

        If IO.File.Exists("MasterSettings.xml") Then
            Dim reader As New System.Xml.Serialization.XmlSerializer(GetType(clsStoreMasterSettings))
            Using file As New IO.StreamReader("MasterSettings.xml")
                MasterSettings = reader.Deserialize(file)
            End Using
        Else
            Form1.GenerateBootStrap()
        End If

        ' ReDim without Preserve builds new arrays with ENGINECOUNT slots, indexed by engine, so
        ' calling this again drops the earlier hosts, ports and buffers from them.
        ReDim arrVMIXHosts(ENGINECOUNT - 1), arrLWCPPorts(ENGINECOUNT - 1), arrLWCPData(ENGINECOUNT - 1)
        ReDim arrLWRPPorts(ENGINECOUNT - 1), arrLWRPData(ENGINECOUNT - 1)
        For intEngine = 0 To ENGINECOUNT - 1
            ' MasterSettings.arrEngines must hold at least ENGINECOUNT entries, or this indexing
            ' throws.
            With MasterSettings.arrEngines(intEngine)
                VMIXHost = New clsVMIXHost
                VMIXHost.strIP = .strLWCPIP
                VMIXHost.strEngineIP = .strLWRPIP
                ' The bound is inclusive, so there are MASTERFADERTOPCOUNT + 1 sub mixers, and
                ' arrVMIXers needs that many entries.
                For intSub = 0 To MASTERFADERTOPCOUNT
                    With .arrVMIXers(intSub)
                        For intIn = 0 To VMIXFADERCOUNT - 1
                            FaderInfo = New ClsFaderInfo
                            ' Flattens (sub, input) into one index. For example, if VMIXFADERCOUNT
                            ' were 8, sub 1 input 2 gives 10, so arrFaderInfo needs
                            ' (MASTERFADERTOPCOUNT + 1) * VMIXFADERCOUNT slots.
                            FaderInfo.intID = intSub * VMIXFADERCOUNT + intIn
                            FaderInfo.strTag = VMIXHost.strIP & "_SUB" & intSub + 1 & "_Fader" & intIn + 1
                            FaderInfo.strAudioMap = .arrVMIXInputFaders(intIn).strFaderLWRPAddress
                            FaderInfo.boolIsVisisble = .arrVMIXInputFaders(intIn).boolIsVisible
                            VMIXHost.arrFaderInfo(FaderInfo.intID) = FaderInfo
                        Next
                        FaderInfo = New ClsFaderInfo
                        ' Submaster IDs are plain sub indexes and overlap the input fader IDs,
                        ' which is why they go into their own array, arrSubMasterFaderInfo.
                        FaderInfo.intID = intSub
                        FaderInfo.strTag = VMIXHost.strIP & "_SUB" & intSub + 1 & "_Master"
                        FaderInfo.strAudioMap = .VMIXMasterFader.strFaderLWRPAddress
                        FaderInfo.boolIsVisisble = .VMIXMasterFader.boolIsVisible
                        FaderInfo.FaderStyle = ClsFaderInfo.enmFaderType.enmFaderSubMaster
                        VMIXHost.arrSubMasterFaderInfo(intSub) = FaderInfo
                    End With
                Next
                arrVMIXHosts(intEngine) = VMIXHost
                ' The "ip,port" settings text must keep this exact form, because
                ' LWRPPortDataReceived finds the host by rebuilding the same string. The port ID
                ' is the engine index, which selects the matching data buffer.
                arrLWCPPorts(intEngine) = NewPort(.strLWCPIP & "," & LWCPPORT, intEngine, AddressOf LWCPPortDataReceived, AddressOf LWCPPortStateChanged)
                arrLWCPData(intEngine) = New System.Text.StringBuilder
                arrLWRPPorts(intEngine) = NewPort(.strLWRPIP & "," & LWRPPORT, intEngine, AddressOf LWRPPortDataReceived, AddressOf LWRPPortStateChanged)
                arrLWRPData(intEngine) = New System.Text.StringBuilder
            End With
        Next

        ' The Pathfinder port also gets ID 0, the same as engine 0's ports. It has its own
        ' handlers and buffer, PFPortData, so the IDs do not collide.
        prtPFServer = NewPort(MasterSettings.PathfinderPrimary & "," & MasterSettings.intPFPort, 0, AddressOf PFSPortDataReceived, AddressOf PFSPortStateChanged)
        PFPortData = New System.Text.StringBuilder
    End Sub

    ''' <summary>
    ''' The function name serves as the result variable. Both handlers are attached before the
    ''' client is returned, so any later DataReceived or PortStateChanged event reaches them.
    ''' </summary>
    Private Function NewPort(ByVal strSettings As String, ByVal lngPortID As Long, ByVal DataHandler As IPort.DataReceivedEventHandler, ByVal StateHandler As IPort.PortStateChangedEventHandler) As clsTCPClient
        NewPort = New clsTCPClient
        NewPort.PortInfo.PortSettings = strSettings
        NewPort.PortInfo.PortID = lngPortID
        AddHandler NewPort.DataReceived, DataHandler
        AddHandler NewPort.PortStateChanged, StateHandler
    End Function

    ''' <summary>
    ''' Reads the engine's LWRP replies, one per CRLF line: "IP ... hostname NAME" names the engine,
    ''' "MTR OCH n PEEK:l:r ..." (tenths of dB) drives the meters of the faders on screen mapped to
    ''' OCH_n, and "DST n ... ADDR:"stream &lt;name&gt;"" (SRC for ICH_n) is the fader's source.
    ''' </summary>
    Friend Sub LWRPPortDataReceived(ByVal strData As String, ByVal lngPortID As Long, ByVal lngSubID As Long)
        ' The packed arguments must stay in the order of the delegate's parameters for Invoke.
        Dim MyArray() As Object = {strData, lngPortID, lngSubID}
        If MasterForm.InvokeRequired Then
            ' Invoke runs this same sub again on the form's thread, where InvokeRequired is False,
            ' and blocks the caller until it finishes.
            MasterForm.Invoke(New dgtLWRPPortDataReceived(AddressOf LWRPPortDataReceived), MyArray)
        Else
            ' Any exception ends the loop for this call, but the buffer already holds only the
            ' unfinished piece, so the complete lines left unprocessed are not retried.
            Try
                Dim strLines() As String
                Dim strLine, strMap, strItem, arrLevels() As String
                Dim Args As Collection
                Dim VMIXHost As clsVMIXHost = Nothing
                Dim FaderInfo As ClsFaderInfo
                Dim Fader As clsFaderPanel
                Dim I As Integer

                ' If no host matches, VMIXHost stays Nothing and every line is skipped below,
                ' although the data is still buffered. If several hosts match, the last one wins.
                For Each Host As clsVMIXHost In arrVMIXHosts
                    If Host.strEngineIP & "," & LWRPPORT = arrLWRPPorts(CInt(lngPortID)).PortInfo.PortSettings Then VMIXHost = Host
                Next
                ' The last piece has no CRLF yet and waits for the next data.
                arrLWRPData(CInt(lngPortID)).Append(strData)
                ' For example, "MTR OCH 1 PEEK:-200:-210" & vbCrLf & "IP ad" splits into two
                ' pieces: the first is handled now and "IP ad" is kept. Data ending in CRLF leaves
                ' an empty last piece, which clears the buffer.
                strLines = Split(arrLWRPData(CInt(lngPortID)).ToString, vbCrLf)
                arrLWRPData(CInt(lngPortID)).Length = 0
                arrLWRPData(CInt(lngPortID)).Append(strLines(UBound(strLines)))

                For I = 0 To UBound(strLines) - 1
                    strLine = strLines(I)
                    ' Args is a VB Collection, which is 1-based, so Args(1) is the command word.
                    Args = ParseLine(strLine)
                    If Args.Count < 2 Or VMIXHost Is Nothing Then Continue For
                    Select Case UCase(Args(1))
                        Case "IP"
                            For intArg As Integer = 2 To Args.Count - 1
                                ' The loop stops at Count - 1, so Args(intArg + 1) always stays in
                                ' range.
                                If LCase(Args(intArg)) = "hostname" Then VMIXHost.strEngineHostName = Args(intArg + 1)
                            Next
                        Case "MTR"
                            If Args.Count < 4 Then Continue For
                            ' For example, "MTR OCH 3 PEEK:-120:-135" gives strMap "OCH_3" and
                            ' meter levels of -12 and -13.5.
                            strMap = UCase(Args(2)) & "_" & Args(3)
                            For Each strItem In Args
                                If UCase(strItem).StartsWith("PEEK:") Then
                                    arrLevels = Split(strItem, ":")
                                    For Each Fader In arrFaders
                                        If Fader.FaderInfo.strAudioMap = strMap Then
                                            Fader.MeterLevel(0) = CSng(arrLevels(1)) / 10
                                            Fader.MeterLevel(1) = CSng(arrLevels(2)) / 10
                                        End If
                                    Next
                                End If
                            Next
                        Case "DST", "SRC"
                            ' A DST number names an output channel (OCH_n) and a SRC number an
                            ' input channel (ICH_n), matching the strAudioMap values read from the
                            ' settings.
                            strMap = If(UCase(Args(1)) = "DST", "OCH_", "ICH_") & Args(2)
                            For Each strItem In Args
                                If UCase(strItem).StartsWith("ADDR:") Then
                                    ' Substring(5) drops "ADDR:", and Replace removes every double
                                    ' quote from what remains.
                                    strItem = Replace(strItem.Substring(5), """", Nothing)
                                    ' Updating the host's stored fader infos (inputs and
                                    ' submasters) keeps the source for panels built later, while
                                    ' the loop below updates the panels already on screen.
                                    For Each FaderInfo In VMIXHost.arrFaderInfo.Concat(VMIXHost.arrSubMasterFaderInfo)
                                        If FaderInfo.strAudioMap = strMap Then
                                            FaderInfo.strSourcePath = strItem
                                            FaderInfo.strSourceName = strItem
                                        End If
                                    Next
                                    For Each Fader In arrFaders
                                        If Fader.FaderInfo.strAudioMap = strMap Then Fader.SourceName = strItem
                                    Next
                                End If
                            Next
                    End Select
                Next
            Catch ex As Exception
            End Try
        End If
    End Sub

End Module

' Models a Livewire routing IO that holds a control address, device name, host IO id and gain, and
' turns that state into SAP messages for gain subscription and for gain or button control. Each
' property reads and writes its field under the inherited m_ThreadLocker and calls
' OnRouterIoChanged after releasing the lock, and only when the value changed. GetIoTypeFromName
' classifies the IO from its name, direction and device type. That type then drives the limits
' from GetGainAbilities and the object paths built for subscriptions and Set messages.
' SetPropertyValueByName and GetPropertyValueByName map names onto the same properties before
' falling back to BaseIO.
Imports System.Net
Imports SeltaVo
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers.Livewire.IOs
    <SapObject>
    Public MustInherit Class LivewireIO : Inherits BaseIO

#Region "Constants"
        ''' <summary>
        ''' Property names that GetGainControlChangeMessage writes as name=value entries into a Set
        ''' message's PropertyList. The ELEMENT_ names are for element fader channels, the VMIX_
        ''' names for VMIX inputs and subs, and the IO_ names for plain LWRP sources and
        ''' destinations.
        ''' </summary>
        Public Const ELEMENT_FADER_GAIN As String = "Fader_Gain"
        Public Const VMIX_FADER_GAIN As String = "GAIN"
        Public Const VMIX_MASTER_GAIN As String = "Master_Gain"
        Public Const IO_OUTPUT_GAIN As String = "OutputGain"
        Public Const IO_INPUT_GAIN As String = "InputGain"
        Public Const VMIX_STATE As String = "State"
        Public Const ELEMENT_FADER_ON_STATE As String = "ON_State"
        ''' <summary>
        ''' Program bus assignment names. GetGainControlChangeMessage picks one from the ButtonData
        ''' values PGM1 to PGM4 or PGM1On to PGM4On, and the value is ON or OFF.
        ''' </summary>
        Public Const ELEMENT_ASG_PGM_1 As String = "Asg_PGM1"
        Public Const ELEMENT_ASG_PGM_2 As String = "Asg_PGM2"
        Public Const ELEMENT_ASG_PGM_3 As String = "Asg_PGM3"
        Public Const ELEMENT_ASG_PGM_4 As String = "Asg_PGM4"
#End Region
        Public Shared sm_Gain_PropertyName As String = "Gain"

        ''' <summary>
        ''' All three constructors set the same defaults: the any-address IP, an empty device name
        ''' and host IO, and -1001 for gain. GetGainAbilities treats -1001 as the unset marker and
        ''' replaces it with the type's minimum. If the write lock is not taken, the fields keep
        ''' their type defaults.
        ''' </summary>
        Public Sub New()
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_ControlIp = IPAddress.Any
                m_DeviceName = String.Empty
                m_HostIo = String.Empty
                m_Gain = -1001
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Sets the same defaults as the parameterless constructor, after BaseIO has stored the id
        ''' and name.
        ''' </summary>
        Public Sub New(id As Integer, name As String)
            MyBase.New(id, name)

            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_ControlIp = IPAddress.Any
                m_DeviceName = String.Empty
                m_HostIo = String.Empty
                m_Gain = -1001
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

        ''' <summary>
        ''' Passes a description to the base as well; the defaults are the same as above.
        ''' </summary>
        Public Sub New(id As Integer, name As String, description As String)
            MyBase.New(id, name, description)

            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_ControlIp = IPAddress.Any
                m_DeviceName = String.Empty
                m_HostIo = String.Empty
                m_Gain = -1001
                m_ThreadLocker.ExitWriteLock()
            End If
        End Sub

#Region "Private Members"
        ''' <summary>
        ''' Backing fields. Apart from the constructors, each is read and written only under
        ''' m_ThreadLocker inside the properties below, and the rest of the class goes through those
        ''' properties.
        ''' </summary>
        Private m_ControlIp As IPAddress
        Private m_DeviceName As String
        Private m_HostIo As String
        ''' <summary>
        ''' Gain in tenths of a decibel, going by the limit comments in GetGainAbilities and the
        ''' divide by ten in GetPcpGainValue. -1001 marks a gain that has not been set.
        ''' </summary>
        Private m_Gain As Single
#End Region

#Region "Public Properties"
        Public Property ControlIp As IPAddress
            Get
                ' If the read lock is not taken, the getter reports IPAddress.Any, the same value
                ' a new instance starts with.
                Dim retval As IPAddress = IPAddress.Any
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = Me.m_ControlIp
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(ByVal value As IPAddress)
                Dim changed As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' The shared Equals treats two Nothing values as equal and otherwise uses
                    ' IPAddress.Equals, so assigning an equal address raises no event.
                    If Not Equals(Me.m_ControlIp, value) Then
                        Me.m_ControlIp = value
                        changed = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If

                ' The event is raised outside the write lock, so a handler that reads properties
                ' back does not run while the lock is held.
                If changed Then
                    OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "ControlIp"))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Exposed to SAP as read-only, with single-number syntax. The setter is still used inside
        ''' this class by GetGainAbilities and SetPropertyValueByName.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.Read, SapPropertyAttribute.SyntaxTypes.SingleNum, False, False)>
        Public Property Gain As Single
            Get
                ' Falls back to the unset marker -1001 if the read lock is not taken.
                Dim retVal As Single = -1001
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retVal = Me.m_Gain
                    m_ThreadLocker.ExitReadLock()
                End If

                Return retVal
            End Get
            Set(value As Single)
                Dim changed As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    ' The comparison is an exact floating-point one, so writing the same value
                    ' twice raises no second event.
                    If Not Me.m_Gain = value Then
                        Me.m_Gain = value
                        changed = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If

                If changed Then
                    OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "Gain"))
                End If
            End Set
        End Property


        ''' <summary>
        ''' Gets and sets the name of the device. In the case where we are using older device paths we 
        ''' cannot be sure that the pathId will be valid but the device name will be so if device name is 
        ''' set on io return the device names from the RoutingDevice.
        ''' </summary>
        Public Overridable Property DeviceName As String
            Get
                ' The device's own name wins whenever RoutingDevice is set, so the stored
                ' m_DeviceName is returned only for IOs not tied to a device.
                Dim retValue As String = String.Empty

                If RoutingDevice IsNot Nothing Then
                    retValue = RoutingDevice.Name
                Else
                    If m_ThreadLocker.TryEnterReadLock(-1) Then
                        retValue = Me.m_DeviceName
                        m_ThreadLocker.ExitReadLock()
                    End If
                End If

                Return retValue
            End Get
            Set(value As String)
                ' The setter compares against the stored field, not the getter. It stores the
                ' value and raises the event even when RoutingDevice is set, and in that case the
                ' getter keeps returning the device's name.
                Dim changed As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If Not Me.m_DeviceName = value Then
                        Me.m_DeviceName = value
                        changed = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If

                If changed Then
                    OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "DeviceName"))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Host-side IO identifier appended after Src or Dst in the LWRP paths built by
        ''' GenerateGainSubscriptionMessage and GetLwrpControlRoot. An empty value leaves those
        ''' paths ending in the bare id separator.
        ''' </summary>
        Public Property HostIo As String
            Get
                Dim retval As String = String.Empty
                If m_ThreadLocker.TryEnterReadLock(-1) Then
                    retval = Me.m_HostIo
                    m_ThreadLocker.ExitReadLock()
                End If
                Return retval
            End Get
            Set(ByVal value As String)
                Dim changed As Boolean = False
                If m_ThreadLocker.TryEnterWriteLock(-1) Then
                    If Not Me.m_HostIo = value Then
                        Me.m_HostIo = value
                        changed = True
                    End If
                    m_ThreadLocker.ExitWriteLock()
                End If

                If changed Then
                    OnRouterIoChanged(New RouterIoChangedEventArgs(-1, Me, "HostIo"))
                End If
            End Set
        End Property

#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Builds a Sub SAP message for the object whose gain this IO reports. It returns Nothing
        ''' when RoutingDevice is unset, when the type has no subscription path, or when the name
        ''' cannot be parsed. Paths start at Devices 0 followed by the device's SAP type name and
        ''' its PathId. LWRP types continue through LwrpInterpreter and LwrpRoot to Src or Dst plus
        ''' HostIo, while VMIX and element faders go through LwcpInterpreter and LwcpRoot.
        ''' </summary>
        Public Function GenerateGainSubscriptionMessage() As SapMessage
            Dim retMsg As SapMessage = Nothing, lwrpIoPath As String = String.Empty, lwrpIoName As String, devicePath As String = String.Empty, lwrpRoot As String
            Dim ioType As LivewireIoTypes = LivewireIoTypes.Unknown
            ' Without a RoutingDevice the type stays Unknown, no case matches, and Nothing is
            ' returned.
            If RoutingDevice IsNot Nothing Then
                ioType = LivewireIO.GetIoTypeFromName(Name, IsDestination, RoutingDevice.DeviceType)
                devicePath = $"Devices{LwcpMessageBase.GetIdSeparator}0{SapMessage.GetObjectSeparator}{RoutingDevice.DeviceTypeSapName:s}{LwcpMessageBase.GetIdSeparator}{RoutingDevice.PathId.ToString}"
            End If

            Select Case ioType
                ' Only these types subscribe through LWRP. The Mpeg iPort types, element outputs,
                ' VMIXMainOut, VMIXFaderOut, Gpi and every other unlisted type fall through and
                ' get Nothing.
                Case LivewireIoTypes.AudioSource, LivewireIoTypes.AudioDest, LivewireIoTypes.AESSource, LivewireIoTypes.AESDest, LivewireIoTypes.MicSource, LivewireIoTypes.IportEncoderLw, LivewireIoTypes.IportDecoderLw, LivewireIoTypes.XNodeAudio
                    lwrpRoot = $"{devicePath}{SapMessage.GetObjectSeparator}LwrpInterpreter{LwcpMessageBase.GetIdSeparator}0{SapMessage.GetObjectSeparator}LwrpRoot{LwcpMessageBase.GetIdSeparator}0"
                    If Not IsDestination Then
                        lwrpIoPath = $"{lwrpRoot}{SapMessage.GetObjectSeparator}Src{LwcpMessageBase.GetIdSeparator}{HostIo}"
                    Else
                        lwrpIoPath = $"{lwrpRoot}{SapMessage.GetObjectSeparator}Dst{LwcpMessageBase.GetIdSeparator}{HostIo}"
                    End If
                    ' The Sub message carries no properties; the path alone names what is
                    ' subscribed to.
                    retMsg = New SapMessage(SapMessage.Operations.Sub, lwrpIoPath, New List(Of String), New List(Of SapMessageSystemItem))
                Case LivewireIoTypes.VMIXFaderIn
                    'subscribe to vmix object
                    'FADER GAIN CURRENT "-1001"
                    lwrpRoot = $"{devicePath}{SapMessage.GetObjectSeparator}LwcpInterpreter{LwcpMessageBase.GetIdSeparator}0{SapMessage.GetObjectSeparator}LwcpRoot{LwcpMessageBase.GetIdSeparator}0{SapMessage.GetObjectSeparator}VMIX{LwcpMessageBase.GetIdSeparator}0"
                    ' Example: Name "VMIX 1 IN 3" trims to "1 IN 3" and splits into "1", "IN",
                    ' "3", giving SUB 1 and IN 3 under VMIX 0. The middle word is not checked.
                    ' Because the split is on single spaces, "VMIX 1  IN 3" puts "IN" in the third
                    ' slot, so TryParse fails and no message is built.
                    If m_Name.StartsWith("VMIX", StringComparison.OrdinalIgnoreCase) Then
                        lwrpIoName = Name.Substring(4).Trim()
                        Dim residual() As String = lwrpIoName.Split(CChar(" "))
                        If residual.GetUpperBound(0) >= 2 Then
                            Dim intSub As Integer, intIp As Integer
                            If Integer.TryParse(residual(0), intSub) _
                                AndAlso Integer.TryParse(residual(2), intIp) Then
                                lwrpIoPath = $"{lwrpRoot}{SapMessage.GetObjectSeparator}SUB{LwcpMessageBase.GetIdSeparator}{intSub}{SapMessage.GetObjectSeparator}IN{LwcpMessageBase.GetIdSeparator}{intIp}"
                            End If
                        End If
                    End If
                    ' A VMIX fader whose name does not parse gets no message, even though its type
                    ' was recognised.
                    If lwrpIoPath <> String.Empty Then retMsg = New SapMessage(SapMessage.Operations.Sub, lwrpIoPath, New List(Of String), New List(Of SapMessageSystemItem))
                Case LivewireIoTypes.VMIXSUBOut
                    'subscribe to vmix object
                    'FADER GAIN CURRENT "-1001"
                    lwrpRoot = $"{devicePath}{SapMessage.GetObjectSeparator}LwcpInterpreter{LwcpMessageBase.GetIdSeparator}0{SapMessage.GetObjectSeparator}LwcpRoot{LwcpMessageBase.GetIdSeparator}0{SapMessage.GetObjectSeparator}VMIX{LwcpMessageBase.GetIdSeparator}0"
                    ' The name must end in Sub here, while GetIoTypeFromName accepts Sub anywhere.
                    ' So "VMIX 2 Sub" subscribes to SUB 2, but "VMIX Sub 2" gets this type and no
                    ' message.
                    If m_Name.StartsWith("VMIX", StringComparison.OrdinalIgnoreCase) AndAlso m_Name.EndsWith("Sub", StringComparison.OrdinalIgnoreCase) Then
                        lwrpIoName = Name.Substring(4).Trim()
                        Dim residual() As String = lwrpIoName.Split(CChar(" "))
                        ' At least two words are needed, the sub number and the trailing Sub,
                        ' although only the first is parsed.
                        If residual.GetUpperBound(0) >= 1 Then
                            Dim intSub As Integer
                            If Integer.TryParse(residual(0), intSub) Then
                                lwrpIoPath = $"{lwrpRoot}{SapMessage.GetObjectSeparator}SUB{LwcpMessageBase.GetIdSeparator}{intSub}"
                            End If
                        End If
                    End If
                    If lwrpIoPath <> String.Empty Then retMsg = New SapMessage(SapMessage.Operations.Sub, lwrpIoPath, New List(Of String), New List(Of SapMessageSystemItem))
                Case LivewireIoTypes.ElementFaderIn
                    'subscribe to element object
                    lwrpRoot = $"{devicePath}{SapMessage.GetObjectSeparator}LwcpInterpreter{LwcpMessageBase.GetIdSeparator}0{SapMessage.GetObjectSeparator}LwcpRoot{LwcpMessageBase.GetIdSeparator}0"
                    ' Example: "Channel 5" gives "5" and a path ending in FaCH 5. The trimmed text
                    ' is used rather than the parsed integer, so "Channel 05" keeps "05" here
                    ' while GetLwcpControlRoot writes 5.
                    If m_Name.StartsWith("Channel", StringComparison.OrdinalIgnoreCase) Then
                        lwrpIoName = Name.Substring(7).Trim()
                        Dim intCh As Integer
                        If Integer.TryParse(lwrpIoName, intCh) Then
                            lwrpIoPath = $"{lwrpRoot}{SapMessage.GetObjectSeparator}FaCH{LwcpMessageBase.GetIdSeparator}{lwrpIoName}"
                        End If
                    End If
                    If lwrpIoPath <> String.Empty Then retMsg = New SapMessage(SapMessage.Operations.Sub, lwrpIoPath, New List(Of String), New List(Of SapMessageSystemItem))
            End Select

            Return retMsg
        End Function

        ''' <summary>
        ''' Returns the abilities as a comma-separated key=value string for PCP, or an empty string
        ''' when GetGainAbilities returns Nothing because there is no RoutingDevice. Calling it can
        ''' change Gain as a side effect through GetGainAbilities.
        ''' </summary>
        Public Function GetGainAbilitiesPcpData() As String
            Dim retVal As String = String.Empty, myAbilities As GainAbilities = GetGainAbilities()
            If myAbilities IsNot Nothing Then
                retVal = GetGainAbilitiesText(myAbilities)
            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Looks up the limits for this IO's type and reconciles Gain with them before copying Gain
        ''' into the result. It needs RoutingDevice; without one it returns Nothing and leaves Gain
        ''' untouched.
        ''' </summary>
        Public Function GetGainAbilities() As GainAbilities
            Dim retAbilities As GainAbilities = Nothing, ioType As LivewireIoTypes
            If RoutingDevice IsNot Nothing Then
                ioType = LivewireIO.GetIoTypeFromName(Name, IsDestination, RoutingDevice.DeviceType)
                retAbilities = LivewireIO.GetGainAbilities(ioType, Me)
                ' Select Case True runs the first branch whose condition is true. An IO with gain
                ' abilities whose Gain is still -1001 moves to its minimum: an AudioSource becomes
                ' -120 and raises RouterIoChanged. An IO without abilities is forced back to
                ' -1001. An IO with abilities and a real gain keeps it, with no clamping to
                ' MinGain or MaxGain.
                Select Case True
                    Case retAbilities.HasGainAbilities AndAlso Me.Gain = -1001
                        'set gain to min gain as the ability property.
                        Me.Gain = retAbilities.MinGain
                    Case Not retAbilities.HasGainAbilities
                        'set gain to error value
                        Me.Gain = -1001
                End Select

                ' Read back through the property, so the result carries the value just written.
                retAbilities.Gain = Me.Gain
            End If

            Return retAbilities
        End Function

        ''' <summary>
        ''' Builds a Set SAP message that changes one control on this IO. With empty ButtonData it
        ''' sets a gain; otherwise it sets an on/off or PGM button whose state comes from value
        ''' being True or False. The type is worked out again from the name on each call, so
        ''' RoutingDevice must be set. Nothing means no property could be added.
        ''' </summary>
        Public Function GetGainControlChangeMessage(devicePath As String, value As String, Optional ButtonData As String = "") As SapMessage
            '// ELEMENT FADER PATH
            '// " 2 OF ELEMENTS [1] 2 OF ElementRoot 0 OF LwcpControlRoot 0 OF FaderChannels ElementFaderBay1 0 OF ChannelSet [2] Fader_Gain "-1001"
            '// VMIX PATH
            '// "0 OF ELEMENTS [1] 6 OF ElementRoot 0 OF LwcpControlRoot 0 OF VMIX VMIX01 SUB1 IN1 GAIN \"-1001\"
            '// "0 OF ELEMENTS [1] 6 OF ElementRoot 0 OF LwcpControlRoot 0 OF VMIX VMIX01 SUB1 IN1 STATE OFF
            '// OTHER DEVICES
            '// " 1 OF ELEMENTS [1] 1 OF ProdLanRoot 0 OF LwrpControlRoot 0 OF Devices 6 OF AudioSourceBlockIoMap 1 OF Src JSC0891648
            '//"GAIN" is currently has the value of "-1001'
            '//If the dB value cannot be cofirmed, then the gain payload is returned as "-1001".

            'This is the only LwcpPath that can have a ButtonData value (Channel Button State)
            'So if ButtonData has a value we are dealing with a LwcpPath that has an On/Off state wiht it.
            Dim retMsg As SapMessage = Nothing
            ' GetType Is compares exact runtime types, so classes derived from these two are
            ' excluded along with every other LivewireIO.
            If Me.GetType() Is GetType(LivewireAudioDestination) OrElse Me.GetType() Is GetType(LivewireAudioSource) Then
                Dim ioType As LivewireIoTypes = LivewireIO.GetIoTypeFromName(Name, IsDestination, RoutingDevice.DeviceType)

                Select Case ioType
                    Case LivewireIoTypes.ElementFaderIn
                        'Update the element FADER GAIN current
                        retMsg = Me.GetLwcpControlRoot(ioType, devicePath)
                        Dim onState As String
                        ' value does double duty: gain text for the gain branch, and True or False
                        ' for buttons. Any other text gives an empty state, which a button still
                        ' sends, for example as ON_State=.
                        If String.Equals(value, "True", StringComparison.OrdinalIgnoreCase) Then
                            onState = "ON"
                        ElseIf String.Equals(value, "False", StringComparison.OrdinalIgnoreCase) Then
                            onState = "OFF"
                        Else
                            onState = String.Empty
                        End If

                        If retMsg IsNot Nothing Then
                            If ButtonData.IsNullOrEmpty Then
                                Dim gainValue As String = value
                                Dim dblValue As Double
                                ' Quotes are stripped only to test whether the text is a number;
                                ' the original value, quotes included, is what gets sent. Anything
                                ' at or below -79, such as "-80", is replaced by the literal
                                ' -3276.8, while "-78.5" goes through unchanged. Text that is not
                                ' a number adds nothing, and the message becomes Nothing below.
                                If Double.TryParse(gainValue.Replace("""", "").Trim(), dblValue) Then
                                    If dblValue <= -79 Then gainValue = "-3276.8"
                                    retMsg.PropertyList.Add($"{ELEMENT_FADER_GAIN}={gainValue}")
                                End If
                            ElseIf String.Equals(ButtonData, "ChannelOn", StringComparison.OrdinalIgnoreCase) Then
                                retMsg.PropertyList.Add($"{ELEMENT_FADER_ON_STATE}={onState}")
                            ElseIf String.Equals(ButtonData, "PGM1", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(ButtonData, "PGM1On", StringComparison.OrdinalIgnoreCase) Then
                                '//SRC::30D6 OF LINE6 CH1 2 OF FaderChannels [2] 0 OF ChannelSet[28] Asg_PGM1 "ON"
                                retMsg.PropertyList.Add($"{ELEMENT_ASG_PGM_1}={onState}")
                            ElseIf String.Equals(ButtonData, "PGM2", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(ButtonData, "PGM2On", StringComparison.OrdinalIgnoreCase) Then
                                retMsg.PropertyList.Add($"{ELEMENT_ASG_PGM_2}={onState}")
                            ElseIf String.Equals(ButtonData, "PGM3", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(ButtonData, "PGM3On", StringComparison.OrdinalIgnoreCase) Then
                                retMsg.PropertyList.Add($"{ELEMENT_ASG_PGM_3}={onState}")
                            ElseIf String.Equals(ButtonData, "PGM4", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(ButtonData, "PGM4On", StringComparison.OrdinalIgnoreCase) Then
                                retMsg.PropertyList.Add($"{ELEMENT_ASG_PGM_4}={onState}")
                            End If
                            ' An unrecognised ButtonData or an unparsable gain leaves the list
                            ' empty, and an empty Set message is dropped rather than returned.
                            If retMsg.PropertyList.Count = 0 Then retMsg = Nothing
                        End If
                    ' VMIX inputs send the gain text as given, with no range or number check. Only
                    ' the ChannelOn button is handled here; PGM buttons yield Nothing.
                    Case LivewireIoTypes.VMIXFaderIn
                        'Update the VMIX FADER GAIN current
                        retMsg = Me.GetLwcpControlRoot(ioType, devicePath)
                        Dim onState As String
                        If String.Equals(value, "True", StringComparison.OrdinalIgnoreCase) Then
                            onState = "ON"
                        ElseIf String.Equals(value, "False", StringComparison.OrdinalIgnoreCase) Then
                            onState = "OFF"
                        Else
                            onState = String.Empty
                        End If

                        If retMsg IsNot Nothing Then
                            If ButtonData.IsNullOrEmpty Then
                                retMsg.PropertyList.Add($"{VMIX_FADER_GAIN}={value}")
                            ElseIf String.Equals(ButtonData, "ChannelOn", StringComparison.OrdinalIgnoreCase) Then
                                retMsg.PropertyList.Add($"{VMIX_STATE}={onState}")
                            End If

                            If retMsg.PropertyList.Count = 0 Then retMsg = Nothing
                        End If
                    ' Subs take only a master gain. Any ButtonData leaves the list empty and gives
                    ' Nothing.
                    Case LivewireIoTypes.VMIXSUBOut
                        'Update the VMIX FADER GAIN current
                        retMsg = Me.GetLwcpControlRoot(ioType, devicePath)
                        If retMsg IsNot Nothing Then
                            If ButtonData.IsNullOrEmpty Then
                                retMsg.PropertyList.Add($"{VMIX_MASTER_GAIN}={value}")
                            End If

                            If retMsg.PropertyList.Count = 0 Then retMsg = Nothing
                        End If
                    Case Else
                        ' An LWRP point takes a gain only; a button sends nothing.
                        retMsg = If(ButtonData.IsNullOrEmpty, Me.GetLwrpControlRoot(devicePath), Nothing)
                        If retMsg IsNot Nothing Then
                            ' Destinations set the output gain and sources the input gain. The
                            ' value is passed on without any check.
                            If Me.IsDestination Then
                                retMsg.PropertyList.Add($"{IO_OUTPUT_GAIN}={value}")
                            Else
                                retMsg.PropertyList.Add($"{IO_INPUT_GAIN}={value}")
                            End If
                        End If
                End Select
            End If

            ' Set in one place, so the message from every branch is flagged the same way.
            If retMsg IsNot Nothing Then retMsg.SystemItem_Indi = True

            Return retMsg
        End Function

        ''' <summary>
        ''' Builds a Set message on the LWRP Src or Dst object for HostIo under devicePath. The id
        ''' separator is written as a literal #, unlike GenerateGainSubscriptionMessage, which uses
        ''' LwcpMessageBase.GetIdSeparator. Example: devicePath P and HostIo 7 on a source give P,
        ''' LwrpInterpreter#0, LwrpRoot#0 and Src#7, joined by the object separator.
        ''' </summary>
        Public Function GetLwrpControlRoot(devicePath As String) As SapMessage
            Dim retMsg As SapMessage = Nothing, lwrpRoot As String
            lwrpRoot = $"{devicePath}{SapMessage.GetObjectSeparator}LwrpInterpreter#0{SapMessage.GetObjectSeparator}LwrpRoot#0"
            If IsDestination Then
                lwrpRoot = $"{lwrpRoot}{SapMessage.GetObjectSeparator}Dst#{HostIo}"
            Else
                lwrpRoot = $"{lwrpRoot}{SapMessage.GetObjectSeparator}Src#{HostIo}"
            End If
            retMsg = New SapMessage(SapMessage.Operations.Set, lwrpRoot, New List(Of String), New List(Of SapMessageSystemItem))
            Return retMsg
        End Function

        ''' <summary>
        ''' Builds a Set message on an LWCP object below devicePath, extending LwcpInterpreter#0 and
        ''' LwcpRoot#0 with the fader or sub parsed from Name. The root string is built from literal
        ''' text and so is never empty. If the name does not parse, or the type is not one of the
        ''' three handled, a message on LwcpRoot#0 itself is still returned.
        ''' </summary>
        Public Function GetLwcpControlRoot(ioType As LivewireIoTypes, devicePath As String) As SapMessage
            Dim retMsg As SapMessage = Nothing, lwcpRoot As String
            ' {1} is reused for every separator, giving devicePath, separator, LwcpInterpreter#0,
            ' separator, LwcpRoot#0.
            lwcpRoot = String.Format("{0}{1}{2}#0{1}{3}#0", devicePath, SapMessage.GetObjectSeparator, "LwcpInterpreter", "LwcpRoot")
            Dim element As Integer, ip As Integer, sub1 As Integer, out As Integer, lwcpElement As String = Name, lwcpVmix As String = Name
            Select Case ioType
                Case LivewireIoTypes.ElementFaderIn
                    ' "Channel 12" loses its Channel prefix through ReplaceFirst and trims to
                    ' "12", adding FaCH#12. The parsed integer is written back, so "Channel 012"
                    ' also yields FaCH#12.
                    lwcpElement = lwcpElement.ReplaceFirst("Channel", String.Empty, StringComparison.OrdinalIgnoreCase).Trim()
                    If Integer.TryParse(lwcpElement, element) Then
                        lwcpRoot = $"{lwcpRoot}{SapMessage.GetObjectSeparator}{"FaCH#" & element.ToString()}"
                    End If
                Case LivewireIoTypes.VMIXFaderIn
                    ' Example: "VMIX 1 In 3" becomes "VMIX1In3". The first "in", ignoring case, is
                    ' at index 5, and the "3" after it gives IN#3. "VMIX1" before it loses VMIX to
                    ' leave "1", which gives SUB#1, so the path ends VMIX#0, SUB#1, IN#3.
                    lwcpVmix = lwcpVmix.Replace(" ", String.Empty)
                    out = lwcpVmix.IndexOf("in", StringComparison.OrdinalIgnoreCase)
                    ' out > 0 rejects a name that starts with "in" or does not contain it. The
                    ' length test requires at least one character after it.
                    If out > 0 AndAlso lwcpVmix.Length > out + 2 Then
                        If Integer.TryParse(lwcpVmix.Substring(out + 2), ip) Then
                            lwcpVmix = lwcpVmix.Substring(0, out)
                            lwcpVmix = lwcpVmix.ReplaceFirst("VMIX", String.Empty, StringComparison.OrdinalIgnoreCase).Trim()
                            If Integer.TryParse(lwcpVmix, sub1) Then
                                lwcpRoot = String.Format("{0}{1}{2}{1}{3}{1}{4}", lwcpRoot, SapMessage.GetObjectSeparator, "VMIX#0", "SUB#" & sub1.ToString(), "IN#" & ip.ToString())
                            End If
                        End If
                    End If
                Case LivewireIoTypes.VMIXSUBOut
                    ' "VMIX 2 Sub" becomes "VMIX2Sub", then "2Sub", then "2", which adds VMIX#0
                    ' and SUB#2. Unlike the subscription path, Sub may sit anywhere in the name.
                    lwcpVmix = lwcpVmix.Replace(" ", String.Empty)
                    lwcpVmix = lwcpVmix.ReplaceFirst("VMIX", String.Empty, StringComparison.OrdinalIgnoreCase).Trim()
                    lwcpVmix = lwcpVmix.ReplaceFirst("SUB", String.Empty, StringComparison.OrdinalIgnoreCase).Trim()
                    If Integer.TryParse(lwcpVmix, sub1) Then
                        lwcpRoot = String.Format("{0}{1}{2}{1}{3}", lwcpRoot, SapMessage.GetObjectSeparator, "VMIX#0", "SUB#" & sub1.ToString())
                    End If
                Case Else
            End Select

            If lwcpRoot.IsNullOrEmpty = False Then
                retMsg = New SapMessage(SapMessage.Operations.Set, lwcpRoot, New List(Of String), New List(Of SapMessageSystemItem))
            End If

            Return retMsg
        End Function

        ''' <summary>
        ''' Divides Gain by ten for PCP: a Gain of -120 gives -12, and the unset marker -1001 gives
        ''' -100.1.
        ''' </summary>
        Public Overridable Function GetPcpGainValue() As Single
            Return CSng(Me.Gain / 10)
        End Function

        Public Shared Function GetIoTypeFromIoStat(ioStat As String) As LivewireIoTypes
            Dim retType As LivewireIoTypes = LivewireIoTypes.Unknown

            Return retType
        End Function

        ''' <summary>
        ''' Classifies an IO from its device type first and then, for engine-class devices, from
        ''' fixed name prefixes and direction. deviceType must not be Nothing, since
        ''' ToLowerInvariant is called on it. Names that match no prefix on an engine-class device
        ''' stay Unknown, which later means no gain abilities and no subscription.
        ''' </summary>
        Public Shared Function GetIoTypeFromName(ioName As String, isDest As Boolean, deviceType As String) As LivewireIoTypes
            Dim retType As LivewireIoTypes = LivewireIoTypes.Unknown
            ' Checked before the Select, so any device type beginning with axiaxnode is XNodeAudio
            ' whatever its name or direction.
            If deviceType.ToLowerInvariant.StartsWith("axiaxnode") Then
                retType = LivewireIoTypes.XNodeAudio
                Return retType
            End If

            ' Both sides are lower-cased, so the DeviceNames constants match regardless of case.
            Select Case deviceType.ToLowerInvariant()
                Case (Pathfinder.Lwrp.Elements.Ver.DeviceNames.Element).ToLowerInvariant()
                    ' The Element device name yields Gpi in both directions.
                    If isDest Then
                        retType = LivewireIoTypes.Gpi
                    Else
                        retType = LivewireIoTypes.Gpi
                    End If
                Case (Pathfinder.Lwrp.Elements.Ver.DeviceNames.StudioEngine).ToLowerInvariant(),
                    (Pathfinder.Lwrp.Elements.Ver.DeviceNames.IPort).ToLowerInvariant(),
                    (Pathfinder.Lwrp.Elements.Ver.DeviceNames.PowerStationEngine).ToLowerInvariant(),
                    (Pathfinder.Lwrp.Elements.Ver.DeviceNames.Fusion).ToLowerInvariant(),
                    (Pathfinder.Lwrp.Elements.Ver.DeviceNames.EngineAcl).ToLowerInvariant()

                    ' VMIX is tested before direction. For a source, Sub wins over Main and Main
                    ' over fader, so "VMIX Main Sub" is VMIXSUBOut, and a source matching none of
                    ' them stays Unknown. Every VMIX destination is VMIXFaderIn with no further
                    ' name check.
                    If ioName.StartsWith("VMIX", StringComparison.OrdinalIgnoreCase) Then
                        'This is a Livewire IO connected to a VMIX object.
                        If Not isDest Then 'IoMap  Src
                            If ioName.IndexOf("Sub", StringComparison.OrdinalIgnoreCase) > -1 Then
                                retType = LivewireIoTypes.VMIXSUBOut
                            ElseIf ioName.IndexOf("Main", StringComparison.OrdinalIgnoreCase) > -1 Then
                                retType = LivewireIoTypes.VMIXMainOut
                            ElseIf ioName.IndexOf("fader", StringComparison.OrdinalIgnoreCase) > -1 Then
                                retType = LivewireIoTypes.VMIXFaderOut
                            End If
                        Else 'IoMap  Dst
                            retType = LivewireIoTypes.VMIXFaderIn
                        End If
                    ElseIf isDest Then
                        ' Element destination prefixes are tried first. On an IPort device a
                        ' destination named Decoder is an Mpeg type and one named Encoder is an Lw
                        ' type. Only the Lw types get gain limits and an LWRP subscription.
                        If ioName.StartsWith("Channel", StringComparison.OrdinalIgnoreCase) Then  ' Element destination
                            retType = LivewireIoTypes.ElementFaderIn
                        ElseIf ioName.StartsWith("VMode", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.VMODEIn
                        ElseIf ioName.StartsWith("Return", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementReturnIn
                        ElseIf ioName.StartsWith("CR Monitor", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementCRMonIn
                        ElseIf ioName.StartsWith("CR Headphones", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementCRHeadphonesIn
                        ElseIf ioName.StartsWith("Studio Monitor", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementStudioMonitorIn
                        ElseIf ioName.StartsWith("Studio Preview", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementSourcePreviewIn
                        ElseIf ioName.StartsWith("External Preview", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementExternalPreviewIn
                        ElseIf String.Equals(deviceType, Pathfinder.Lwrp.Elements.Ver.DeviceNames.IPort, StringComparison.OrdinalIgnoreCase) Then
                            If ioName.StartsWith("Decoder", StringComparison.OrdinalIgnoreCase) Then
                                retType = LivewireIoTypes.IportDecoderMpeg
                            ElseIf ioName.StartsWith("Encoder", StringComparison.OrdinalIgnoreCase) Then
                                retType = LivewireIoTypes.IportEncoderLw
                            End If
                        End If
                    Else
                        ' Source prefixes use the abbreviated forms shown, such as CR Headphn and
                        ' Stu Monitr. For IPort sources the roles flip: Encoder is the Mpeg type
                        ' and Decoder the Lw type.
                        If ioName.StartsWith("Pgm", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementPgmOut
                        ElseIf ioName.StartsWith("Aux Send", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementAuxOut
                        ElseIf ioName.StartsWith("CR Direct", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementCRMonDirecOut
                        ElseIf ioName.StartsWith("CR Monitor", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementCRMonOut
                        ElseIf ioName.StartsWith("CR Headphn", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementCRHeadphonesOut
                        ElseIf ioName.StartsWith("Preview", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementPreviewOut
                        ElseIf ioName.StartsWith("Talk-CR", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementTalkToCROut
                        ElseIf ioName.StartsWith("Guest H/P", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementGuestHeadphonesOut
                        ElseIf ioName.StartsWith("Stu Monitr", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementStudioMonitorOut
                        ElseIf ioName.StartsWith("Talent H/P", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementTalentHeadphonesOut
                        ElseIf ioName.StartsWith("Talkback", StringComparison.OrdinalIgnoreCase) Then
                            retType = LivewireIoTypes.ElementTalkbackOut
                        ElseIf String.Equals(deviceType, Pathfinder.Lwrp.Elements.Ver.DeviceNames.IPort, StringComparison.OrdinalIgnoreCase) Then
                            If ioName.StartsWith("Encoder", StringComparison.OrdinalIgnoreCase) Then
                                retType = LivewireIoTypes.IportEncoderMpeg
                            ElseIf ioName.StartsWith("Decoder", StringComparison.OrdinalIgnoreCase) Then
                                retType = LivewireIoTypes.IportDecoderLw
                            End If
                        End If
                    End If
                ' A microphone node's sources are MicSource, which gets the +18 to +83 dB gain
                ' range, and its destinations are plain AudioDest.
                Case (Pathfinder.Lwrp.Elements.Ver.DeviceNames.MicrophoneAudioNode).ToLowerInvariant()
                    If isDest Then
                        retType = LivewireIoTypes.AudioDest
                    Else
                        retType = LivewireIoTypes.MicSource
                    End If
                Case (Pathfinder.Lwrp.Elements.Ver.DeviceNames.GPIONode).ToLowerInvariant(),
                    (Pathfinder.Lwrp.Elements.Ver.DeviceNames.GarnoTorGpioService).ToLowerInvariant()
                    If isDest Then
                        retType = LivewireIoTypes.Gpi
                    Else
                        retType = LivewireIoTypes.Gpi
                    End If
                Case (Pathfinder.Lwrp.Elements.Ver.DeviceNames.PowerStationIO).ToLowerInvariant()
                    If isDest Then
                        retType = LivewireIoTypes.AudioDest
                    Else
                        retType = LivewireIoTypes.AudioSource
                    End If
                ' Any device type not listed above is treated as a plain audio source or
                ' destination, the same result PowerStationIO gets.
                Case Else
                    If isDest Then
                        retType = LivewireIoTypes.AudioDest
                    Else
                        retType = LivewireIoTypes.AudioSource
                    End If
            End Select

            Return retType
        End Function

        ''' <summary>
        ''' Returns the gain limits and button capabilities for a type. io is read only for
        ''' SapDeviceIoPath and must not be Nothing for the types that set SubscribePath. Unknown
        ''' and every unlisted type keep the values from the GainAbilities(-1000, -1000)
        ''' constructor, including whatever HasGainAbilities it leaves.
        ''' </summary>
        Public Shared Function GetGainAbilities(ioType As LivewireIoTypes, io As LivewireIO) As GainAbilities
            Dim retAbilities As GainAbilities = New GainAbilities(-1000, -1000)
            With retAbilities
                Select Case ioType
                    ' Limits are in tenths, going by the comments on the cases below. XNodeAudio
                    ' spans -1000 to +240, which GetPcpGainValue turns into -100 to +24.
                    Case LivewireIoTypes.XNodeAudio
                        .HasGainAbilities = True
                        .MinGain = -1000
                        .MaxGain = 240
                        .SubscribePath = io.SapDeviceIoPath
                    Case LivewireIoTypes.AudioSource, LivewireIoTypes.AudioDest, LivewireIoTypes.AESSource, LivewireIoTypes.AESDest
                        .HasGainAbilities = True
                        .MinGain = -120      '(-12 dB)
                        .MaxGain = 120      '(+12 dB)
                        .SubscribePath = io.SapDeviceIoPath
                    Case LivewireIoTypes.MicSource
                        .HasGainAbilities = True
                        .MinGain = 180      '(+18 dB)
                        .MaxGain = 830      '(+83 dB)
                        .SubscribePath = io.SapDeviceIoPath
                    ' Element fader channels are the only type with all four PGM bus flags, which
                    ' GetGainAbilitiesText turns into PGM1 to PGM4 entries. They and the VMIX
                    ' faders set no SubscribePath.
                    Case LivewireIoTypes.ElementFaderIn
                        .HasGainAbilities = True
                        .MinGain = -800
                        .MaxGain = 100
                        .HasOnOff = True
                        .PgmBuss1 = True
                        .PgmBuss2 = True
                        .PgmBuss3 = True
                        .PgmBuss4 = True
                    Case LivewireIoTypes.IportEncoderLw, LivewireIoTypes.IportDecoderLw
                        .HasGainAbilities = True
                        .MinGain = -120      '(-12 dB)
                        .MaxGain = 120      '(+12 dB)
                        .SubscribePath = io.SapDeviceIoPath
                    Case LivewireIoTypes.VMIXFaderIn
                        .HasGainAbilities = True
                        .MinGain = -800
                        .MaxGain = 100
                        .HasOnOff = True
                    ' VMIX fader outputs report no gain, so the instance GetGainAbilities pins
                    ' their Gain to -1001.
                    Case LivewireIoTypes.VMIXFaderOut
                        .HasGainAbilities = False
                        .HasOnOff = False
                    Case LivewireIoTypes.VMIXSUBOut, LivewireIoTypes.VMIXMainOut
                        .HasGainAbilities = True
                        .MinGain = -800
                        .MaxGain = 100
                        .HasOnOff = False
                    Case LivewireIoTypes.Unknown

                    Case Else

                End Select
            End With

            Return retAbilities
        End Function

        ''' <summary>
        ''' The min, max and on/off entries are always written; PGM flags follow only when gain
        ''' abilities exist. ElementFaderIn yields
        ''' GainMin=-800,GainMax=100,HasOnOff=True,PGM1=True,PGM2=True,PGM3=True,PGM4=True. Numbers
        ''' are formatted with Single.ToString under the current culture.
        ''' </summary>
        Private Shared Function GetGainAbilitiesText(abilities As GainAbilities) As String
            Dim retString As String = $"GainMin={abilities.MinGain.ToString()},GainMax={abilities.MaxGain.ToString()},HasOnOff={abilities.HasOnOff.ToString()}"
            If abilities.HasGainAbilities Then
                If abilities.PgmBuss1 Then
                    retString &= ",PGM1=True"
                End If
                If abilities.PgmBuss2 Then
                    retString &= ",PGM2=True"
                End If
                If abilities.PgmBuss3 Then
                    retString &= ",PGM3=True"
                End If
                If abilities.PgmBuss4 Then
                    retString &= ",PGM4=True"
                End If
            End If
            Return retString
        End Function

        ''' <summary>
        ''' Applies a named property from a text value and returns the names that changed. The four
        ''' properties here are matched case-insensitively and use the cleaned value. If none of
        ''' them changed, because the name is unknown, the value did not parse or it equals the
        ''' current one, the call goes to BaseIO with the raw value and BaseIO's result is returned.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            Dim PropertyList As List(Of String) = New List(Of String)
            Dim changed As Boolean = False
            Dim newValue As String = LwcpMessageProperty.CleanString(value)

            'Match on the input propertyName
            If String.Equals(PropertyName, "ControlIp", StringComparison.OrdinalIgnoreCase) Then
                Dim newIp As IPAddress = IPAddress.Any
                ' The cleaned text passes through CleanIpString before parsing, and an address
                ' that does not parse changes nothing.
                If IPAddress.TryParse(Net.IpExtensions.CleanIpString(newValue), newIp) Then
                    If Not Equals(Me.ControlIp, newIp) Then
                        Me.ControlIp = newIp
                        changed = True
                    End If
                End If
            ElseIf String.Equals(PropertyName, "Gain", StringComparison.OrdinalIgnoreCase) Then
                Dim newGain As Single = 0
                If Single.TryParse(newValue, newGain) Then
                    ' Compared through the getter, so a value equal to the current gain reports no
                    ' change. The setter compares again under the lock before raising
                    ' RouterIoChanged.
                    If Me.Gain <> newGain Then
                        Me.Gain = newGain
                        changed = True
                    End If
                End If
            ElseIf String.Equals(PropertyName, "HostIo", StringComparison.OrdinalIgnoreCase) Then
                If Not Me.HostIo = newValue Then
                    Me.HostIo = newValue
                    changed = True
                End If
            ElseIf String.Equals(PropertyName, "DeviceName", StringComparison.OrdinalIgnoreCase) Then
                ' This comparison uses the getter, which returns RoutingDevice.Name when a device
                ' is attached. So a change can be reported that the setter does not make, or be
                ' skipped when newValue equals the device name but not the stored one.
                If Not Me.DeviceName = newValue Then
                    Me.DeviceName = newValue
                    changed = True
                End If
            End If

            If changed Then
                ' Reports the caller's spelling of the property name, not a normalised one.
                PropertyList.Add(PropertyName)
            Else
                If PropertyList.Count = 0 Then
                    PropertyList = MyBase.SetPropertyValueByName(PropertyName, value)
                End If
            End If

            Return PropertyList
        End Function

        ''' <summary>
        ''' Returns the value boxed as its own type: IPAddress, Single or String. Names not handled
        ''' here, and handled properties whose value is Nothing, are looked up in BaseIO instead.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim PropertyValue As Object = Nothing
            If String.Equals(propertyName, "ControlIp", StringComparison.OrdinalIgnoreCase) Then
                PropertyValue = Me.ControlIp
            ElseIf String.Equals(propertyName, "Gain", StringComparison.OrdinalIgnoreCase) Then
                PropertyValue = Me.Gain
            ElseIf String.Equals(propertyName, "HostIo", StringComparison.OrdinalIgnoreCase) Then
                PropertyValue = Me.HostIo
            ElseIf String.Equals(propertyName, "DeviceName", StringComparison.OrdinalIgnoreCase) Then
                PropertyValue = Me.DeviceName
            End If

            If PropertyValue Is Nothing Then
                PropertyValue = MyBase.GetPropertyValueByName(propertyName)
            End If

            Return PropertyValue
        End Function

#End Region
    End Class
End Namespace

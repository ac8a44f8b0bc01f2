' Converts GPIO pin changes to and from CMessage2 messages. FromCMessage2, which FromSsaMessage
' calls directly, turns each four-byte item tag that starts with zero into a PinChange and keeps
' every other item as a shallow copy. ToCMessage2 does the reverse: it builds one such tagged
' one-byte item per PinChange, then appends the additional items. Two private mapping functions
' translate between pin numbers 1–5 and hardware circuit numbers, with GPOs on circuits 4–8 and
' GPIs on 9–13. GetToConsoleMessage and GetAsConsoleMessage build ready-made single-pin messages,
' and the latter draws two values from a shared counter.
Imports SeltaVo.Pathfinder.Ssam
Imports SeltaVo.Pathfinder.Net.Rudp.CMessage2
Imports SeltaVo
Imports SeltaVo.Pathfinder.Net.Rudp

Namespace MulticastGpio
Public Class MulticastGpioMessage
    ''' <summary>
    ''' Counter behind GetNewId, shared by every message in the process. It starts at 1, so the
    ''' first id handed out is 2.
    ''' </summary>
    Private Shared sm_Id As ULong = 1

    ''' <summary>
    ''' Items that are not pin changes. FromCMessage2 fills this list with shallow copies, and
    ''' ToCMessage2 appends its entries after the pin items.
    ''' </summary>
    Private m_AdditionalDataItems As New List(Of ICMessage2Item)
    Private m_MessageType As String = String.Empty
    Private m_PinChanges As IList(Of PinChange) = New List(Of PinChange)

    Public Property PinChanges As IList(Of PinChange)
        Get
            Return Me.m_PinChanges
        End Get
        Set(value As IList(Of PinChange))
            m_PinChanges = value
        End Set
    End Property


    Public Property AdditionalDataItems As List(Of ICMessage2Item)
        Get
            Return Me.m_AdditionalDataItems
        End Get
        Set(value As List(Of ICMessage2Item))
            Me.m_AdditionalDataItems = value
        End Set
    End Property

    Public Property MessageType As String
        Get
            Return Me.m_MessageType
        End Get
        Set(value As String)
            Me.m_MessageType = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the first additional item whose tag bytes equal the UTF-8 encoding of the tag, or
    ''' Nothing if none match.
    ''' </summary>
    Public Function FindDataItem(tag As String) As ICMessage2Item
        Return FindDataItem(Me, tag)
    End Function
    Public Function FindDataItem(tag As Byte()) As ICMessage2Item
        Return FindDataItem(Me, tag)
    End Function

    ''' <summary>
    ''' Advances the shared counter by one and returns the new value. At ULong.MaxValue it wraps to
    ''' 0 instead of overflowing, so the sequence runs ..., MaxValue, 0, 1, 2.
    ''' </summary>
    Private Shared Function GetNewId() As ULong
        Dim m_IncrementSize As ULong = 1

        If sm_Id = [ULong].MaxValue Then
            sm_Id = 0
        Else
            sm_Id += m_IncrementSize
        End If
        Return sm_Id
    End Function

#Region "Shared Methods"
    Public Shared Function FindDataItem(source As MulticastGpioMessage, tag As String) As ICMessage2Item
        Dim utf8 As New System.Text.UTF8Encoding
        Return FindDataItem(source, utf8.GetBytes(tag))
    End Function

    ''' <summary>
    ''' Linear search in list order with a byte-by-byte comparison. When tags repeat the first match
    ''' wins, and Nothing comes back when none match. The source and its AdditionalDataItems list
    ''' must not be Nothing.
    ''' </summary>
    Public Shared Function FindDataItem(source As MulticastGpioMessage, tag As Byte()) As ICMessage2Item
        Dim result As ICMessage2Item = Nothing
        For Each item In source.AdditionalDataItems
            If item.ItemTag.SequenceEqual(tag) Then
                result = item
                Exit For
            End If
        Next
        Return result
    End Function

    Public Overloads Function ToCMessage2() As CMessage2
        Return ToCMessage2(Me)
    End Function

#Region "Convert Livewire Pin to/from Hardware Circuit"
    ''' <summary>
    ''' Reverses the order within each block of circuits: 4..8 give pins 5..1, and 9..13 also give
    ''' 5..1. The circuit alone therefore does not tell GPI from GPO, so FromCMessage2 decides that
    ''' by testing circuit &gt; 8. Any other circuit yields pin 0.
    ''' </summary>
    Private Shared Function ConvertHwCicuitToPin(ByVal circuit As Byte) As Integer
        Dim outPin As Integer = 0
        Select Case circuit
            Case 4
                outPin = 5
            Case 5
                outPin = 4
            Case 6
                outPin = 3
            Case 7
                outPin = 2
            Case 8
                outPin = 1
            Case 9
                outPin = 5
            Case 10
                outPin = 4
            Case 11
                outPin = 3
            Case 12
                outPin = 2
            Case 13
                outPin = 1
        End Select
        Return outPin
    End Function
    ''' <summary>
    ''' Inverse of ConvertHwCicuitToPin: GPO pins 1..5 go to circuits 8..4 and GPI pins 1..5 go to
    ''' 13..9. For example, GPI pin 3 gives 11, which decodes back as GPI pin 3. A pin outside 1..5
    ''' gives circuit 0, which FromCMessage2 reads back as a GPO with pin 0.
    ''' </summary>
    Private Shared Function ConvertPinToHwCircuit(ByVal pin As Integer, ByVal isGpo As Boolean) As Byte
        Dim outCircuit As Byte = 0

        If isGpo Then
            Select Case pin
                Case 1
                    outCircuit = 8
                Case 2
                    outCircuit = 7
                Case 3
                    outCircuit = 6
                Case 4
                    outCircuit = 5
                Case 5
                    outCircuit = 4
                Case Else
            End Select
        Else
            Select Case pin
                Case 1
                    outCircuit = 13
                Case 2
                    outCircuit = 12
                Case 3
                    outCircuit = 11
                Case 4
                    outCircuit = 10
                Case 5
                    outCircuit = 9
            End Select
        End If

        Return outCircuit
    End Function

#End Region
#Region "Convert between MulticastGpioMessage / SsaMessage and CMessage2"
    Public Overloads Shared Function FromSsaMessage(ByVal msg As SsaMessage) As MulticastGpioMessage
        Return FromCMessage2(msg)
    End Function
    ''' <summary>
    ''' Walks every item once and reads the message tag as ASCII. A pin item has a tag of exactly
    ''' four bytes, a leading zero and ByteArray data. Its tag bytes 1–2 hold the Livewire channel
    ''' in network order and byte 3 holds the hardware circuit. Every other item is kept,
    ''' shallow-copied, in AdditionalDataItems.
    ''' </summary>
    Public Overloads Shared Function FromCMessage2(ByVal msg As CMessage2) As MulticastGpioMessage
        Dim lwChannel As Byte()
        Dim result As MulticastGpioMessage

        lwChannel = New Byte() {0, 0}

        result = New MulticastGpioMessage

        lwChannel = New Byte() {0, 0}
        With result
            .MessageType = System.Text.Encoding.ASCII.GetString(msg.MessageTag)

            For Each itm As CMessage2Item In msg.Items
                If itm.ItemTag.Length = 4 AndAlso itm.ItemTag(0) = 0 AndAlso itm.DataType = ItemDataTypes.ByteArray Then
                    'Build Livewire channel
                    Array.ConstrainedCopy(itm.ItemTag, 1, lwChannel, 0, 2)

                    'Create PinChange Object
                    Dim pinChg As New PinChange

                    ' Circuits above 8 (9..13) are GPIs; circuits 8 and below are treated as GPOs.
                    If itm.ItemTag(3) > 8 Then
                        pinChg.GpioType = PinChange.Gpio_Type.GPI_Type
                    Else
                        pinChg.GpioType = PinChange.Gpio_Type.GPO_Type
                    End If

                    ' ToInt16 reads the two bytes in machine order, and NetworkToHostOrder then
                    ' yields the big-endian wire value on any platform. For example, tag bytes 0
                    ' and 5 give channel 5.
                    pinChg.LivewireChannel = System.Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt16(lwChannel, 0))
                    pinChg.Pin = ConvertHwCicuitToPin(itm.ItemTag(3))

                    If pinChg.GpioType = PinChange.Gpio_Type.GPI_Type Then
                        ' For a GPI, data byte 0 means High and 1 means Low. Any other value
                        ' leaves PinState unset here.
                        If itm.Data(0) = 0 Then
                            pinChg.PinState = MulticastGpioPort.PinStates.High
                        ElseIf itm.Data(0) = 1 Then
                            pinChg.PinState = MulticastGpioPort.PinStates.Low
                        End If

                        ' GPI items carry no duration, so the multiplier and pulse length are
                        ' fixed at 10 and 0.
                        pinChg.PulseMultiplier = 10
                        pinChg.MessagePulseLength = 0
                    Else
                        ' A GPO data byte packs three fields: bit 6 clear means High, bit 7
                        ' selects the multiplier, and the remaining bits hold the pulse length.
                        ' For example, bit 7 set, bit 6 clear and the rest equal to 5 decode as
                        ' High, length 5, multiplier 10.
                        If itm.Data(0).GetBit(6) = 0 Then
                            pinChg.PinState = MulticastGpioPort.PinStates.High
                        Else
                            pinChg.PinState = MulticastGpioPort.PinStates.Low
                        End If
                        Dim m_Duration As Byte

                        ' Clearing bits 6 and 7 leaves only the length field.
                        m_Duration = itm.Data(0).SetBit(6, 0)
                        m_Duration = m_Duration.SetBit(7, 0)
                        pinChg.MessagePulseLength = m_Duration


                        If itm.Data(0).GetBit(7) = 1 Then
                            pinChg.PulseMultiplier = 10
                        Else
                            pinChg.PulseMultiplier = 250
                        End If
                    End If

                    'Add the PinChange object to the MulticastToCnsl object
                    .PinChanges.Add(pinChg)
                Else
                    .AdditionalDataItems.Add(itm.ShallowCopy)
                End If

            Next
        End With

        Return result
    End Function
    ''' <summary>
    ''' Emits one item per PinChange in list order, then the additional items as the same instances
    ''' (not copies), so pin items always come first. The message tag is encoded as UTF-8, while
    ''' FromCMessage2 decodes it as ASCII.
    ''' </summary>
    Public Overloads Shared Function ToCMessage2(ByVal gpioMessage As MulticastGpioMessage) As CMessage2
        Dim rtnCm2 As New CMessage2
        Dim utf8 As New System.Text.UTF8Encoding

        With rtnCm2
            .MessageTag = utf8.GetBytes(gpioMessage.MessageType)

            For Each pin In gpioMessage.PinChanges
                Dim item As New CMessage2Item
                ' HostToNetworkOrder puts the most significant byte first; only the first two
                ' bytes go into the tag.
                Dim lwChannel As Byte() = BitConverter.GetBytes(System.Net.IPAddress.HostToNetworkOrder(pin.LivewireChannel))
                Dim hwCircuit As Byte

                If pin.GpioType = PinChange.Gpio_Type.GPO_Type Then
                    hwCircuit = ConvertPinToHwCircuit(pin.Pin, True)
                Else
                    hwCircuit = ConvertPinToHwCircuit(pin.Pin, False)
                End If


                'Setup Item Tag with a leading Zero
                With item
                    ' FromCMessage2 recognises a pin item by this leading zero and the four-byte
                    ' tag length.
                    .ItemTag = New Byte() {0, lwChannel(0), lwChannel(1), hwCircuit}

                    'Setup Item Data
                    Dim btmp As Byte
                    'Setup data type to raw data.
                    .DataType = ItemDataTypes.ByteArray

                    If pin.GpioType = PinChange.Gpio_Type.GPI_Type Then
                        ' The comparison is case-insensitive, so "L" also counts as Low. Any other
                        ' state, including High, gives 0.
                        If String.Equals(pin.PinState, MulticastGpioPort.PinStates.Low, StringComparison.InvariantCultureIgnoreCase) Then
                            btmp = 1
                        Else
                            btmp = 0
                        End If
                    ElseIf pin.GpioType = PinChange.Gpio_Type.GPO_Type Then
                        ' Convert.ToByte throws OverflowException for a length above 255. Lengths
                        ' 0..63 fit below the two flag bits that FromCMessage2 reads.
                        btmp = Convert.ToByte(pin.MessagePulseLength)
                        ' Bit 7 marks multiplier 10. Any other multiplier leaves the bit clear,
                        ' which decodes as 250.
                        If pin.PulseMultiplier = 10 Then btmp = btmp.SetBit(7, True)
                        If String.Equals(pin.PinState, MulticastGpioPort.PinStates.Low, StringComparison.InvariantCultureIgnoreCase) Then btmp = btmp.SetBit(6, True)
                    End If

                    'Put data into Data array/buffer.
                    .Data = New Byte() {btmp}
                End With

                'Add item to Cm2 Message.
                .Items.Add(item)
            Next

            For Each itm As CMessage2Item In gpioMessage.AdditionalDataItems
                rtnCm2.Items.Add(itm)
            Next
        End With

        Return rtnCm2
    End Function

#End Region
    ''' <summary>
    ''' Builds a CMSG_INDI message holding one GPI pin change, with no additional items.
    ''' SetPulseLength turns the duration into the pulse fields.
    ''' </summary>
    Public Shared Function GetToConsoleMessage(ByVal lwChannel As Short, ByVal pin As Integer, ByVal duration As Long, pinState As String) As MulticastGpioMessage
        Dim message As New MulticastGpioMessage
        message.MessageType = SsaMessage.MessageTypes.CMSG_INDI

        Dim pinChg As New PinChange
        With pinChg
            .GpioType = PinChange.Gpio_Type.GPI_Type
            .LivewireChannel = lwChannel
            .Pin = pin
            .PinState = pinState
            .SetPulseLength(duration)
        End With

        message.PinChanges.Add(pinChg)

        Return message
    End Function
    ''' <summary>
    ''' Builds a CMSG_WRNI command holding one GPO pin change plus message class, auxiliary data and
    ''' identifier items. GetNewId is called twice, so the auxiliary value and the identifier are
    ''' consecutive, e.g. 2 and 3 on the first call in the process.
    ''' </summary>
    Public Shared Function GetAsConsoleMessage(ByVal lwChannel As Short, ByVal pin As Integer, ByVal duration As Long, pinState As String) As MulticastGpioMessage
        Dim message As New MulticastGpioMessage
        message.MessageType = SsaMessage.MessageTypes.CMSG_WRNI

        Dim pinChg As New PinChange
        With pinChg
            .GpioType = PinChange.Gpio_Type.GPO_Type
            .LivewireChannel = lwChannel
            .Pin = pin
            .PinState = pinState
            .SetPulseLength(duration)
        End With

        message.PinChanges.Add(pinChg)
        message.AdditionalDataItems.Add(SsaMessageItem.GetMessageClass(SsaMessageItem.MessageClassValue.Command))
        message.AdditionalDataItems.Add(SsaMessageItem.GetAuxiliaryData(GetNewId()))
        message.AdditionalDataItems.Add(SsaMessageItem.GetMessageIdentifer(GetNewId()))

        Return message
    End Function
#End Region
End Class
End Namespace

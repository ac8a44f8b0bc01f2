Imports System.Net
Imports System.Text
Imports NLog


Namespace Net.Rudp.CMessage2
''' <summary>
''' One tagged value in a tag/type/length/value layout: 4 tag bytes, 1 type byte, a 2-byte
''' big-endian length only for String, ByteArray, WordArray, DWordArray and Nested, then the data
''' bytes.
''' </summary>
Public Class CMessage2Item
    Implements ICMessage2Item

    Private Shared Logger As Logger = LogManager.GetLogger(GetType(CMessage2Item).FullName)

    ''' <summary>
    ''' Filled only by FromBytes with the bytes it actually consumed, trimmed to the parsed length.
    ''' </summary>
    Private m_Source As Byte()

    '''<summary>Tag</summary>
    Public Property ItemTag As Byte() Implements ICMessage2Item.ItemTag

        Get
            Return m_ItemTag
        End Get

        Set(value As Byte())
            ' Values of four or more bytes keep only the first four; shorter ones are written into
            ' the existing tag array and zero-padded, e.g. {&H41, &H42} becomes {41 42 00 00}.
            If value IsNot Nothing Then
                If value.Length >= 4 Then
                    m_ItemTag = value.Take(4).ToArray()
                Else

                    For i As Integer = 0 To 3

                        If i < value.Length Then
                            m_ItemTag(i) = value(i)
                        Else
                            m_ItemTag(i) = 0
                        End If

                    Next

                End If
            Else
                Throw New ArgumentNullException
            End If

        End Set

    End Property

    ''' <summary>
    ''' Starts as four zero bytes so the short-value path of the setter always has an array to write
    ''' into.
    ''' </summary>
    Private m_ItemTag As Byte() = New Byte(3) {}

    Public Property DataType As ItemDataTypes Implements ICMessage2Item.DataType
        Get
            Return m_DataType
        End Get
        Set(value As ItemDataTypes)
            m_DataType = value
        End Set
    End Property
    Private m_DataType As ItemDataTypes

    Public Property Data As Byte() Implements ICMessage2Item.Data

    Public ReadOnly Property DoubleCapacity As Boolean Implements ICMessage2Item.DoubleCapacity
        Get
            Return m_DoubleCapacity
        End Get
    End Property
    Private m_DoubleCapacity As Boolean = False

    Public Property NestedCMessage2 As ICMessage2 Implements ICMessage2Item.NestedCMessage2

        Get
            Return m_NestedCMessage2
        End Get
        Set(value As ICMessage2)

            ' Assigning a nested message also forces the type to Nested and fills Data with its
            ' serialized bytes, so both views agree at the moment of assignment.
            If value IsNot Nothing Then
                DataType = ItemDataTypes.Nested
                m_NestedCMessage2 = value
                Data = m_NestedCMessage2.ToBytes()
            Else
                Throw New ArgumentNullException
            End If

        End Set

    End Property

    Private m_NestedCMessage2 As ICMessage2 = Nothing

    ''' <summary>
    ''' A new item is a String item with an empty tag and no data.
    ''' </summary>
    Public Sub New()

        Me.ItemTag = New Byte(3) {0, 0, 0, 0}
        DataType = ItemDataTypes.[String]
        Data = New Byte() {}
        m_NestedCMessage2 = Nothing

    End Sub

    Public Overloads Function ToBytes() As Byte() Implements ICMessage2Item.ToBytes
        ' Serializes with doubleCapacity False; only the shared overload can pass True through to
        ' nested parsing.
        Return ToBytes(Me, False)
    End Function

    Public Function ToReadoutString() As String

        Return ToReadoutString(Me)

    End Function

    ''' <summary>
    ''' Builds a multi-line text dump: the tag in hex and as ASCII, the type name, then the data
    ''' formatted by type; a Nothing source throws ArgumentNullException.
    ''' </summary>
    Public Shared Function ToReadoutString(source As ICMessage2Item) As String

        Dim s As String = ""

        If source IsNot Nothing Then

            s = s & [String].Concat("CMessage2 Item", ControlChars.CrLf)
            s = s & [String].Concat(" Tag: ... ", [String].Format("{0:X2} {1:X2} {2:X2} {3:X2} ", source.ItemTag(0), source.ItemTag(1), source.ItemTag(2), source.ItemTag(3)), ControlChars.CrLf, [String].Format("  Ascii: . {0}", System.Text.Encoding.ASCII.GetString(source.ItemTag)), ControlChars.CrLf)
            s = s & [String].Concat(" Type: .. ", source.DataType.ToString(), ControlChars.CrLf)

            Select Case source.DataType

                ' Scalar values print as space-separated hex bytes on one line.
                Case ItemDataTypes.Byte, ItemDataTypes.Word, ItemDataTypes.DWord, ItemDataTypes.QWord

                    s &= " Data: . "

                    For i = 0 To source.Data.GetUpperBound(0)

                        s &= [String].Format("{0:X2} ", source.Data(i))

                    Next

                    s &= ControlChars.CrLf

                ' Relies on NestedCMessage2 being set, which FromBytes and the NestedCMessage2
                ' setter both do; each line of the nested readout is indented two spaces.
                Case ItemDataTypes.Nested

                    s &= [String].Concat(" Data: ", ControlChars.CrLf)

                    Dim nestedReadout As String = source.NestedCMessage2.ToReadoutString()

                    Dim lines As String() = nestedReadout.Split(New String() {ControlChars.CrLf}, StringSplitOptions.None)

                    For Each line In lines

                        s &= [String].Concat("  ", line, ControlChars.CrLf)

                    Next

                Case ItemDataTypes.[String]

                    s &= [String].Concat(" Data: ", ControlChars.CrLf)
                    s &= [String].Concat("  ", System.Text.Encoding.ASCII.GetString(source.Data), ControlChars.CrLf)

                ' Array dumps start a new indented line every 8 bytes and end without a trailing
                ' line break.
                Case ItemDataTypes.ByteArray

                    s &= " Data: "

                    For x = 0 To source.Data.GetUpperBound(0)

                        If x Mod 8 = 0 Then
                            s &= ControlChars.CrLf
                            s &= "  "
                        End If

                        s &= [String].Format("{0:X2}", source.Data(x))

                        If Not x = source.Data.GetUpperBound(0) Then
                            s &= ", "
                        End If

                    Next

                ' Bytes are grouped in pairs: a space inside a pair, a comma between pairs, e.g.
                ' 01 02, 03 04.
                Case ItemDataTypes.WordArray

                    s &= " Data: "

                    For x = 0 To source.Data.GetUpperBound(0)

                        If x Mod 8 = 0 Then
                            s &= ControlChars.CrLf
                            s &= "  "
                        End If

                        s &= [String].Format("{0:X2}", source.Data(x))

                        If Not x = source.Data.GetUpperBound(0) Then
                            If x Mod 2 = 0 Then
                                s &= " "
                            Else
                                s &= ", "
                            End If
                        End If

                    Next

                ' Bytes are grouped in fours: spaces inside a group, a comma after every fourth
                ' byte.
                Case ItemDataTypes.DWordArray

                    s &= " Data: "

                    For x = 0 To source.Data.GetUpperBound(0)

                        If x Mod 8 = 0 Then
                            s &= ControlChars.CrLf
                            s &= "  "
                        End If

                        s &= [String].Format("{0:X2}", source.Data(x))

                        If Not x = source.Data.GetUpperBound(0) Then
                            If x Mod 4 = 3 Then
                                s &= ", "
                            Else
                                s &= " "
                            End If
                        End If

                    Next

                Case Else

                    ' Byte array ToString yields only the array's type name, not its contents.
                    s &= [String].Concat(" Data: . ", source.Data.ToString(), ControlChars.CrLf)

            End Select

        Else
            Throw New ArgumentNullException("source")
        End If

        Return s

    End Function


    ''' <summary>
    ''' Parses one item from the start of source; bytes after the item are ignored, and input too
    ''' short for a field yields a partly filled item instead of an exception.
    ''' </summary>
    Public Overloads Shared Function FromBytes(ByVal source As Byte(), Optional doubleCapacity As Boolean = False) As CMessage2Item
        Dim result As New CMessage2Item

        If source IsNot Nothing Then
            ' Replaced by the parsed message when the type is Nested; otherwise it is never used.
            Dim nestedCMessage2 As New CMessage2()
            Dim positioner As Integer = 0
            Dim end_nextItem As Integer

            result.m_Source = New Byte(0 To source.Length - 1) {}

            Dim nextItemData As Byte() = New Byte() {}
            result.Data = nextItemData

            ' we must be at least larger than the required DataTag and DataType fields
            If source.Length >= 4 Then
                ' the first thing we should find is our DataTag
                Array.ConstrainedCopy(source, 0, result.ItemTag, 0, 4)
                Array.ConstrainedCopy(source, 0, result.m_Source, 0, 4)
                positioner += 4

                ' and second is our DataType
                If source.Length >= 5 Then

                    ' The byte is cast without validation; values that match no known type fall to
                    ' Case Else and are read as one data byte.
                    result.DataType = CType( _
                        source(4), ItemDataTypes)

                    Array.ConstrainedCopy(source, 4, result.m_Source, 4, 1)
                    positioner += 1

                    Select Case result.DataType

                        Case ItemDataTypes.Byte
                            end_nextItem = 1

                        Case ItemDataTypes.Word
                            end_nextItem = 2

                        Case ItemDataTypes.[String], ItemDataTypes.ByteArray, _
                            ItemDataTypes.WordArray, ItemDataTypes.DWordArray, _
                            ItemDataTypes.Nested

                            end_nextItem = 2

                            If source.Length >= positioner + end_nextItem Then
                                ' The length is read big-endian from bytes 5-6, and the mask keeps
                                ' lengths above 32767 positive, e.g. bytes 80 00 give 32768 rather
                                ' than -32768.
                                end_nextItem = IPAddress.NetworkToHostOrder(BitConverter.ToInt16(source, 5)) And &HFFFF
                                Array.ConstrainedCopy(source, 5, result.m_Source, 5, 2)
                                positioner += 2
                            End If

                        Case ItemDataTypes.DWord
                            end_nextItem = 4

                        Case ItemDataTypes.QWord
                            end_nextItem = 8

                        Case Else
                            ' regardless of doubleCapacity, we should know we need at least a value-type byte
                            end_nextItem = CType(1, Int16)

                    End Select

                    ' Data is taken only if the whole declared length is present; otherwise Data
                    ' stays empty and positioner stays at the end of the header.
                    If end_nextItem >= 0 AndAlso source.Length >= (positioner + end_nextItem) Then
                        ' if the request has a defined length we need, then figure it out
                        Dim temp As Byte() = New Byte(0 To end_nextItem - 1) {}
                        'try to copy only up without the length, if it makes sense
                        Array.ConstrainedCopy(source, positioner, result.m_Source, positioner, end_nextItem)
                        Array.ConstrainedCopy(source, positioner, temp, 0, end_nextItem)
                        result.Data = temp
                        ' if we are a CMessage2, we will now also have the data structure representation for
                        ' the sake of convenience
                        If result.DataType = ItemDataTypes.Nested Then
                            ' The nested payload is parsed into a message structure, passing
                            ' doubleCapacity down to it.
                            nestedCMessage2 = CMessage2.FromBytes(result.Data, doubleCapacity)
                            result.m_NestedCMessage2 = nestedCMessage2
                        End If
                        positioner += end_nextItem
                    End If

                End If

            End If

            ' Trims the captured source to the bytes consumed; with fewer than 4 input bytes
            ' positioner is 0 and the array becomes empty.
            ReDim Preserve result.m_Source(0 To positioner - 1)

        Else
            Throw New ArgumentNullException("source")
        End If

        Return result

    End Function

    ''' <summary>
    ''' A small state machine in which command doubles as the write offset: it writes the tag at 0,
    ''' the type at 4, then the optional length and the data from 5, and stops once command matches
    ''' no case.
    ''' </summary>
    Public Overloads Shared Function ToBytes(source As CMessage2Item, Optional doubleCapacity As Boolean = False) As Byte()
        Dim result As Byte() = New Byte() {}

        If source IsNot Nothing Then
            Dim tempResult As Byte() = Nothing

            Dim addSize As UInt16
            Dim dataSize As UInt16
            Dim complete As Boolean

            Dim hasExtendedSizing As Boolean = _
                (source.DataType = ItemDataTypes.[String]) Or (source.DataType = ItemDataTypes.ByteArray) Or _
                (source.DataType = ItemDataTypes.WordArray) Or (source.DataType = ItemDataTypes.DWordArray) Or _
                (source.DataType = ItemDataTypes.Nested)

            ' Data longer than 65535 bytes is clamped, so the length field reads 65535 and only
            ' the first 65535 bytes are written.
            If source.Data.Length > UInt16.MaxValue Then
                dataSize = CType( _
                    UInt16.MaxValue, UInt16)
            Else

                dataSize = CType( _
                    source.Data.Length, UInt16)

            End If

            Dim command As Integer = 0
            tempResult = New Byte() {}

            While Not complete

                Select Case command

                    Case 0 ' tag
                        ' The output is sized as 4 tag + 1 type + 2 length (prefixed types only) +
                        ' dataSize, e.g. 6 bytes for a Byte item with one data byte.
                        ReDim result(0 To 3 + dataSize + 1 + If(hasExtendedSizing, 2, 0))
                        tempResult = source.ItemTag

                    Case 4 ' type

                        tempResult = New Byte(0 To 0) {}
                        tempResult(0) = CType( _
                            source.DataType, Byte)

                    Case 5 ' length
                        If hasExtendedSizing Then
                            ' Length is written high byte first, e.g. 300 data bytes give 01 2C;
                            ' command then moves past it so the data lands at offset 7.
                            tempResult = New Byte() {CByte(dataSize \ 256), CByte(dataSize Mod 256)}
                            Array.ConstrainedCopy(tempResult, 0, result, command, tempResult.Length)
                            command += tempResult.Length
                        End If

                        Select Case source.DataType
                            Case ItemDataTypes.Byte
                                addSize = 1

                            Case ItemDataTypes.Word
                                addSize = 2

                            Case ItemDataTypes.DWord
                                addSize = 4

                            Case ItemDataTypes.QWord
                                addSize = 8

                            Case ItemDataTypes.[String], ItemDataTypes.ByteArray, _
                            ItemDataTypes.WordArray, ItemDataTypes.DWordArray, _
                            ItemDataTypes.Nested

                                addSize = dataSize

                            ' For an unknown type no data is copied and the loop ends, leaving the
                            ' remaining output bytes zero.
                            Case Else
                                addSize = 0
                                complete = True
                        End Select

                        If source.Data.Length >= addSize Then
                            tempResult = source.Data.Take(addSize).ToArray()
                        End If

                        ' Serializing a Nested item also rebuilds its nested message from Data, as
                        ' a side effect on the source item.
                        If source.DataType = ItemDataTypes.Nested Then
                            source.m_NestedCMessage2 = CMessage2.FromBytes(source.Data, doubleCapacity)
                        End If

                        Exit Select

                    Case Else
                        ' Reached once command has moved past the data offset, e.g. 7 for an empty
                        ' String item, which ends the loop.
                        complete = True
                End Select

                If Not complete Then ' Here, we were not already done, so let's keep building
                    Array.ConstrainedCopy(tempResult, 0, result, command, tempResult.Length)
                    command += tempResult.Length
                End If

            End While

        Else
            Throw New ArgumentNullException("source")
        End If

        Return result

    End Function

    ''' <summary>
    ''' Builds a String item from one byte per character using ASCII, so characters outside ASCII
    ''' become '?'; a Nothing tag or data throws ArgumentNullException.
    ''' </summary>
    Shared Function GetCMessage2Item(tag As Byte(), data As String) As CMessage2Item
        Dim result As New CMessage2Item()
        result.ItemTag = tag
        result.DataType = ItemDataTypes.[String]

        If data IsNot Nothing Then
            Dim dataBytes As Byte() = New Byte(0 To 65534) {}

            ' Keeps at most 65535 characters: "abc" gives end_data 2 and 3 bytes, and an empty
            ' string gives -1 and an empty array.
            Dim end_data As Integer = If((data.Length <= dataBytes.GetUpperBound(0)), data.Length - 1, dataBytes.GetUpperBound(0))

            For i As Integer = 0 To end_data
                dataBytes(i) = System.Text.Encoding.ASCII.GetBytes(data.Chars(i))(0)
            Next

            ReDim Preserve dataBytes(0 To end_data)

            result.Data = dataBytes
        Else
            Throw New ArgumentNullException("data")
        End If

        Return result

    End Function

    Public Shared Function GetCMessage2Item(tag As Byte(), data As Byte) As CMessage2Item
        Dim result As New CMessage2Item()
        result.ItemTag = tag
        ' A single byte needs no ordering.
        result.DataType = ItemDataTypes.[Byte]

        result.Data = New Byte() {data}

        Return result

    End Function

    Public Shared Function GetCMessage2Item(tag As Byte(), data As UInt16) As CMessage2Item
        Dim dataBytes As Byte() = New Byte(0 To 1) {}
        Dim result As New CMessage2Item()
        result.ItemTag = tag
        result.DataType = ItemDataTypes.Word

        dataBytes = BitConverter.GetBytes(data)

        ' BitConverter follows host byte order; reversing it gives big-endian data on a
        ' little-endian host, e.g. &H1234 becomes {12, 34}.
        result.Data = New Byte() {dataBytes(1), dataBytes(0)}

        Return result

    End Function

    Public Shared Function GetCMessage2Item(tag As Byte(), data As UInt32) As CMessage2Item
        Dim dataBytes As Byte() = New Byte(0 To 3) {}
        Dim result As New CMessage2Item()
        result.ItemTag = tag
        result.DataType = ItemDataTypes.DWord

        dataBytes = BitConverter.GetBytes(data)

        ' Same reversal as the Word overload, giving most significant byte first on a
        ' little-endian host.
        result.Data = New Byte() {dataBytes(3), dataBytes(2), dataBytes(1), dataBytes(0)}

        Return result

    End Function

    Public Shared Function GetCMessage2Item(tag As Byte(), data As UInt64) As CMessage2Item
        Dim dataBytes As Byte() = New Byte(0 To 7) {}
        Dim result As New CMessage2Item()
        result.ItemTag = tag
        result.DataType = ItemDataTypes.QWord

        dataBytes = BitConverter.GetBytes(data)

        ' Same reversal across all eight bytes of the value.
        result.Data = New Byte() {dataBytes(7), dataBytes(6), dataBytes(5), dataBytes(4), _
                                  dataBytes(3), dataBytes(2), dataBytes(1), dataBytes(0)}

        Return result

    End Function

    Public Shared Function GetCMessage2Item(tag As Byte(), data As Byte()) As CMessage2Item
        Dim result As New CMessage2Item()
        result.ItemTag = tag
        result.DataType = ItemDataTypes.ByteArray

        If data IsNot Nothing Then
            ' Stores the caller's array itself, so later changes to it show in the item.
            result.Data = data
        Else
            Throw New ArgumentNullException("data")
        End If

        Return result

    End Function

    ''' <summary>Performs a shallow copy of the item.</summary>
    Public Function ShallowCopy() As ICMessage2Item Implements ICMessage2Item.ShallowCopy
        ' The clone shares the tag array, Data array and nested message with the original, so
        ' changing the contents of one changes the other, including a short ItemTag assignment,
        ' which writes into the shared tag array.
        Dim result As ICMessage2Item = CType(MyBase.MemberwiseClone, ICMessage2Item)
        Return result
    End Function

End Class

End Namespace

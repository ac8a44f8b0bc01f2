' Converts R-UDP packets between a byte layout and typed properties, and renders them as readable
' text. FromBytes walks an optional four-character "RUDP" prefix and then a 16-byte header of
' one-byte fields followed by big-endian integers. It stops at the first field the input is too
' short to hold, and keeps the remaining bytes as the payload, passing them to CMessage2 when the
' layer and payload version match. ToBytes writes the same layout back in the same field order,
' shortening it for ACK messages. HeaderFieldEnd supplies the length checks FromBytes relies on,
' and ToReadoutString reads the properties and any parsed payload for display.
Namespace Net.Rudp
    Public Class RudpPacket
        ''' <summary>
        ''' the byte array from which this instance was parsed
        ''' </summary>
        Private m_Source() As Byte = {}
        Public Const HeaderPrefix As String = "RUDP"
        ''' <summary>
        ''' indicates whether this packet requires the use of the prefix in the header
        ''' </summary>
        Public Property UseHeaderPrefix As Boolean
        Public Property RudpLayer As Byte
        Public Property MessageType As RudpMessageType
        Public Property PayloadVersion As Byte
        Public Property RudpVersion As Byte
        ''' <summary>
        ''' Integer header fields travel big-endian; FromBytes and ToBytes convert them with
        ''' NetworkToHostOrder and HostToNetworkOrder, so these properties hold host-order values.
        ''' </summary>
        Public Property MessageTransactionId As Integer
        Public Property ResultPort As Short
        Public Property LockID As Short
        Public Property LockTransactionID As Integer
        Public Property Payload() As Byte()
        ''' <summary>
        ''' Only FromBytes sets this, and only when RudpLayer is 3 and PayloadVersion is 2;
        ''' otherwise it stays Nothing and Payload alone carries the bytes.
        ''' </summary>
        Public Property ParsedPayload() As IRudpPayload

        ''' <summary>
        ''' The defaults leave UseHeaderPrefix off and set layer 3 with payload version 2, the same
        ''' pair FromBytes requires before it parses a payload.
        ''' </summary>
        Public Sub New()
            UseHeaderPrefix = False
            RudpVersion = &H7 'R-UDP version
            RudpLayer = &H3 'Message Layer
            MessageType = RudpMessageType.MESSGE 'Message Type
            PayloadVersion = &H2 'Payload version
            RudpVersion = &H7 'R-UDP version
            MessageTransactionId = 0
            ResultPort = 0
            LockID = 0
            LockTransactionID = 0
            ' An empty Payload adds no bytes in ToBytes and decodes to an empty string in the
            ' readout.
            Payload = {}
            ParsedPayload = Nothing
        End Sub

        Public Overloads Function ToReadoutString(Optional ByVal includePayload As Boolean = False) As String
            Return ToReadoutString(Me, includePayload)
        End Function

        Public Overloads Function ToBytes() As Byte()
            Return ToBytes(Me)
        End Function

        ''' <summary>
        ''' Throws ArgumentNullException for Nothing. The payload section appears only with
        ''' includePayload: a parsed payload's own readout is split on CRLF and each line indented,
        ''' the first line continuing after the dotted label; otherwise the raw payload is decoded
        ''' as ASCII.
        ''' </summary>
        Public Overloads Shared Function ToReadoutString(ByVal source As RudpPacket, Optional ByVal includePayload As Boolean = False) As String
            Dim result As String = ""
            If source IsNot Nothing Then
                Dim t As New Text.StringBuilder
                With t
                    .AppendLine("R/UDP Packet:")
                    .AppendLine(" Prefix: ................. " & If(source.UseHeaderPrefix, HeaderPrefix, "{Non-Existant}"))
                    .AppendLine(" Layer: .................. " & source.RudpLayer.ToString())
                    .AppendLine(" Message Type: ........... " & source.MessageType.ToString())
                    .AppendLine(" Payload Version: ........ " & source.PayloadVersion.ToString())
                    ' PayloadVersion bits are reported as flags: &H80 selects four-byte words and
                    ' &H40 the payload prefix. The default version 2 has neither bit set, so it
                    ' reads "Two" and "No".
                    .AppendLine("  Payload Byte Size: ..... " & If((source.PayloadVersion And &H80) <> &H80, "Two", "Four") & " Byte Word Size")
                    .AppendLine("  Payload Prefix: ........ " & If((source.PayloadVersion And &H40) <> &H40, "No", "Use") & " Prefix")
                    .AppendLine(" R/UDP Version: .......... " & source.RudpVersion.ToString())
                    .AppendLine(" Message Transaction ID: . " & source.MessageTransactionId.ToString())
                    .AppendLine(" ResultPort: ............. " & source.ResultPort.ToString())
                    .AppendLine(" LockID: ................. " & source.LockID.ToString())
                    .AppendLine(" Lock Transaction ID: .... " & source.LockTransactionID.ToString())
                    If includePayload Then
                        .Append(" Payload: ................")
                        If source.ParsedPayload IsNot Nothing Then
                            Dim items() As String = source.ParsedPayload.ToReadoutString.Split(New String() {vbCrLf}, StringSplitOptions.None)
                            For x As Integer = 0 To items.GetUpperBound(0)
                                ' Padding to Length + 1 adds exactly one leading space, whatever
                                ' the line's length.
                                .AppendLine(items(x).PadLeft(items(x).Length + 1, " "c))
                            Next
                        Else
                            .Append(" ")
                            Dim buf As String = Text.Encoding.ASCII.GetString(source.Payload)
                            .AppendLine(buf)
                        End If
                    End If
                End With
                result = t.ToString()
            Else
                Throw New ArgumentNullException("source")
            End If
            Return result
        End Function


        ''' <summary>
        ''' Translates an array of Bytes to an RudpPacket instance
        ''' </summary>
        ''' <param name="source">the array from which the instance will be created</param>
        ''' <returns>an RudpPacket object</returns>
        Public Overloads Shared Function FromBytes(ByVal source() As Byte) As RudpPacket
            ' Fields the input is too short to reach keep the defaults set by this constructor, so
            ' a truncated packet still returns an instance rather than throwing.
            Dim result As New RudpPacket
            If source IsNot Nothing Then

                ' This is the last index of the prefix, 3 for "RUDP": it serves as the loop bound
                ' and, plus one, as the offset past the prefix.
                Dim prefixLength As Integer = HeaderPrefix.Length - 1
                Dim srcLength As Integer = source.Length
                Dim newLength As Integer = 1
                Dim counter As Integer = 0
                Dim offset As Integer = 0

                result.m_Source = source
                ' Starts True so the prefix loop can AND in each byte comparison; a single
                ' mismatch turns it off for good.
                result.UseHeaderPrefix = True

                'Start Parsing the Packet Header
                offset = 0
                counter = If(srcLength >= 4, 0, 1) 'if the source is too short to include a header prefix then begin with the byte field
                newLength = If(srcLength >= 4, 4, 1)
                While counter <= 9

                    ' A field is read only if offset plus its end position fits in the input.
                    ' Example: with the prefix, offset is 4, so a 17-byte input passes the LockID
                    ' check (4+12=16) but fails LockTransactionID (4+16=20), leaving
                    ' LockTransactionID and Payload at their defaults.
                    If srcLength < offset + HeaderFieldEnd(counter) Then Exit While

                    Select Case counter
                        Case 0
                            'parse header prefix
                            For x As Integer = 0 To prefixLength
                                Dim targetChar As Byte = Convert.ToByte(HeaderPrefix.Chars(x))
                                result.UseHeaderPrefix = (result.UseHeaderPrefix AndAlso result.m_Source(x) = targetChar)
                            Next
                            ' Later field indexes are relative to this offset: 4 when the prefix
                            ' matched, 0 when the first four bytes are already header fields.
                            offset = If(result.UseHeaderPrefix, prefixLength + 1, 0)
                            newLength = 1
                        Case 1
                            'RudpLayer
                            result.RudpLayer = result.m_Source(offset + &H0)
                            newLength = 1
                        Case 2
                            'MessageType
                            result.MessageType = RudpMessageType_FromByte(result.m_Source(offset + &H1))
                            newLength = 1
                        Case 3
                            'PayloadVersion
                            result.PayloadVersion = result.m_Source(offset + &H2)
                            newLength = 1
                        Case 4
                            'RudpVersion
                            result.RudpVersion = result.m_Source(offset + &H3)
                            newLength = 4
                        Case 5
                            'MessageTransactionID
                            result.MessageTransactionId = System.Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt32(result.m_Source, offset + &H4))
                            newLength = 2
                        Case 6
                            'ResultPort
                            result.ResultPort = System.Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt16(result.m_Source, offset + &H8))
                            newLength = 2
                        Case 7
                            'LockID
                            result.LockID = System.Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt16(result.m_Source, offset + &HA))
                            newLength = 4
                        Case 8
                            'LockTransactionID
                            result.LockTransactionID = System.Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt32(result.m_Source, offset + &HC))
                            newLength = 1
                        Case 9
                            'Payload (assign remainder of bytes to Payload array)
                            Dim count As Integer = (result.m_Source.GetUpperBound(0) + 1 - offset - 16)
                            Dim tArr((count - 1)) As Byte
                            Array.ConstrainedCopy(result.m_Source, offset + 16, tArr, 0, count) 'copy the remainder of the array into tArr
                            result.Payload = tArr

                            'attempt to parse the payload
                            If result.PayloadVersion = &H2 AndAlso result.RudpLayer = &H3 Then
                                result.ParsedPayload = CMessage2.CMessage2.FromBytes(tArr, False)
                            End If
                    End Select
                    counter += 1
                End While
            Else : Throw New ArgumentNullException("source")
            End If
            Return result
        End Function

        Public Overloads Shared Function ToBytes(ByVal source As RudpPacket) As Byte()
            ' An upper bound of &HFFFF gives a 65,536-byte scratch buffer. A packet larger than
            ' that makes ConstrainedCopy throw ArgumentException, and the final ReDim trims the
            ' buffer to the bytes written.
            Dim result(&HFFFF) As Byte
            If source IsNot Nothing Then
                Dim bytesIndex As Integer = 0
                Dim partLength As Integer = 0
                Dim part() As Byte
                Dim c As Byte
                Dim prefixLength As Integer = HeaderPrefix.Length - 1
                bytesIndex = 0
                ' Field indexes match those FromBytes walks; starting at 1 skips the prefix when
                ' UseHeaderPrefix is False.
                Dim counter As Integer = If(source.UseHeaderPrefix, 0, 1)
                partLength = 0
                part = New Byte(0) {}
                ' ACK messages stop after MessageTransactionId, so they carry 8 header bytes (12
                ' with the prefix) and no ResultPort, lock fields or payload.
                Dim stopIndex As Integer = If(source.MessageType = RudpMessageType.ACK, 5, 9)
                For x As Integer = counter To stopIndex
                    Select Case x
                        Case &H0
                            'HeaderPrefix
                            ReDim part(HeaderPrefix.Count - 1)
                            Dim i As Integer = 0
                            For Each ch As Char In HeaderPrefix
                                c = Convert.ToByte(ch)
                                part(i) = c
                                i += 1
                            Next
                        Case &H1
                            'RudpLayer [1 byte]
                            part = New Byte() {source.RudpLayer}
                        Case &H2
                            'RudpMessageType [1 byte]
                            part = New Byte() {CByte(source.MessageType)}
                        Case &H3
                            'PayloadVersion [1 byte]
                            part = New Byte() {source.PayloadVersion}
                        Case &H4
                            'RudpVersion [1 byte]
                            part = New Byte() {source.RudpVersion}
                        Case &H5
                            'MessageTransactionId [4 bytes]
                            part = BitConverter.GetBytes(System.Net.IPAddress.HostToNetworkOrder(source.MessageTransactionId))
                        Case &H6
                            'ResultPort [2 bytes]
                            part = BitConverter.GetBytes(System.Net.IPAddress.HostToNetworkOrder(source.ResultPort))
                        Case &H7
                            'LockId [2 bytes]
                            part = BitConverter.GetBytes(System.Net.IPAddress.HostToNetworkOrder(source.LockID))
                        Case &H8
                            'LockTransactionID [4 bytes]
                            part = BitConverter.GetBytes(System.Net.IPAddress.HostToNetworkOrder(source.LockTransactionID))
                        Case &H9
                            'Payload
                            part = source.Payload
                    End Select
                    partLength = part.Count
                    ' Each part is appended at bytesIndex in field order, so a non-ACK packet has
                    ' its 16 header bytes (after any prefix) ahead of the payload, matching the
                    ' offsets FromBytes reads.
                    Array.ConstrainedCopy(part, 0, result, bytesIndex, partLength)
                    bytesIndex += partLength
                Next
                ' Fields 1 through 5 are written in every case, so bytesIndex is at least 8 here
                ' and the trimmed array is never empty.
                ReDim Preserve result(bytesIndex - 1)
            Else : Throw New ArgumentNullException("source")
            End If
            Return result
        End Function

        ''' <summary>
        ''' Gives, for each field index FromBytes walks, how many bytes past the offset must exist
        ''' to read it; e.g. field 5, an Int32 at offset+4, needs 8. Field 0 is measured from the
        ''' start, since the offset is still 0 then. Field 9 shares 16 with field 8, so the payload
        ''' is taken whenever the full header is present, even if it is empty.
        ''' </summary>
        Private Shared Function HeaderFieldEnd(ByVal field As Integer) As Integer
            Select Case field
                Case 0 : Return HeaderPrefix.Length
                Case 1 To 4 : Return field
                Case 5 : Return 8
                Case 6 : Return 10
                Case 7 : Return 12
                Case Else : Return 16
            End Select
        End Function

        ''' <summary>
        ''' Maps a wire byte to the enum member with that numeric value; Enum.Parse of the decimal
        ''' string yields that member. Undefined values fall back to DATAGRAM, so an unknown type
        ''' still parses.
        ''' </summary>
        Protected Shared Function RudpMessageType_FromByte(ByVal source As Byte) As RudpMessageType
            Dim result As RudpMessageType
            Dim t As Type = GetType(RudpMessageType)
            If System.Enum.IsDefined(t, source) Then
                result = CType([Enum].Parse(t, source.ToString), RudpMessageType)
            Else
                result = RudpMessageType.DATAGRAM
            End If
            Return result
        End Function


    End Class
End Namespace

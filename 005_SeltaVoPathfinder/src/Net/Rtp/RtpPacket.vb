Namespace Net.Rtp
''' <summary>
''' Holds the fields of an RTP fixed header plus the payload; New zeroes every field and gives an
''' empty payload, while FromBytes fills them from received bytes.
''' </summary>
Public Class RtpPacket

    ''' <summary>
    ''' Set only by FromBytes, to the caller's own array rather than a copy; stays Nothing for
    ''' packets built with New.
    ''' </summary>
    Private m_Source As Byte()

    Property Ver As RtpVersion

    Property Padding As Boolean

    Property Extension As Boolean

    Property CSRC_Count As Byte

        Get
            ' FromBytes stores at most 15 here, because the count comes from the low four bits of
            ' the first byte; larger values can only arrive through the setter.
            If m_CSRC_Count > 127 Then
                Return 127
            Else
                Return m_CSRC_Count
            End If
        End Get
        Set(value As Byte)
            m_CSRC_Count = value
        End Set

    End Property

    Private m_CSRC_Count As Byte

    Property Marker As Boolean

    Property PayloadType As Byte

        Get

            If m_PayloadType > 255 Then
                Return 255
            Else
                Return m_PayloadType
            End If
        End Get

        Set(value As Byte)
            m_PayloadType = value
        End Set

    End Property

    Private m_PayloadType As Byte

    Property SequenceNumber As UInt16

    Property Timestamp As UInt32

    Property SyncSourceId As UInt32

    Property Payload As Byte()

    Public Sub New()

        Ver = RtpVersion.Unspecified
        Padding = False
        Extension = False
        CSRC_Count = 0
        Marker = False
        PayloadType = 0
        SequenceNumber = 0
        Timestamp = 0
        SyncSourceId = 0
        Payload = New Byte() {}

    End Sub

    Public Shared Function FromBytes(ByVal source As Byte()) As RtpPacket
        Dim result As New RtpPacket

        If source IsNot Nothing Then
            ' Twelve bytes is the fixed header size; a Nothing source is rejected separately in
            ' the Else branch with ArgumentNullException.
            If source.Length < 12 Then
                Throw New ArgumentException("RTP packet is shorter than the fixed header.", "source")
            End If

            result.m_Source = source

            ' Each contributing source identifier adds four bytes after the fixed header, e.g. a
            ' first byte of &H82 gives a count of 2 and a 20-byte header.
            Dim headerLength As Integer = 12 + 4 * CInt(CSRC_Count_FromByte(result.m_Source(0)))
            ' When the padding bit is set, the packet's last byte holds the number of padding
            ' bytes, which are cut from the end of the payload.
            Dim paddingLength As Integer = If(Padding_FromByte(result.m_Source(0)), CInt(result.m_Source(result.m_Source.GetUpperBound(0))), 0)
            ' Payload length is total length minus header minus padding, e.g. a 100-byte packet
            ' with no CSRCs and 4 padding bytes yields 84 bytes copied from offset 12.
            Dim shaveSourceArray As Byte() = New Byte(0 To result.m_Source.GetUpperBound(0) - headerLength - paddingLength) {}
            Array.Copy(result.m_Source, headerLength, shaveSourceArray, 0, shaveSourceArray.Length)

            result.Ver = RtpVersion_FromByte(result.m_Source(0))
            result.Padding = Padding_FromByte(result.m_Source(0))
            result.Extension = Extension_FromByte(result.m_Source(0))
            result.CSRC_Count = CSRC_Count_FromByte(result.m_Source(0))
            result.Marker = Marker_FromByte(result.m_Source(1))
            result.PayloadType = PayloadType_FromByte(result.m_Source(1))
            ' Sequence number, timestamp and source id are all read big-endian, most significant
            ' byte first.
            result.SequenceNumber = CUShort((CInt(result.m_Source(2)) << 8) Or CInt(result.m_Source(3)))
            result.Timestamp = (CUInt(result.m_Source(4)) << 24) Or (CUInt(result.m_Source(5)) << 16) Or (CUInt(result.m_Source(6)) << 8) Or CUInt(result.m_Source(7))
            result.SyncSourceId = (CUInt(result.m_Source(8)) << 24) Or (CUInt(result.m_Source(9)) << 16) Or (CUInt(result.m_Source(10)) << 8) Or CUInt(result.m_Source(11))

            result.Payload = shaveSourceArray

        Else
            Throw New ArgumentNullException("source")
        End If

        Return result

    End Function

    Protected Shared Function RtpVersion_FromByte(ByVal source As Byte) As RtpVersion
        Dim ver As RtpVersion = RtpVersion.Unspecified

        ' The two-bit version sits in bits 7-6; the combined mask is tested first because 192
        ' would also match each single-bit test below.
        If (source And 192) = 192 Then
            ver = RtpVersion.Three

        ElseIf (source And 64) = 64 Then
            ver = RtpVersion.One

        ElseIf (source And 128) = 128 Then
            ver = RtpVersion.Two
        End If

        Return ver
    End Function

    Protected Shared Function Padding_FromByte(ByVal source As Byte) As Boolean
        Return (source And 32) = 32
    End Function

    Protected Shared Function Extension_FromByte(ByVal source As Byte) As Boolean
        Return (source And 16) = 16
    End Function

    Protected Shared Function CSRC_Count_FromByte(ByVal source As Byte) As Byte
        Dim c As Byte = 15
        Return source And c
    End Function

    Protected Shared Function Marker_FromByte(ByVal source As Byte) As Boolean
        Return (source And 128) = 128
    End Function

    Protected Shared Function PayloadType_FromByte(ByVal source As Byte) As Byte
        Dim c As Byte = 127
        Return source And c
    End Function

End Class
End Namespace

' A payload carried in Rudp with a layer byte and a version byte, conversion to and from bytes,
' and a readable dump.
Namespace Net.Rudp
    Public Interface IRudpPayload
        Property RudpLayer As Byte
        Property PayloadVersion As Byte

        ''' <summary>
        ''' FromBytes returns an IRudpPayload, so callers should use the returned instance.
        ''' </summary>
        Function FromBytes(ByVal source() As Byte) As IRudpPayload
        Function ToBytes() As Byte()


        Function ToReadoutString() As String

    End Interface
End Namespace

Namespace Net.Rudp
    ''' <summary>
    ''' Values are byte-backed and not sequential. DATAGRAM is the only zero value.
    ''' </summary>
    Public Enum RudpMessageType As Byte
        DATAGRAM = 0
        MESSGE = 77
        REQUEST = 82
        RESULT = 84
        ACK = 65
        NACK = 78
        ''' <summary>The reliable-delivery message that 006 sends twice: a message-layer MESSGE.</summary>
        Rm_ReliableDelivery = MESSGE
    End Enum
End Namespace

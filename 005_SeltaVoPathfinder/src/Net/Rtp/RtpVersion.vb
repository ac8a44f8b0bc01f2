' The RTP version as a byte; implicit numbering makes each member equal its number, with
' Unspecified as 0.
Namespace Net.Rtp
    Public Enum RtpVersion As Byte
        Unspecified
        One
        Two
        Three
    End Enum
End Namespace

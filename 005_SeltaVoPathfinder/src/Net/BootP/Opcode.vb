' Direction of a message in one byte: Unknown 0, Request 1, Reply 2, matching the standard request
' and reply op values.
Namespace Net.BootP
    Public Enum Opcode As Byte
        Unknown
        Request
        Reply
    End Enum
End Namespace

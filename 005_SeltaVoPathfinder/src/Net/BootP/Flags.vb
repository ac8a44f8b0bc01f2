Namespace Net.BootP

    <Flags()>
    Public Enum Flags As Short
        ''' <summary>
        ''' Broadcast is the top bit of the 16-bit flags field.
        ''' </summary>
        Broadcast = &H8000S
    End Enum
End Namespace

Namespace Net.BootP

    <Flags()>
    Public Enum Flags As Short
        ''' <summary>
        ''' Broadcast has value zero, the same as no flags set.
        ''' </summary>
        Broadcast = 0
    End Enum
End Namespace

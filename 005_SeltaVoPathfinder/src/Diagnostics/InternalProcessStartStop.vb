' Marks whether an internal process is to be started or stopped; ToStart is 0.
Namespace Diagnostics
    Public Enum InternalProcessStartStop
        ToStart
        ToStop
    End Enum

End Namespace

' Two enums: which message directions to log, and which protocol a logged message belongs to.
Namespace MessageLogging
    Public Enum LogOptionTypes
        None
        Incoming
        Outgoing
        Both
    End Enum

    Public Enum MessageLogType
        Lwrp
        Lwcp
        SapV2Internal
        SapV2External
    End Enum
End Namespace

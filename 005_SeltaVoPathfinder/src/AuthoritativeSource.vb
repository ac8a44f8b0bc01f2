''' <summary>
''' Which side's values win when an interpreter syncs: its clients' only, or any source.
''' </summary>
Public Enum AuthoritativeSource
    Clients = 0
    Any = 1
End Enum

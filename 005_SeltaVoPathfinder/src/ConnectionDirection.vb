''' <summary>
''' Two values that tell inbound connections apart from outbound ones.
''' </summary>
Public Enum ConnectionDirection
    Inbound
    Outbound
End Enum

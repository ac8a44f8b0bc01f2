''' <summary>
''' The states that IConnection reports through LastConnectionState.
''' </summary>
Public Enum ConnectionStates
    Closed
    Connecting
    Established
    Disconnected
    Lost
    Refused
    TimedOut
End Enum

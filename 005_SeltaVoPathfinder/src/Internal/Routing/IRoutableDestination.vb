' A routable IO that takes a source: it holds the current source both as a path and as a string,
' read-only previous values of each, and a lock state.
Namespace Internal.Routing
    Public Interface IRoutableDestination
        Inherits IRoutableIO

        Property CurrentSourcePath As PathIO
        Property LockState As RoutableLockStates

        ReadOnly Property PreviousSourcePath As PathIO
        Property CurrentSource As String
        ReadOnly Property PreviousSource As String

    End Interface
End Namespace

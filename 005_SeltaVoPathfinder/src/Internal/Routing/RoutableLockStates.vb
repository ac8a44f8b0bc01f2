' Every lock condition a routable IO can report; Undefined is the default 0 and
' Unknown_Uninitialized is the last member.
Namespace Internal.Routing
    Public Enum RoutableLockStates
        Undefined
        Unsupported

        Unlocked
        LockedUser
        LockedSystem
        NoLock
        ExternalLock
        InternalSofwareLock
        OutOfService
        TransparentLock
        GoLocked
        GoUnlocked
        Locked
        Unknown_Uninitialized
    End Enum
End Namespace

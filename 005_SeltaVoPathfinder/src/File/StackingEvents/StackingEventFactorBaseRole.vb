' Splits factors into two broad roles: Qualifier, the default 0, and Action.
Imports SeltaVo.Pathfinder.Core

Namespace File.StackingEvents
    Public Enum StackingEventFactorBaseRole
        Qualifier
        Action
    End Enum
End Namespace

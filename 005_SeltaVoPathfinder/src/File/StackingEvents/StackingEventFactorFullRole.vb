' Refines the base roles into one qualifier role and four action roles for met or not-met
' outcomes, each immediate or delayed.
Imports SeltaVo.Pathfinder.Core

Namespace File.StackingEvents
    Public Enum StackingEventFactorFullRole
        Qualifier
        IfMetAction
        DelayedIfMetAction

        IfNotMetAction
        DelayedIfNotMetAction
    End Enum

End Namespace

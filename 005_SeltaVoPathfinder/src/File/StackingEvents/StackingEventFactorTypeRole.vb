' Marks which roles a factor type may take; each single-letter member carries a Description
' attribute with its full name, such as B for Both.
Imports System.ComponentModel
Imports SeltaVo.Pathfinder.Core
Imports SeltaVo.Pathfinder.File

Namespace File.StackingEvents
    Public Enum StackingEventFactorTypeRole
        <Description("Qualifier")> Q
        <Description("Action")> A
        <Description("Both")> B
    End Enum
End Namespace

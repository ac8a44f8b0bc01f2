' No members of its own; exists so the reflection lookup in UserControl can create this type.
Imports SeltaVo.Pathfinder.Sap2

Namespace UserPanels.Controls
    <SapObjectAttribute()> _
    Public Class SAClock
        Inherits UserControl
    End Class
End Namespace

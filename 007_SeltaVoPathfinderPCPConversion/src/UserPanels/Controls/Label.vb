' A UserControl subtype with no members, picked by name through reflection.
Imports SeltaVo.Pathfinder.Sap2

Namespace UserPanels.Controls
    <SapObjectAttribute()> _
    Public Class Label
        Inherits UserControl
    End Class
End Namespace

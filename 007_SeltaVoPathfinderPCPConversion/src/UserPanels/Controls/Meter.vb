' Adds no members; CreateControl and FromXml build it when a control's type name is "Meter".
Imports SeltaVo.Pathfinder.Sap2

Namespace UserPanels.Controls
    <SapObjectAttribute()> _
    Public Class Meter
        Inherits UserControl
    End Class
End Namespace

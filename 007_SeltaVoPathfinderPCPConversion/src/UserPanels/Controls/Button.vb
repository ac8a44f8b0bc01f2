' Adds nothing to UserControl; CreateControl and FromXml choose this type by its class name.
Imports SeltaVo.Pathfinder.Sap2

Namespace UserPanels.Controls
    <SapObjectAttribute()> _
    Public Class Button
        Inherits UserControl
    End Class
End Namespace

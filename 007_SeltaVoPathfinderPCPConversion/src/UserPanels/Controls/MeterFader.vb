' Empty UserControl subtype that the factories choose when the type name matches its class name.
Imports SeltaVo.Pathfinder.Sap2

Namespace UserPanels.Controls
    <SapObjectAttribute()> _
    Public Class MeterFader
        Inherits UserControl
    End Class
End Namespace

' A UserControl subtype with no members, created when a control's type name matches this class
' name.
Imports SeltaVo.Pathfinder.Sap2

Namespace UserPanels.Controls
    <SapObjectAttribute()> _
    Public Class WebBrowser
        Inherits UserControl
    End Class
End Namespace

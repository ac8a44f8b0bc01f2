' Event data naming the panel, the user control and the property that changed. The parameterless
' form uses empty strings and no control, so handlers must check PanelControl for Nothing.
Imports SeltaVo.Pathfinder.PCPConversion.UserPanels.Controls

Public Class PanelControlChangedEventArgs
    Inherits EventArgs

    Public Sub New()
        Me.PanelName = String.Empty
        Me.PanelControl = Nothing
        Me.PropertyName = String.Empty
    End Sub

    Public Sub New(panelName As String, panelControl As IUserControl, propertyName As String)
        Me.PanelName = panelName
        Me.PanelControl = panelControl
        Me.PropertyName = propertyName
    End Sub

    Public Property PanelName As String

    Public Property PanelControl As IUserControl

    Public Property PropertyName As String

End Class

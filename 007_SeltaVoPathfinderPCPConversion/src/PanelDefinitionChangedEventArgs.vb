''' <summary>
''' Event data naming the panel whose definition changed; defaults to an empty name.
''' </summary>
Public Class PanelDefinitionChangedEventArgs
    Inherits EventArgs

    Public Sub New()
        Me.PanelName = String.Empty
    End Sub

    Public Sub New(panelName As String)
        Me.PanelName = panelName
    End Sub

    Public Property PanelName As String

End Class

''' <summary>
''' Event data naming the router whose definition changed; defaults to id 0.
''' </summary>
Public Class RouterDefinitionChangedEventArgs
    Inherits EventArgs

    Public Sub New()
        Me.RouterId = 0
    End Sub

    Public Sub New(routerId As Integer)
        Me.RouterId = routerId
    End Sub

    Public Property RouterId As Integer

End Class

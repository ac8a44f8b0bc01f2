' Event data naming the router, the input/output and the property that changed.
Imports SeltaVo.Pathfinder.PCPConversion.Routers

Public Class RouterIoChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Defaults are router 0, no IO and an empty property name.
    ''' </summary>
    Public Sub New()
        Me.RouterId = 0
        Me.Io = Nothing
        Me.PropertyName = String.Empty
    End Sub

    Public Sub New(routerId As Integer, Io As IIO, propertyName As String)
        Me.RouterId = routerId
        Me.Io = Io
        Me.PropertyName = propertyName
    End Sub

    Public Property RouterId As Integer

    Public Property Io As IIO

    Public Property PropertyName As String

End Class

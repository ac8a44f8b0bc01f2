''' <summary>
''' Event data reporting whether a login was accepted.
''' </summary>
Public Class LoginAcceptedEventArgs
    Inherits EventArgs

    Public Sub New(accepted As Boolean)
        Me.Accepted = accepted
    End Sub

    Public Property Accepted As Boolean

End Class

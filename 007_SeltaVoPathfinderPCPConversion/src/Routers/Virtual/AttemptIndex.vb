' Holds a settable attempt count in a reference type, starting from the value given to the
' constructor.
Namespace Routers.Virtual
    Public Class AttemptIndex
        Public Property Attempts As Integer

        Public Sub New(ByVal attempts As Integer)
            Me.Attempts = attempts
        End Sub
    End Class
End Namespace

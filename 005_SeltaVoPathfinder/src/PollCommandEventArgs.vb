''' <summary>
''' Carries one poll command string to PollCommand handlers; the parameterless constructor gives an
''' empty command.
''' </summary>
Public Class PollCommandEventArgs
    Inherits EventArgs
    Public Property Command As String

    Public Sub New()
        Me.Command = String.Empty
    End Sub
    Public Sub New(ByVal command As String)
        Me.Command = command
    End Sub
End Class

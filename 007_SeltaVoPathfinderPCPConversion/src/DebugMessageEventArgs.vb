''' <summary>
''' Event data carrying one debug text message for listeners.
''' </summary>
Public Class DebugMessageEventArgs
    Inherits EventArgs

    Public Sub New(message As String)
        Me.Message = message
    End Sub

    Public Property Message As String

End Class

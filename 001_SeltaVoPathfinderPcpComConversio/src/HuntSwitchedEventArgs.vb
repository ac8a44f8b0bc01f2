''' <summary>
''' The server a hunt step tries, or ("Paused", "Hunt Paused") at the end of a round. Name is
''' empty when not given.
''' </summary>
Public Class HuntSwitchedEventArgs
    Inherits EventArgs

    Public Sub New(ip As String)
        Me.New(ip, String.Empty)
    End Sub

    Public Sub New(ip As String, name As String)
        Me.Ip = ip
        Me.Name = name
    End Sub

    Public ReadOnly Property Ip As String
    Public ReadOnly Property Name As String
End Class

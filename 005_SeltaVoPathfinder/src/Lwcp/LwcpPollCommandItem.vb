' A Lwcp poll command item that passes a command and a rate, given as Integer or TimeSpan,
' straight to PollCommandItem.
Imports SeltaVo.ComponentModel
Imports SeltaVo.Threading

Namespace Lwcp
    Public Class LwcpPollCommandItem
        Inherits PollCommandItem

        Public Sub New(ByVal command As String, ByVal rate As Integer)
            MyBase.New(command, rate)
        End Sub

        Public Sub New(ByVal command As String, ByVal rate As TimeSpan)
            MyBase.New(command, rate)
        End Sub

    End Class
End Namespace

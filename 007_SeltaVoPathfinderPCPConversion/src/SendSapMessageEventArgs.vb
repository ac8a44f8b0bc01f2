' Event data carrying a SAP message to send; defaults to Nothing.
Imports SeltaVo.Pathfinder.Sap2

Public Class SendSapMessageEventArgs
    Inherits EventArgs

    Public Sub New()
        Me.Message = Nothing
    End Sub

    Public Sub New(message As SapMessage)
        Me.Message = message
    End Sub

    Public Property Message As SapMessage

End Class

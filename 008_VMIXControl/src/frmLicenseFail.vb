''' <summary>
''' Shown when the server reports a licence this program does not accept. DataMod writes the
''' seconds left in lblCountdown and ends the program at zero.
''' </summary>
Public Class frmLicenseFail
    Inherits System.Windows.Forms.Form

    Friend lblMessage As New Label
    Friend lblCountdown As New Label

    Public Sub New()
        Me.Text = "VMIX Control - License"
        Me.ClientSize = New Size(300, 90)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        With lblMessage
            .Text = "The server's license does not allow VMIX Control. The program closes in (seconds):"
            .SetBounds(10, 8, 280, 32)
        End With
        With lblCountdown
            .Text = "30"
            .Font = New Font("Arial", 14.0!, FontStyle.Bold)
            .TextAlign = ContentAlignment.MiddleCenter
            .SetBounds(10, 45, 280, 35)
        End With
        Me.Controls.Add(lblMessage)
        Me.Controls.Add(lblCountdown)
    End Sub
End Class

''' <summary>
''' Asks for an administrator's user name and password and sends them to the server in the Login
''' form DataMod sends on connect; a reply with "Administrator Rights" makes the user admin.
''' </summary>
Public Class frmAdminLogin
    Inherits System.Windows.Forms.Form

    Friend txtUserName As New TextBox
    Friend txtPassword As New TextBox
    Friend WithEvents butLogin As New Button

    Public Sub New()
        Me.Text = "Administrator Login"
        Me.ClientSize = New Size(230, 100)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.Controls.Add(New Label With {.Text = "Username", .Bounds = New Rectangle(10, 13, 70, 20)})
        Me.Controls.Add(New Label With {.Text = "Password", .Bounds = New Rectangle(10, 41, 70, 20)})
        txtUserName.SetBounds(85, 10, 135, 20)
        txtPassword.SetBounds(85, 38, 135, 20)
        txtPassword.UseSystemPasswordChar = True
        butLogin.Text = "Login"
        butLogin.SetBounds(145, 68, 75, 23)
        Me.Controls.AddRange(New Control() {txtUserName, txtPassword, butLogin})
        Me.AcceptButton = butLogin
    End Sub

    Private Sub butLogin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles butLogin.Click
        prtPFServer.SendData("Login " & txtUserName.Text & " " & txtPassword.Text & " " & "True" & " " & vbCrLf)
        Me.Close()
    End Sub
End Class

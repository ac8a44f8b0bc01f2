<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfig
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.SAAudioPlay = New System.ServiceProcess.ServiceController
        Me.timCheckState = New System.Windows.Forms.Timer(Me.components)
        Me.butStart = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.lblServiceState = New System.Windows.Forms.Label
        Me.ToolTips = New System.Windows.Forms.ToolTip(Me.components)
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtUserName = New System.Windows.Forms.TextBox
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtAudioFolder = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.cmbVoice = New System.Windows.Forms.ComboBox
        Me.butApply = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'SAAudioPlay
        '
        Me.SAAudioPlay.ServiceName = "SA_AudioPlay"
        '
        'timCheckState
        '
        Me.timCheckState.Enabled = True
        Me.timCheckState.Interval = 500
        '
        'butStart
        '
        Me.butStart.Enabled = False
        Me.butStart.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butStart.Location = New System.Drawing.Point(283, 167)
        Me.butStart.Name = "butStart"
        Me.butStart.Size = New System.Drawing.Size(56, 25)
        Me.butStart.TabIndex = 61
        Me.butStart.Text = "Start"
        Me.butStart.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(12, 172)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(160, 14)
        Me.Label3.TabIndex = 60
        Me.Label3.Text = "SA Audio_Play Service State"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblServiceState
        '
        Me.lblServiceState.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblServiceState.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblServiceState.Location = New System.Drawing.Point(181, 170)
        Me.lblServiceState.Name = "lblServiceState"
        Me.lblServiceState.Size = New System.Drawing.Size(96, 18)
        Me.lblServiceState.TabIndex = 59
        Me.lblServiceState.Text = "Unknown"
        Me.lblServiceState.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(47, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(60, 13)
        Me.Label1.TabIndex = 62
        Me.Label1.Text = "User Name"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(114, 15)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(100, 20)
        Me.txtUserName.TabIndex = 63
        Me.txtUserName.Text = "Admin"
        Me.txtUserName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(114, 41)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(100, 20)
        Me.txtPassword.TabIndex = 65
        Me.txtPassword.Text = "Admin"
        Me.txtPassword.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(55, 44)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 64
        Me.Label2.Text = "Password"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtAudioFolder
        '
        Me.txtAudioFolder.Location = New System.Drawing.Point(114, 96)
        Me.txtAudioFolder.Name = "txtAudioFolder"
        Me.txtAudioFolder.Size = New System.Drawing.Size(270, 20)
        Me.txtAudioFolder.TabIndex = 67
        Me.txtAudioFolder.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(5, 99)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(103, 13)
        Me.Label4.TabIndex = 66
        Me.Label4.Text = "Default Audio Folder"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(73, 72)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(34, 13)
        Me.Label5.TabIndex = 68
        Me.Label5.Text = "Voice"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'cmbVoice
        '
        Me.cmbVoice.FormattingEnabled = True
        Me.cmbVoice.Location = New System.Drawing.Point(114, 69)
        Me.cmbVoice.Name = "cmbVoice"
        Me.cmbVoice.Size = New System.Drawing.Size(220, 21)
        Me.cmbVoice.TabIndex = 69
        '
        'butApply
        '
        Me.butApply.Enabled = False
        Me.butApply.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butApply.Location = New System.Drawing.Point(181, 122)
        Me.butApply.Name = "butApply"
        Me.butApply.Size = New System.Drawing.Size(56, 25)
        Me.butApply.TabIndex = 70
        Me.butApply.Text = "Apply"
        Me.butApply.UseVisualStyleBackColor = True
        '
        'frmConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(396, 203)
        Me.Controls.Add(Me.butApply)
        Me.Controls.Add(Me.cmbVoice)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtAudioFolder)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.butStart)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblServiceState)
        Me.Name = "frmConfig"
        Me.Text = "SA_AudioPlay Configuration Ver. 1.02"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#Region " Add Control on Form "

    'Import the Timer Windows Form Control and declare it WithEvents
    Friend WithEvents timCheckState As Timer

    Friend WithEvents butStart As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents lblServiceState As System.Windows.Forms.Label
    Friend WithEvents ToolTips As System.Windows.Forms.ToolTip

#End Region

#Region " SA_AudioPlay Service Control "

    'Import the SA_AudioPlay Service as ServiceController and declare it as Friend
    Friend WithEvents SAAudioPlay As ServiceProcess.ServiceController
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtAudioFolder As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label

#End Region

    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmbVoice As System.Windows.Forms.ComboBox
    Friend WithEvents butApply As System.Windows.Forms.Button

End Class

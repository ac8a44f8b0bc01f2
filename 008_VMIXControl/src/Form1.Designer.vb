<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
            ' Not from the finalizer: at exit it would end the finalizer thread that the exit waits for.
            If disposing Then End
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.SplitMain = New System.Windows.Forms.SplitContainer
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.PanelControls = New System.Windows.Forms.Panel
        Me.lblPFServer = New System.Windows.Forms.Label
        Me.butEdit = New System.Windows.Forms.Button
        Me.pictEngine = New System.Windows.Forms.PictureBox
        Me.pictPFS = New System.Windows.Forms.PictureBox
        Me.lblEngine = New System.Windows.Forms.Label
        Me.lblPFS = New System.Windows.Forms.Label
        Me.TreeImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.SplitMain.Panel1.SuspendLayout()
        Me.SplitMain.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.PanelControls.SuspendLayout()
        CType(Me.pictEngine, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pictPFS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SplitMain
        '
        Me.SplitMain.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitMain.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.SplitMain.IsSplitterFixed = True
        Me.SplitMain.Location = New System.Drawing.Point(0, 0)
        Me.SplitMain.Name = "SplitMain"
        '
        'SplitMain.Panel1
        '
        Me.SplitMain.Panel1.Controls.Add(Me.Panel1)
        Me.SplitMain.Size = New System.Drawing.Size(859, 414)
        Me.SplitMain.SplitterDistance = 187
        Me.SplitMain.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.PanelControls)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 345)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(183, 65)
        Me.Panel1.TabIndex = 2
        '
        'PanelControls
        '
        Me.PanelControls.Controls.Add(Me.lblPFServer)
        Me.PanelControls.Controls.Add(Me.butEdit)
        Me.PanelControls.Controls.Add(Me.pictEngine)
        Me.PanelControls.Controls.Add(Me.pictPFS)
        Me.PanelControls.Controls.Add(Me.lblEngine)
        Me.PanelControls.Controls.Add(Me.lblPFS)
        Me.PanelControls.Location = New System.Drawing.Point(19, 3)
        Me.PanelControls.Name = "PanelControls"
        Me.PanelControls.Size = New System.Drawing.Size(146, 59)
        Me.PanelControls.TabIndex = 6
        '
        'lblPFServer
        '
        Me.lblPFServer.Location = New System.Drawing.Point(3, 39)
        Me.lblPFServer.Name = "lblPFServer"
        Me.lblPFServer.Size = New System.Drawing.Size(140, 16)
        Me.lblPFServer.TabIndex = 10
        Me.lblPFServer.Text = "PFServer "
        Me.lblPFServer.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'butEdit
        '
        Me.butEdit.Location = New System.Drawing.Point(79, 13)
        Me.butEdit.Name = "butEdit"
        Me.butEdit.Size = New System.Drawing.Size(62, 23)
        Me.butEdit.TabIndex = 9
        Me.butEdit.Text = "Edit"
        Me.butEdit.UseVisualStyleBackColor = True
        '
        'pictEngine
        '
        Me.pictEngine.BackColor = System.Drawing.Color.Gray
        Me.pictEngine.Location = New System.Drawing.Point(43, 16)
        Me.pictEngine.Name = "pictEngine"
        Me.pictEngine.Size = New System.Drawing.Size(27, 20)
        Me.pictEngine.TabIndex = 8
        Me.pictEngine.TabStop = False
        '
        'pictPFS
        '
        Me.pictPFS.BackColor = System.Drawing.Color.Gray
        Me.pictPFS.Location = New System.Drawing.Point(0, 16)
        Me.pictPFS.Name = "pictPFS"
        Me.pictPFS.Size = New System.Drawing.Size(27, 20)
        Me.pictPFS.TabIndex = 7
        Me.pictPFS.TabStop = False
        '
        'lblEngine
        '
        Me.lblEngine.AutoSize = True
        Me.lblEngine.Location = New System.Drawing.Point(36, 0)
        Me.lblEngine.Name = "lblEngine"
        Me.lblEngine.Size = New System.Drawing.Size(40, 13)
        Me.lblEngine.TabIndex = 6
        Me.lblEngine.Text = "Engine"
        '
        'lblPFS
        '
        Me.lblPFS.AutoSize = True
        Me.lblPFS.Location = New System.Drawing.Point(0, 0)
        Me.lblPFS.Name = "lblPFS"
        Me.lblPFS.Size = New System.Drawing.Size(27, 13)
        Me.lblPFS.TabIndex = 5
        Me.lblPFS.Text = "PFS"
        '
        'TreeImageList
        '
        Me.TreeImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.TreeImageList.ImageSize = New System.Drawing.Size(16, 16)
        Me.TreeImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(859, 414)
        Me.Controls.Add(Me.SplitMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "VMIX Control - Version 1.08"
        Me.SplitMain.Panel1.ResumeLayout(False)
        Me.SplitMain.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.PanelControls.ResumeLayout(False)
        Me.PanelControls.PerformLayout()
        CType(Me.pictEngine, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pictPFS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SplitMain As System.Windows.Forms.SplitContainer
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PanelControls As System.Windows.Forms.Panel
    Friend WithEvents butEdit As System.Windows.Forms.Button
    Friend WithEvents pictEngine As System.Windows.Forms.PictureBox
    Friend WithEvents pictPFS As System.Windows.Forms.PictureBox
    Friend WithEvents lblEngine As System.Windows.Forms.Label
    Friend WithEvents lblPFS As System.Windows.Forms.Label
    Friend WithEvents TreeImageList As System.Windows.Forms.ImageList
    Friend WithEvents lblPFServer As System.Windows.Forms.Label
    Friend WithEvents timLWCP As New System.Windows.Forms.Timer
    Friend WithEvents timLWRP As New System.Windows.Forms.Timer
    Friend WithEvents ElementTree As New System.Windows.Forms.TreeView

End Class

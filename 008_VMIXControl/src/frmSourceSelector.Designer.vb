<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSourceSelector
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSourceSelector))
        Me.DataGridSources = New System.Windows.Forms.DataGridView
        Me.colPF_ID = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colDescription = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colLocation = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colStreamAddress = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colChannelNumber = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.butTake = New System.Windows.Forms.Button
        Me.butCancel = New System.Windows.Forms.Button
        CType(Me.DataGridSources, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DataGridSources
        '
        Me.DataGridSources.AllowUserToAddRows = False
        Me.DataGridSources.AllowUserToDeleteRows = False
        Me.DataGridSources.AllowUserToResizeRows = False
        Me.DataGridSources.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridSources.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colPF_ID, Me.colName, Me.colDescription, Me.colLocation, Me.colStreamAddress, Me.colChannelNumber})
        Me.DataGridSources.Location = New System.Drawing.Point(0, 0)
        Me.DataGridSources.MultiSelect = False
        Me.DataGridSources.Name = "DataGridSources"
        Me.DataGridSources.ReadOnly = True
        Me.DataGridSources.RowHeadersWidth = 15
        Me.DataGridSources.RowTemplate.Height = 18
        Me.DataGridSources.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridSources.Size = New System.Drawing.Size(744, 271)
        Me.DataGridSources.TabIndex = 0
        '
        'colPF_ID
        '
        Me.colPF_ID.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colPF_ID.HeaderText = "PF_ID"
        Me.colPF_ID.Name = "colPF_ID"
        Me.colPF_ID.ReadOnly = True
        Me.colPF_ID.Width = 62
        '
        'colName
        '
        Me.colName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colName.HeaderText = "Name"
        Me.colName.Name = "colName"
        Me.colName.ReadOnly = True
        Me.colName.Width = 60
        '
        'colDescription
        '
        Me.colDescription.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colDescription.HeaderText = "Description"
        Me.colDescription.Name = "colDescription"
        Me.colDescription.ReadOnly = True
        Me.colDescription.Width = 85
        '
        'colLocation
        '
        Me.colLocation.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colLocation.HeaderText = "Location"
        Me.colLocation.Name = "colLocation"
        Me.colLocation.ReadOnly = True
        Me.colLocation.Width = 73
        '
        'colStreamAddress
        '
        Me.colStreamAddress.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colStreamAddress.HeaderText = "Stream Address"
        Me.colStreamAddress.Name = "colStreamAddress"
        Me.colStreamAddress.ReadOnly = True
        Me.colStreamAddress.Width = 97
        '
        'colChannelNumber
        '
        Me.colChannelNumber.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colChannelNumber.HeaderText = "Channel Number"
        Me.colChannelNumber.Name = "colChannelNumber"
        Me.colChannelNumber.ReadOnly = True
        Me.colChannelNumber.Width = 102
        '
        'butTake
        '
        Me.butTake.Location = New System.Drawing.Point(220, 277)
        Me.butTake.Name = "butTake"
        Me.butTake.Size = New System.Drawing.Size(75, 23)
        Me.butTake.TabIndex = 1
        Me.butTake.Text = "Take"
        Me.butTake.UseVisualStyleBackColor = True
        '
        'butCancel
        '
        Me.butCancel.Location = New System.Drawing.Point(376, 277)
        Me.butCancel.Name = "butCancel"
        Me.butCancel.Size = New System.Drawing.Size(75, 23)
        Me.butCancel.TabIndex = 2
        Me.butCancel.Text = "Cancel"
        Me.butCancel.UseVisualStyleBackColor = True
        '
        'frmSourceSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(744, 308)
        Me.Controls.Add(Me.butCancel)
        Me.Controls.Add(Me.butTake)
        Me.Controls.Add(Me.DataGridSources)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmSourceSelector"
        Me.Text = "Source Selection"
        CType(Me.DataGridSources, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DataGridSources As System.Windows.Forms.DataGridView
    Friend WithEvents colPF_ID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDescription As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLocation As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colStreamAddress As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colChannelNumber As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents butTake As System.Windows.Forms.Button
    Friend WithEvents butCancel As System.Windows.Forms.Button
End Class

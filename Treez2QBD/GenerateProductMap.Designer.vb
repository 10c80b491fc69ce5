<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GenerateProductMap
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GenerateProductMap))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblQBFileStatus = New System.Windows.Forms.Label()
        Me.panEntity = New System.Windows.Forms.Panel()
        Me.lblMapped = New System.Windows.Forms.Label()
        Me.lblEntity = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.lblStatus.AutoSize = true
        Me.lblStatus.Location = New System.Drawing.Point(9, 82)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(39, 13)
        Me.lblStatus.TabIndex = 0
        Me.lblStatus.Text = "Label1"
        '
        'lblQBFileStatus
        '
        Me.lblQBFileStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.lblQBFileStatus.AutoSize = true
        Me.lblQBFileStatus.Location = New System.Drawing.Point(9, 107)
        Me.lblQBFileStatus.Name = "lblQBFileStatus"
        Me.lblQBFileStatus.Size = New System.Drawing.Size(39, 13)
        Me.lblQBFileStatus.TabIndex = 1
        Me.lblQBFileStatus.Text = "Label1"
        '
        'panEntity
        '
        Me.panEntity.AutoSize = true
        Me.panEntity.Location = New System.Drawing.Point(12, 31)
        Me.panEntity.Name = "panEntity"
        Me.panEntity.Size = New System.Drawing.Size(294, 34)
        Me.panEntity.TabIndex = 102
        '
        'lblMapped
        '
        Me.lblMapped.AutoSize = true
        Me.lblMapped.Location = New System.Drawing.Point(8, 15)
        Me.lblMapped.Name = "lblMapped"
        Me.lblMapped.Size = New System.Drawing.Size(46, 13)
        Me.lblMapped.TabIndex = 103
        Me.lblMapped.Text = "Mapped"
        '
        'lblEntity
        '
        Me.lblEntity.AutoSize = true
        Me.lblEntity.Location = New System.Drawing.Point(61, 15)
        Me.lblEntity.Name = "lblEntity"
        Me.lblEntity.Size = New System.Drawing.Size(33, 13)
        Me.lblEntity.TabIndex = 104
        Me.lblEntity.Text = "Entity"
        '
        'GenerateProductMap
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(318, 136)
        Me.Controls.Add(Me.lblEntity)
        Me.Controls.Add(Me.lblMapped)
        Me.Controls.Add(Me.panEntity)
        Me.Controls.Add(Me.lblQBFileStatus)
        Me.Controls.Add(Me.lblStatus)
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.Name = "GenerateProductMap"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Generate Product Map"
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub

    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents lblStatus As Label
    Friend WithEvents lblQBFileStatus As Label
    Friend WithEvents panEntity As Panel
    Friend WithEvents lblMapped As Label
    Friend WithEvents lblEntity As Label
End Class

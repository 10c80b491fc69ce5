<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Splash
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
        lblProductName = New Label()
        lblVersion = New Label()
        lblCopyright = New Label()
        SuspendLayout()
        ' 
        ' lblProductName
        ' 
        lblProductName.Font = New Font("Calibri", 20.25F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        lblProductName.Location = New Point(12, 40)
        lblProductName.Name = "lblProductName"
        lblProductName.Size = New Size(376, 40)
        lblProductName.TabIndex = 0
        lblProductName.Text = "Product Name"
        lblProductName.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' lblVersion
        ' 
        lblVersion.Location = New Point(12, 90)
        lblVersion.Name = "lblVersion"
        lblVersion.Size = New Size(376, 20)
        lblVersion.TabIndex = 1
        lblVersion.Text = "Version"
        lblVersion.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' lblCopyright
        ' 
        lblCopyright.Location = New Point(12, 150)
        lblCopyright.Name = "lblCopyright"
        lblCopyright.Size = New Size(376, 20)
        lblCopyright.TabIndex = 2
        lblCopyright.Text = "Copyright"
        lblCopyright.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' Splash
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = SystemColors.Window
        ClientSize = New Size(400, 200)
        ControlBox = False
        Controls.Add(lblCopyright)
        Controls.Add(lblVersion)
        Controls.Add(lblProductName)
        Font = New Font("Calibri", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        Name = "Splash"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        ResumeLayout(False)
    End Sub

    Friend WithEvents lblProductName As Label
    Friend WithEvents lblVersion As Label
    Friend WithEvents lblCopyright As Label

End Class

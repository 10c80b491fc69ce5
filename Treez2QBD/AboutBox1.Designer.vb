<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AboutBox1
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
        lblCompanyName = New Label()
        txtDescription = New TextBox()
        btnOK = New Button()
        SuspendLayout()
        ' 
        ' lblProductName
        ' 
        lblProductName.Location = New Point(17, 14)
        lblProductName.Name = "lblProductName"
        lblProductName.Size = New Size(360, 18)
        lblProductName.TabIndex = 0
        lblProductName.Text = "Product Name"
        ' 
        ' lblVersion
        ' 
        lblVersion.Location = New Point(17, 38)
        lblVersion.Name = "lblVersion"
        lblVersion.Size = New Size(360, 18)
        lblVersion.TabIndex = 1
        lblVersion.Text = "Version"
        ' 
        ' lblCopyright
        ' 
        lblCopyright.Location = New Point(17, 62)
        lblCopyright.Name = "lblCopyright"
        lblCopyright.Size = New Size(360, 18)
        lblCopyright.TabIndex = 2
        lblCopyright.Text = "Copyright"
        ' 
        ' lblCompanyName
        ' 
        lblCompanyName.Location = New Point(17, 86)
        lblCompanyName.Name = "lblCompanyName"
        lblCompanyName.Size = New Size(360, 18)
        lblCompanyName.TabIndex = 3
        lblCompanyName.Text = "Company Name"
        ' 
        ' txtDescription
        ' 
        txtDescription.Location = New Point(17, 112)
        txtDescription.Multiline = True
        txtDescription.Name = "txtDescription"
        txtDescription.ReadOnly = True
        txtDescription.ScrollBars = ScrollBars.Vertical
        txtDescription.Size = New Size(360, 80)
        txtDescription.TabIndex = 4
        txtDescription.TabStop = False
        ' 
        ' btnOK
        ' 
        ' The button's DialogResult closes the dialog.
        btnOK.DialogResult = DialogResult.Cancel
        btnOK.Location = New Point(272, 204)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(105, 27)
        btnOK.TabIndex = 0
        btnOK.Text = "&OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' AboutBox1
        ' 
        AcceptButton = btnOK
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = SystemColors.Window
        CancelButton = btnOK
        ClientSize = New Size(394, 245)
        Controls.Add(btnOK)
        Controls.Add(txtDescription)
        Controls.Add(lblCompanyName)
        Controls.Add(lblCopyright)
        Controls.Add(lblVersion)
        Controls.Add(lblProductName)
        Font = New Font("Calibri", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "AboutBox1"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "About"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblProductName As Label
    Friend WithEvents lblVersion As Label
    Friend WithEvents lblCopyright As Label
    Friend WithEvents lblCompanyName As Label
    Friend WithEvents txtDescription As TextBox
    Friend WithEvents btnOK As Button

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProductLogin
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
        lblUserName = New Label()
        txtUserName = New TextBox()
        lblPassword = New Label()
        txtPassword = New TextBox()
        lblMessage = New Label()
        btnOK = New Button()
        btnCancel = New Button()
        SuspendLayout()
        ' 
        ' lblUserName
        ' 
        lblUserName.AutoSize = True
        lblUserName.Location = New Point(17, 23)
        lblUserName.Name = "lblUserName"
        lblUserName.Size = New Size(67, 15)
        lblUserName.TabIndex = 0
        lblUserName.Text = "User Name"
        ' 
        ' txtUserName
        ' 
        txtUserName.Location = New Point(104, 20)
        txtUserName.Name = "txtUserName"
        txtUserName.Size = New Size(220, 23)
        txtUserName.TabIndex = 1
        ' 
        ' lblPassword
        ' 
        lblPassword.AutoSize = True
        lblPassword.Location = New Point(17, 57)
        lblPassword.Name = "lblPassword"
        lblPassword.Size = New Size(59, 15)
        lblPassword.TabIndex = 2
        lblPassword.Text = "Password"
        ' 
        ' txtPassword
        ' 
        txtPassword.Location = New Point(104, 54)
        txtPassword.Name = "txtPassword"
        txtPassword.Size = New Size(220, 23)
        txtPassword.TabIndex = 3
        txtPassword.UseSystemPasswordChar = True
        ' 
        ' lblMessage
        ' 
        lblMessage.ForeColor = Color.Red
        lblMessage.Location = New Point(17, 86)
        lblMessage.Name = "lblMessage"
        lblMessage.Size = New Size(307, 18)
        lblMessage.TabIndex = 4
        ' 
        ' btnOK
        ' 
        btnOK.Location = New Point(104, 112)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(105, 27)
        btnOK.TabIndex = 5
        btnOK.Text = "OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(219, 112)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(105, 27)
        btnCancel.TabIndex = 6
        btnCancel.Text = "Cancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' ProductLogin
        ' 
        AcceptButton = btnOK
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = SystemColors.Window
        CancelButton = btnCancel
        ClientSize = New Size(344, 155)
        Controls.Add(btnCancel)
        Controls.Add(btnOK)
        Controls.Add(lblMessage)
        Controls.Add(txtPassword)
        Controls.Add(lblPassword)
        Controls.Add(txtUserName)
        Controls.Add(lblUserName)
        Font = New Font("Calibri", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "ProductLogin"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Product Login"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblUserName As Label
    Friend WithEvents txtUserName As TextBox
    Friend WithEvents lblPassword As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents lblMessage As Label
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button

End Class

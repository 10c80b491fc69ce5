<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FileSelect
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
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(FileSelect))
        lblSelectedFileDisplay = New Label()
        lstFileList = New ListBox()
        btnContinue = New Button()
        btnCancel = New Button()
        SuspendLayout()
        ' 
        ' lblSelectedFileDisplay
        ' 
        lblSelectedFileDisplay.AutoSize = True
        lblSelectedFileDisplay.Location = New Point(155, 20)
        lblSelectedFileDisplay.Name = "lblSelectedFileDisplay"
        lblSelectedFileDisplay.Size = New Size(43, 15)
        lblSelectedFileDisplay.TabIndex = 1
        lblSelectedFileDisplay.Text = "Label1"
        ' 
        ' lstFileList
        ' 
        lstFileList.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lstFileList.FormattingEnabled = True
        lstFileList.ItemHeight = 15
        lstFileList.Location = New Point(17, 90)
        lstFileList.Name = "lstFileList"
        lstFileList.Size = New Size(482, 139)
        lstFileList.TabIndex = 2
        ' 
        ' btnContinue
        ' 
        btnContinue.Location = New Point(17, 14)
        btnContinue.Name = "btnContinue"
        btnContinue.Size = New Size(117, 27)
        btnContinue.TabIndex = 4
        btnContinue.Text = "Continue"
        btnContinue.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Location = New Point(17, 47)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(117, 27)
        btnCancel.TabIndex = 5
        btnCancel.Text = "Cancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' FileSelect
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = SystemColors.Window
        ClientSize = New Size(518, 246)
        Controls.Add(btnCancel)
        Controls.Add(btnContinue)
        Controls.Add(lstFileList)
        Controls.Add(lblSelectedFileDisplay)
        Font = New Font("Calibri", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "FileSelect"
        Text = "File Select"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblSelectedFileDisplay As Label
    Friend WithEvents lstFileList As ListBox
    Friend WithEvents btnContinue As Button
    Friend WithEvents btnCancel As Button

End Class

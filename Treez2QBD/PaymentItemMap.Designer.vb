<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PaymentItemMap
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
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PaymentItemMap))
        dgvPaymentItemMap = New DataGridView()
        btnUpdate = New Button()
        btnExit = New Button()
        btnRefresh = New Button()
        ToolTip1 = New ToolTip(components)
        lblStartDate = New Label()
        lblDaysForward = New Label()
        dtStartDate = New DateTimePicker()
        txtDaysForward = New TextBox()
        CType(dgvPaymentItemMap, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' dgvPaymentItemMap
        ' 
        dgvPaymentItemMap.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvPaymentItemMap.BackgroundColor = SystemColors.ControlLight
        dgvPaymentItemMap.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgvPaymentItemMap.Location = New Point(14, 47)
        dgvPaymentItemMap.Margin = New Padding(4, 3, 4, 3)
        dgvPaymentItemMap.Name = "dgvPaymentItemMap"
        dgvPaymentItemMap.Size = New Size(1198, 232)
        dgvPaymentItemMap.TabIndex = 1
        ' 
        ' btnUpdate
        ' 
        btnUpdate.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnUpdate.Location = New Point(14, 286)
        btnUpdate.Margin = New Padding(4, 3, 4, 3)
        btnUpdate.Name = "btnUpdate"
        btnUpdate.Size = New Size(108, 27)
        btnUpdate.TabIndex = 2
        btnUpdate.Text = "Update"
        btnUpdate.UseVisualStyleBackColor = True
        ' 
        ' btnExit
        ' 
        btnExit.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnExit.Location = New Point(1103, 286)
        btnExit.Margin = New Padding(4, 3, 4, 3)
        btnExit.Name = "btnExit"
        btnExit.Size = New Size(108, 27)
        btnExit.TabIndex = 3
        btnExit.Text = "Exit"
        btnExit.UseVisualStyleBackColor = True
        ' 
        ' btnRefresh
        ' 
        btnRefresh.Location = New Point(14, 14)
        btnRefresh.Margin = New Padding(4, 3, 4, 3)
        btnRefresh.Name = "btnRefresh"
        btnRefresh.Size = New Size(108, 27)
        btnRefresh.TabIndex = 5
        btnRefresh.Text = "Refresh List"
        btnRefresh.UseVisualStyleBackColor = True
        ' 
        ' lblStartDate
        ' 
        lblStartDate.AutoSize = True
        lblStartDate.Location = New Point(136, 21)
        lblStartDate.Name = "lblStartDate"
        lblStartDate.Size = New Size(58, 15)
        lblStartDate.TabIndex = 6
        lblStartDate.Text = "Start Date"
        ' 
        ' lblDaysForward
        ' 
        lblDaysForward.AutoSize = True
        lblDaysForward.Location = New Point(322, 21)
        lblDaysForward.Name = "lblDaysForward"
        lblDaysForward.Size = New Size(93, 15)
        lblDaysForward.TabIndex = 7
        lblDaysForward.Text = "Number of Days"
        ' 
        ' dtStartDate
        ' 
        dtStartDate.Format = DateTimePickerFormat.Short
        dtStartDate.Location = New Point(200, 18)
        dtStartDate.Name = "dtStartDate"
        dtStartDate.Size = New Size(110, 23)
        dtStartDate.TabIndex = 8
        ' 
        ' txtDaysForward
        ' 
        txtDaysForward.Location = New Point(421, 18)
        txtDaysForward.Name = "txtDaysForward"
        txtDaysForward.Size = New Size(37, 23)
        txtDaysForward.TabIndex = 9
        ' 
        ' PaymentItemMap
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = SystemColors.Window
        ClientSize = New Size(1226, 327)
        Controls.Add(txtDaysForward)
        Controls.Add(dtStartDate)
        Controls.Add(lblDaysForward)
        Controls.Add(lblStartDate)
        Controls.Add(btnRefresh)
        Controls.Add(btnExit)
        Controls.Add(btnUpdate)
        Controls.Add(dgvPaymentItemMap)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Margin = New Padding(4, 3, 4, 3)
        Name = "PaymentItemMap"
        StartPosition = FormStartPosition.CenterParent
        Text = "Map Payment Items"
        CType(dgvPaymentItemMap, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents dgvPaymentItemMap As DataGridView
    Friend WithEvents btnUpdate As Button
    Friend WithEvents btnExit As Button
    Friend WithEvents btnRefresh As Button
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents lblStartDate As Label
    Friend WithEvents lblDaysForward As Label
    Friend WithEvents dtStartDate As DateTimePicker
    Friend WithEvents txtDaysForward As TextBox
End Class

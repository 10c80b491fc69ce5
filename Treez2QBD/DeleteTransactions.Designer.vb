<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DeleteTransactions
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DeleteTransactions))
        Me.cmbSelectLocation = New System.Windows.Forms.ComboBox()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.lblStartDate = New System.Windows.Forms.Label()
        Me.lblEndDate = New System.Windows.Forms.Label()
        Me.dtEndDelete = New System.Windows.Forms.DateTimePicker()
        Me.dtStartDelete = New System.Windows.Forms.DateTimePicker()
        Me.btnProcess = New System.Windows.Forms.Button()
        Me.lblQBFileStatus = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.gbTransactions = New System.Windows.Forms.GroupBox()
        Me.cbInvAdjust = New System.Windows.Forms.CheckBox()
        Me.cbCashMovement = New System.Windows.Forms.CheckBox()
        Me.cbSales = New System.Windows.Forms.CheckBox()
        Me.cbVendorCredits = New System.Windows.Forms.CheckBox()
        Me.cbBills = New System.Windows.Forms.CheckBox()
        Me.gbTransactions.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmbSelectLocation
        '
        Me.cmbSelectLocation.FormattingEnabled = True
        Me.cmbSelectLocation.Location = New System.Drawing.Point(14, 14)
        Me.cmbSelectLocation.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmbSelectLocation.Name = "cmbSelectLocation"
        Me.cmbSelectLocation.Size = New System.Drawing.Size(137, 23)
        Me.cmbSelectLocation.TabIndex = 1000
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Location = New System.Drawing.Point(357, 277)
        Me.btnExit.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(169, 31)
        Me.btnExit.TabIndex = 1006
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'lblStartDate
        '
        Me.lblStartDate.Location = New System.Drawing.Point(14, 52)
        Me.lblStartDate.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStartDate.Name = "lblStartDate"
        Me.lblStartDate.Size = New System.Drawing.Size(138, 17)
        Me.lblStartDate.TabIndex = 1040
        Me.lblStartDate.Text = "Start Date"
        Me.lblStartDate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblEndDate
        '
        Me.lblEndDate.Location = New System.Drawing.Point(14, 110)
        Me.lblEndDate.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblEndDate.Name = "lblEndDate"
        Me.lblEndDate.Size = New System.Drawing.Size(138, 17)
        Me.lblEndDate.TabIndex = 1039
        Me.lblEndDate.Text = "End Date"
        Me.lblEndDate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'dtEndDelete
        '
        Me.dtEndDelete.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtEndDelete.Location = New System.Drawing.Point(14, 130)
        Me.dtEndDelete.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.dtEndDelete.Name = "dtEndDelete"
        Me.dtEndDelete.ShowCheckBox = True
        Me.dtEndDelete.Size = New System.Drawing.Size(137, 23)
        Me.dtEndDelete.TabIndex = 1038
        '
        'dtStartDelete
        '
        Me.dtStartDelete.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtStartDelete.Location = New System.Drawing.Point(14, 73)
        Me.dtStartDelete.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.dtStartDelete.Name = "dtStartDelete"
        Me.dtStartDelete.Size = New System.Drawing.Size(137, 23)
        Me.dtStartDelete.TabIndex = 1037
        '
        'btnProcess
        '
        Me.btnProcess.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnProcess.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnProcess.Location = New System.Drawing.Point(14, 277)
        Me.btnProcess.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnProcess.Name = "btnProcess"
        Me.btnProcess.Size = New System.Drawing.Size(169, 31)
        Me.btnProcess.TabIndex = 1041
        Me.btnProcess.Text = "Delete"
        Me.btnProcess.UseVisualStyleBackColor = True
        '
        'lblQBFileStatus
        '
        Me.lblQBFileStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblQBFileStatus.AutoSize = True
        Me.lblQBFileStatus.Location = New System.Drawing.Point(10, 248)
        Me.lblQBFileStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblQBFileStatus.Name = "lblQBFileStatus"
        Me.lblQBFileStatus.Size = New System.Drawing.Size(88, 15)
        Me.lblQBFileStatus.TabIndex = 1043
        Me.lblQBFileStatus.Text = "Not Connected"
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(10, 322)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(39, 15)
        Me.lblStatus.TabIndex = 1042
        Me.lblStatus.Text = "Status"
        '
        'gbTransactions
        '
        Me.gbTransactions.Controls.Add(Me.cbVendorCredits)
        Me.gbTransactions.Controls.Add(Me.cbBills)
        Me.gbTransactions.Controls.Add(Me.cbInvAdjust)
        Me.gbTransactions.Controls.Add(Me.cbCashMovement)
        Me.gbTransactions.Controls.Add(Me.cbSales)
        Me.gbTransactions.Location = New System.Drawing.Point(196, 55)
        Me.gbTransactions.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.gbTransactions.Name = "gbTransactions"
        Me.gbTransactions.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.gbTransactions.Size = New System.Drawing.Size(330, 165)
        Me.gbTransactions.TabIndex = 1044
        Me.gbTransactions.TabStop = False
        Me.gbTransactions.Text = "Transactions"
        '
        'cbInvAdjust
        '
        Me.cbInvAdjust.AutoSize = True
        Me.cbInvAdjust.Location = New System.Drawing.Point(8, 138)
        Me.cbInvAdjust.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cbInvAdjust.Name = "cbInvAdjust"
        Me.cbInvAdjust.Size = New System.Drawing.Size(220, 19)
        Me.cbInvAdjust.TabIndex = 4
        Me.cbInvAdjust.Text = "Inventory Adjustment Journal Entries"
        Me.cbInvAdjust.UseVisualStyleBackColor = True
        '
        'cbCashMovement
        '
        Me.cbCashMovement.AutoSize = True
        Me.cbCashMovement.Location = New System.Drawing.Point(8, 109)
        Me.cbCashMovement.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cbCashMovement.Name = "cbCashMovement"
        Me.cbCashMovement.Size = New System.Drawing.Size(192, 19)
        Me.cbCashMovement.TabIndex = 3
        Me.cbCashMovement.Text = "Cash Movement Journal Entries"
        Me.cbCashMovement.UseVisualStyleBackColor = True
        '
        'cbSales
        '
        Me.cbSales.AutoSize = True
        Me.cbSales.Location = New System.Drawing.Point(8, 22)
        Me.cbSales.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cbSales.Name = "cbSales"
        Me.cbSales.Size = New System.Drawing.Size(264, 19)
        Me.cbSales.TabIndex = 0
        Me.cbSales.Text = "Sales Receipts and Sales COGS Journal Entries"
        Me.cbSales.UseVisualStyleBackColor = True
        '
        'cbVendorCredits
        '
        Me.cbVendorCredits.AutoSize = True
        Me.cbVendorCredits.Location = New System.Drawing.Point(8, 80)
        Me.cbVendorCredits.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cbVendorCredits.Name = "cbVendorCredits"
        Me.cbVendorCredits.Size = New System.Drawing.Size(103, 19)
        Me.cbVendorCredits.TabIndex = 2
        Me.cbVendorCredits.Text = "Vendor Credits"
        Me.cbVendorCredits.UseVisualStyleBackColor = True
        '
        'cbBills
        '
        Me.cbBills.AutoSize = True
        Me.cbBills.Location = New System.Drawing.Point(8, 51)
        Me.cbBills.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cbBills.Name = "cbBills"
        Me.cbBills.Size = New System.Drawing.Size(47, 19)
        Me.cbBills.TabIndex = 1
        Me.cbBills.Text = "Bills"
        Me.cbBills.UseVisualStyleBackColor = True
        '
        'DeleteTransactions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(541, 347)
        Me.Controls.Add(Me.gbTransactions)
        Me.Controls.Add(Me.lblQBFileStatus)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnProcess)
        Me.Controls.Add(Me.lblStartDate)
        Me.Controls.Add(Me.lblEndDate)
        Me.Controls.Add(Me.dtEndDelete)
        Me.Controls.Add(Me.dtStartDelete)
        Me.Controls.Add(Me.cmbSelectLocation)
        Me.Controls.Add(Me.btnExit)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DeleteTransactions"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Delete Transactions"
        Me.gbTransactions.ResumeLayout(False)
        Me.gbTransactions.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbSelectLocation As System.Windows.Forms.ComboBox
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents lblStartDate As System.Windows.Forms.Label
    Friend WithEvents lblEndDate As System.Windows.Forms.Label
    Friend WithEvents dtEndDelete As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtStartDelete As System.Windows.Forms.DateTimePicker
    Friend WithEvents btnProcess As System.Windows.Forms.Button
    Friend WithEvents lblQBFileStatus As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents gbTransactions As System.Windows.Forms.GroupBox
    Friend WithEvents cbInvAdjust As System.Windows.Forms.CheckBox
    Friend WithEvents cbCashMovement As System.Windows.Forms.CheckBox
    Friend WithEvents cbSales As System.Windows.Forms.CheckBox
    Friend WithEvents cbVendorCredits As System.Windows.Forms.CheckBox
    Friend WithEvents cbBills As System.Windows.Forms.CheckBox
End Class

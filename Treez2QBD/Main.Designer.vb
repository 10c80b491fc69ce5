Partial Class Main
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        AppMenuStrip = New MenuStrip()
        menuFile = New ToolStripMenuItem()
        menuFileSettingsTree = New ToolStripMenuItem()
        menuFileDeleteTransactions = New ToolStripMenuItem()
        menuFileExit = New ToolStripMenuItem()
        HelpToolStripMenuItem = New ToolStripMenuItem()
        HelpReleaseNoteMenuItem = New ToolStripMenuItem()
        HelpViewLogsMenuItem = New ToolStripMenuItem()
        HelpAboutMenuItem = New ToolStripMenuItem()
        btnExit = New Button()
        lblStatus = New Label()
        panSelection = New Panel()
        lblProcessThruDate = New Label()
        dtProcessThruDate = New DateTimePicker()
        lnkViewLogs = New LinkLabel()
        lblProcessErrorSummary = New Label()
        dgvSummaryError = New DataGridView()
        lblProcessSummary = New Label()
        dgvSummary = New DataGridView()
        lblEndDate = New Label()
        dtEndInvAdjustment = New DateTimePicker()
        dtEndCashDrop = New DateTimePicker()
        dtEndVendorCredits = New DateTimePicker()
        dtEndBills = New DateTimePicker()
        dtEndReceipts = New DateTimePicker()
        lblStartDate = New Label()
        cbSelectDates = New CheckBox()
        dtStartInvAdjustment = New DateTimePicker()
        dtStartCashDrop = New DateTimePicker()
        dtStartVendorCredits = New DateTimePicker()
        dtStartBills = New DateTimePicker()
        lblSelectDates = New Label()
        dtStartReceipts = New DateTimePicker()
        btnProcessSelected = New Button()
        cbProcessSelected = New CheckBox()
        cbInvAdjustment = New CheckBox()
        cbCashDrop = New CheckBox()
        cbProcessVendorCredits = New CheckBox()
        cbProcessBills = New CheckBox()
        cbProcessReceipts = New CheckBox()
        lblInvAdjustmentProcessed = New Label()
        btnInvAdjustment = New Button()
        lblVendorCreditsProcessed = New Label()
        btnProcessVendorCredits = New Button()
        lblDropProcessed = New Label()
        lblBillsProcessed = New Label()
        lblReceiptsProcessed = New Label()
        lblLastProcessed = New Label()
        btnCashDrop = New Button()
        btnProcessBills = New Button()
        lblQBFileStatus = New Label()
        btnProcessReceipts = New Button()
        cmbSelectLocation = New ComboBox()
        SaveFileDialog1 = New SaveFileDialog()
        menuFileChangeUser = New ToolStripMenuItem()
        AppMenuStrip.SuspendLayout()
        panSelection.SuspendLayout()
        CType(dgvSummaryError, ComponentModel.ISupportInitialize).BeginInit()
        CType(dgvSummary, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' AppMenuStrip
        ' 
        AppMenuStrip.BackColor = SystemColors.Window
        AppMenuStrip.Font = New Font("Segoe UI", 11.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        AppMenuStrip.Items.AddRange(New ToolStripItem() {menuFile, HelpToolStripMenuItem})
        AppMenuStrip.Location = New Point(0, 0)
        AppMenuStrip.Name = "AppMenuStrip"
        AppMenuStrip.Padding = New Padding(7, 2, 0, 2)
        AppMenuStrip.Size = New Size(659, 24)
        AppMenuStrip.TabIndex = 84
        AppMenuStrip.Text = "MenuStrip1"
        ' 
        ' menuFile
        ' 
        menuFile.DropDownItems.AddRange(New ToolStripItem() {menuFileSettingsTree, menuFileDeleteTransactions, menuFileChangeUser, menuFileExit})
        menuFile.Font = New Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        menuFile.Name = "menuFile"
        menuFile.Size = New Size(37, 20)
        menuFile.Text = "&File"
        ' 
        ' menuFileSettingsTree
        ' 
        menuFileSettingsTree.Name = "menuFileSettingsTree"
        menuFileSettingsTree.Size = New Size(180, 22)
        menuFileSettingsTree.Text = "&Settings"
        ' 
        ' menuFileDeleteTransactions
        ' 
        menuFileDeleteTransactions.Name = "menuFileDeleteTransactions"
        menuFileDeleteTransactions.Size = New Size(180, 22)
        menuFileDeleteTransactions.Text = "&Delete Transactions"
        ' 
        ' menuFileExit
        ' 
        menuFileExit.Name = "menuFileExit"
        menuFileExit.Size = New Size(180, 22)
        menuFileExit.Text = "E&xit"
        ' 
        ' HelpToolStripMenuItem
        ' 
        HelpToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {HelpReleaseNoteMenuItem, HelpViewLogsMenuItem, HelpAboutMenuItem})
        HelpToolStripMenuItem.Font = New Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        HelpToolStripMenuItem.Size = New Size(44, 20)
        HelpToolStripMenuItem.Text = "&Help"
        ' 
        ' HelpReleaseNoteMenuItem
        ' 
        HelpReleaseNoteMenuItem.Name = "HelpReleaseNoteMenuItem"
        HelpReleaseNoteMenuItem.Size = New Size(212, 22)
        HelpReleaseNoteMenuItem.Text = "View Users Guide"
        ' 
        ' HelpViewLogsMenuItem
        ' 
        HelpViewLogsMenuItem.Name = "HelpViewLogsMenuItem"
        HelpViewLogsMenuItem.Size = New Size(212, 22)
        HelpViewLogsMenuItem.Text = "View Logs and Summaries"
        ' 
        ' HelpAboutMenuItem
        ' 
        HelpAboutMenuItem.Name = "HelpAboutMenuItem"
        HelpAboutMenuItem.Size = New Size(212, 22)
        HelpAboutMenuItem.Text = "&About..."
        ' 
        ' btnExit
        ' 
        btnExit.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnExit.Location = New Point(44, 362)
        btnExit.Name = "btnExit"
        btnExit.Size = New Size(166, 27)
        btnExit.TabIndex = 999
        btnExit.Text = "Exit"
        btnExit.UseVisualStyleBackColor = True
        ' 
        ' lblStatus
        ' 
        lblStatus.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        lblStatus.AutoSize = True
        lblStatus.Location = New Point(41, 397)
        lblStatus.Name = "lblStatus"
        lblStatus.Size = New Size(64, 15)
        lblStatus.TabIndex = 96
        lblStatus.Text = "Status text"
        ' 
        ' panSelection
        ' 
        panSelection.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        panSelection.Controls.Add(lblProcessThruDate)
        panSelection.Controls.Add(dtProcessThruDate)
        panSelection.Controls.Add(lnkViewLogs)
        panSelection.Controls.Add(lblProcessErrorSummary)
        panSelection.Controls.Add(dgvSummaryError)
        panSelection.Controls.Add(lblProcessSummary)
        panSelection.Controls.Add(dgvSummary)
        panSelection.Controls.Add(lblEndDate)
        panSelection.Controls.Add(dtEndInvAdjustment)
        panSelection.Controls.Add(dtEndCashDrop)
        panSelection.Controls.Add(dtEndVendorCredits)
        panSelection.Controls.Add(dtEndBills)
        panSelection.Controls.Add(dtEndReceipts)
        panSelection.Controls.Add(lblStartDate)
        panSelection.Controls.Add(cbSelectDates)
        panSelection.Controls.Add(dtStartInvAdjustment)
        panSelection.Controls.Add(dtStartCashDrop)
        panSelection.Controls.Add(dtStartVendorCredits)
        panSelection.Controls.Add(dtStartBills)
        panSelection.Controls.Add(lblSelectDates)
        panSelection.Controls.Add(dtStartReceipts)
        panSelection.Controls.Add(btnProcessSelected)
        panSelection.Controls.Add(cbProcessSelected)
        panSelection.Controls.Add(cbInvAdjustment)
        panSelection.Controls.Add(cbCashDrop)
        panSelection.Controls.Add(cbProcessVendorCredits)
        panSelection.Controls.Add(cbProcessBills)
        panSelection.Controls.Add(cbProcessReceipts)
        panSelection.Controls.Add(lblInvAdjustmentProcessed)
        panSelection.Controls.Add(btnInvAdjustment)
        panSelection.Controls.Add(lblVendorCreditsProcessed)
        panSelection.Controls.Add(btnProcessVendorCredits)
        panSelection.Controls.Add(lblDropProcessed)
        panSelection.Controls.Add(lblBillsProcessed)
        panSelection.Controls.Add(lblReceiptsProcessed)
        panSelection.Controls.Add(lblLastProcessed)
        panSelection.Controls.Add(btnCashDrop)
        panSelection.Controls.Add(btnProcessBills)
        panSelection.Controls.Add(lblQBFileStatus)
        panSelection.Controls.Add(btnProcessReceipts)
        panSelection.Controls.Add(cmbSelectLocation)
        panSelection.Controls.Add(btnExit)
        panSelection.Controls.Add(lblStatus)
        panSelection.Location = New Point(14, 27)
        panSelection.Name = "panSelection"
        panSelection.Size = New Size(631, 424)
        panSelection.TabIndex = 97
        ' 
        ' lblProcessThruDate
        ' 
        lblProcessThruDate.AutoSize = True
        lblProcessThruDate.Location = New Point(241, 309)
        lblProcessThruDate.Name = "lblProcessThruDate"
        lblProcessThruDate.Size = New Size(98, 15)
        lblProcessThruDate.TabIndex = 1040
        lblProcessThruDate.Text = "Process Through"
        ' 
        ' dtProcessThruDate
        ' 
        dtProcessThruDate.Format = DateTimePickerFormat.Short
        dtProcessThruDate.Location = New Point(355, 306)
        dtProcessThruDate.Name = "dtProcessThruDate"
        dtProcessThruDate.Size = New Size(118, 23)
        dtProcessThruDate.TabIndex = 1039
        ' 
        ' lnkViewLogs
        ' 
        lnkViewLogs.Location = New Point(44, 29)
        lnkViewLogs.Name = "lnkViewLogs"
        lnkViewLogs.Size = New Size(166, 21)
        lnkViewLogs.TabIndex = 1025
        lnkViewLogs.TabStop = True
        lnkViewLogs.Text = "View Logs and Summaries"
        lnkViewLogs.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' lblProcessErrorSummary
        ' 
        lblProcessErrorSummary.AutoSize = True
        lblProcessErrorSummary.Font = New Font("Microsoft Sans Serif", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblProcessErrorSummary.Location = New Point(495, 330)
        lblProcessErrorSummary.Name = "lblProcessErrorSummary"
        lblProcessErrorSummary.Size = New Size(81, 15)
        lblProcessErrorSummary.TabIndex = 1024
        lblProcessErrorSummary.Text = "Process Error"
        lblProcessErrorSummary.Visible = False
        ' 
        ' dgvSummaryError
        ' 
        dgvSummaryError.BackgroundColor = SystemColors.ControlLight
        dgvSummaryError.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgvSummaryError.Location = New Point(495, 348)
        dgvSummaryError.Name = "dgvSummaryError"
        dgvSummaryError.Size = New Size(69, 19)
        dgvSummaryError.TabIndex = 1023
        dgvSummaryError.Visible = False
        ' 
        ' lblProcessSummary
        ' 
        lblProcessSummary.AutoSize = True
        lblProcessSummary.Font = New Font("Microsoft Sans Serif", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblProcessSummary.Location = New Point(495, 291)
        lblProcessSummary.Name = "lblProcessSummary"
        lblProcessSummary.Size = New Size(107, 15)
        lblProcessSummary.TabIndex = 1022
        lblProcessSummary.Text = "Process Summary"
        lblProcessSummary.Visible = False
        ' 
        ' dgvSummary
        ' 
        dgvSummary.BackgroundColor = SystemColors.ControlLight
        dgvSummary.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgvSummary.Location = New Point(495, 309)
        dgvSummary.Name = "dgvSummary"
        dgvSummary.Size = New Size(69, 18)
        dgvSummary.TabIndex = 1021
        dgvSummary.Visible = False
        ' 
        ' lblEndDate
        ' 
        lblEndDate.Location = New Point(515, 32)
        lblEndDate.Name = "lblEndDate"
        lblEndDate.Size = New Size(76, 15)
        lblEndDate.TabIndex = 1020
        lblEndDate.Text = "End Date"
        lblEndDate.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' dtEndInvAdjustment
        ' 
        dtEndInvAdjustment.Format = DateTimePickerFormat.Short
        dtEndInvAdjustment.Location = New Point(495, 256)
        dtEndInvAdjustment.Name = "dtEndInvAdjustment"
        dtEndInvAdjustment.ShowCheckBox = True
        dtEndInvAdjustment.Size = New Size(118, 23)
        dtEndInvAdjustment.TabIndex = 1019
        ' 
        ' dtEndCashDrop
        ' 
        dtEndCashDrop.Format = DateTimePickerFormat.Short
        dtEndCashDrop.Location = New Point(495, 206)
        dtEndCashDrop.Name = "dtEndCashDrop"
        dtEndCashDrop.ShowCheckBox = True
        dtEndCashDrop.Size = New Size(118, 23)
        dtEndCashDrop.TabIndex = 1018
        ' 
        ' dtEndVendorCredits
        ' 
        dtEndVendorCredits.Format = DateTimePickerFormat.Short
        dtEndVendorCredits.Location = New Point(495, 156)
        dtEndVendorCredits.Name = "dtEndVendorCredits"
        dtEndVendorCredits.ShowCheckBox = True
        dtEndVendorCredits.Size = New Size(118, 23)
        dtEndVendorCredits.TabIndex = 1017
        ' 
        ' dtEndBills
        ' 
        dtEndBills.Format = DateTimePickerFormat.Short
        dtEndBills.Location = New Point(495, 106)
        dtEndBills.Name = "dtEndBills"
        dtEndBills.ShowCheckBox = True
        dtEndBills.Size = New Size(118, 23)
        dtEndBills.TabIndex = 1016
        ' 
        ' dtEndReceipts
        ' 
        dtEndReceipts.Format = DateTimePickerFormat.Short
        dtEndReceipts.Location = New Point(495, 56)
        dtEndReceipts.Name = "dtEndReceipts"
        dtEndReceipts.ShowCheckBox = True
        dtEndReceipts.Size = New Size(118, 23)
        dtEndReceipts.TabIndex = 1015
        ' 
        ' lblStartDate
        ' 
        lblStartDate.Location = New Point(382, 32)
        lblStartDate.Name = "lblStartDate"
        lblStartDate.Size = New Size(76, 15)
        lblStartDate.TabIndex = 1014
        lblStartDate.Text = "Start Date"
        lblStartDate.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' cbSelectDates
        ' 
        cbSelectDates.AutoSize = True
        cbSelectDates.Location = New Point(360, 7)
        cbSelectDates.Name = "cbSelectDates"
        cbSelectDates.Size = New Size(15, 14)
        cbSelectDates.TabIndex = 1013
        cbSelectDates.UseVisualStyleBackColor = True
        ' 
        ' dtStartInvAdjustment
        ' 
        dtStartInvAdjustment.Format = DateTimePickerFormat.Short
        dtStartInvAdjustment.Location = New Point(355, 256)
        dtStartInvAdjustment.Name = "dtStartInvAdjustment"
        dtStartInvAdjustment.ShowCheckBox = True
        dtStartInvAdjustment.Size = New Size(118, 23)
        dtStartInvAdjustment.TabIndex = 1012
        ' 
        ' dtStartCashDrop
        ' 
        dtStartCashDrop.Format = DateTimePickerFormat.Short
        dtStartCashDrop.Location = New Point(355, 206)
        dtStartCashDrop.Name = "dtStartCashDrop"
        dtStartCashDrop.ShowCheckBox = True
        dtStartCashDrop.Size = New Size(118, 23)
        dtStartCashDrop.TabIndex = 1011
        ' 
        ' dtStartVendorCredits
        ' 
        dtStartVendorCredits.Format = DateTimePickerFormat.Short
        dtStartVendorCredits.Location = New Point(355, 156)
        dtStartVendorCredits.Name = "dtStartVendorCredits"
        dtStartVendorCredits.ShowCheckBox = True
        dtStartVendorCredits.Size = New Size(118, 23)
        dtStartVendorCredits.TabIndex = 1010
        ' 
        ' dtStartBills
        ' 
        dtStartBills.Format = DateTimePickerFormat.Short
        dtStartBills.Location = New Point(355, 106)
        dtStartBills.Name = "dtStartBills"
        dtStartBills.ShowCheckBox = True
        dtStartBills.Size = New Size(118, 23)
        dtStartBills.TabIndex = 1009
        ' 
        ' lblSelectDates
        ' 
        lblSelectDates.Location = New Point(379, 6)
        lblSelectDates.Name = "lblSelectDates"
        lblSelectDates.Size = New Size(79, 15)
        lblSelectDates.TabIndex = 1008
        lblSelectDates.Text = "Select Dates"
        lblSelectDates.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' dtStartReceipts
        ' 
        dtStartReceipts.Format = DateTimePickerFormat.Short
        dtStartReceipts.Location = New Point(355, 56)
        dtStartReceipts.Name = "dtStartReceipts"
        dtStartReceipts.ShowCheckBox = True
        dtStartReceipts.Size = New Size(118, 23)
        dtStartReceipts.TabIndex = 1007
        ' 
        ' btnProcessSelected
        ' 
        btnProcessSelected.Font = New Font("Calibri", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnProcessSelected.Location = New Point(44, 303)
        btnProcessSelected.Name = "btnProcessSelected"
        btnProcessSelected.Size = New Size(166, 27)
        btnProcessSelected.TabIndex = 1006
        btnProcessSelected.Text = "Process Selected"
        btnProcessSelected.UseVisualStyleBackColor = True
        ' 
        ' cbProcessSelected
        ' 
        cbProcessSelected.AutoSize = True
        cbProcessSelected.Location = New Point(12, 310)
        cbProcessSelected.Name = "cbProcessSelected"
        cbProcessSelected.Size = New Size(15, 14)
        cbProcessSelected.TabIndex = 1005
        cbProcessSelected.UseVisualStyleBackColor = True
        ' 
        ' cbInvAdjustment
        ' 
        cbInvAdjustment.AutoSize = True
        cbInvAdjustment.Location = New Point(12, 260)
        cbInvAdjustment.Name = "cbInvAdjustment"
        cbInvAdjustment.Size = New Size(15, 14)
        cbInvAdjustment.TabIndex = 1004
        cbInvAdjustment.UseVisualStyleBackColor = True
        ' 
        ' cbCashDrop
        ' 
        cbCashDrop.AutoSize = True
        cbCashDrop.Location = New Point(12, 210)
        cbCashDrop.Name = "cbCashDrop"
        cbCashDrop.Size = New Size(15, 14)
        cbCashDrop.TabIndex = 1003
        cbCashDrop.UseVisualStyleBackColor = True
        ' 
        ' cbProcessVendorCredits
        ' 
        cbProcessVendorCredits.AutoSize = True
        cbProcessVendorCredits.Location = New Point(12, 160)
        cbProcessVendorCredits.Name = "cbProcessVendorCredits"
        cbProcessVendorCredits.Size = New Size(15, 14)
        cbProcessVendorCredits.TabIndex = 1002
        cbProcessVendorCredits.UseVisualStyleBackColor = True
        ' 
        ' cbProcessBills
        ' 
        cbProcessBills.AutoSize = True
        cbProcessBills.Location = New Point(12, 110)
        cbProcessBills.Name = "cbProcessBills"
        cbProcessBills.Size = New Size(15, 14)
        cbProcessBills.TabIndex = 1001
        cbProcessBills.UseVisualStyleBackColor = True
        ' 
        ' cbProcessReceipts
        ' 
        cbProcessReceipts.AutoSize = True
        cbProcessReceipts.Location = New Point(12, 60)
        cbProcessReceipts.Name = "cbProcessReceipts"
        cbProcessReceipts.Size = New Size(15, 14)
        cbProcessReceipts.TabIndex = 1000
        cbProcessReceipts.UseVisualStyleBackColor = True
        ' 
        ' lblInvAdjustmentProcessed
        ' 
        lblInvAdjustmentProcessed.AutoSize = True
        lblInvAdjustmentProcessed.Location = New Point(241, 259)
        lblInvAdjustmentProcessed.Name = "lblInvAdjustmentProcessed"
        lblInvAdjustmentProcessed.Size = New Size(88, 15)
        lblInvAdjustmentProcessed.TabIndex = 115
        lblInvAdjustmentProcessed.Text = "Last Processed"
        ' 
        ' btnInvAdjustment
        ' 
        btnInvAdjustment.Font = New Font("Calibri", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnInvAdjustment.Location = New Point(44, 253)
        btnInvAdjustment.Name = "btnInvAdjustment"
        btnInvAdjustment.Size = New Size(166, 27)
        btnInvAdjustment.TabIndex = 60
        btnInvAdjustment.Text = "Inventory Adjustments"
        btnInvAdjustment.UseVisualStyleBackColor = True
        ' 
        ' lblVendorCreditsProcessed
        ' 
        lblVendorCreditsProcessed.AutoSize = True
        lblVendorCreditsProcessed.Location = New Point(241, 159)
        lblVendorCreditsProcessed.Name = "lblVendorCreditsProcessed"
        lblVendorCreditsProcessed.Size = New Size(88, 15)
        lblVendorCreditsProcessed.TabIndex = 113
        lblVendorCreditsProcessed.Text = "Last Processed"
        ' 
        ' btnProcessVendorCredits
        ' 
        btnProcessVendorCredits.Font = New Font("Calibri", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnProcessVendorCredits.Location = New Point(44, 153)
        btnProcessVendorCredits.Name = "btnProcessVendorCredits"
        btnProcessVendorCredits.Size = New Size(166, 27)
        btnProcessVendorCredits.TabIndex = 40
        btnProcessVendorCredits.Text = "Vendor Credits"
        btnProcessVendorCredits.UseVisualStyleBackColor = True
        ' 
        ' lblDropProcessed
        ' 
        lblDropProcessed.AutoSize = True
        lblDropProcessed.Location = New Point(241, 209)
        lblDropProcessed.Name = "lblDropProcessed"
        lblDropProcessed.Size = New Size(88, 15)
        lblDropProcessed.TabIndex = 111
        lblDropProcessed.Text = "Last Processed"
        ' 
        ' lblBillsProcessed
        ' 
        lblBillsProcessed.AutoSize = True
        lblBillsProcessed.Location = New Point(241, 109)
        lblBillsProcessed.Name = "lblBillsProcessed"
        lblBillsProcessed.Size = New Size(88, 15)
        lblBillsProcessed.TabIndex = 110
        lblBillsProcessed.Text = "Last Processed"
        ' 
        ' lblReceiptsProcessed
        ' 
        lblReceiptsProcessed.AutoSize = True
        lblReceiptsProcessed.Location = New Point(241, 59)
        lblReceiptsProcessed.Name = "lblReceiptsProcessed"
        lblReceiptsProcessed.Size = New Size(88, 15)
        lblReceiptsProcessed.TabIndex = 109
        lblReceiptsProcessed.Text = "Last Processed"
        ' 
        ' lblLastProcessed
        ' 
        lblLastProcessed.AutoSize = True
        lblLastProcessed.Location = New Point(241, 32)
        lblLastProcessed.Name = "lblLastProcessed"
        lblLastProcessed.Size = New Size(88, 15)
        lblLastProcessed.TabIndex = 108
        lblLastProcessed.Text = "Last Processed"
        ' 
        ' btnCashDrop
        ' 
        btnCashDrop.Font = New Font("Calibri", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnCashDrop.Location = New Point(44, 203)
        btnCashDrop.Name = "btnCashDrop"
        btnCashDrop.Size = New Size(166, 27)
        btnCashDrop.TabIndex = 50
        btnCashDrop.Text = "Cash Movements"
        btnCashDrop.UseVisualStyleBackColor = True
        ' 
        ' btnProcessBills
        ' 
        btnProcessBills.Font = New Font("Calibri", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnProcessBills.Location = New Point(44, 103)
        btnProcessBills.Name = "btnProcessBills"
        btnProcessBills.Size = New Size(166, 27)
        btnProcessBills.TabIndex = 30
        btnProcessBills.Text = "Bills"
        btnProcessBills.UseVisualStyleBackColor = True
        ' 
        ' lblQBFileStatus
        ' 
        lblQBFileStatus.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        lblQBFileStatus.AutoSize = True
        lblQBFileStatus.Location = New Point(41, 344)
        lblQBFileStatus.Name = "lblQBFileStatus"
        lblQBFileStatus.Size = New Size(86, 15)
        lblQBFileStatus.TabIndex = 105
        lblQBFileStatus.Text = "Not Connected"
        ' 
        ' btnProcessReceipts
        ' 
        btnProcessReceipts.Font = New Font("Calibri", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnProcessReceipts.Location = New Point(44, 53)
        btnProcessReceipts.Name = "btnProcessReceipts"
        btnProcessReceipts.Size = New Size(166, 27)
        btnProcessReceipts.TabIndex = 20
        btnProcessReceipts.Text = "Receipts"
        btnProcessReceipts.UseVisualStyleBackColor = True
        ' 
        ' cmbSelectLocation
        ' 
        cmbSelectLocation.FormattingEnabled = True
        cmbSelectLocation.Location = New Point(44, 3)
        cmbSelectLocation.Name = "cmbSelectLocation"
        cmbSelectLocation.Size = New Size(166, 23)
        cmbSelectLocation.TabIndex = 10
        ' 
        ' SaveFileDialog1
        ' 
        ' 
        ' menuFileChangeUser
        ' 
        menuFileChangeUser.Name = "menuFileChangeUser"
        menuFileChangeUser.Size = New Size(180, 22)
        menuFileChangeUser.Text = "&Change User"
        ' 
        ' Main
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = SystemColors.Window
        ClientSize = New Size(659, 465)
        Controls.Add(panSelection)
        Controls.Add(AppMenuStrip)
        Font = New Font("Calibri", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "Main"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Treez to QuickBooks Connector"
        AppMenuStrip.ResumeLayout(False)
        AppMenuStrip.PerformLayout()
        panSelection.ResumeLayout(False)
        panSelection.PerformLayout()
        CType(dgvSummaryError, ComponentModel.ISupportInitialize).EndInit()
        CType(dgvSummary, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents AppMenuStrip As MenuStrip
    Friend WithEvents menuFile As ToolStripMenuItem
    Friend WithEvents menuFileSettingsTree As ToolStripMenuItem
    Friend WithEvents menuFileExit As ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HelpAboutMenuItem As ToolStripMenuItem
    Friend WithEvents btnExit As Button
    Friend WithEvents lblStatus As Label
    Friend WithEvents panSelection As Panel
    Friend WithEvents cmbSelectLocation As ComboBox
    Friend WithEvents btnProcessReceipts As Button
    Friend WithEvents lblQBFileStatus As Label
    Friend WithEvents btnProcessBills As Button
    Friend WithEvents btnCashDrop As Button
    Friend WithEvents lblDropProcessed As Label
    Friend WithEvents lblBillsProcessed As Label
    Friend WithEvents lblReceiptsProcessed As Label
    Friend WithEvents lblLastProcessed As Label
    Friend WithEvents lblVendorCreditsProcessed As Label
    Friend WithEvents btnProcessVendorCredits As Button
    Friend WithEvents lblInvAdjustmentProcessed As Label
    Friend WithEvents btnInvAdjustment As Button
    Friend WithEvents btnProcessSelected As Button
    Friend WithEvents cbProcessSelected As CheckBox
    Friend WithEvents cbInvAdjustment As CheckBox
    Friend WithEvents cbCashDrop As CheckBox
    Friend WithEvents cbProcessVendorCredits As CheckBox
    Friend WithEvents cbProcessBills As CheckBox
    Friend WithEvents cbProcessReceipts As CheckBox
    Friend WithEvents dtStartInvAdjustment As DateTimePicker
    Friend WithEvents dtStartCashDrop As DateTimePicker
    Friend WithEvents dtStartVendorCredits As DateTimePicker
    Friend WithEvents dtStartBills As DateTimePicker
    Friend WithEvents lblSelectDates As Label
    Friend WithEvents dtStartReceipts As DateTimePicker
    Friend WithEvents HelpReleaseNoteMenuItem As ToolStripMenuItem
    Friend WithEvents cbSelectDates As CheckBox
    Friend WithEvents HelpViewLogsMenuItem As ToolStripMenuItem
    Friend WithEvents dtEndReceipts As DateTimePicker
    Friend WithEvents lblStartDate As Label
    Friend WithEvents dtEndInvAdjustment As DateTimePicker
    Friend WithEvents dtEndCashDrop As DateTimePicker
    Friend WithEvents dtEndVendorCredits As DateTimePicker
    Friend WithEvents dtEndBills As DateTimePicker
    Friend WithEvents lblEndDate As Label
    Friend WithEvents lblProcessSummary As Label
    Friend WithEvents dgvSummary As DataGridView
    Friend WithEvents SaveFileDialog1 As SaveFileDialog
    Friend WithEvents lblProcessErrorSummary As Label
    Friend WithEvents dgvSummaryError As DataGridView
    Friend WithEvents lnkViewLogs As LinkLabel
End Class

Partial Class TreezToQBSettingsTree
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim TreeNode37 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("General")
        Dim TreeNode38 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("QB Files")
        Dim TreeNode39 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("POS Entity")
        Dim TreeNode40 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Settings", New System.Windows.Forms.TreeNode() {TreeNode37, TreeNode38, TreeNode39})
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TreezToQBSettingsTree))
        Me.scSettings = New System.Windows.Forms.SplitContainer()
        Me.tvSettings = New System.Windows.Forms.TreeView()
        Me.panEntity = New System.Windows.Forms.Panel()
        Me.lblExciseInCOGS = New System.Windows.Forms.Label()
        Me.txtProcessBuffer = New System.Windows.Forms.TextBox()
        Me.lblProcessBuffer = New System.Windows.Forms.Label()
        Me.btnTestAPIConnection = New System.Windows.Forms.Button()
        Me.cmbInvAdjustCOGSAccount = New System.Windows.Forms.ComboBox()
        Me.txtAPIStoreId = New System.Windows.Forms.TextBox()
        Me.lblInvAdjustCOGSAccount = New System.Windows.Forms.Label()
        Me.lblEntityStoreId = New System.Windows.Forms.Label()
        Me.cmbInvAdjustInvAssetAccount = New System.Windows.Forms.ComboBox()
        Me.txtAPIClientSecret = New System.Windows.Forms.TextBox()
        Me.lblInvAdjustInvAssetAccount = New System.Windows.Forms.Label()
        Me.lblClientSecret = New System.Windows.Forms.Label()
        Me.txtAPIClientID = New System.Windows.Forms.TextBox()
        Me.lblClientID = New System.Windows.Forms.Label()
        Me.cbExciseInCOGS = New System.Windows.Forms.CheckBox()
        Me.tcEntity = New System.Windows.Forms.TabControl()
        Me.tcEntitySalesReceipts = New System.Windows.Forms.TabPage()
        Me.gbSalesReceipts = New System.Windows.Forms.GroupBox()
        Me.cmbTipItem = New System.Windows.Forms.ComboBox()
        Me.lblTipItem = New System.Windows.Forms.Label()
        Me.cmbCardFeesItem = New System.Windows.Forms.ComboBox()
        Me.lblCardFeesItem = New System.Windows.Forms.Label()
        Me.cmbGroupMedicalThirdParty = New System.Windows.Forms.ComboBox()
        Me.lblGroupMed3rdParty = New System.Windows.Forms.Label()
        Me.lblMedicalGroupBy = New System.Windows.Forms.Label()
        Me.cmbGroupAdultMedicalBy = New System.Windows.Forms.ComboBox()
        Me.lblAdultMedical = New System.Windows.Forms.Label()
        Me.cbBreakoutAdultMedical = New System.Windows.Forms.CheckBox()
        Me.lnkMapProducts = New System.Windows.Forms.LinkLabel()
        Me.lnkMapPayments = New System.Windows.Forms.LinkLabel()
        Me.lnkMapTaxes = New System.Windows.Forms.LinkLabel()
        Me.cmbReturnItem = New System.Windows.Forms.ComboBox()
        Me.lblReturnItem = New System.Windows.Forms.Label()
        Me.lblShowReturns = New System.Windows.Forms.Label()
        Me.cbShowReturn = New System.Windows.Forms.CheckBox()
        Me.cmbDiscountItem = New System.Windows.Forms.ComboBox()
        Me.lblDiscountItem = New System.Windows.Forms.Label()
        Me.lblShowDiscount = New System.Windows.Forms.Label()
        Me.cbShowDiscount = New System.Windows.Forms.CheckBox()
        Me.cmbTotalSalesOffestItem = New System.Windows.Forms.ComboBox()
        Me.lblTotalSalesOffsetItem = New System.Windows.Forms.Label()
        Me.cmbPointsAccount = New System.Windows.Forms.ComboBox()
        Me.lblPointsAccount = New System.Windows.Forms.Label()
        Me.cmbSubtotalItem = New System.Windows.Forms.ComboBox()
        Me.lblSubtotalItem = New System.Windows.Forms.Label()
        Me.cmbSalesRecCustomer = New System.Windows.Forms.ComboBox()
        Me.lblSalesRecCustomer = New System.Windows.Forms.Label()
        Me.dtReceiptLastProcessed = New System.Windows.Forms.DateTimePicker()
        Me.lblReceiptLastProcessed = New System.Windows.Forms.Label()
        Me.tcEntityBills = New System.Windows.Forms.TabPage()
        Me.gbBills = New System.Windows.Forms.GroupBox()
        Me.cmbBillNonProductOffsetAccount = New System.Windows.Forms.ComboBox()
        Me.lblNonProductOffsetAccount = New System.Windows.Forms.Label()
        Me.lblBillUseVendorMap = New System.Windows.Forms.Label()
        Me.cbBillUseVendorMap = New System.Windows.Forms.CheckBox()
        Me.lblVendorXref = New System.Windows.Forms.Label()
        Me.dgvVendorXref = New System.Windows.Forms.DataGridView()
        Me.cbReducedVendorCreditFilter = New System.Windows.Forms.CheckBox()
        Me.cbReducedBillFilter = New System.Windows.Forms.CheckBox()
        Me.lblReducedVendorCreditFilter = New System.Windows.Forms.Label()
        Me.lblReducedBillFilter = New System.Windows.Forms.Label()
        Me.lblBillTreezPORefNum = New System.Windows.Forms.Label()
        Me.cbBillTreezPORefNum = New System.Windows.Forms.CheckBox()
        Me.lblBillCreditLastProcessed = New System.Windows.Forms.Label()
        Me.dtBillCreditLastProcessed = New System.Windows.Forms.DateTimePicker()
        Me.cmbBillExciseCOGSAccount = New System.Windows.Forms.ComboBox()
        Me.lblExciseCOGSAccount = New System.Windows.Forms.Label()
        Me.cmbBillAPAccount = New System.Windows.Forms.ComboBox()
        Me.lblBillAPAccount = New System.Windows.Forms.Label()
        Me.lblBillLastProcessed = New System.Windows.Forms.Label()
        Me.dtBillLastProcessed = New System.Windows.Forms.DateTimePicker()
        Me.tcEntityCashDrop = New System.Windows.Forms.TabPage()
        Me.gbCashDrop = New System.Windows.Forms.GroupBox()
        Me.btnCashDropRefresh = New System.Windows.Forms.Button()
        Me.lblCashDropSummary = New System.Windows.Forms.Label()
        Me.cbCashDropSummary = New System.Windows.Forms.CheckBox()
        Me.cmbDropClearingAccount = New System.Windows.Forms.ComboBox()
        Me.lblDropClearingAccount = New System.Windows.Forms.Label()
        Me.lblDropXref = New System.Windows.Forms.Label()
        Me.dgvDropXref = New System.Windows.Forms.DataGridView()
        Me.lblDropLastProcessed = New System.Windows.Forms.Label()
        Me.dtDropLastProcessed = New System.Windows.Forms.DateTimePicker()
        Me.tcEntityInvAdjust = New System.Windows.Forms.TabPage()
        Me.cbInvAdjust = New System.Windows.Forms.GroupBox()
        Me.cmbInvAdjustExciseTaxAdjustment = New System.Windows.Forms.ComboBox()
        Me.lblInvAdjustExciseTaxAdjustment = New System.Windows.Forms.Label()
        Me.btnInvAdjustRefresh = New System.Windows.Forms.Button()
        Me.lblInvAdjustXref = New System.Windows.Forms.Label()
        Me.dgvInvAdjustXref = New System.Windows.Forms.DataGridView()
        Me.lblInvAdjustProcessed = New System.Windows.Forms.Label()
        Me.dtInvAdjustProcessed = New System.Windows.Forms.DateTimePicker()
        Me.cmbQBClass = New System.Windows.Forms.ComboBox()
        Me.lblQBClass = New System.Windows.Forms.Label()
        Me.cbAutomatedProcess = New System.Windows.Forms.CheckBox()
        Me.lblEntityID = New System.Windows.Forms.Label()
        Me.btnEntityClear = New System.Windows.Forms.Button()
        Me.cmbEntityQBFile = New System.Windows.Forms.ComboBox()
        Me.txtEntityName = New System.Windows.Forms.TextBox()
        Me.cmbEntityType = New System.Windows.Forms.ComboBox()
        Me.lblEntityQBFile = New System.Windows.Forms.Label()
        Me.lblEntityName = New System.Windows.Forms.Label()
        Me.lblEntityType = New System.Windows.Forms.Label()
        Me.btnEntityDelete = New System.Windows.Forms.Button()
        Me.btnEntityAddUpdate = New System.Windows.Forms.Button()
        Me.lbEntity = New System.Windows.Forms.ListBox()
        Me.PanQBFiles = New System.Windows.Forms.Panel()
        Me.lblQBFileID = New System.Windows.Forms.Label()
        Me.txtQBFileID = New System.Windows.Forms.TextBox()
        Me.btnQBDelete = New System.Windows.Forms.Button()
        Me.cbInactive = New System.Windows.Forms.CheckBox()
        Me.txtQBReportPassword = New System.Windows.Forms.TextBox()
        Me.txtQBReportUser = New System.Windows.Forms.TextBox()
        Me.lblQBReportingPassword = New System.Windows.Forms.Label()
        Me.lblQBReportUser = New System.Windows.Forms.Label()
        Me.lblQBVersion = New System.Windows.Forms.Label()
        Me.txtQBVersion = New System.Windows.Forms.TextBox()
        Me.lblQBPathRealm = New System.Windows.Forms.Label()
        Me.txtQBPathOrRealm = New System.Windows.Forms.TextBox()
        Me.btnQBSaveFiles = New System.Windows.Forms.Button()
        Me.btnQBDesktop = New System.Windows.Forms.Button()
        Me.lblQBCompanyFile = New System.Windows.Forms.Label()
        Me.txtQBCompanyName = New System.Windows.Forms.TextBox()
        Me.lbQBFiles = New System.Windows.Forms.ListBox()
        Me.panSharedFolder = New System.Windows.Forms.Panel()
        Me.txtLogRetention = New System.Windows.Forms.TextBox()
        Me.lblLogRetention = New System.Windows.Forms.Label()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnBrowseSharedFolder = New System.Windows.Forms.Button()
        Me.txtSharedFolder = New System.Windows.Forms.TextBox()
        Me.lblSharedFolder = New System.Windows.Forms.Label()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblQBFileStatus = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblExcludeBills = New System.Windows.Forms.Label()
        Me.cbExcludeBills = New System.Windows.Forms.CheckBox()
        Me.lblExcludeCashMovement = New System.Windows.Forms.Label()
        Me.cbExcludeCashMovement = New System.Windows.Forms.CheckBox()
        Me.lblExcludeInvAdjust = New System.Windows.Forms.Label()
        Me.cbExcludeInvAdjust = New System.Windows.Forms.CheckBox()
        CType(Me.scSettings, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scSettings.Panel1.SuspendLayout()
        Me.scSettings.Panel2.SuspendLayout()
        Me.scSettings.SuspendLayout()
        Me.panEntity.SuspendLayout()
        Me.tcEntity.SuspendLayout()
        Me.tcEntitySalesReceipts.SuspendLayout()
        Me.gbSalesReceipts.SuspendLayout()
        Me.tcEntityBills.SuspendLayout()
        Me.gbBills.SuspendLayout()
        CType(Me.dgvVendorXref, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tcEntityCashDrop.SuspendLayout()
        Me.gbCashDrop.SuspendLayout()
        CType(Me.dgvDropXref, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tcEntityInvAdjust.SuspendLayout()
        Me.cbInvAdjust.SuspendLayout()
        CType(Me.dgvInvAdjustXref, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanQBFiles.SuspendLayout()
        Me.panSharedFolder.SuspendLayout()
        Me.SuspendLayout()
        '
        'scSettings
        '
        Me.scSettings.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.scSettings.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.scSettings.Location = New System.Drawing.Point(14, 5)
        Me.scSettings.Name = "scSettings"
        '
        'scSettings.Panel1
        '
        Me.scSettings.Panel1.Controls.Add(Me.tvSettings)
        '
        'scSettings.Panel2
        '
        Me.scSettings.Panel2.Controls.Add(Me.panEntity)
        Me.scSettings.Panel2.Controls.Add(Me.PanQBFiles)
        Me.scSettings.Panel2.Controls.Add(Me.panSharedFolder)
        Me.scSettings.Size = New System.Drawing.Size(990, 697)
        Me.scSettings.SplitterDistance = 173
        Me.scSettings.SplitterWidth = 5
        Me.scSettings.TabIndex = 0
        '
        'tvSettings
        '
        Me.tvSettings.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvSettings.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tvSettings.Location = New System.Drawing.Point(3, 3)
        Me.tvSettings.Name = "tvSettings"
        TreeNode37.Name = "Child1SharedFolder"
        TreeNode37.Text = "General"
        TreeNode38.Name = "Child1QBFiles"
        TreeNode38.Text = "QB Files"
        TreeNode39.Name = "Child1Entity"
        TreeNode39.Text = "POS Entity"
        TreeNode40.Name = "Node0Settings"
        TreeNode40.Text = "Settings"
        Me.tvSettings.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode40})
        Me.tvSettings.Size = New System.Drawing.Size(165, 607)
        Me.tvSettings.TabIndex = 0
        '
        'panEntity
        '
        Me.panEntity.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panEntity.Controls.Add(Me.lblExcludeInvAdjust)
        Me.panEntity.Controls.Add(Me.cbExcludeInvAdjust)
        Me.panEntity.Controls.Add(Me.lblExcludeCashMovement)
        Me.panEntity.Controls.Add(Me.cbExcludeCashMovement)
        Me.panEntity.Controls.Add(Me.lblExcludeBills)
        Me.panEntity.Controls.Add(Me.cbExcludeBills)
        Me.panEntity.Controls.Add(Me.lblExciseInCOGS)
        Me.panEntity.Controls.Add(Me.txtProcessBuffer)
        Me.panEntity.Controls.Add(Me.lblProcessBuffer)
        Me.panEntity.Controls.Add(Me.btnTestAPIConnection)
        Me.panEntity.Controls.Add(Me.cmbInvAdjustCOGSAccount)
        Me.panEntity.Controls.Add(Me.txtAPIStoreId)
        Me.panEntity.Controls.Add(Me.lblInvAdjustCOGSAccount)
        Me.panEntity.Controls.Add(Me.lblEntityStoreId)
        Me.panEntity.Controls.Add(Me.cmbInvAdjustInvAssetAccount)
        Me.panEntity.Controls.Add(Me.txtAPIClientSecret)
        Me.panEntity.Controls.Add(Me.lblInvAdjustInvAssetAccount)
        Me.panEntity.Controls.Add(Me.lblClientSecret)
        Me.panEntity.Controls.Add(Me.txtAPIClientID)
        Me.panEntity.Controls.Add(Me.lblClientID)
        Me.panEntity.Controls.Add(Me.cbExciseInCOGS)
        Me.panEntity.Controls.Add(Me.tcEntity)
        Me.panEntity.Controls.Add(Me.cmbQBClass)
        Me.panEntity.Controls.Add(Me.lblQBClass)
        Me.panEntity.Controls.Add(Me.cbAutomatedProcess)
        Me.panEntity.Controls.Add(Me.lblEntityID)
        Me.panEntity.Controls.Add(Me.btnEntityClear)
        Me.panEntity.Controls.Add(Me.cmbEntityQBFile)
        Me.panEntity.Controls.Add(Me.txtEntityName)
        Me.panEntity.Controls.Add(Me.cmbEntityType)
        Me.panEntity.Controls.Add(Me.lblEntityQBFile)
        Me.panEntity.Controls.Add(Me.lblEntityName)
        Me.panEntity.Controls.Add(Me.lblEntityType)
        Me.panEntity.Controls.Add(Me.btnEntityDelete)
        Me.panEntity.Controls.Add(Me.btnEntityAddUpdate)
        Me.panEntity.Controls.Add(Me.lbEntity)
        Me.panEntity.Location = New System.Drawing.Point(5, 5)
        Me.panEntity.Name = "panEntity"
        Me.panEntity.Size = New System.Drawing.Size(802, 688)
        Me.panEntity.TabIndex = 2
        '
        'lblExciseInCOGS
        '
        Me.lblExciseInCOGS.AutoSize = True
        Me.lblExciseInCOGS.Location = New System.Drawing.Point(496, 100)
        Me.lblExciseInCOGS.Name = "lblExciseInCOGS"
        Me.lblExciseInCOGS.Size = New System.Drawing.Size(159, 15)
        Me.lblExciseInCOGS.TabIndex = 2146
        Me.lblExciseInCOGS.Text = "Include Excise Tax in COGS?"
        '
        'txtProcessBuffer
        '
        Me.txtProcessBuffer.Location = New System.Drawing.Point(618, 127)
        Me.txtProcessBuffer.Name = "txtProcessBuffer"
        Me.txtProcessBuffer.Size = New System.Drawing.Size(151, 23)
        Me.txtProcessBuffer.TabIndex = 68
        '
        'lblProcessBuffer
        '
        Me.lblProcessBuffer.AutoSize = True
        Me.lblProcessBuffer.Location = New System.Drawing.Point(496, 130)
        Me.lblProcessBuffer.Name = "lblProcessBuffer"
        Me.lblProcessBuffer.Size = New System.Drawing.Size(116, 15)
        Me.lblProcessBuffer.TabIndex = 2145
        Me.lblProcessBuffer.Text = "Process Buffer Days"
        '
        'btnTestAPIConnection
        '
        Me.btnTestAPIConnection.Location = New System.Drawing.Point(318, 126)
        Me.btnTestAPIConnection.Name = "btnTestAPIConnection"
        Me.btnTestAPIConnection.Size = New System.Drawing.Size(165, 23)
        Me.btnTestAPIConnection.TabIndex = 60
        Me.btnTestAPIConnection.Text = "Test Treez Connection"
        Me.btnTestAPIConnection.UseVisualStyleBackColor = True
        '
        'cmbInvAdjustCOGSAccount
        '
        Me.cmbInvAdjustCOGSAccount.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbInvAdjustCOGSAccount.FormattingEnabled = True
        Me.cmbInvAdjustCOGSAccount.Location = New System.Drawing.Point(3, 348)
        Me.cmbInvAdjustCOGSAccount.Name = "cmbInvAdjustCOGSAccount"
        Me.cmbInvAdjustCOGSAccount.Size = New System.Drawing.Size(165, 24)
        Me.cmbInvAdjustCOGSAccount.TabIndex = 165
        Me.cmbInvAdjustCOGSAccount.Visible = False
        '
        'txtAPIStoreId
        '
        Me.txtAPIStoreId.Location = New System.Drawing.Point(318, 96)
        Me.txtAPIStoreId.Name = "txtAPIStoreId"
        Me.txtAPIStoreId.Size = New System.Drawing.Size(165, 23)
        Me.txtAPIStoreId.TabIndex = 55
        '
        'lblInvAdjustCOGSAccount
        '
        Me.lblInvAdjustCOGSAccount.AutoSize = True
        Me.lblInvAdjustCOGSAccount.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblInvAdjustCOGSAccount.Location = New System.Drawing.Point(3, 330)
        Me.lblInvAdjustCOGSAccount.Name = "lblInvAdjustCOGSAccount"
        Me.lblInvAdjustCOGSAccount.Size = New System.Drawing.Size(84, 15)
        Me.lblInvAdjustCOGSAccount.TabIndex = 2136
        Me.lblInvAdjustCOGSAccount.Text = "COGS Account"
        Me.lblInvAdjustCOGSAccount.Visible = False
        '
        'lblEntityStoreId
        '
        Me.lblEntityStoreId.AutoSize = True
        Me.lblEntityStoreId.Location = New System.Drawing.Point(177, 99)
        Me.lblEntityStoreId.Name = "lblEntityStoreId"
        Me.lblEntityStoreId.Size = New System.Drawing.Size(80, 15)
        Me.lblEntityStoreId.TabIndex = 242
        Me.lblEntityStoreId.Text = "Treez Store ID"
        '
        'cmbInvAdjustInvAssetAccount
        '
        Me.cmbInvAdjustInvAssetAccount.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbInvAdjustInvAssetAccount.FormattingEnabled = True
        Me.cmbInvAdjustInvAssetAccount.Location = New System.Drawing.Point(3, 301)
        Me.cmbInvAdjustInvAssetAccount.Name = "cmbInvAdjustInvAssetAccount"
        Me.cmbInvAdjustInvAssetAccount.Size = New System.Drawing.Size(165, 24)
        Me.cmbInvAdjustInvAssetAccount.TabIndex = 160
        Me.cmbInvAdjustInvAssetAccount.Visible = False
        '
        'txtAPIClientSecret
        '
        Me.txtAPIClientSecret.Location = New System.Drawing.Point(3, 437)
        Me.txtAPIClientSecret.Name = "txtAPIClientSecret"
        Me.txtAPIClientSecret.Size = New System.Drawing.Size(161, 23)
        Me.txtAPIClientSecret.TabIndex = 50
        Me.txtAPIClientSecret.Visible = False
        '
        'lblInvAdjustInvAssetAccount
        '
        Me.lblInvAdjustInvAssetAccount.AutoSize = True
        Me.lblInvAdjustInvAssetAccount.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblInvAdjustInvAssetAccount.Location = New System.Drawing.Point(3, 283)
        Me.lblInvAdjustInvAssetAccount.Name = "lblInvAdjustInvAssetAccount"
        Me.lblInvAdjustInvAssetAccount.Size = New System.Drawing.Size(103, 15)
        Me.lblInvAdjustInvAssetAccount.TabIndex = 2134
        Me.lblInvAdjustInvAssetAccount.Text = "Inv Asset Account"
        Me.lblInvAdjustInvAssetAccount.Visible = False
        '
        'lblClientSecret
        '
        Me.lblClientSecret.AutoSize = True
        Me.lblClientSecret.Location = New System.Drawing.Point(3, 419)
        Me.lblClientSecret.Name = "lblClientSecret"
        Me.lblClientSecret.Size = New System.Drawing.Size(75, 15)
        Me.lblClientSecret.TabIndex = 240
        Me.lblClientSecret.Text = "Client Secret"
        Me.lblClientSecret.Visible = False
        '
        'txtAPIClientID
        '
        Me.txtAPIClientID.Location = New System.Drawing.Point(3, 393)
        Me.txtAPIClientID.Name = "txtAPIClientID"
        Me.txtAPIClientID.Size = New System.Drawing.Size(161, 23)
        Me.txtAPIClientID.TabIndex = 45
        Me.txtAPIClientID.Visible = False
        '
        'lblClientID
        '
        Me.lblClientID.AutoSize = True
        Me.lblClientID.Location = New System.Drawing.Point(3, 375)
        Me.lblClientID.Name = "lblClientID"
        Me.lblClientID.Size = New System.Drawing.Size(54, 15)
        Me.lblClientID.TabIndex = 238
        Me.lblClientID.Text = "Client ID"
        Me.lblClientID.Visible = False
        '
        'cbExciseInCOGS
        '
        Me.cbExciseInCOGS.AutoSize = True
        Me.cbExciseInCOGS.Location = New System.Drawing.Point(754, 100)
        Me.cbExciseInCOGS.Name = "cbExciseInCOGS"
        Me.cbExciseInCOGS.Size = New System.Drawing.Size(15, 14)
        Me.cbExciseInCOGS.TabIndex = 65
        Me.cbExciseInCOGS.UseVisualStyleBackColor = True
        '
        'tcEntity
        '
        Me.tcEntity.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcEntity.Controls.Add(Me.tcEntitySalesReceipts)
        Me.tcEntity.Controls.Add(Me.tcEntityBills)
        Me.tcEntity.Controls.Add(Me.tcEntityCashDrop)
        Me.tcEntity.Controls.Add(Me.tcEntityInvAdjust)
        Me.tcEntity.Location = New System.Drawing.Point(172, 233)
        Me.tcEntity.Name = "tcEntity"
        Me.tcEntity.SelectedIndex = 0
        Me.tcEntity.Size = New System.Drawing.Size(622, 452)
        Me.tcEntity.TabIndex = 230
        '
        'tcEntitySalesReceipts
        '
        Me.tcEntitySalesReceipts.Controls.Add(Me.gbSalesReceipts)
        Me.tcEntitySalesReceipts.Location = New System.Drawing.Point(4, 24)
        Me.tcEntitySalesReceipts.Name = "tcEntitySalesReceipts"
        Me.tcEntitySalesReceipts.Padding = New System.Windows.Forms.Padding(3)
        Me.tcEntitySalesReceipts.Size = New System.Drawing.Size(614, 424)
        Me.tcEntitySalesReceipts.TabIndex = 0
        Me.tcEntitySalesReceipts.Text = "Sales Receipts"
        Me.tcEntitySalesReceipts.UseVisualStyleBackColor = True
        '
        'gbSalesReceipts
        '
        Me.gbSalesReceipts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbSalesReceipts.Controls.Add(Me.cmbTipItem)
        Me.gbSalesReceipts.Controls.Add(Me.lblTipItem)
        Me.gbSalesReceipts.Controls.Add(Me.cmbCardFeesItem)
        Me.gbSalesReceipts.Controls.Add(Me.lblCardFeesItem)
        Me.gbSalesReceipts.Controls.Add(Me.cmbGroupMedicalThirdParty)
        Me.gbSalesReceipts.Controls.Add(Me.lblGroupMed3rdParty)
        Me.gbSalesReceipts.Controls.Add(Me.lblMedicalGroupBy)
        Me.gbSalesReceipts.Controls.Add(Me.cmbGroupAdultMedicalBy)
        Me.gbSalesReceipts.Controls.Add(Me.lblAdultMedical)
        Me.gbSalesReceipts.Controls.Add(Me.cbBreakoutAdultMedical)
        Me.gbSalesReceipts.Controls.Add(Me.lnkMapProducts)
        Me.gbSalesReceipts.Controls.Add(Me.lnkMapPayments)
        Me.gbSalesReceipts.Controls.Add(Me.lnkMapTaxes)
        Me.gbSalesReceipts.Controls.Add(Me.cmbReturnItem)
        Me.gbSalesReceipts.Controls.Add(Me.lblReturnItem)
        Me.gbSalesReceipts.Controls.Add(Me.lblShowReturns)
        Me.gbSalesReceipts.Controls.Add(Me.cbShowReturn)
        Me.gbSalesReceipts.Controls.Add(Me.cmbDiscountItem)
        Me.gbSalesReceipts.Controls.Add(Me.lblDiscountItem)
        Me.gbSalesReceipts.Controls.Add(Me.lblShowDiscount)
        Me.gbSalesReceipts.Controls.Add(Me.cbShowDiscount)
        Me.gbSalesReceipts.Controls.Add(Me.cmbTotalSalesOffestItem)
        Me.gbSalesReceipts.Controls.Add(Me.lblTotalSalesOffsetItem)
        Me.gbSalesReceipts.Controls.Add(Me.cmbPointsAccount)
        Me.gbSalesReceipts.Controls.Add(Me.lblPointsAccount)
        Me.gbSalesReceipts.Controls.Add(Me.cmbSubtotalItem)
        Me.gbSalesReceipts.Controls.Add(Me.lblSubtotalItem)
        Me.gbSalesReceipts.Controls.Add(Me.cmbSalesRecCustomer)
        Me.gbSalesReceipts.Controls.Add(Me.lblSalesRecCustomer)
        Me.gbSalesReceipts.Controls.Add(Me.dtReceiptLastProcessed)
        Me.gbSalesReceipts.Controls.Add(Me.lblReceiptLastProcessed)
        Me.gbSalesReceipts.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.gbSalesReceipts.Location = New System.Drawing.Point(6, 6)
        Me.gbSalesReceipts.Name = "gbSalesReceipts"
        Me.gbSalesReceipts.Size = New System.Drawing.Size(599, 412)
        Me.gbSalesReceipts.TabIndex = 225
        Me.gbSalesReceipts.TabStop = False
        Me.gbSalesReceipts.Text = "Sales Receipts"
        '
        'cmbTipItem
        '
        Me.cmbTipItem.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbTipItem.FormattingEnabled = True
        Me.cmbTipItem.Location = New System.Drawing.Point(436, 140)
        Me.cmbTipItem.Name = "cmbTipItem"
        Me.cmbTipItem.Size = New System.Drawing.Size(151, 24)
        Me.cmbTipItem.TabIndex = 149
        '
        'lblTipItem
        '
        Me.lblTipItem.AutoSize = True
        Me.lblTipItem.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTipItem.Location = New System.Drawing.Point(305, 143)
        Me.lblTipItem.Name = "lblTipItem"
        Me.lblTipItem.Size = New System.Drawing.Size(57, 15)
        Me.lblTipItem.TabIndex = 2154
        Me.lblTipItem.Text = "Tips Item"
        '
        'cmbCardFeesItem
        '
        Me.cmbCardFeesItem.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbCardFeesItem.FormattingEnabled = True
        Me.cmbCardFeesItem.Location = New System.Drawing.Point(436, 110)
        Me.cmbCardFeesItem.Name = "cmbCardFeesItem"
        Me.cmbCardFeesItem.Size = New System.Drawing.Size(151, 24)
        Me.cmbCardFeesItem.TabIndex = 148
        '
        'lblCardFeesItem
        '
        Me.lblCardFeesItem.AutoSize = True
        Me.lblCardFeesItem.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCardFeesItem.Location = New System.Drawing.Point(305, 113)
        Me.lblCardFeesItem.Name = "lblCardFeesItem"
        Me.lblCardFeesItem.Size = New System.Drawing.Size(109, 15)
        Me.lblCardFeesItem.TabIndex = 2152
        Me.lblCardFeesItem.Text = "NON-INV Fees Item"
        '
        'cmbGroupMedicalThirdParty
        '
        Me.cmbGroupMedicalThirdParty.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbGroupMedicalThirdParty.FormattingEnabled = True
        Me.cmbGroupMedicalThirdParty.Location = New System.Drawing.Point(135, 290)
        Me.cmbGroupMedicalThirdParty.Name = "cmbGroupMedicalThirdParty"
        Me.cmbGroupMedicalThirdParty.Size = New System.Drawing.Size(165, 24)
        Me.cmbGroupMedicalThirdParty.TabIndex = 185
        Me.cmbGroupMedicalThirdParty.Visible = False
        '
        'lblGroupMed3rdParty
        '
        Me.lblGroupMed3rdParty.AutoSize = True
        Me.lblGroupMed3rdParty.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblGroupMed3rdParty.Location = New System.Drawing.Point(5, 293)
        Me.lblGroupMed3rdParty.Name = "lblGroupMed3rdParty"
        Me.lblGroupMed3rdParty.Size = New System.Drawing.Size(129, 15)
        Me.lblGroupMed3rdParty.TabIndex = 2142
        Me.lblGroupMed3rdParty.Text = "Include 3rd Party with"
        Me.lblGroupMed3rdParty.Visible = False
        '
        'lblMedicalGroupBy
        '
        Me.lblMedicalGroupBy.AutoSize = True
        Me.lblMedicalGroupBy.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMedicalGroupBy.Location = New System.Drawing.Point(5, 233)
        Me.lblMedicalGroupBy.Name = "lblMedicalGroupBy"
        Me.lblMedicalGroupBy.Size = New System.Drawing.Size(57, 15)
        Me.lblMedicalGroupBy.TabIndex = 2141
        Me.lblMedicalGroupBy.Text = "Group by"
        Me.lblMedicalGroupBy.Visible = False
        '
        'cmbGroupAdultMedicalBy
        '
        Me.cmbGroupAdultMedicalBy.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbGroupAdultMedicalBy.FormattingEnabled = True
        Me.cmbGroupAdultMedicalBy.Location = New System.Drawing.Point(135, 260)
        Me.cmbGroupAdultMedicalBy.Name = "cmbGroupAdultMedicalBy"
        Me.cmbGroupAdultMedicalBy.Size = New System.Drawing.Size(165, 24)
        Me.cmbGroupAdultMedicalBy.TabIndex = 180
        Me.cmbGroupAdultMedicalBy.Visible = False
        '
        'lblAdultMedical
        '
        Me.lblAdultMedical.AutoSize = True
        Me.lblAdultMedical.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblAdultMedical.Location = New System.Drawing.Point(5, 233)
        Me.lblAdultMedical.Name = "lblAdultMedical"
        Me.lblAdultMedical.Size = New System.Drawing.Size(118, 15)
        Me.lblAdultMedical.TabIndex = 2139
        Me.lblAdultMedical.Text = "Show Adult\Medical"
        '
        'cbBreakoutAdultMedical
        '
        Me.cbBreakoutAdultMedical.AutoSize = True
        Me.cbBreakoutAdultMedical.Location = New System.Drawing.Point(137, 233)
        Me.cbBreakoutAdultMedical.Name = "cbBreakoutAdultMedical"
        Me.cbBreakoutAdultMedical.Size = New System.Drawing.Size(15, 14)
        Me.cbBreakoutAdultMedical.TabIndex = 175
        Me.cbBreakoutAdultMedical.UseVisualStyleBackColor = True
        '
        'lnkMapProducts
        '
        Me.lnkMapProducts.AutoSize = True
        Me.lnkMapProducts.Location = New System.Drawing.Point(6, 53)
        Me.lnkMapProducts.Name = "lnkMapProducts"
        Me.lnkMapProducts.Size = New System.Drawing.Size(56, 15)
        Me.lnkMapProducts.TabIndex = 125
        Me.lnkMapProducts.TabStop = True
        Me.lnkMapProducts.Text = "Products"
        '
        'lnkMapPayments
        '
        Me.lnkMapPayments.AutoSize = True
        Me.lnkMapPayments.Location = New System.Drawing.Point(5, 83)
        Me.lnkMapPayments.Name = "lnkMapPayments"
        Me.lnkMapPayments.Size = New System.Drawing.Size(87, 15)
        Me.lnkMapPayments.TabIndex = 130
        Me.lnkMapPayments.TabStop = True
        Me.lnkMapPayments.Text = "Payment Items"
        '
        'lnkMapTaxes
        '
        Me.lnkMapTaxes.AutoSize = True
        Me.lnkMapTaxes.Location = New System.Drawing.Point(5, 113)
        Me.lnkMapTaxes.Name = "lnkMapTaxes"
        Me.lnkMapTaxes.Size = New System.Drawing.Size(58, 15)
        Me.lnkMapTaxes.TabIndex = 135
        Me.lnkMapTaxes.TabStop = True
        Me.lnkMapTaxes.Text = "Tax Items"
        '
        'cmbReturnItem
        '
        Me.cmbReturnItem.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbReturnItem.FormattingEnabled = True
        Me.cmbReturnItem.Location = New System.Drawing.Point(436, 230)
        Me.cmbReturnItem.Name = "cmbReturnItem"
        Me.cmbReturnItem.Size = New System.Drawing.Size(151, 24)
        Me.cmbReturnItem.TabIndex = 170
        Me.cmbReturnItem.Visible = False
        '
        'lblReturnItem
        '
        Me.lblReturnItem.AutoSize = True
        Me.lblReturnItem.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblReturnItem.Location = New System.Drawing.Point(305, 233)
        Me.lblReturnItem.Name = "lblReturnItem"
        Me.lblReturnItem.Size = New System.Drawing.Size(76, 15)
        Me.lblReturnItem.TabIndex = 245
        Me.lblReturnItem.Text = "Returns Item"
        Me.lblReturnItem.Visible = False
        '
        'lblShowReturns
        '
        Me.lblShowReturns.AutoSize = True
        Me.lblShowReturns.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblShowReturns.Location = New System.Drawing.Point(305, 203)
        Me.lblShowReturns.Name = "lblShowReturns"
        Me.lblShowReturns.Size = New System.Drawing.Size(81, 15)
        Me.lblShowReturns.TabIndex = 244
        Me.lblShowReturns.Text = "Show Returns"
        '
        'cbShowReturn
        '
        Me.cbShowReturn.AutoSize = True
        Me.cbShowReturn.Location = New System.Drawing.Point(436, 203)
        Me.cbShowReturn.Name = "cbShowReturn"
        Me.cbShowReturn.Size = New System.Drawing.Size(15, 14)
        Me.cbShowReturn.TabIndex = 165
        Me.cbShowReturn.UseVisualStyleBackColor = True
        '
        'cmbDiscountItem
        '
        Me.cmbDiscountItem.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbDiscountItem.FormattingEnabled = True
        Me.cmbDiscountItem.Location = New System.Drawing.Point(135, 200)
        Me.cmbDiscountItem.Name = "cmbDiscountItem"
        Me.cmbDiscountItem.Size = New System.Drawing.Size(165, 24)
        Me.cmbDiscountItem.TabIndex = 160
        Me.cmbDiscountItem.Visible = False
        '
        'lblDiscountItem
        '
        Me.lblDiscountItem.AutoSize = True
        Me.lblDiscountItem.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDiscountItem.Location = New System.Drawing.Point(5, 203)
        Me.lblDiscountItem.Name = "lblDiscountItem"
        Me.lblDiscountItem.Size = New System.Drawing.Size(83, 15)
        Me.lblDiscountItem.TabIndex = 241
        Me.lblDiscountItem.Text = "Discount Item"
        Me.lblDiscountItem.Visible = False
        '
        'lblShowDiscount
        '
        Me.lblShowDiscount.AutoSize = True
        Me.lblShowDiscount.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblShowDiscount.Location = New System.Drawing.Point(5, 173)
        Me.lblShowDiscount.Name = "lblShowDiscount"
        Me.lblShowDiscount.Size = New System.Drawing.Size(94, 15)
        Me.lblShowDiscount.TabIndex = 239
        Me.lblShowDiscount.Text = "Show Discounts"
        '
        'cbShowDiscount
        '
        Me.cbShowDiscount.AutoSize = True
        Me.cbShowDiscount.Location = New System.Drawing.Point(137, 173)
        Me.cbShowDiscount.Name = "cbShowDiscount"
        Me.cbShowDiscount.Size = New System.Drawing.Size(15, 14)
        Me.cbShowDiscount.TabIndex = 155
        Me.cbShowDiscount.UseVisualStyleBackColor = True
        '
        'cmbTotalSalesOffestItem
        '
        Me.cmbTotalSalesOffestItem.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbTotalSalesOffestItem.FormattingEnabled = True
        Me.cmbTotalSalesOffestItem.Location = New System.Drawing.Point(436, 170)
        Me.cmbTotalSalesOffestItem.Name = "cmbTotalSalesOffestItem"
        Me.cmbTotalSalesOffestItem.Size = New System.Drawing.Size(151, 24)
        Me.cmbTotalSalesOffestItem.TabIndex = 150
        '
        'lblTotalSalesOffsetItem
        '
        Me.lblTotalSalesOffsetItem.AutoSize = True
        Me.lblTotalSalesOffsetItem.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTotalSalesOffsetItem.Location = New System.Drawing.Point(305, 173)
        Me.lblTotalSalesOffsetItem.Name = "lblTotalSalesOffsetItem"
        Me.lblTotalSalesOffsetItem.Size = New System.Drawing.Size(118, 15)
        Me.lblTotalSalesOffsetItem.TabIndex = 178
        Me.lblTotalSalesOffsetItem.Text = "Tot Sales Offset Item"
        '
        'cmbPointsAccount
        '
        Me.cmbPointsAccount.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbPointsAccount.FormattingEnabled = True
        Me.cmbPointsAccount.Location = New System.Drawing.Point(436, 80)
        Me.cmbPointsAccount.Name = "cmbPointsAccount"
        Me.cmbPointsAccount.Size = New System.Drawing.Size(151, 24)
        Me.cmbPointsAccount.TabIndex = 145
        '
        'lblPointsAccount
        '
        Me.lblPointsAccount.AutoSize = True
        Me.lblPointsAccount.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPointsAccount.Location = New System.Drawing.Point(305, 83)
        Me.lblPointsAccount.Name = "lblPointsAccount"
        Me.lblPointsAccount.Size = New System.Drawing.Size(81, 15)
        Me.lblPointsAccount.TabIndex = 165
        Me.lblPointsAccount.Text = "Rewards Item"
        '
        'cmbSubtotalItem
        '
        Me.cmbSubtotalItem.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbSubtotalItem.FormattingEnabled = True
        Me.cmbSubtotalItem.Location = New System.Drawing.Point(436, 50)
        Me.cmbSubtotalItem.Name = "cmbSubtotalItem"
        Me.cmbSubtotalItem.Size = New System.Drawing.Size(151, 24)
        Me.cmbSubtotalItem.TabIndex = 140
        '
        'lblSubtotalItem
        '
        Me.lblSubtotalItem.AutoSize = True
        Me.lblSubtotalItem.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblSubtotalItem.Location = New System.Drawing.Point(305, 53)
        Me.lblSubtotalItem.Name = "lblSubtotalItem"
        Me.lblSubtotalItem.Size = New System.Drawing.Size(80, 15)
        Me.lblSubtotalItem.TabIndex = 31
        Me.lblSubtotalItem.Text = "Subtotal Item"
        '
        'cmbSalesRecCustomer
        '
        Me.cmbSalesRecCustomer.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbSalesRecCustomer.FormattingEnabled = True
        Me.cmbSalesRecCustomer.Location = New System.Drawing.Point(135, 20)
        Me.cmbSalesRecCustomer.Name = "cmbSalesRecCustomer"
        Me.cmbSalesRecCustomer.Size = New System.Drawing.Size(165, 24)
        Me.cmbSalesRecCustomer.TabIndex = 110
        '
        'lblSalesRecCustomer
        '
        Me.lblSalesRecCustomer.AutoSize = True
        Me.lblSalesRecCustomer.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblSalesRecCustomer.Location = New System.Drawing.Point(5, 23)
        Me.lblSalesRecCustomer.Name = "lblSalesRecCustomer"
        Me.lblSalesRecCustomer.Size = New System.Drawing.Size(102, 15)
        Me.lblSalesRecCustomer.TabIndex = 15
        Me.lblSalesRecCustomer.Text = "Receipt Customer"
        '
        'dtReceiptLastProcessed
        '
        Me.dtReceiptLastProcessed.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtReceiptLastProcessed.Location = New System.Drawing.Point(436, 20)
        Me.dtReceiptLastProcessed.MinDate = New Date(2018, 1, 1, 0, 0, 0, 0)
        Me.dtReceiptLastProcessed.Name = "dtReceiptLastProcessed"
        Me.dtReceiptLastProcessed.Size = New System.Drawing.Size(151, 23)
        Me.dtReceiptLastProcessed.TabIndex = 120
        '
        'lblReceiptLastProcessed
        '
        Me.lblReceiptLastProcessed.AutoSize = True
        Me.lblReceiptLastProcessed.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblReceiptLastProcessed.Location = New System.Drawing.Point(305, 23)
        Me.lblReceiptLastProcessed.Name = "lblReceiptLastProcessed"
        Me.lblReceiptLastProcessed.Size = New System.Drawing.Size(106, 15)
        Me.lblReceiptLastProcessed.TabIndex = 7
        Me.lblReceiptLastProcessed.Text = "Receipt Processed"
        '
        'tcEntityBills
        '
        Me.tcEntityBills.Controls.Add(Me.gbBills)
        Me.tcEntityBills.Location = New System.Drawing.Point(4, 24)
        Me.tcEntityBills.Name = "tcEntityBills"
        Me.tcEntityBills.Padding = New System.Windows.Forms.Padding(3)
        Me.tcEntityBills.Size = New System.Drawing.Size(614, 424)
        Me.tcEntityBills.TabIndex = 1
        Me.tcEntityBills.Text = "Bills/Bill Credits"
        Me.tcEntityBills.UseVisualStyleBackColor = True
        '
        'gbBills
        '
        Me.gbBills.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbBills.Controls.Add(Me.cmbBillNonProductOffsetAccount)
        Me.gbBills.Controls.Add(Me.lblNonProductOffsetAccount)
        Me.gbBills.Controls.Add(Me.lblBillUseVendorMap)
        Me.gbBills.Controls.Add(Me.cbBillUseVendorMap)
        Me.gbBills.Controls.Add(Me.lblVendorXref)
        Me.gbBills.Controls.Add(Me.dgvVendorXref)
        Me.gbBills.Controls.Add(Me.cbReducedVendorCreditFilter)
        Me.gbBills.Controls.Add(Me.cbReducedBillFilter)
        Me.gbBills.Controls.Add(Me.lblReducedVendorCreditFilter)
        Me.gbBills.Controls.Add(Me.lblReducedBillFilter)
        Me.gbBills.Controls.Add(Me.lblBillTreezPORefNum)
        Me.gbBills.Controls.Add(Me.cbBillTreezPORefNum)
        Me.gbBills.Controls.Add(Me.lblBillCreditLastProcessed)
        Me.gbBills.Controls.Add(Me.dtBillCreditLastProcessed)
        Me.gbBills.Controls.Add(Me.cmbBillExciseCOGSAccount)
        Me.gbBills.Controls.Add(Me.lblExciseCOGSAccount)
        Me.gbBills.Controls.Add(Me.cmbBillAPAccount)
        Me.gbBills.Controls.Add(Me.lblBillAPAccount)
        Me.gbBills.Controls.Add(Me.lblBillLastProcessed)
        Me.gbBills.Controls.Add(Me.dtBillLastProcessed)
        Me.gbBills.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.gbBills.Location = New System.Drawing.Point(6, 6)
        Me.gbBills.Name = "gbBills"
        Me.gbBills.Size = New System.Drawing.Size(605, 412)
        Me.gbBills.TabIndex = 226
        Me.gbBills.TabStop = False
        Me.gbBills.Text = "Bills and Bill Credits"
        '
        'cmbBillNonProductOffsetAccount
        '
        Me.cmbBillNonProductOffsetAccount.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbBillNonProductOffsetAccount.FormattingEnabled = True
        Me.cmbBillNonProductOffsetAccount.Location = New System.Drawing.Point(125, 80)
        Me.cmbBillNonProductOffsetAccount.Name = "cmbBillNonProductOffsetAccount"
        Me.cmbBillNonProductOffsetAccount.Size = New System.Drawing.Size(165, 24)
        Me.cmbBillNonProductOffsetAccount.TabIndex = 357
        '
        'lblNonProductOffsetAccount
        '
        Me.lblNonProductOffsetAccount.AutoSize = True
        Me.lblNonProductOffsetAccount.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNonProductOffsetAccount.Location = New System.Drawing.Point(5, 83)
        Me.lblNonProductOffsetAccount.Name = "lblNonProductOffsetAccount"
        Me.lblNonProductOffsetAccount.Size = New System.Drawing.Size(112, 15)
        Me.lblNonProductOffsetAccount.TabIndex = 358
        Me.lblNonProductOffsetAccount.Text = "Non-Product Offset"
        '
        'lblBillUseVendorMap
        '
        Me.lblBillUseVendorMap.AutoSize = True
        Me.lblBillUseVendorMap.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblBillUseVendorMap.Location = New System.Drawing.Point(305, 173)
        Me.lblBillUseVendorMap.Name = "lblBillUseVendorMap"
        Me.lblBillUseVendorMap.Size = New System.Drawing.Size(125, 15)
        Me.lblBillUseVendorMap.TabIndex = 350
        Me.lblBillUseVendorMap.Text = "Use Vendor mapping?"
        '
        'cbBillUseVendorMap
        '
        Me.cbBillUseVendorMap.AutoSize = True
        Me.cbBillUseVendorMap.Location = New System.Drawing.Point(572, 173)
        Me.cbBillUseVendorMap.Name = "cbBillUseVendorMap"
        Me.cbBillUseVendorMap.Size = New System.Drawing.Size(15, 14)
        Me.cbBillUseVendorMap.TabIndex = 349
        Me.cbBillUseVendorMap.UseVisualStyleBackColor = True
        '
        'lblVendorXref
        '
        Me.lblVendorXref.AutoSize = True
        Me.lblVendorXref.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblVendorXref.Location = New System.Drawing.Point(5, 173)
        Me.lblVendorXref.Name = "lblVendorXref"
        Me.lblVendorXref.Size = New System.Drawing.Size(198, 15)
        Me.lblVendorXref.TabIndex = 347
        Me.lblVendorXref.Text = "Treez Vendor to QuickBooks Vendor"
        '
        'dgvVendorXref
        '
        Me.dgvVendorXref.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.dgvVendorXref.BackgroundColor = System.Drawing.SystemColors.ControlLight
        Me.dgvVendorXref.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvVendorXref.GridColor = System.Drawing.SystemColors.ActiveCaption
        Me.dgvVendorXref.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.dgvVendorXref.Location = New System.Drawing.Point(8, 191)
        Me.dgvVendorXref.MultiSelect = False
        Me.dgvVendorXref.Name = "dgvVendorXref"
        Me.dgvVendorXref.Size = New System.Drawing.Size(579, 207)
        Me.dgvVendorXref.TabIndex = 348
        '
        'cbReducedVendorCreditFilter
        '
        Me.cbReducedVendorCreditFilter.AutoSize = True
        Me.cbReducedVendorCreditFilter.Location = New System.Drawing.Point(572, 143)
        Me.cbReducedVendorCreditFilter.Name = "cbReducedVendorCreditFilter"
        Me.cbReducedVendorCreditFilter.Size = New System.Drawing.Size(15, 14)
        Me.cbReducedVendorCreditFilter.TabIndex = 346
        Me.cbReducedVendorCreditFilter.UseVisualStyleBackColor = True
        '
        'cbReducedBillFilter
        '
        Me.cbReducedBillFilter.AutoSize = True
        Me.cbReducedBillFilter.Location = New System.Drawing.Point(572, 113)
        Me.cbReducedBillFilter.Name = "cbReducedBillFilter"
        Me.cbReducedBillFilter.Size = New System.Drawing.Size(15, 14)
        Me.cbReducedBillFilter.TabIndex = 345
        Me.cbReducedBillFilter.UseVisualStyleBackColor = True
        '
        'lblReducedVendorCreditFilter
        '
        Me.lblReducedVendorCreditFilter.AutoSize = True
        Me.lblReducedVendorCreditFilter.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblReducedVendorCreditFilter.Location = New System.Drawing.Point(305, 143)
        Me.lblReducedVendorCreditFilter.Name = "lblReducedVendorCreditFilter"
        Me.lblReducedVendorCreditFilter.Size = New System.Drawing.Size(241, 15)
        Me.lblReducedVendorCreditFilter.TabIndex = 344
        Me.lblReducedVendorCreditFilter.Text = "Exclude Date for Duplicate Vendor Credits?"
        '
        'lblReducedBillFilter
        '
        Me.lblReducedBillFilter.AutoSize = True
        Me.lblReducedBillFilter.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblReducedBillFilter.Location = New System.Drawing.Point(305, 113)
        Me.lblReducedBillFilter.Name = "lblReducedBillFilter"
        Me.lblReducedBillFilter.Size = New System.Drawing.Size(186, 15)
        Me.lblReducedBillFilter.TabIndex = 343
        Me.lblReducedBillFilter.Text = "Exclude Date for Duplicate Bills?"
        '
        'lblBillTreezPORefNum
        '
        Me.lblBillTreezPORefNum.AutoSize = True
        Me.lblBillTreezPORefNum.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblBillTreezPORefNum.Location = New System.Drawing.Point(5, 113)
        Me.lblBillTreezPORefNum.Name = "lblBillTreezPORefNum"
        Me.lblBillTreezPORefNum.Size = New System.Drawing.Size(164, 15)
        Me.lblBillTreezPORefNum.TabIndex = 336
        Me.lblBillTreezPORefNum.Text = "Use Treez PO as Ref Number?"
        '
        'cbBillTreezPORefNum
        '
        Me.cbBillTreezPORefNum.AutoSize = True
        Me.cbBillTreezPORefNum.Location = New System.Drawing.Point(275, 113)
        Me.cbBillTreezPORefNum.Name = "cbBillTreezPORefNum"
        Me.cbBillTreezPORefNum.Size = New System.Drawing.Size(15, 14)
        Me.cbBillTreezPORefNum.TabIndex = 260
        Me.cbBillTreezPORefNum.UseVisualStyleBackColor = True
        '
        'lblBillCreditLastProcessed
        '
        Me.lblBillCreditLastProcessed.AutoSize = True
        Me.lblBillCreditLastProcessed.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblBillCreditLastProcessed.Location = New System.Drawing.Point(305, 53)
        Me.lblBillCreditLastProcessed.Name = "lblBillCreditLastProcessed"
        Me.lblBillCreditLastProcessed.Size = New System.Drawing.Size(99, 15)
        Me.lblBillCreditLastProcessed.TabIndex = 234
        Me.lblBillCreditLastProcessed.Text = "Credit Processed"
        '
        'dtBillCreditLastProcessed
        '
        Me.dtBillCreditLastProcessed.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtBillCreditLastProcessed.Location = New System.Drawing.Point(422, 50)
        Me.dtBillCreditLastProcessed.MinDate = New Date(2018, 1, 1, 0, 0, 0, 0)
        Me.dtBillCreditLastProcessed.Name = "dtBillCreditLastProcessed"
        Me.dtBillCreditLastProcessed.Size = New System.Drawing.Size(165, 23)
        Me.dtBillCreditLastProcessed.TabIndex = 250
        '
        'cmbBillExciseCOGSAccount
        '
        Me.cmbBillExciseCOGSAccount.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbBillExciseCOGSAccount.FormattingEnabled = True
        Me.cmbBillExciseCOGSAccount.Location = New System.Drawing.Point(125, 50)
        Me.cmbBillExciseCOGSAccount.Name = "cmbBillExciseCOGSAccount"
        Me.cmbBillExciseCOGSAccount.Size = New System.Drawing.Size(165, 24)
        Me.cmbBillExciseCOGSAccount.TabIndex = 220
        '
        'lblExciseCOGSAccount
        '
        Me.lblExciseCOGSAccount.AutoSize = True
        Me.lblExciseCOGSAccount.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblExciseCOGSAccount.Location = New System.Drawing.Point(5, 53)
        Me.lblExciseCOGSAccount.Name = "lblExciseCOGSAccount"
        Me.lblExciseCOGSAccount.Size = New System.Drawing.Size(121, 15)
        Me.lblExciseCOGSAccount.TabIndex = 229
        Me.lblExciseCOGSAccount.Text = "Excise COGS Account"
        '
        'cmbBillAPAccount
        '
        Me.cmbBillAPAccount.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbBillAPAccount.FormattingEnabled = True
        Me.cmbBillAPAccount.Location = New System.Drawing.Point(125, 20)
        Me.cmbBillAPAccount.Name = "cmbBillAPAccount"
        Me.cmbBillAPAccount.Size = New System.Drawing.Size(165, 24)
        Me.cmbBillAPAccount.TabIndex = 210
        '
        'lblBillAPAccount
        '
        Me.lblBillAPAccount.AutoSize = True
        Me.lblBillAPAccount.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblBillAPAccount.Location = New System.Drawing.Point(5, 23)
        Me.lblBillAPAccount.Name = "lblBillAPAccount"
        Me.lblBillAPAccount.Size = New System.Drawing.Size(73, 15)
        Me.lblBillAPAccount.TabIndex = 225
        Me.lblBillAPAccount.Text = "A/P Account"
        '
        'lblBillLastProcessed
        '
        Me.lblBillLastProcessed.AutoSize = True
        Me.lblBillLastProcessed.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblBillLastProcessed.Location = New System.Drawing.Point(305, 23)
        Me.lblBillLastProcessed.Name = "lblBillLastProcessed"
        Me.lblBillLastProcessed.Size = New System.Drawing.Size(85, 15)
        Me.lblBillLastProcessed.TabIndex = 222
        Me.lblBillLastProcessed.Text = "Bill Processed"
        '
        'dtBillLastProcessed
        '
        Me.dtBillLastProcessed.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtBillLastProcessed.Location = New System.Drawing.Point(422, 20)
        Me.dtBillLastProcessed.MinDate = New Date(2018, 1, 1, 0, 0, 0, 0)
        Me.dtBillLastProcessed.Name = "dtBillLastProcessed"
        Me.dtBillLastProcessed.Size = New System.Drawing.Size(165, 23)
        Me.dtBillLastProcessed.TabIndex = 240
        '
        'tcEntityCashDrop
        '
        Me.tcEntityCashDrop.Controls.Add(Me.gbCashDrop)
        Me.tcEntityCashDrop.Location = New System.Drawing.Point(4, 24)
        Me.tcEntityCashDrop.Name = "tcEntityCashDrop"
        Me.tcEntityCashDrop.Size = New System.Drawing.Size(614, 424)
        Me.tcEntityCashDrop.TabIndex = 2
        Me.tcEntityCashDrop.Text = "Cash Drop"
        Me.tcEntityCashDrop.UseVisualStyleBackColor = True
        '
        'gbCashDrop
        '
        Me.gbCashDrop.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbCashDrop.Controls.Add(Me.btnCashDropRefresh)
        Me.gbCashDrop.Controls.Add(Me.lblCashDropSummary)
        Me.gbCashDrop.Controls.Add(Me.cbCashDropSummary)
        Me.gbCashDrop.Controls.Add(Me.cmbDropClearingAccount)
        Me.gbCashDrop.Controls.Add(Me.lblDropClearingAccount)
        Me.gbCashDrop.Controls.Add(Me.lblDropXref)
        Me.gbCashDrop.Controls.Add(Me.dgvDropXref)
        Me.gbCashDrop.Controls.Add(Me.lblDropLastProcessed)
        Me.gbCashDrop.Controls.Add(Me.dtDropLastProcessed)
        Me.gbCashDrop.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.gbCashDrop.Location = New System.Drawing.Point(6, 6)
        Me.gbCashDrop.Name = "gbCashDrop"
        Me.gbCashDrop.Size = New System.Drawing.Size(605, 412)
        Me.gbCashDrop.TabIndex = 227
        Me.gbCashDrop.TabStop = False
        Me.gbCashDrop.Text = "Cash Drop"
        '
        'btnCashDropRefresh
        '
        Me.btnCashDropRefresh.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnCashDropRefresh.Location = New System.Drawing.Point(523, 75)
        Me.btnCashDropRefresh.Name = "btnCashDropRefresh"
        Me.btnCashDropRefresh.Size = New System.Drawing.Size(64, 23)
        Me.btnCashDropRefresh.TabIndex = 330
        Me.btnCashDropRefresh.Text = "Refresh"
        Me.btnCashDropRefresh.UseVisualStyleBackColor = True
        '
        'lblCashDropSummary
        '
        Me.lblCashDropSummary.AutoSize = True
        Me.lblCashDropSummary.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCashDropSummary.Location = New System.Drawing.Point(5, 53)
        Me.lblCashDropSummary.Name = "lblCashDropSummary"
        Me.lblCashDropSummary.Size = New System.Drawing.Size(98, 15)
        Me.lblCashDropSummary.TabIndex = 334
        Me.lblCashDropSummary.Text = "Summarize Entry"
        '
        'cbCashDropSummary
        '
        Me.cbCashDropSummary.AutoSize = True
        Me.cbCashDropSummary.Location = New System.Drawing.Point(125, 53)
        Me.cbCashDropSummary.Name = "cbCashDropSummary"
        Me.cbCashDropSummary.Size = New System.Drawing.Size(15, 14)
        Me.cbCashDropSummary.TabIndex = 325
        Me.cbCashDropSummary.UseVisualStyleBackColor = True
        '
        'cmbDropClearingAccount
        '
        Me.cmbDropClearingAccount.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbDropClearingAccount.FormattingEnabled = True
        Me.cmbDropClearingAccount.Location = New System.Drawing.Point(125, 20)
        Me.cmbDropClearingAccount.Name = "cmbDropClearingAccount"
        Me.cmbDropClearingAccount.Size = New System.Drawing.Size(165, 24)
        Me.cmbDropClearingAccount.TabIndex = 310
        '
        'lblDropClearingAccount
        '
        Me.lblDropClearingAccount.AutoSize = True
        Me.lblDropClearingAccount.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDropClearingAccount.Location = New System.Drawing.Point(5, 23)
        Me.lblDropClearingAccount.Name = "lblDropClearingAccount"
        Me.lblDropClearingAccount.Size = New System.Drawing.Size(116, 15)
        Me.lblDropClearingAccount.TabIndex = 235
        Me.lblDropClearingAccount.Text = "Cash Reconciliation"
        '
        'lblDropXref
        '
        Me.lblDropXref.AutoSize = True
        Me.lblDropXref.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDropXref.Location = New System.Drawing.Point(5, 83)
        Me.lblDropXref.Name = "lblDropXref"
        Me.lblDropXref.Size = New System.Drawing.Size(279, 15)
        Me.lblDropXref.TabIndex = 234
        Me.lblDropXref.Text = "Treez To/From Account to QuickBooks G/L Account"
        '
        'dgvDropXref
        '
        Me.dgvDropXref.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.dgvDropXref.BackgroundColor = System.Drawing.SystemColors.ControlLight
        Me.dgvDropXref.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvDropXref.GridColor = System.Drawing.SystemColors.ActiveCaption
        Me.dgvDropXref.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.dgvDropXref.Location = New System.Drawing.Point(8, 101)
        Me.dgvDropXref.MultiSelect = False
        Me.dgvDropXref.Name = "dgvDropXref"
        Me.dgvDropXref.Size = New System.Drawing.Size(579, 305)
        Me.dgvDropXref.TabIndex = 340
        '
        'lblDropLastProcessed
        '
        Me.lblDropLastProcessed.AutoSize = True
        Me.lblDropLastProcessed.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDropLastProcessed.Location = New System.Drawing.Point(305, 23)
        Me.lblDropLastProcessed.Name = "lblDropLastProcessed"
        Me.lblDropLastProcessed.Size = New System.Drawing.Size(93, 15)
        Me.lblDropLastProcessed.TabIndex = 232
        Me.lblDropLastProcessed.Text = "Drop Processed"
        '
        'dtDropLastProcessed
        '
        Me.dtDropLastProcessed.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtDropLastProcessed.Location = New System.Drawing.Point(422, 20)
        Me.dtDropLastProcessed.MinDate = New Date(2018, 1, 1, 0, 0, 0, 0)
        Me.dtDropLastProcessed.Name = "dtDropLastProcessed"
        Me.dtDropLastProcessed.Size = New System.Drawing.Size(165, 23)
        Me.dtDropLastProcessed.TabIndex = 320
        '
        'tcEntityInvAdjust
        '
        Me.tcEntityInvAdjust.Controls.Add(Me.cbInvAdjust)
        Me.tcEntityInvAdjust.Location = New System.Drawing.Point(4, 24)
        Me.tcEntityInvAdjust.Name = "tcEntityInvAdjust"
        Me.tcEntityInvAdjust.Size = New System.Drawing.Size(614, 424)
        Me.tcEntityInvAdjust.TabIndex = 3
        Me.tcEntityInvAdjust.Text = "Inv Adjust"
        Me.tcEntityInvAdjust.UseVisualStyleBackColor = True
        '
        'cbInvAdjust
        '
        Me.cbInvAdjust.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbInvAdjust.Controls.Add(Me.cmbInvAdjustExciseTaxAdjustment)
        Me.cbInvAdjust.Controls.Add(Me.lblInvAdjustExciseTaxAdjustment)
        Me.cbInvAdjust.Controls.Add(Me.btnInvAdjustRefresh)
        Me.cbInvAdjust.Controls.Add(Me.lblInvAdjustXref)
        Me.cbInvAdjust.Controls.Add(Me.dgvInvAdjustXref)
        Me.cbInvAdjust.Controls.Add(Me.lblInvAdjustProcessed)
        Me.cbInvAdjust.Controls.Add(Me.dtInvAdjustProcessed)
        Me.cbInvAdjust.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.cbInvAdjust.Location = New System.Drawing.Point(6, 6)
        Me.cbInvAdjust.Name = "cbInvAdjust"
        Me.cbInvAdjust.Size = New System.Drawing.Size(594, 412)
        Me.cbInvAdjust.TabIndex = 228
        Me.cbInvAdjust.TabStop = False
        Me.cbInvAdjust.Text = "Inventory Adjustments"
        '
        'cmbInvAdjustExciseTaxAdjustment
        '
        Me.cmbInvAdjustExciseTaxAdjustment.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbInvAdjustExciseTaxAdjustment.FormattingEnabled = True
        Me.cmbInvAdjustExciseTaxAdjustment.Location = New System.Drawing.Point(136, 19)
        Me.cmbInvAdjustExciseTaxAdjustment.Name = "cmbInvAdjustExciseTaxAdjustment"
        Me.cmbInvAdjustExciseTaxAdjustment.Size = New System.Drawing.Size(165, 24)
        Me.cmbInvAdjustExciseTaxAdjustment.TabIndex = 442
        '
        'lblInvAdjustExciseTaxAdjustment
        '
        Me.lblInvAdjustExciseTaxAdjustment.AutoSize = True
        Me.lblInvAdjustExciseTaxAdjustment.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblInvAdjustExciseTaxAdjustment.Location = New System.Drawing.Point(6, 23)
        Me.lblInvAdjustExciseTaxAdjustment.Name = "lblInvAdjustExciseTaxAdjustment"
        Me.lblInvAdjustExciseTaxAdjustment.Size = New System.Drawing.Size(127, 15)
        Me.lblInvAdjustExciseTaxAdjustment.TabIndex = 441
        Me.lblInvAdjustExciseTaxAdjustment.Text = "Excise Tax Adjustment"
        '
        'btnInvAdjustRefresh
        '
        Me.btnInvAdjustRefresh.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnInvAdjustRefresh.Location = New System.Drawing.Point(523, 55)
        Me.btnInvAdjustRefresh.Name = "btnInvAdjustRefresh"
        Me.btnInvAdjustRefresh.Size = New System.Drawing.Size(64, 23)
        Me.btnInvAdjustRefresh.TabIndex = 435
        Me.btnInvAdjustRefresh.Text = "Refresh"
        Me.btnInvAdjustRefresh.UseVisualStyleBackColor = True
        '
        'lblInvAdjustXref
        '
        Me.lblInvAdjustXref.AutoSize = True
        Me.lblInvAdjustXref.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblInvAdjustXref.Location = New System.Drawing.Point(5, 59)
        Me.lblInvAdjustXref.Name = "lblInvAdjustXref"
        Me.lblInvAdjustXref.Size = New System.Drawing.Size(277, 15)
        Me.lblInvAdjustXref.TabIndex = 234
        Me.lblInvAdjustXref.Text = "Treez Adjust Reason to QuickBooks COGS Account"
        '
        'dgvInvAdjustXref
        '
        Me.dgvInvAdjustXref.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.dgvInvAdjustXref.BackgroundColor = System.Drawing.SystemColors.ControlLight
        Me.dgvInvAdjustXref.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvInvAdjustXref.GridColor = System.Drawing.SystemColors.ActiveCaption
        Me.dgvInvAdjustXref.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.dgvInvAdjustXref.Location = New System.Drawing.Point(8, 84)
        Me.dgvInvAdjustXref.MultiSelect = False
        Me.dgvInvAdjustXref.Name = "dgvInvAdjustXref"
        Me.dgvInvAdjustXref.Size = New System.Drawing.Size(579, 322)
        Me.dgvInvAdjustXref.TabIndex = 440
        '
        'lblInvAdjustProcessed
        '
        Me.lblInvAdjustProcessed.AutoSize = True
        Me.lblInvAdjustProcessed.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblInvAdjustProcessed.Location = New System.Drawing.Point(314, 23)
        Me.lblInvAdjustProcessed.Name = "lblInvAdjustProcessed"
        Me.lblInvAdjustProcessed.Size = New System.Drawing.Size(83, 15)
        Me.lblInvAdjustProcessed.TabIndex = 232
        Me.lblInvAdjustProcessed.Text = "Inv Processed"
        '
        'dtInvAdjustProcessed
        '
        Me.dtInvAdjustProcessed.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtInvAdjustProcessed.Location = New System.Drawing.Point(422, 20)
        Me.dtInvAdjustProcessed.MinDate = New Date(2018, 1, 1, 0, 0, 0, 0)
        Me.dtInvAdjustProcessed.Name = "dtInvAdjustProcessed"
        Me.dtInvAdjustProcessed.Size = New System.Drawing.Size(165, 23)
        Me.dtInvAdjustProcessed.TabIndex = 430
        '
        'cmbQBClass
        '
        Me.cmbQBClass.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbQBClass.FormattingEnabled = True
        Me.cmbQBClass.Location = New System.Drawing.Point(618, 66)
        Me.cmbQBClass.Name = "cmbQBClass"
        Me.cmbQBClass.Size = New System.Drawing.Size(151, 24)
        Me.cmbQBClass.TabIndex = 40
        '
        'lblQBClass
        '
        Me.lblQBClass.AutoSize = True
        Me.lblQBClass.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblQBClass.Location = New System.Drawing.Point(496, 69)
        Me.lblQBClass.Name = "lblQBClass"
        Me.lblQBClass.Size = New System.Drawing.Size(105, 15)
        Me.lblQBClass.TabIndex = 228
        Me.lblQBClass.Text = "QuickBooks Class"
        '
        'cbAutomatedProcess
        '
        Me.cbAutomatedProcess.AutoSize = True
        Me.cbAutomatedProcess.Location = New System.Drawing.Point(3, 466)
        Me.cbAutomatedProcess.Name = "cbAutomatedProcess"
        Me.cbAutomatedProcess.Size = New System.Drawing.Size(148, 19)
        Me.cbAutomatedProcess.TabIndex = 70
        Me.cbAutomatedProcess.Text = "Automated Processing"
        Me.cbAutomatedProcess.UseVisualStyleBackColor = True
        Me.cbAutomatedProcess.Visible = False
        '
        'lblEntityID
        '
        Me.lblEntityID.AutoSize = True
        Me.lblEntityID.Location = New System.Drawing.Point(294, 7)
        Me.lblEntityID.Name = "lblEntityID"
        Me.lblEntityID.Size = New System.Drawing.Size(43, 15)
        Me.lblEntityID.TabIndex = 14
        Me.lblEntityID.Text = "Label1"
        Me.lblEntityID.Visible = False
        '
        'btnEntityClear
        '
        Me.btnEntityClear.Location = New System.Drawing.Point(180, 3)
        Me.btnEntityClear.Name = "btnEntityClear"
        Me.btnEntityClear.Size = New System.Drawing.Size(64, 23)
        Me.btnEntityClear.TabIndex = 220
        Me.btnEntityClear.Text = "Clear"
        Me.btnEntityClear.UseVisualStyleBackColor = True
        '
        'cmbEntityQBFile
        '
        Me.cmbEntityQBFile.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        Me.cmbEntityQBFile.FormattingEnabled = True
        Me.cmbEntityQBFile.Location = New System.Drawing.Point(318, 66)
        Me.cmbEntityQBFile.Name = "cmbEntityQBFile"
        Me.cmbEntityQBFile.Size = New System.Drawing.Size(165, 24)
        Me.cmbEntityQBFile.TabIndex = 30
        '
        'txtEntityName
        '
        Me.txtEntityName.Location = New System.Drawing.Point(318, 36)
        Me.txtEntityName.Name = "txtEntityName"
        Me.txtEntityName.Size = New System.Drawing.Size(165, 23)
        Me.txtEntityName.TabIndex = 10
        '
        'cmbEntityType
        '
        Me.cmbEntityType.FormattingEnabled = True
        Me.cmbEntityType.Location = New System.Drawing.Point(618, 36)
        Me.cmbEntityType.Name = "cmbEntityType"
        Me.cmbEntityType.Size = New System.Drawing.Size(151, 23)
        Me.cmbEntityType.TabIndex = 20
        '
        'lblEntityQBFile
        '
        Me.lblEntityQBFile.AutoSize = True
        Me.lblEntityQBFile.Location = New System.Drawing.Point(177, 69)
        Me.lblEntityQBFile.Name = "lblEntityQBFile"
        Me.lblEntityQBFile.Size = New System.Drawing.Size(95, 15)
        Me.lblEntityQBFile.TabIndex = 7
        Me.lblEntityQBFile.Text = "QuickBooks File"
        '
        'lblEntityName
        '
        Me.lblEntityName.AutoSize = True
        Me.lblEntityName.Location = New System.Drawing.Point(177, 39)
        Me.lblEntityName.Name = "lblEntityName"
        Me.lblEntityName.Size = New System.Drawing.Size(38, 15)
        Me.lblEntityName.TabIndex = 5
        Me.lblEntityName.Text = "Name"
        '
        'lblEntityType
        '
        Me.lblEntityType.AutoSize = True
        Me.lblEntityType.Location = New System.Drawing.Point(496, 39)
        Me.lblEntityType.Name = "lblEntityType"
        Me.lblEntityType.Size = New System.Drawing.Size(31, 15)
        Me.lblEntityType.TabIndex = 4
        Me.lblEntityType.Text = "Type"
        '
        'btnEntityDelete
        '
        Me.btnEntityDelete.Location = New System.Drawing.Point(100, 3)
        Me.btnEntityDelete.Name = "btnEntityDelete"
        Me.btnEntityDelete.Size = New System.Drawing.Size(64, 23)
        Me.btnEntityDelete.TabIndex = 210
        Me.btnEntityDelete.Text = "Remove"
        Me.btnEntityDelete.UseVisualStyleBackColor = True
        '
        'btnEntityAddUpdate
        '
        Me.btnEntityAddUpdate.Location = New System.Drawing.Point(12, 3)
        Me.btnEntityAddUpdate.Name = "btnEntityAddUpdate"
        Me.btnEntityAddUpdate.Size = New System.Drawing.Size(64, 23)
        Me.btnEntityAddUpdate.TabIndex = 200
        Me.btnEntityAddUpdate.Text = "Add"
        Me.btnEntityAddUpdate.UseVisualStyleBackColor = True
        '
        'lbEntity
        '
        Me.lbEntity.FormattingEnabled = True
        Me.lbEntity.ItemHeight = 15
        Me.lbEntity.Location = New System.Drawing.Point(12, 36)
        Me.lbEntity.Name = "lbEntity"
        Me.lbEntity.Size = New System.Drawing.Size(152, 244)
        Me.lbEntity.TabIndex = 0
        Me.lbEntity.TabStop = False
        '
        'PanQBFiles
        '
        Me.PanQBFiles.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanQBFiles.Controls.Add(Me.lblQBFileID)
        Me.PanQBFiles.Controls.Add(Me.txtQBFileID)
        Me.PanQBFiles.Controls.Add(Me.btnQBDelete)
        Me.PanQBFiles.Controls.Add(Me.cbInactive)
        Me.PanQBFiles.Controls.Add(Me.txtQBReportPassword)
        Me.PanQBFiles.Controls.Add(Me.txtQBReportUser)
        Me.PanQBFiles.Controls.Add(Me.lblQBReportingPassword)
        Me.PanQBFiles.Controls.Add(Me.lblQBReportUser)
        Me.PanQBFiles.Controls.Add(Me.lblQBVersion)
        Me.PanQBFiles.Controls.Add(Me.txtQBVersion)
        Me.PanQBFiles.Controls.Add(Me.lblQBPathRealm)
        Me.PanQBFiles.Controls.Add(Me.txtQBPathOrRealm)
        Me.PanQBFiles.Controls.Add(Me.btnQBSaveFiles)
        Me.PanQBFiles.Controls.Add(Me.btnQBDesktop)
        Me.PanQBFiles.Controls.Add(Me.lblQBCompanyFile)
        Me.PanQBFiles.Controls.Add(Me.txtQBCompanyName)
        Me.PanQBFiles.Controls.Add(Me.lbQBFiles)
        Me.PanQBFiles.Location = New System.Drawing.Point(5, 5)
        Me.PanQBFiles.Name = "PanQBFiles"
        Me.PanQBFiles.Size = New System.Drawing.Size(792, 688)
        Me.PanQBFiles.TabIndex = 124
        '
        'lblQBFileID
        '
        Me.lblQBFileID.AutoSize = True
        Me.lblQBFileID.Location = New System.Drawing.Point(304, 145)
        Me.lblQBFileID.Name = "lblQBFileID"
        Me.lblQBFileID.Size = New System.Drawing.Size(61, 15)
        Me.lblQBFileID.TabIndex = 235
        Me.lblQBFileID.Text = "QB File ID"
        Me.lblQBFileID.Visible = False
        '
        'txtQBFileID
        '
        Me.txtQBFileID.Location = New System.Drawing.Point(410, 142)
        Me.txtQBFileID.Name = "txtQBFileID"
        Me.txtQBFileID.ReadOnly = True
        Me.txtQBFileID.Size = New System.Drawing.Size(366, 23)
        Me.txtQBFileID.TabIndex = 234
        Me.txtQBFileID.TabStop = False
        Me.txtQBFileID.Visible = False
        '
        'btnQBDelete
        '
        Me.btnQBDelete.Location = New System.Drawing.Point(701, 22)
        Me.btnQBDelete.Name = "btnQBDelete"
        Me.btnQBDelete.Size = New System.Drawing.Size(75, 23)
        Me.btnQBDelete.TabIndex = 18
        Me.btnQBDelete.Text = "Remove"
        Me.btnQBDelete.UseVisualStyleBackColor = True
        '
        'cbInactive
        '
        Me.cbInactive.AutoSize = True
        Me.cbInactive.Location = New System.Drawing.Point(482, 420)
        Me.cbInactive.Name = "cbInactive"
        Me.cbInactive.Size = New System.Drawing.Size(69, 19)
        Me.cbInactive.TabIndex = 16
        Me.cbInactive.Text = "Inactive"
        Me.cbInactive.UseVisualStyleBackColor = True
        Me.cbInactive.Visible = False
        '
        'txtQBReportPassword
        '
        Me.txtQBReportPassword.Location = New System.Drawing.Point(482, 359)
        Me.txtQBReportPassword.Name = "txtQBReportPassword"
        Me.txtQBReportPassword.Size = New System.Drawing.Size(231, 23)
        Me.txtQBReportPassword.TabIndex = 15
        Me.txtQBReportPassword.Visible = False
        '
        'txtQBReportUser
        '
        Me.txtQBReportUser.Location = New System.Drawing.Point(483, 327)
        Me.txtQBReportUser.Name = "txtQBReportUser"
        Me.txtQBReportUser.Size = New System.Drawing.Size(231, 23)
        Me.txtQBReportUser.TabIndex = 13
        Me.txtQBReportUser.Visible = False
        '
        'lblQBReportingPassword
        '
        Me.lblQBReportingPassword.AutoSize = True
        Me.lblQBReportingPassword.Location = New System.Drawing.Point(304, 362)
        Me.lblQBReportingPassword.Name = "lblQBReportingPassword"
        Me.lblQBReportingPassword.Size = New System.Drawing.Size(116, 15)
        Me.lblQBReportingPassword.TabIndex = 11
        Me.lblQBReportingPassword.Text = "Reporting Password"
        Me.lblQBReportingPassword.Visible = False
        '
        'lblQBReportUser
        '
        Me.lblQBReportUser.AutoSize = True
        Me.lblQBReportUser.Location = New System.Drawing.Point(304, 330)
        Me.lblQBReportUser.Name = "lblQBReportUser"
        Me.lblQBReportUser.Size = New System.Drawing.Size(87, 15)
        Me.lblQBReportUser.TabIndex = 10
        Me.lblQBReportUser.Text = "Reporting User"
        Me.lblQBReportUser.Visible = False
        '
        'lblQBVersion
        '
        Me.lblQBVersion.AutoSize = True
        Me.lblQBVersion.Location = New System.Drawing.Point(304, 115)
        Me.lblQBVersion.Name = "lblQBVersion"
        Me.lblQBVersion.Size = New System.Drawing.Size(48, 15)
        Me.lblQBVersion.TabIndex = 9
        Me.lblQBVersion.Text = "Version"
        '
        'txtQBVersion
        '
        Me.txtQBVersion.Location = New System.Drawing.Point(410, 112)
        Me.txtQBVersion.Name = "txtQBVersion"
        Me.txtQBVersion.ReadOnly = True
        Me.txtQBVersion.Size = New System.Drawing.Size(366, 23)
        Me.txtQBVersion.TabIndex = 8
        Me.txtQBVersion.TabStop = False
        '
        'lblQBPathRealm
        '
        Me.lblQBPathRealm.AutoSize = True
        Me.lblQBPathRealm.Location = New System.Drawing.Point(304, 85)
        Me.lblQBPathRealm.Name = "lblQBPathRealm"
        Me.lblQBPathRealm.Size = New System.Drawing.Size(32, 15)
        Me.lblQBPathRealm.TabIndex = 7
        Me.lblQBPathRealm.Text = "Path"
        '
        'txtQBPathOrRealm
        '
        Me.txtQBPathOrRealm.Location = New System.Drawing.Point(410, 82)
        Me.txtQBPathOrRealm.Name = "txtQBPathOrRealm"
        Me.txtQBPathOrRealm.ReadOnly = True
        Me.txtQBPathOrRealm.Size = New System.Drawing.Size(366, 23)
        Me.txtQBPathOrRealm.TabIndex = 6
        Me.txtQBPathOrRealm.TabStop = False
        '
        'btnQBSaveFiles
        '
        Me.btnQBSaveFiles.Location = New System.Drawing.Point(515, 22)
        Me.btnQBSaveFiles.Name = "btnQBSaveFiles"
        Me.btnQBSaveFiles.Size = New System.Drawing.Size(75, 23)
        Me.btnQBSaveFiles.TabIndex = 17
        Me.btnQBSaveFiles.Text = "Save"
        Me.btnQBSaveFiles.UseVisualStyleBackColor = True
        '
        'btnQBDesktop
        '
        Me.btnQBDesktop.Location = New System.Drawing.Point(307, 22)
        Me.btnQBDesktop.Name = "btnQBDesktop"
        Me.btnQBDesktop.Size = New System.Drawing.Size(85, 23)
        Me.btnQBDesktop.TabIndex = 4
        Me.btnQBDesktop.TabStop = False
        Me.btnQBDesktop.Text = "Connect QB"
        Me.btnQBDesktop.UseVisualStyleBackColor = True
        '
        'lblQBCompanyFile
        '
        Me.lblQBCompanyFile.AutoSize = True
        Me.lblQBCompanyFile.Location = New System.Drawing.Point(304, 55)
        Me.lblQBCompanyFile.Name = "lblQBCompanyFile"
        Me.lblQBCompanyFile.Size = New System.Drawing.Size(100, 15)
        Me.lblQBCompanyFile.TabIndex = 3
        Me.lblQBCompanyFile.Text = "QB Company File"
        '
        'txtQBCompanyName
        '
        Me.txtQBCompanyName.Location = New System.Drawing.Point(410, 52)
        Me.txtQBCompanyName.Name = "txtQBCompanyName"
        Me.txtQBCompanyName.ReadOnly = True
        Me.txtQBCompanyName.Size = New System.Drawing.Size(366, 23)
        Me.txtQBCompanyName.TabIndex = 2
        Me.txtQBCompanyName.TabStop = False
        '
        'lbQBFiles
        '
        Me.lbQBFiles.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbQBFiles.FormattingEnabled = True
        Me.lbQBFiles.ItemHeight = 15
        Me.lbQBFiles.Location = New System.Drawing.Point(27, 22)
        Me.lbQBFiles.Name = "lbQBFiles"
        Me.lbQBFiles.Size = New System.Drawing.Size(276, 559)
        Me.lbQBFiles.TabIndex = 1
        '
        'panSharedFolder
        '
        Me.panSharedFolder.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panSharedFolder.Controls.Add(Me.txtLogRetention)
        Me.panSharedFolder.Controls.Add(Me.lblLogRetention)
        Me.panSharedFolder.Controls.Add(Me.btnSave)
        Me.panSharedFolder.Controls.Add(Me.btnBrowseSharedFolder)
        Me.panSharedFolder.Controls.Add(Me.txtSharedFolder)
        Me.panSharedFolder.Controls.Add(Me.lblSharedFolder)
        Me.panSharedFolder.Location = New System.Drawing.Point(5, 5)
        Me.panSharedFolder.Name = "panSharedFolder"
        Me.panSharedFolder.Size = New System.Drawing.Size(792, 688)
        Me.panSharedFolder.TabIndex = 6
        '
        'txtLogRetention
        '
        Me.txtLogRetention.Location = New System.Drawing.Point(180, 66)
        Me.txtLogRetention.Name = "txtLogRetention"
        Me.txtLogRetention.Size = New System.Drawing.Size(64, 23)
        Me.txtLogRetention.TabIndex = 123
        '
        'lblLogRetention
        '
        Me.lblLogRetention.AutoSize = True
        Me.lblLogRetention.Location = New System.Drawing.Point(12, 69)
        Me.lblLogRetention.Name = "lblLogRetention"
        Me.lblLogRetention.Size = New System.Drawing.Size(102, 15)
        Me.lblLogRetention.TabIndex = 122
        Me.lblLogRetention.Text = "Log File Retention"
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(12, 3)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(64, 23)
        Me.btnSave.TabIndex = 102
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnBrowseSharedFolder
        '
        Me.btnBrowseSharedFolder.Location = New System.Drawing.Point(636, 35)
        Me.btnBrowseSharedFolder.Name = "btnBrowseSharedFolder"
        Me.btnBrowseSharedFolder.Size = New System.Drawing.Size(87, 23)
        Me.btnBrowseSharedFolder.TabIndex = 119
        Me.btnBrowseSharedFolder.Text = "Browse..."
        Me.btnBrowseSharedFolder.UseVisualStyleBackColor = True
        '
        'txtSharedFolder
        '
        Me.txtSharedFolder.Location = New System.Drawing.Point(180, 36)
        Me.txtSharedFolder.Name = "txtSharedFolder"
        Me.txtSharedFolder.Size = New System.Drawing.Size(450, 23)
        Me.txtSharedFolder.TabIndex = 118
        '
        'lblSharedFolder
        '
        Me.lblSharedFolder.AutoSize = True
        Me.lblSharedFolder.Location = New System.Drawing.Point(9, 39)
        Me.lblSharedFolder.Name = "lblSharedFolder"
        Me.lblSharedFolder.Size = New System.Drawing.Size(112, 15)
        Me.lblSharedFolder.TabIndex = 117
        Me.lblSharedFolder.Text = "Shared Data Folder"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Location = New System.Drawing.Point(905, 730)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(87, 27)
        Me.btnExit.TabIndex = 103
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(15, 741)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(41, 15)
        Me.lblStatus.TabIndex = 6
        Me.lblStatus.Text = "Status"
        '
        'lblQBFileStatus
        '
        Me.lblQBFileStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblQBFileStatus.AutoSize = True
        Me.lblQBFileStatus.Location = New System.Drawing.Point(15, 717)
        Me.lblQBFileStatus.Name = "lblQBFileStatus"
        Me.lblQBFileStatus.Size = New System.Drawing.Size(86, 15)
        Me.lblQBFileStatus.TabIndex = 104
        Me.lblQBFileStatus.Text = "Not Connected"
        '
        'lblExcludeBills
        '
        Me.lblExcludeBills.AutoSize = True
        Me.lblExcludeBills.Location = New System.Drawing.Point(496, 160)
        Me.lblExcludeBills.Name = "lblExcludeBills"
        Me.lblExcludeBills.Size = New System.Drawing.Size(146, 15)
        Me.lblExcludeBills.TabIndex = 2148
        Me.lblExcludeBills.Text = "Exclude Bills Processing?"
        '
        'cbExcludeBills
        '
        Me.cbExcludeBills.AutoSize = True
        Me.cbExcludeBills.Location = New System.Drawing.Point(754, 160)
        Me.cbExcludeBills.Name = "cbExcludeBills"
        Me.cbExcludeBills.Size = New System.Drawing.Size(15, 14)
        Me.cbExcludeBills.TabIndex = 2147
        Me.cbExcludeBills.UseVisualStyleBackColor = True
        '
        'lblExcludeCashMovement
        '
        Me.lblExcludeCashMovement.AutoSize = True
        Me.lblExcludeCashMovement.Location = New System.Drawing.Point(496, 190)
        Me.lblExcludeCashMovement.Name = "lblExcludeCashMovement"
        Me.lblExcludeCashMovement.Size = New System.Drawing.Size(208, 15)
        Me.lblExcludeCashMovement.TabIndex = 2150
        Me.lblExcludeCashMovement.Text = "Exclude Cash Movement Processing?"
        '
        'cbExcludeCashMovement
        '
        Me.cbExcludeCashMovement.AutoSize = True
        Me.cbExcludeCashMovement.Location = New System.Drawing.Point(754, 190)
        Me.cbExcludeCashMovement.Name = "cbExcludeCashMovement"
        Me.cbExcludeCashMovement.Size = New System.Drawing.Size(15, 14)
        Me.cbExcludeCashMovement.TabIndex = 2149
        Me.cbExcludeCashMovement.UseVisualStyleBackColor = True
        '
        'lblExcludeInvAdjust
        '
        Me.lblExcludeInvAdjust.AutoSize = True
        Me.lblExcludeInvAdjust.Location = New System.Drawing.Point(496, 215)
        Me.lblExcludeInvAdjust.Name = "lblExcludeInvAdjust"
        Me.lblExcludeInvAdjust.Size = New System.Drawing.Size(211, 15)
        Me.lblExcludeInvAdjust.TabIndex = 2152
        Me.lblExcludeInvAdjust.Text = "Exclude Inventory Adjust Processing?"
        '
        'cbExcludeInvAdjust
        '
        Me.cbExcludeInvAdjust.AutoSize = True
        Me.cbExcludeInvAdjust.Location = New System.Drawing.Point(754, 215)
        Me.cbExcludeInvAdjust.Name = "cbExcludeInvAdjust"
        Me.cbExcludeInvAdjust.Size = New System.Drawing.Size(15, 14)
        Me.cbExcludeInvAdjust.TabIndex = 2151
        Me.cbExcludeInvAdjust.UseVisualStyleBackColor = True
        '
        'TreezToQBSettingsTree
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(1007, 765)
        Me.Controls.Add(Me.lblQBFileStatus)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.scSettings)
        Me.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "TreezToQBSettingsTree"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Treez To QuickBooks Settings"
        Me.scSettings.Panel1.ResumeLayout(False)
        Me.scSettings.Panel2.ResumeLayout(False)
        CType(Me.scSettings, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scSettings.ResumeLayout(False)
        Me.panEntity.ResumeLayout(False)
        Me.panEntity.PerformLayout()
        Me.tcEntity.ResumeLayout(False)
        Me.tcEntitySalesReceipts.ResumeLayout(False)
        Me.gbSalesReceipts.ResumeLayout(False)
        Me.gbSalesReceipts.PerformLayout()
        Me.tcEntityBills.ResumeLayout(False)
        Me.gbBills.ResumeLayout(False)
        Me.gbBills.PerformLayout()
        CType(Me.dgvVendorXref, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tcEntityCashDrop.ResumeLayout(False)
        Me.gbCashDrop.ResumeLayout(False)
        Me.gbCashDrop.PerformLayout()
        CType(Me.dgvDropXref, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tcEntityInvAdjust.ResumeLayout(False)
        Me.cbInvAdjust.ResumeLayout(False)
        Me.cbInvAdjust.PerformLayout()
        CType(Me.dgvInvAdjustXref, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanQBFiles.ResumeLayout(False)
        Me.PanQBFiles.PerformLayout()
        Me.panSharedFolder.ResumeLayout(False)
        Me.panSharedFolder.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents scSettings As SplitContainer
    Friend WithEvents tvSettings As TreeView
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents panEntity As System.Windows.Forms.Panel
    Friend WithEvents panSharedFolder As System.Windows.Forms.Panel
    Friend WithEvents btnBrowseSharedFolder As System.Windows.Forms.Button
    Friend WithEvents txtSharedFolder As System.Windows.Forms.TextBox
    Friend WithEvents lblSharedFolder As System.Windows.Forms.Label
    Friend WithEvents btnEntityDelete As System.Windows.Forms.Button
    Friend WithEvents btnEntityAddUpdate As System.Windows.Forms.Button
    Friend WithEvents lbEntity As System.Windows.Forms.ListBox
    Friend WithEvents cmbEntityQBFile As System.Windows.Forms.ComboBox
    Friend WithEvents txtEntityName As System.Windows.Forms.TextBox
    Friend WithEvents cmbEntityType As System.Windows.Forms.ComboBox
    Friend WithEvents lblEntityQBFile As Label
    Friend WithEvents lblEntityName As Label
    Friend WithEvents lblEntityType As Label
    Friend WithEvents dtReceiptLastProcessed As DateTimePicker
    Friend WithEvents lblReceiptLastProcessed As System.Windows.Forms.Label
    Friend WithEvents btnEntityClear As Button
    Friend WithEvents lblEntityID As Label
    Friend WithEvents cmbSalesRecCustomer As ComboBox
    Friend WithEvents lblSalesRecCustomer As Label
    Friend WithEvents cmbSubtotalItem As System.Windows.Forms.ComboBox
    Friend WithEvents lblSubtotalItem As System.Windows.Forms.Label
    Friend WithEvents cbAutomatedProcess As System.Windows.Forms.CheckBox
    Friend WithEvents txtLogRetention As System.Windows.Forms.TextBox
    Friend WithEvents lblLogRetention As System.Windows.Forms.Label
    Friend WithEvents lblQBFileStatus As System.Windows.Forms.Label
    Friend WithEvents dtBillLastProcessed As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblBillLastProcessed As System.Windows.Forms.Label
    Friend WithEvents gbBills As System.Windows.Forms.GroupBox
    Friend WithEvents cmbBillAPAccount As System.Windows.Forms.ComboBox
    Friend WithEvents lblBillAPAccount As System.Windows.Forms.Label
    Friend WithEvents gbSalesReceipts As System.Windows.Forms.GroupBox
    Friend WithEvents cmbBillExciseCOGSAccount As ComboBox
    Friend WithEvents lblExciseCOGSAccount As Label
    Friend WithEvents gbCashDrop As GroupBox
    Friend WithEvents lblDropLastProcessed As Label
    Friend WithEvents dtDropLastProcessed As DateTimePicker
    Friend WithEvents cmbQBClass As ComboBox
    Friend WithEvents lblQBClass As Label
    Friend WithEvents lblDropXref As Label
    Friend WithEvents dgvDropXref As DataGridView
    Friend WithEvents tcEntity As TabControl
    Friend WithEvents tcEntitySalesReceipts As TabPage
    Friend WithEvents tcEntityBills As TabPage

    Friend WithEvents lblQBReportingPassword As Label
    Friend WithEvents lblQBReportUser As Label
    Friend WithEvents lblQBVersion As Label
    Friend WithEvents txtQBVersion As TextBox
    Friend WithEvents lblQBPathRealm As Label
    Friend WithEvents txtQBPathOrRealm As TextBox
    Friend WithEvents btnQBSaveFiles As Button
    Friend WithEvents btnQBDesktop As Button
    Friend WithEvents lblQBCompanyFile As Label
    Friend WithEvents txtQBCompanyName As TextBox
    Friend WithEvents lbQBFiles As ListBox
    Friend WithEvents lblQBFileID As Label
    Friend WithEvents txtQBFileID As TextBox
    Friend WithEvents lnkMapProducts As LinkLabel
    Friend WithEvents cmbGroupMedicalThirdParty As ComboBox
    Friend WithEvents lblGroupMed3rdParty As Label
    Friend WithEvents lblMedicalGroupBy As Label
    Friend WithEvents cmbGroupAdultMedicalBy As ComboBox
    Friend WithEvents lblAdultMedical As Label
    Friend WithEvents cbBreakoutAdultMedical As CheckBox
    Friend WithEvents cmbInvAdjustExciseTaxAdjustment As ComboBox
    Friend WithEvents lblInvAdjustExciseTaxAdjustment As Label
    Friend WithEvents cbReducedVendorCreditFilter As CheckBox
    Friend WithEvents cbReducedBillFilter As CheckBox
    Friend WithEvents lblReducedVendorCreditFilter As Label
    Friend WithEvents lblReducedBillFilter As Label
    Friend WithEvents cmbCardFeesItem As ComboBox
    Friend WithEvents lblCardFeesItem As Label
    Friend WithEvents lblExciseInCOGS As Label
    Friend WithEvents txtProcessBuffer As TextBox
    Friend WithEvents lblProcessBuffer As Label
    Friend WithEvents lblBillUseVendorMap As Label
    Friend WithEvents cbBillUseVendorMap As CheckBox
    Friend WithEvents lblVendorXref As Label
    Friend WithEvents dgvVendorXref As DataGridView
    Friend WithEvents cmbBillNonProductOffsetAccount As ComboBox
    Friend WithEvents lblNonProductOffsetAccount As Label
    Friend WithEvents cmbTipItem As ComboBox
    Friend WithEvents lblTipItem As Label
    Friend WithEvents lblExcludeInvAdjust As Label
    Friend WithEvents cbExcludeInvAdjust As CheckBox
    Friend WithEvents lblExcludeCashMovement As Label
    Friend WithEvents cbExcludeCashMovement As CheckBox
    Friend WithEvents lblExcludeBills As Label
    Friend WithEvents cbExcludeBills As CheckBox
End Class

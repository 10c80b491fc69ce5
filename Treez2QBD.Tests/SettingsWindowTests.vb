Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq
Imports Treez2QBD.TreezToQBClassHelper

''' <summary>
''' The settings window (File &gt; Settings) as a user drives it behind the licence check, on the stand-ins: a store
''' added through its controls and read back from the settings file, a saved store loaded and updated, the refused
''' entries, the cash-drop refresh. The user's choices are those of the fixture's sample store, so the store the
''' window writes can be compared with the one the job tests run on.
''' </summary>
Public Class SettingsWindowTests

    Private Const Downtown As String = "Green Leaf Downtown"
    ''' <summary>The QuickBooks stand-in's setting naming the file "QuickBooks has open".</summary>
    Private Const OpenFileVariable As String = "QBXMLRP2_OPEN_FILE"
    ''' <summary>The store's own fields the window sets.</summary>
    Private Shared ReadOnly StoreFields As String() = {"EntityName", "TreezAPIStoreID", "QBFullFileName", "QBClassID", "QBReceiptCustomerItemID",
        "QBPointsItemID", "QBNonInvFeesItemID", "QBTipItemID", "QBSubtotalItemID", "QBTotalSalesOffsetItemID", "ShowDiscount", "QBDiscountItemID",
        "ShowReturn", "QBReturnItemID", "BreakoutAdultMedical", "GroupAdultMedicalBy", "GroupMedicalThirdPartyBy", "QBExciseALTaxItemID",
        "QBBillAPAccountID", "QBBillExciseCOGSAccountID", "QBBillNonProductOffsetAccountID", "BillTreezPORefNum", "QBDropClearingAccountID",
        "QBInvAdjustExciseTaxAdjustAccountID", "ReceiptLastProcessed", "PartialEntityData"}

#Region "Add and load"
    ''' <summary>
    ''' QB Files, with no company file open in QuickBooks, shows the saved file when it is selected and Remove takes it
    ''' out; once the file is open, Connect QB reads it and Save adds it. On POS Entity a new store gets its name, store
    ''' ID (tested against the stand-in), QB file, combos, options, the cash-drop and adjustment grids from Refresh and
    ''' the three maps; Add writes it to the settings file as the sample store, which then posts receipts.
    ''' </summary>
    <Fact>
    Public Sub AddStoreThroughTheControlsIsWrittenToTheSettingsFile()
        Using run As New Run(Sub(s) s.TreezEntitySettings.RemoveAt(0))
            Dim sample = Run.SampleSettings(run.CompanyFile).TreezEntitySettings(0)
            InWindow(run, Sub(window)
                              Environment.SetEnvironmentVariable(OpenFileVariable, Path.Combine(run.Folder, "closed.QBW"))
                              Assert.Empty(Dialogs(Sub() Go(window, "QB Files")))
                              window.lbQBFiles.SelectedIndex = 0
                              Assert.Equal({"Green Leaf Cannabis Co.", run.CompanyFile}, {window.txtQBCompanyName.Text, window.txtQBPathOrRealm.Text})
                              window.btnQBDelete.PerformClick()
                              Assert.Empty(New AppSettings(run.Folder).QBFileInfoList)
                              Environment.SetEnvironmentVariable(OpenFileVariable, run.CompanyFile)
                              Assert.Empty(Dialogs(Sub() window.btnQBDesktop.PerformClick()))
                              Assert.Equal({"Green Leaf Cannabis Co.", run.CompanyFile}, {window.txtQBCompanyName.Text, window.txtQBPathOrRealm.Text})
                              Assert.NotEmpty(window.txtQBVersion.Text)
                              window.btnQBSaveFiles.PerformClick()
                              Assert.Equal(run.CompanyFile, New AppSettings(run.Folder).QBFileInfoList.Single().QBPathOrRealm)

                              Go(window, "POS Entity")
                              window.txtEntityName.Text = Downtown
                              window.txtAPIStoreId.Text = "101"
                              Leave(window, window.txtAPIStoreId, window.txtProcessBuffer)
                              Assert.Equal({"Test Treez Connection: Connection to Treez was successful."}, Dialogs(Sub() window.btnTestAPIConnection.PerformClick()))
                              window.cmbEntityQBFile.SelectedIndex = 1
                              Assert.Equal("SampleCompany.QBW", window.lblQBFileStatus.Text)
                              window.dtReceiptLastProcessed.Value = sample.ReceiptLastProcessed
                              For Each pick In {(window.cmbSalesRecCustomer, sample.QBReceiptCustomerItemID), (window.cmbQBClass, sample.QBClassID),
                                                (window.cmbPointsAccount, sample.QBPointsItemID), (window.cmbCardFeesItem, sample.QBNonInvFeesItemID),
                                                (window.cmbTipItem, sample.QBTipItemID), (window.cmbSubtotalItem, sample.QBSubtotalItemID),
                                                (window.cmbTotalSalesOffestItem, sample.QBTotalSalesOffsetItemID), (window.cmbBillAPAccount, sample.QBBillAPAccountID),
                                                (window.cmbBillExciseCOGSAccount, sample.QBBillExciseCOGSAccountID),
                                                (window.cmbBillNonProductOffsetAccount, sample.QBBillNonProductOffsetAccountID),
                                                (window.cmbDropClearingAccount, sample.QBDropClearingAccountID),
                                                (window.cmbInvAdjustExciseTaxAdjustment, sample.QBInvAdjustExciseTaxAdjustAccountID)}
                                  pick.Item1.SelectedValue = pick.Item2
                              Next
                              window.cbShowDiscount.Checked = True
                              window.cmbDiscountItem.SelectedValue = sample.QBDiscountItemID
                              window.cbShowReturn.Checked = True
                              window.cmbReturnItem.SelectedValue = sample.QBReturnItemID
                              window.cbBreakoutAdultMedical.Checked = True
                              window.cmbGroupAdultMedicalBy.SelectedItem = sample.GroupAdultMedicalBy
                              window.cmbGroupMedicalThirdParty.SelectedItem = sample.GroupMedicalThirdPartyBy
                              window.cbBillTreezPORefNum.Checked = True

                              window.tcEntity.SelectedTab = window.tcEntityCashDrop
                              Assert.Equal({"Cash Movement: Treez Cash Movement From/To Accounts refresh is compelted."}, Dialogs(Sub() window.btnCashDropRefresh.PerformClick()))
                              Assert.Equal(Rows(sample.CashDropXref, "TreezValue"), Grid(window.dgvDropXref).Select(Function(r) r.Split("|"c)(0)).OrderBy(Function(s) s))
                              SetAccounts(window.dgvDropXref, sample.CashDropXref)
                              window.tcEntity.SelectedTab = window.tcEntityInvAdjust
                              Dialogs(Sub() window.btnInvAdjustRefresh.PerformClick())
                              SetAccounts(window.dgvInvAdjustXref, sample.InvAdjustXref)

                              Dialogs(Sub() Run.CallPrivate(window, "lnkMapProducts_LinkClicked", window.lnkMapProducts, Nothing), AddressOf MapProducts)
                              Dialogs(Sub() Run.CallPrivate(window, "lnkMapPayments_LinkClicked", window.lnkMapPayments, Nothing), AddressOf MapPayments)
                              Dialogs(Sub() Run.CallPrivate(window, "lnkMapTaxes_LinkClicked", window.lnkMapTaxes, Nothing), AddressOf MapTaxes)
                              Assert.Empty(Dialogs(Sub() window.btnEntityAddUpdate.PerformClick()))
                              Assert.Equal({Downtown, "Green Leaf Uptown"}, window.lbEntity.Items.Cast(Of TreezEntity).Select(Function(x) x.EntityName))
                          End Sub)

            Dim saved = run.SavedStore(Downtown)
            Assert.NotNull(saved.Id)
            Assert.Equal(Rows({sample}, StoreFields), Rows({saved}, StoreFields))
            Assert.Equal(Rows(sample.ProductXref, "TreezValue", "QBItemListID", "QBInventoryAssetListID", "QBCostOfGoodsSoldListID", "QBCOGSAdultListID", "QBCOGSMedicalListID", "QBCOGS3rdPartyListID"),
                         Rows(saved.ProductXref, "TreezValue", "QBItemListID", "QBInventoryAssetListID", "QBCostOfGoodsSoldListID", "QBCOGSAdultListID", "QBCOGSMedicalListID", "QBCOGS3rdPartyListID"))
            Assert.Equal(Rows(sample.PaymentItemXref, "TreezValue", "QBPaymentItemListID", "QBPaymentOffsetListID", "QBProcessorFeeItemListID", "DepositCutoff"),
                         Rows(saved.PaymentItemXref, "TreezValue", "QBPaymentItemListID", "QBPaymentOffsetListID", "QBProcessorFeeItemListID", "DepositCutoff"))
            Assert.Equal(Rows(sample.TaxItemXref, "TreezValue", "TreezRate", "QBListID", "IsALExciseTax"), Rows(saved.TaxItemXref, "TreezValue", "TreezRate", "QBListID", "IsALExciseTax"))
            Assert.Equal(Rows(sample.CashDropXref, "TreezValue", "QBListID"), Rows(saved.CashDropXref, "TreezValue", "QBListID"))
            Assert.Equal(Rows(sample.InvAdjustXref, "TreezValue", "QBListID"), Rows(saved.InvAdjustXref, "TreezValue", "QBListID"))

            ' The file as written drives the Process Receipts job.
            TreezToQBMethodHelper.appSettings = New AppSettings(run.Folder)
            Run.CallPrivate(run.Form, "ResetForm")
            run.SelectLocation(Downtown)
            run.ProcessThrough(#11/3/2026#)
            run.Form.btnProcessReceipts.PerformClick()
            Assert.Equal({"2026-11-02", "2026-11-03"}, run.Transactions("SalesReceipt").Select(Function(x) x.<TxnDate>.Value))
            Assert.Equal(#11/3/2026#, run.SavedStore(Downtown).ReceiptLastProcessed)
        End Using
    End Sub

    ''' <summary>
    ''' Selecting a saved store shows every field, combo and grid as saved; Update after a change keeps its ID and
    ''' maps; Reset clears the controls; Remove takes a store out of the file; closing the window closes its QB
    ''' connection.
    ''' </summary>
    <Fact>
    Public Sub SelectedStoreLoadsAndUpdateKeepsItsIdAndMaps()
        Using run As New Run()
            Dim saved = run.Settings.TreezEntitySettings(0)
            InWindow(run, Sub(window)
                              Go(window, "POS Entity")
                              window.lbEntity.SelectedIndex = 0
                              Assert.Equal({saved.Id.Value.ToString, Downtown, "101", "0", "SampleCompany.QBW", "Treez Sales", "Downtown", "Class", "Medical 3rd Party", "Update", "Reset"},
                                           {window.lblEntityID.Text, window.txtEntityName.Text, window.txtAPIStoreId.Text, window.txtProcessBuffer.Text, window.lblQBFileStatus.Text,
                                            window.cmbSalesRecCustomer.Text, window.cmbQBClass.Text, window.cmbGroupAdultMedicalBy.Text, window.cmbGroupMedicalThirdParty.Text,
                                            window.btnEntityAddUpdate.Text, window.btnEntityClear.Text})
                              Assert.Equal({saved.QBPointsItemID, saved.QBNonInvFeesItemID, saved.QBTipItemID, saved.QBSubtotalItemID, saved.QBTotalSalesOffsetItemID,
                                            saved.QBDiscountItemID, saved.QBReturnItemID, saved.QBBillAPAccountID, saved.QBBillExciseCOGSAccountID,
                                            saved.QBBillNonProductOffsetAccountID, saved.QBDropClearingAccountID, saved.QBInvAdjustExciseTaxAdjustAccountID},
                                           {window.cmbPointsAccount, window.cmbCardFeesItem, window.cmbTipItem, window.cmbSubtotalItem, window.cmbTotalSalesOffestItem,
                                            window.cmbDiscountItem, window.cmbReturnItem, window.cmbBillAPAccount, window.cmbBillExciseCOGSAccount,
                                            window.cmbBillNonProductOffsetAccount, window.cmbDropClearingAccount, window.cmbInvAdjustExciseTaxAdjustment}.Select(Function(c) CStr(c.SelectedValue)))
                              Assert.True(window.cbShowDiscount.Checked And window.cbShowReturn.Checked And window.cbBreakoutAdultMedical.Checked And window.cbBillTreezPORefNum.Checked And window.btnEntityDelete.Enabled)
                              Assert.Equal(saved.ReceiptLastProcessed, window.dtReceiptLastProcessed.Value)
                              Assert.Equal(Rows(saved.CashDropXref, "TreezValue", "QBListID"), Grid(window.dgvDropXref))
                              Assert.Equal(Rows(saved.InvAdjustXref, "TreezValue", "QBListID"), Grid(window.dgvInvAdjustXref))
                              Assert.Equal(Rows(saved.VendorXref, "TreezValue", "QBListID"), Grid(window.dgvVendorXref))

                              window.txtProcessBuffer.Text = "2"
                              Leave(window, window.txtProcessBuffer, window.txtEntityName)
                              Assert.Empty(Dialogs(Sub() window.btnEntityAddUpdate.PerformClick()))
                              saved.ProcessBuffer = 2
                              Assert.Equal(Serialized(saved), Serialized(run.SavedStore(Downtown)))

                              window.lbEntity.SelectedIndex = 1
                              window.btnEntityClear.PerformClick()
                              Assert.Equal({"", "", "Add", "Clear", "-1", "0"}, {window.txtEntityName.Text, window.cmbSalesRecCustomer.Text, window.btnEntityAddUpdate.Text,
                                                                                 window.btnEntityClear.Text, window.lbEntity.SelectedIndex.ToString, (window.dgvDropXref.Rows.Count - 1).ToString})
                              window.lbEntity.SelectedIndex = 1
                              window.btnEntityDelete.PerformClick()
                              Assert.Equal({Downtown}, New AppSettings(run.Folder).TreezEntitySettings.Select(Function(x) x.EntityName))

                              window.lbEntity.SelectedIndex = 0
                              Assert.True(TreezToQBMethodHelper.qbconn.isValidQBConnection(TreezToQBMethodHelper.connInfo))
                              window.Close()
                              Assert.False(TreezToQBMethodHelper.qbconn.isValidQBConnection(TreezToQBMethodHelper.connInfo))
                              Assert.Equal("", TreezToQBMethodHelper.ActiveQBFileAndPath)
                          End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' With the Cash Drop tab shown, the store is updated and chosen again: an account picked in an existing row, and a row
    ''' added through the grid's new row (its name typed, its account picked), reach the store, and Update saves both with
    ''' their ListIDs.
    ''' </summary>
    <Fact>
    Public Sub CashDropEditsAfterUpdateAndChoosingTheStoreAgainAreSaved()
        Using run As New Run()
            Dim safe = Run.ListID("Account", "Safe")
            Dim checking = Run.ListID("Account", "Checking")
            InWindow(run, Sub(window)
                              Go(window, "POS Entity")
                              window.lbEntity.SelectedIndex = 0
                              window.tcEntity.SelectedTab = window.tcEntityCashDrop
                              Dim grid = window.dgvDropXref
                              Assert.Empty(Dialogs(Sub() window.btnEntityAddUpdate.PerformClick()))
                              window.lbEntity.SelectedIndex = 0
                              PickInCell(grid.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells(0).Value) = "Register 2").Cells(1), safe)
                              Dim added = grid.NewRowIndex
                              grid.CurrentCell = grid.Rows(added).Cells(0)
                              grid.BeginEdit(True)
                              grid.EditingControl.Text = "Register 12"
                              PickInCell(grid.Rows(added).Cells(1), checking)
                              Assert.Empty(Dialogs(Sub() window.btnEntityAddUpdate.PerformClick()))
                          End Sub)
            Dim saved = run.SavedStore(Downtown).CashDropXref
            Assert.Equal({safe, checking}, {"Register 2", "Register 12"}.Select(Function(n) saved.Single(Function(x) x.TreezValue = n).QBListID))
        End Using
    End Sub

    ''' <summary>A Cash Drop account cell whose editor is opened and left without a choice keeps its account, though another
    ''' account was picked in the grid before.</summary>
    <Fact>
    Public Sub AccountCellOpenedAndLeftKeepsItsAccount()
        Using run As New Run()
            InWindow(run, Sub(window)
                              Go(window, "POS Entity")
                              window.lbEntity.SelectedIndex = 0
                              window.tcEntity.SelectedTab = window.tcEntityCashDrop
                              Dim grid = window.dgvDropXref
                              Dim cell = Function(name As String) grid.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells(0).Value) = name).Cells(1)
                              PickInCell(cell("Register 1"), Run.ListID("Account", "Checking"))
                              grid.CurrentCell = cell("Safe")
                              grid.BeginEdit(True)
                              window.tcEntity.SelectedTab = window.tcEntityInvAdjust
                              Assert.Equal(Run.ListID("Account", "Safe"), window.currentEntity.CashDropXref.Single(Function(x) x.TreezValue = "Safe").QBListID)
                          End Sub)
        End Using
    End Sub

    ''' <summary>Before any store has been shown, the settings tree takes the focus and the window closes from the General
    ''' page, with no error.</summary>
    <Fact>
    Public Sub ClosesBeforeAStoreIsChosen()
        Dim errors As New List(Of Exception)
        Dim record As Threading.ThreadExceptionEventHandler = Sub(sender, e) errors.Add(e.Exception)
        Using run As New Run()
            InWindow(run, Sub(window)
                              window.tvSettings.Select()
                              Go(window, "General")
                              AddHandler Application.ThreadException, record
                              window.Close()
                              RemoveHandler Application.ThreadException, record
                              Assert.Empty(errors)
                              Assert.True(window.IsDisposed)
                          End Sub)
        End Using
    End Sub

    ''' <summary>With no shared folder set up yet, the start opens the settings window with its General page alone.</summary>
    <Fact>
    Public Sub IncompleteSetupOpensTheSettingsWithTheGeneralPageAlone()
        Using run As New Run()
            Global.Treez2QBD.My.MySettings.Default.CommonDataFolder = ""
            Dim pages As List(Of String) = Nothing
            Dim shown = Dialogs(Sub() run.OpenMain(), Sub(dialog) pages = CType(dialog, TreezToQBSettingsTree).tvSettings.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToList())
            Assert.Equal({"Incomplete Setup: The setup process is incomplete. Do you want to complete the setup?", "Treez To QuickBooks Desktop Settings"}, shown)
            Assert.Equal({"General"}, pages)
        End Using
    End Sub
#End Region

#Region "Rules"
    ''' <summary>
    ''' Update in the product map (after Refresh adds the missing product types) and in the payment map (with a saved
    ''' row without its payment item) refuses a row left at &lt;Not Selected&gt;, with its message.
    ''' </summary>
    <Fact>
    Public Sub MapRowLeftAtNotSelectedIsRefused()
        Using run As New Run(Sub(s) s.TreezEntitySettings(0).PaymentItemXref(0).QBPaymentItemListID = "")
            InWindow(run, Sub(window)
                              Go(window, "POS Entity")
                              window.lbEntity.SelectedIndex = 0
                              Using products As New ProductItemMap, payments As New PaymentItemMap
                                  products.LoadSettings(window)
                                  payments.LoadSettings(window)
                                  products.Show()
                                  payments.Show()
                                  products.btnRefresh.PerformClick()
                                  Assert.Equal({": QuickBooks Item, Inventory Asset, and Cost of Goods Sold accounts must be selected"}, Dialogs(Sub() products.btnUpdate.PerformClick()))
                                  Assert.Equal({": QuickBooks Payment Item, Deposit Account, and Offset Item must be selected"}, Dialogs(Sub() payments.btnUpdate.PerformClick()))
                                  Assert.True(products.Visible And payments.Visible)
                              End Using
                          End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' Save refuses a log retention that is not a whole number above 0 and a shared folder that is empty or missing,
    ''' each with its message, and writes nothing; a good one is saved. Browsing for the folder and cancelling keeps the
    ''' folder shown. A new store beyond the licence's store count is refused when its name is left.
    ''' </summary>
    <Fact>
    Public Sub RefusedFolderRetentionAndStoreBeyondTheLicence()
        Using run As New Run()
            Dim settingsFile = Path.Combine(run.Folder, TreezToQBMethodHelper.QBApp & ".XML")
            TreezToQBMethodHelper.zalrovioLogin.MaxDatabaseLicense = 2
            InWindow(run, Sub(window)
                              Dim written = File.ReadAllText(settingsFile)
                              Go(window, "General")
                              For Each retention In {"0", "2.5"}
                                  window.txtLogRetention.Text = retention
                                  Assert.Equal({": Please correct the following validation issues:" & vbLf & vbLf & "Log Retention Days must be " & If(retention = "0", "greater than zero.", "a positive integer.")},
                                               Dialogs(Sub() window.btnSave.PerformClick()))
                              Next
                              Assert.Equal(written, File.ReadAllText(settingsFile))
                              window.txtLogRetention.Text = "45"
                              Assert.Empty(Dialogs(Sub() window.btnSave.PerformClick()))
                              Assert.Equal(45, New AppSettings(run.Folder).LogFileRetention)

                              Go(window, "POS Entity")
                              window.txtEntityName.Text = "Green Leaf Midtown"
                              Dim refused = Dialogs(Sub() Leave(window, window.txtEntityName, window.txtAPIStoreId))
                              Assert.Equal("Max Store Limit: Your account allows a maximum of 2 stores." & vbLf & "There are currently 2 stores set up.", String.Join(vbLf, refused.Single().Split({vbLf}, StringSplitOptions.None).Take(2)))
                              Assert.Equal({"", "False"}, {window.txtEntityName.Text, window.btnEntityAddUpdate.Enabled.ToString})

                              Go(window, "General")
                              Assert.Single(Dialogs(Sub() window.btnBrowseSharedFolder.PerformClick()))
                              Assert.Equal(run.Folder, window.txtSharedFolder.Text)
                              written = File.ReadAllText(settingsFile)
                              For Each folder In {"", Path.Combine(run.Folder, "missing")}
                                  window.txtSharedFolder.Text = folder
                                  Assert.Equal({": Please correct the following validation issues:" & vbLf & vbLf & "Shared Folder " & If(folder = "", "cannot be blank.", "name is invalid.")},
                                               Dialogs(Sub() window.btnSave.PerformClick()))
                              Next
                              Assert.Equal(written, File.ReadAllText(settingsFile))
                              Assert.Equal(run.Folder, Global.Treez2QBD.My.MySettings.Default.CommonDataFolder)
                          End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' A store name pasted with a word processor's line break (a vertical tab, which XML cannot hold) fails the save with
    ''' its message, and the settings file keeps what it held.
    ''' </summary>
    <Fact>
    Public Sub FailedSaveKeepsTheSettingsFile()
        Using run As New Run()
            Dim settingsFile = Path.Combine(run.Folder, TreezToQBMethodHelper.QBApp & ".XML")
            Dim written = File.ReadAllText(settingsFile)
            InWindow(run, Sub(window)
                              Go(window, "POS Entity")
                              window.lbEntity.SelectedIndex = 0
                              window.txtEntityName.Text = "Green Leaf" & vbVerticalTab & "Downtown"
                              Assert.Equal({"Settings File Save Error: Error saving the updated Settings data"}, Dialogs(Sub() window.btnEntityAddUpdate.PerformClick()))
                          End Sub)
            Assert.Equal(written, File.ReadAllText(settingsFile))
        End Using
    End Sub

    ''' <summary>
    ''' Refresh on the Cash Drop tab adds each from/to name of the store's cash drawers and movements in the Treez data
    ''' that the grid lacks (a name differing only in case is not added again), with no account; the rows already
    ''' mapped keep theirs.
    ''' </summary>
    <Fact>
    Public Sub CashDropRefreshAddsTheMissingTreezNames()
        Using run As New Run(Sub(s)
                                 With s.TreezEntitySettings(0).CashDropXref
                                     .RemoveAll(Function(x) x.TreezValue = "Petty Cash" OrElse x.TreezValue = "Armored Car")
                                     .Find(Function(x) x.TreezValue = "Safe").TreezValue = "SAFE"
                                 End With
                             End Sub)
            Dim kept = run.Settings.TreezEntitySettings(0).CashDropXref
            Dim data = JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Treez", "store101.json")))
            Dim names = data("cashDrawers").Values(Of String)().Concat(data("cashMovements").SelectMany(Function(m) {m.Value(Of String)("from"), m.Value(Of String)("to")})).Distinct()
            Dim expected = names.Where(Function(n) Not kept.Exists(Function(x) x.TreezValue.ToUpper = n.ToUpper)).Select(Function(n) n & "|").
                Concat(Rows(kept, "TreezValue", "QBListID")).OrderBy(Function(s) s)
            InWindow(run, Sub(window)
                              Go(window, "POS Entity")
                              window.lbEntity.SelectedIndex = 0
                              window.tcEntity.SelectedTab = window.tcEntityCashDrop
                              Assert.Equal({"Cash Movement: Treez Cash Movement From/To Accounts refresh is compelted."}, Dialogs(Sub() window.btnCashDropRefresh.PerformClick()))
                              Assert.Equal(expected, Grid(window.dgvDropXref))
                              Assert.Equal(expected, Rows(window.currentEntity.CashDropXref, "TreezValue", "QBListID"))
                          End Sub)
        End Using
    End Sub
#End Region

#Region "Map windows"
    Private Shared Sub MapProducts(dialog As Form)
        Dim map = CType(dialog, ProductItemMap)
        Dim sample = Run.SampleSettings("").TreezEntitySettings(0).ProductXref
        Dialogs(Sub() map.btnRefresh.PerformClick())
        For Each row In map.dgvProductMap.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).ToList()
            Dim x = sample.Find(Function(p) p.TreezValue = row.Cells(0).Value.ToString)
            If x Is Nothing Then
                map.dgvProductMap.Rows.Remove(row)
            Else
                PickInCell(row.Cells("QB Item"), x.QBItemListID)
                PickInCell(row.Cells("QB Inventory Asset"), x.QBInventoryAssetListID)
                row.Cells("QB Cost of Goods Sold").Value = x.QBCostOfGoodsSoldListID ' hidden with the breakout
                PickInCell(row.Cells("QB COGS Adult"), x.QBCOGSAdultListID)
                PickInCell(row.Cells("QB COGS Medical"), x.QBCOGSMedicalListID)
                PickInCell(row.Cells("QB COGS 3rd Party"), x.QBCOGS3rdPartyListID)
            End If
        Next
        map.btnUpdate.PerformClick()
    End Sub

    Private Shared Sub MapPayments(dialog As Form)
        Dim map = CType(dialog, PaymentItemMap)
        Dim sample = Run.SampleSettings("").TreezEntitySettings(0).PaymentItemXref
        map.dtStartDate.Value = #11/2/2026#
        map.txtDaysForward.Text = "4"
        Dialogs(Sub() map.btnRefresh.PerformClick())
        For Each row In map.dgvPaymentItemMap.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow)
            Dim x = sample.Find(Function(p) p.TreezValue = row.Cells(0).Value.ToString)
            PickInCell(row.Cells("QB Payment Item"), x.QBPaymentItemListID)
            PickInCell(row.Cells("QB CM Offset Item"), x.QBPaymentOffsetListID)
            PickInCell(row.Cells("QB Fee Item"), x.QBProcessorFeeItemListID)
            row.Cells("Deposit Cutoff").Value = x.DepositCutoff
        Next
        map.btnUpdate.PerformClick()
    End Sub

    Private Shared Sub MapTaxes(dialog As Form)
        Dim map = CType(dialog, TaxItemMap)
        Dim sample = Run.SampleSettings("").TreezEntitySettings(0)
        map.dtStartDate.Value = #11/2/2026#
        Dialogs(Sub() map.btnRefresh.PerformClick())
        For Each row In map.dgvTaxItemMap.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow)
            PickInCell(row.Cells("QB Tax Item"), sample.TaxItemXref.Find(Function(t) t.TreezValue = row.Cells(0).Value.ToString).QBListID)
        Next
        map.cmbALExciseTaxItem.SelectedValue = sample.QBExciseALTaxItemID
        map.btnUpdate.PerformClick()
    End Sub
#End Region

#Region "Map window lists and rows"
    ''' <summary>
    ''' On a company file without payment, other-charge or non-inventory items, the three map windows open on the
    ''' store with &lt;Not Selected&gt; as the only choice of those lists.
    ''' </summary>
    <Fact>
    Public Sub MapsOpenOnACompanyFileWithoutTheirItems()
        Using run As New Run()
            KeepItems(run)
            InMaps(run, Sub(window, products, payments, taxes)
                            Assert.Equal({"<Not Selected>"}, Choices(products.dgvProductMap.Rows(0).Cells("QB Item")))
                            For Each column In {"QB Payment Item", "QB CM Offset Item", "QB Fee Item"}
                                Assert.Equal({"<Not Selected>"}, Choices(payments.dgvPaymentItemMap.Rows(0).Cells(column)))
                            Next
                            Assert.Equal({"<Not Selected>"}, Choices(taxes.dgvTaxItemMap.Rows(0).Cells("QB Tax Item")))
                        End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' On a company file with one item of each of those kinds, the maps offer &lt;Not Selected&gt; before it, and the
    ''' tax map saves that item as the store's arms-length excise item.
    ''' </summary>
    <Fact>
    Public Sub MapsOfferNotSelectedBeforeTheOnlyItem()
        Using run As New Run(Sub(s) s.TreezEntitySettings(0).TaxItemXref.RemoveAll(Function(x) Not x.IsALExciseTax))
            KeepItems(run, "Cash Payment", "Flower", "Excise Tax")
            InMaps(run, Sub(window, products, payments, taxes)
                            Assert.Equal({"<Not Selected>", "Flower"}, Choices(products.dgvProductMap.Rows(0).Cells("QB Item")))
                            Assert.Equal({"<Not Selected>", "Cash Payment"}, Choices(payments.dgvPaymentItemMap.Rows(0).Cells("QB Payment Item")))
                            Assert.Equal({"<Not Selected>", "Excise Tax"}, Choices(taxes.dgvTaxItemMap.Rows(0).Cells("QB Tax Item")))
                            Assert.Empty(Dialogs(Sub() taxes.btnUpdate.PerformClick()))
                            Assert.Equal(Run.ListID("ItemOtherCharge", "Excise Tax"), window.currentEntity.QBExciseALTaxItemID)
                        End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' A row added in the product map with its item and accounts picked but no product type is refused on Update, with
    ''' its message.
    ''' </summary>
    <Fact>
    Public Sub ProductRowWithoutItsTypeIsRefused()
        Using run As New Run()
            Dim flower = run.Settings.TreezEntitySettings(0).ProductXref(0)
            InMaps(run, Sub(window, products, payments, taxes)
                            Dim added = products.dgvProductMap.Rows(products.dgvProductMap.NewRowIndex)
                            PickInCell(added.Cells("QB Item"), flower.QBItemListID)
                            PickInCell(added.Cells("QB Inventory Asset"), flower.QBInventoryAssetListID)
                            For Each column In {"QB COGS Adult", "QB COGS Medical", "QB COGS 3rd Party"}
                                PickInCell(added.Cells(column), flower.QBCOGSAdultListID)
                            Next
                            Assert.Equal({": The Treez Product Type cannot be blank"}, Dialogs(Sub() products.btnUpdate.PerformClick()))
                            Assert.True(products.Visible)
                        End Sub)
        End Using
    End Sub

    ''' <summary>Leaves in the run's company file, of its payment, non-inventory and other-charge items, only the named ones.</summary>
    Private Shared Sub KeepItems(run As Run, ParamArray names As String())
        Dim company = XDocument.Load(run.CompanyFile)
        company.Root.Element("Lists").Elements().Where(Function(x) {"ItemPayment", "ItemNonInventory", "ItemOtherCharge"}.Contains(x.Name.LocalName) AndAlso
                                                           Not names.Contains(x.@Name)).Remove()
        company.Save(run.CompanyFile)
    End Sub

    ''' <summary>Opens the three map windows on the first store of the settings window and runs body on them.</summary>
    Private Shared Sub InMaps(run As Run, body As Action(Of TreezToQBSettingsTree, ProductItemMap, PaymentItemMap, TaxItemMap))
        InWindow(run, Sub(window)
                          Go(window, "POS Entity")
                          window.lbEntity.SelectedIndex = 0
                          Using products As New ProductItemMap, payments As New PaymentItemMap, taxes As New TaxItemMap
                              products.LoadSettings(window)
                              payments.LoadSettings(window)
                              taxes.LoadSettings(window)
                              products.Show()
                              payments.Show()
                              taxes.Show()
                              body(window, products, payments, taxes)
                          End Using
                      End Sub)
    End Sub

    ''' <summary>The texts a combo cell's editing combo offers.</summary>
    Private Shared Function Choices(cell As DataGridViewCell) As String()
        Dim grid = cell.DataGridView
        grid.CurrentCell = cell
        grid.BeginEdit(True)
        Dim combo = CType(grid.EditingControl, ComboBox)
        Dim texts = combo.Items.Cast(Of Object).Select(Function(x) combo.GetItemText(x)).ToArray()
        grid.CancelEdit()
        grid.EndEdit()
        Return texts
    End Function
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Opens the settings window as File &gt; Settings does, over the main window behind the licence check, with the
    ''' run's company file open in the QuickBooks stand-in; runs body on it, then disposes it.
    ''' </summary>
    Private Shared Sub InWindow(run As Run, body As Action(Of TreezToQBSettingsTree))
        Dim openFile = Environment.GetEnvironmentVariable(OpenFileVariable)
        Environment.SetEnvironmentVariable(OpenFileVariable, run.CompanyFile)
        Dim window As New TreezToQBSettingsTree
        Try
            run.OpenMain()
            window.LoadSettings("", True)
            window.Show()
            body(window)
        Finally
            window.Dispose()
            Environment.SetEnvironmentVariable(OpenFileVariable, openFile)
        End Try
    End Sub

    ''' <summary>Picks a page in the settings tree.</summary>
    Private Shared Sub Go(window As TreezToQBSettingsTree, page As String)
        window.tvSettings.SelectedNode = window.tvSettings.Nodes(0).Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = page)
    End Sub

    ''' <summary>Moves the focus into a control and on to the next, so its Leave/Validating/Validated run.</summary>
    Private Shared Sub Leave(window As Form, control As Control, nextControl As Control)
        window.Activate()
        control.Focus()
        Application.DoEvents()
        nextControl.Focus()
        Application.DoEvents()
    End Sub

    ''' <summary>Picks in each grid row the account the sample maps its Treez name to (matched ignoring case).</summary>
    Private Shared Sub SetAccounts(grid As DataGridView, map As List(Of TreezXref))
        For Each row In grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow)
            PickInCell(row.Cells(1), map.Find(Function(x) x.TreezValue.ToUpper = row.Cells(0).Value.ToString.ToUpper).QBListID)
        Next
    End Sub

    ''' <summary>Picks the item of a value in a combo cell as a user does: in the grid's editing combo, then ends the edit.</summary>
    Private Shared Sub PickInCell(cell As DataGridViewCell, value As String)
        Dim grid = cell.DataGridView
        grid.CurrentCell = cell
        grid.BeginEdit(True)
        CType(grid.EditingControl, ComboBox).SelectedValue = value
        grid.EndEdit()
    End Sub

    ''' <summary>"name|account" of each grid row, sorted.</summary>
    Private Shared Function Grid(view As DataGridView) As List(Of String)
        Return view.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells(0).Value.ToString & "|" & CStr(r.Cells(1).Value)).OrderBy(Function(s) s).ToList()
    End Function

    ''' <summary>The named properties of each item joined by "|" (amounts without trailing zeros), sorted.</summary>
    Private Shared Function Rows(Of T)(items As IEnumerable(Of T), ParamArray names As String()) As List(Of String)
        Dim text = Function(value As Object) If(TypeOf value Is Decimal, CDec(value).ToString("0.####"), CStr(value))
        Return items.Select(Function(x) String.Join("|", names.Select(Function(n) text(CallByName(x, n, CallType.Get))))).OrderBy(Function(s) s).ToList()
    End Function

    Private Shared Function Serialized(store As TreezEntity) As String
        Using writer As New StringWriter
            Dim serializer As New Xml.Serialization.XmlSerializer(GetType(TreezEntity))
            serializer.Serialize(writer, store)
            Return writer.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Runs an action while a timer answers each modal window it opens: a message box is answered Yes (or OK); any
    ''' other window is driven by drive, then closed if still open. Returns "title: text" of each message box and the
    ''' title of each other window, in the order they showed. Windows open before the call (a window that drive is
    ''' driving) are left alone.
    ''' </summary>
    Private Shared Function Dialogs(action As Action, Optional drive As Action(Of Form) = Nothing) As List(Of String)
        Dim shown As New List(Of String)
        Dim seen As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        Dim failure As Exception = Nothing
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each dialog In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal AndAlso f.Visible AndAlso Not seen.Contains(f)).ToList()
                                           seen.Add(dialog)
                                           ' Mono's message box keeps its text in this field.
                                           Dim text = dialog.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                                           If text IsNot Nothing Then
                                               shown.Add(dialog.Text & ": " & CStr(text.GetValue(dialog)))
                                               dialog.DialogResult = DialogResult.Yes
                                           Else
                                               shown.Add(dialog.Text)
                                               dialog.BeginInvoke(Sub()
                                                                      Try
                                                                          If drive IsNot Nothing Then drive(dialog)
                                                                      Catch ex As Exception
                                                                          failure = ex
                                                                      End Try
                                                                      If dialog.Visible Then dialog.Close()
                                                                  End Sub)
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        If failure IsNot Nothing Then Throw New Exception("A window failed: " & failure.Message, failure)
        Return shown
    End Function
#End Region

End Class

' Manages the store part of the settings form: editing one store's fields, adding, updating and
' deleting stores in entitySettingsList, and loading a store's QB file into the form's lists,
' combos and cross reference grids. Choosing a store in lbEntity puts two separate copies of it in
' currentEntity and initialEntity and fills the controls. It then runs the QB file handler, which
' opens the file and fills the QB controls. Add/Update validates currentEntity, puts it back into
' the name-sorted list, rebinds the list box, resets the form and saves. The shared initializing
' flag is set while code fills controls, so change handlers do not treat those changes as user
' edits. ResetEntity closes the QB connection and rebuilds blank current and initial entities from
' the cleared controls.
Imports System.IO
Imports System.Security.Cryptography
Imports QBSDKHelperV2
Imports System.Drawing
Imports System.Data.SqlClient
Imports Treez2QBD.TreezToQBMethodHelper
Imports Treez2QBD.TreezToQBClassHelper

Partial Public Class TreezToQBSettingsTree
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Keeps the buttons in step with the name box. Add/Update is enabled for any non-empty text,
    ''' including spaces only. The captions show Update/Reset only while a store is selected in
    ''' lbEntity.
    ''' </summary>
    Private Sub txtEntityName_TextChanged(sender As Object, e As EventArgs) Handles txtEntityName.TextChanged
        If String.IsNullOrEmpty(txtEntityName.Text) Then
            btnEntityAddUpdate.Enabled = False
        Else
            btnEntityAddUpdate.Enabled = True
        End If
        If lbEntity.SelectedIndex < 0 Then
            btnEntityAddUpdate.Text = "Add"
            btnEntityClear.Text = "Clear"
        Else
            btnEntityAddUpdate.Text = "Update"
            btnEntityClear.Text = "Reset"
        End If
        ' The trimmed name goes into currentEntity only for user typing. When ResetEntity or the
        ' selection handler sets the box, initializing is set, so the entity keeps the value they
        ' build.
        If Not initializing Then currentEntity.EntityName = txtEntityName.Text.Trim
    End Sub


    ''' <summary>
    ''' Checks the store licence limit when focus leaves the name box. Below the limit the button is
    ''' enabled. At or above it, only a new store (caption "Add") is refused. For example, with
    ''' maxDatabaseLicense 3 and 3 stores, 3 &lt; 3 fails, so the message shows, the button is
    ''' disabled and the form is reset. In Update mode at the limit nothing changes here.
    ''' </summary>
    Private Sub txtEntityName_Leave(sender As Object, e As EventArgs) Handles txtEntityName.Leave
        If txtEntityName.Text = "" Then
            btnEntityAddUpdate.Enabled = False
        Else
            'Check for Max Limit on number of entities  
            If appSettings.TreezEntitySettings.Count < maxDatabaseLicense Then
                atMaxEntity = False
                btnEntityAddUpdate.Enabled = True
            Else
                If btnEntityAddUpdate.Text = "Add" Then
                    atMaxEntity = True
                    Dim msg As String = "Your account allows a maximum of " & maxDatabaseLicense.ToString & " stores."
                    msg &= vbLf & "There are currently " & appSettings.TreezEntitySettings.Count.ToString & " stores set up."
                    msg &= vbLf & vbLf & "Changes to existing stores are disabled until the number" & vbLf & "of stores no longer exceeds the maximum allowed." & vbLf
                    msg &= vbLf & "Contact Fabrikam Software to add additional licensing."
                    MessageBox.Show(msg, "Max Store Limit")
                    btnEntityAddUpdate.Enabled = False
                    ResetEntity()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves currentEntity, which the change handlers have kept in step with the controls.
    ''' ValidateSettings returns the issue text, and empty means valid. If the user answers Yes, the
    ''' store is saved but marked partial. If the user answers No, msgTxt stays non-empty, so
    ''' nothing is saved and the form keeps its edits.
    ''' </summary>
    Private Sub btnEntityAddUpdate_Click(sender As Object, e As EventArgs) Handles btnEntityAddUpdate.Click
        Dim msgTxt As String = ValidateSettings("Entity")
        If String.IsNullOrEmpty(msgTxt) Then
            currentEntity.PartialEntityData = False
        Else
            If MessageBox.Show("Do you want to save the changes with these validation issues:" & vbLf & vbLf & msgTxt, "Validation Issues", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                currentEntity.PartialEntityData = True
                msgTxt = ""
            End If
        End If
        If String.IsNullOrEmpty(msgTxt) Then
            ' An update is a remove plus an add. lbEntity is bound straight to entitySettingsList,
            ' so its selected index is the entry's index in that list.
            If btnEntityAddUpdate.Text = "Update" Then
                entitySettingsList.RemoveAt(lbEntity.SelectedIndex)
            End If
            ' Only stores that have never been saved lack an Id. Existing stores keep theirs, so
            ' their identity survives renames and re-sorting.
            If currentEntity.Id Is Nothing OrElse currentEntity.Id = Guid.Empty Then
                currentEntity.Id = Guid.NewGuid
            End If
            entitySettingsList.Add(currentEntity)
            ' After the sort, the old selected index no longer points at the same store. The list
            ' box is therefore rebound and the form reset before the settings are written.
            entitySettingsList.Sort(Function(x, y) x.EntityName.CompareTo(y.EntityName))
            ResetEntityListbox()
            ResetEntity()
            SaveSettings()
        End If
    End Sub

    ''' <summary>
    ''' Clear and Reset both do a full reset. Reset does not reload the selected store, so the user
    ''' has to choose it again.
    ''' </summary>
    Private Sub btnEntityClear_Click(sender As Object, e As EventArgs) Handles btnEntityClear.Click
        ResetEntity()
    End Sub

    ''' <summary>
    ''' Returns the form to a blank new store. initializing stays set until every control is
    ''' cleared, so handlers fired along the way do not write into currentEntity. The QB connection
    ''' is closed first, and the map links stay disabled until a file is loaded again.
    ''' </summary>
    Private Sub ResetEntity()
        initializing = True
        CloseQBFile()
        lblQBFileStatus.Text = "Not Connected"
        lblQBFileStatus.Refresh()
        lnkMapProducts.Enabled = False
        lnkMapPayments.Enabled = False
        lnkMapTaxes.Enabled = False

        lblEntityID.Text = ""
        txtEntityName.Text = ""
        cbExciseInCOGS.Checked = False
        cbExcludeBills.Checked = False
        cbExcludeCashMovement.Checked = False
        cbExcludeInvAdjust.Checked = False
        cbShowDiscount.Checked = False
        txtProcessBuffer.Text = "0"

        txtAPIClientID.Text = ""
        txtAPIClientSecret.Text = ""
        txtAPIStoreId.Text = ""
        btnTestAPIConnection.Visible = False

        ' The discount, return and medical grouping controls are hidden to match their cleared
        ' check boxes.
        lblDiscountItem.Visible = cbShowDiscount.Checked
        cmbDiscountItem.Visible = cbShowDiscount.Checked
        cbShowReturn.Checked = False
        lblReturnItem.Visible = cbShowReturn.Checked
        cmbReturnItem.Visible = cbShowReturn.Checked

        cbBreakoutAdultMedical.Checked = False
        lblMedicalGroupBy.Visible = cbBreakoutAdultMedical.Checked
        lblGroupMed3rdParty.Visible = cbBreakoutAdultMedical.Checked
        cmbGroupAdultMedicalBy.Visible = cbBreakoutAdultMedical.Checked
        cmbGroupMedicalThirdParty.Visible = cbBreakoutAdultMedical.Checked

        lbEntity.SelectedIndex = -1
        ' Under Mono a bound list box cleared from any but its first entry moves to the first;
        ' cleared again, it holds.
        lbEntity.SelectedIndex = -1
        ' Records the cleared selection (-1) as the last index.
        lbEntityLastIndex = lbEntity.SelectedIndex
        ' Defaults are the first store type and the first QB file entry. All five process dates go
        ' back to defaultProcessDate.
        cmbEntityType.SelectedIndex = 0
        cmbEntityQBFile.SelectedIndex = 0
        dtReceiptLastProcessed.Value = defaultProcessDate
        dtBillLastProcessed.Value = defaultProcessDate
        dtBillCreditLastProcessed.Value = defaultProcessDate
        dtDropLastProcessed.Value = defaultProcessDate
        dtInvAdjustProcessed.Value = defaultProcessDate
        cbAutomatedProcess.Checked = False
        btnEntityAddUpdate.Text = "Add"
        btnEntityClear.Text = "Clear"
        btnEntityDelete.Enabled = False

        'Product Mapping 
        ClearComboBox(cmbSalesRecCustomer)
        ClearComboBox(cmbQBClass)

        'Payment Mapping
        ClearComboBox(cmbPointsAccount)
        ClearComboBox(cmbCardFeesItem)
        ClearComboBox(cmbTipItem)
        ClearComboBox(cmbSubtotalItem)
        ClearComboBox(cmbTotalSalesOffestItem)
        ClearComboBox(cmbDiscountItem)

        'Tax Mapping 
        ClearComboBox(cmbReturnItem)

        'Bill processing 
        ClearComboBox(cmbBillAPAccount)
        ClearComboBox(cmbBillExciseCOGSAccount)
        ClearComboBox(cmbBillNonProductOffsetAccount)

        'Vendor Credit Processing
        ClearComboBox(cmbDropClearingAccount)

        cbBillTreezPORefNum.Checked = False
        cbReducedBillFilter.Checked = False
        cbReducedVendorCreditFilter.Checked = False
        cbBillUseVendorMap.Checked = False
        ' The vendor grid is hidden while the vendor map option is off.
        lblVendorXref.Visible = cbBillUseVendorMap.Checked
        dgvVendorXref.Visible = cbBillUseVendorMap.Checked

        'Cash Drop Processing 
        cbCashDropSummary.Checked = False
        ' Columns are cleared first, so the Count check below is always true and the grid is
        ' rebuilt empty. Under Mono a grid whose current cell is on its new row gets no new row
        ' once its columns are rebuilt (the setup's Rows(0) then throws), so the cell is left first.
        dgvDropXref.CurrentCell = Nothing
        dgvDropXref.Columns.Clear()
        dgvDropXref.DataSource = Nothing
        ' The new empty account list is what SetupCashDropXrefGrid sees, so the grid offers no QB
        ' accounts until a file is loaded.
        qbCashDropAccountList = Nothing
        qbCashDropAccountList = New List(Of QBSDKHelper.Account)
        If dgvDropXref.Columns.Count < 1 Then Call SetupCashDropXrefGrid()

        'InvAdjust Processing 
        ClearComboBox(cmbInvAdjustExciseTaxAdjustment)
        ' Rebuilt the same way as the cash drop grid, with an empty account list.
        dgvInvAdjustXref.CurrentCell = Nothing
        dgvInvAdjustXref.Columns.Clear()
        dgvInvAdjustXref.DataSource = Nothing
        qbInvAdjustAccountList = Nothing
        qbInvAdjustAccountList = New List(Of QBSDKHelper.Account)
        If dgvInvAdjustXref.Columns.Count < 1 Then Call SetupInvAdjustXrefGrid()

        'Vendor Grid 
        dgvVendorXref.Columns.Clear()
        dgvVendorXref.DataSource = Nothing
        qbVendorList = Nothing
        qbVendorList = New List(Of QBSDKHelper.Vendor)
        If dgvVendorXref.Columns.Count < 1 Then Call SetupVendorXrefGrid()

        ' Replaces every QB list field with a new empty list, including the three just renewed
        ' above.
        Call EmptyLists()
        initializing = False
        ' Both entities come from the cleared controls but are separate objects.
        ' SetEntityFromEntry does not fill the product, payment or tax cross references, so each
        ' entity gets its own empty list here.
        currentEntity = SetEntityFromEntry()
        initialEntity = SetEntityFromEntry()
        currentEntity.ProductXref = New List(Of ProductXref)
        initialEntity.ProductXref = New List(Of ProductXref)
        currentEntity.PaymentItemXref = New List(Of PaymentXref)
        initialEntity.PaymentItemXref = New List(Of PaymentXref)
        currentEntity.TaxItemXref = New List(Of TreezXref)
        initialEntity.TaxItemXref = New List(Of TreezXref)
        txtEntityName.SelectAll()
        txtEntityName.Focus()
    End Sub

    ''' <summary>
    ''' Shows a red closing status, then closes qbconn if one exists. The field itself is kept, and
    ''' UpdateQBControls replaces it with a new connection. The company object and the active path
    ''' are cleared. With no active path, GetFileName returns an empty name.
    ''' </summary>
    Private Sub CloseQBFile()
        lblQBFileStatus.ForeColor = Color.Red
        lblQBFileStatus.Text = "Closing Connection to " & Path.GetFileName(ActiveQBFileAndPath)
        lblQBFileStatus.Refresh()
        If qbconn IsNot Nothing Then
            WaitCursor()
            qbconn.Close()
            RegularCursor()
        End If
        qbComp = Nothing
        ActiveQBFileAndPath = ""
    End Sub

    ''' <summary>
    ''' Opens the store's QB file (currentEntity.QBFullFileName), fills the QB lists from it, binds
    ''' the store's combos with its saved IDs selected and rebuilds the three cross reference grids.
    ''' With no file, or one that does not open, the lists stay empty and qbconn is left unopened.
    ''' </summary>
    Private Sub UpdateQBControls()
        ' Keeps the caller's flag and restores it at the end. While binding, combos raise change
        ' events that must not count as edits.
        Dim hold As Boolean = initializing
        initializing = True
        EmptyLists()
        ' These locals start empty. With no file, a failed check or an exception, every combo
        ' below is bound to an empty list and so is cleared.
        Dim otherCharges As New List(Of QBSDKHelper.ItemOtherCharge)
        Dim apAccounts As New List(Of QBSDKHelper.Account)
        Dim cogsAccounts As New List(Of QBSDKHelper.Account)
        Dim expenseAccounts As New List(Of QBSDKHelper.Account)
        Dim cashAccounts As New List(Of QBSDKHelper.Account)

        ' A session still open on the same file is closed first, so each change holds one session.
        If qbconn IsNot Nothing Then qbconn.Close()
        qbconn = New QBSDKHelper.QBConnection
        If Not String.IsNullOrEmpty(currentEntity.QBFullFileName) Then
            lblQBFileStatus.ForeColor = Color.Red
            lblQBFileStatus.Text = "Connecting to " & Path.GetFileName(currentEntity.QBFullFileName)
            lblQBFileStatus.Refresh()
            WaitCursor()
            ' connInfo is a shared form field. It carries the "use open file" option and this
            ' store's path into Open and the validity check.
            connInfo.UseCurrentOpenQBFile = useCurrentOpenQBFile
            connInfo.QbFileAndPath = currentEntity.QBFullFileName
            Try
                qbconn.Open(connInfo)
                ' Open can return without error and still leave no valid connection. In that case
                ' the lists stay empty and the status shows not connected.
                If qbconn.isValidQBConnection(connInfo) Then
                    qbCustomerList = GetCustomerList()
                    qbClassList = GetClassList()
                    otherCharges = GetItemOtherChargeList()
                    qbPaymentItemList = GetItemPaymentList()
                    qbSubtotalItemList = GetItemSubtotalList()
                    qbDiscountItemList = GetItemDiscountList()
                    qbNonInventoryItemList = GetItemNonInventoryList()
                    qbVendorList = GetVendorList()
                    apAccounts = AccountsOfType(QBSDKHelper.AccountType.AccountsPayable)
                    cogsAccounts = AccountsOfType(QBSDKHelper.AccountType.CostOfGoodsSold)
                    ' Expense offsets may use COGS, Expense or Other Expense accounts. Cash
                    ' accounts cover Bank and Other Current Asset.
                    expenseAccounts = AccountsOfType(QBSDKHelper.AccountType.CostOfGoodsSold, QBSDKHelper.AccountType.Expense, QBSDKHelper.AccountType.OtherExpense)
                    cashAccounts = AccountsOfType(QBSDKHelper.AccountType.Bank, QBSDKHelper.AccountType.OtherCurrentAsset)
                    qbInvAssetAccountList = AccountsOfType(QBSDKHelper.AccountType.OtherCurrentAsset)
                    lblQBFileStatus.ForeColor = Color.Green
                    ' Shows the file name the connection reports, not the path that was requested.
                    lblQBFileStatus.Text = Path.GetFileName(qbconn.CurrentQBCompanyFileName)
                Else
                    lblQBFileStatus.Text = "Not connected to QuickBooks"
                End If
            Catch ex As Exception
                ' If a call fails partway, lists already fetched (for example customers) keep
                ' their data, and later lists stay empty.
                lblQBFileStatus.Text = "Not connected to QuickBooks"
                MessageBox.Show("Cannot open the selected QuickBooks file." & vbLf & vbLf & ex.Message, "File Open Error")
            End Try
            RegularCursor()
            lblQBFileStatus.Refresh()
        End If

        ' Every list gets its own copy: two controls bound to one list would share its current
        ' item, and the map windows insert their own placeholder into theirs.
        qbTaxItemList = New List(Of QBSDKHelper.ItemOtherCharge)(otherCharges)
        qbPaymentOffsetItemList = New List(Of QBSDKHelper.ItemOtherCharge)(otherCharges)
        qbProcessorFeesItemList = New List(Of QBSDKHelper.ItemOtherCharge)(otherCharges)
        qbCOGSAccountList = New List(Of QBSDKHelper.Account)(cogsAccounts)
        qbCOGSAdultAccountList = New List(Of QBSDKHelper.Account)(cogsAccounts)
        qbCOGSMedicalAccountList = New List(Of QBSDKHelper.Account)(cogsAccounts)
        qbCOGS3rdPartyAccountList = New List(Of QBSDKHelper.Account)(cogsAccounts)
        qbCashDropAccountList = New List(Of QBSDKHelper.Account)(cashAccounts)
        qbInvAdjustAccountList = New List(Of QBSDKHelper.Account)(expenseAccounts)

        ' Each combo gets back a sorted copy with a placeholder, and that copy is stored in the
        ' form's list field. Several combos share otherCharges, but each still gets its own copy.
        qbCustomerList = BindQBComboBox(cmbSalesRecCustomer, qbCustomerList, "FullName", currentEntity.QBReceiptCustomerItemID)
        qbClassList = BindQBComboBox(cmbQBClass, qbClassList, "FullName", currentEntity.QBClassID)
        qbPointsItemList = BindQBComboBox(cmbPointsAccount, otherCharges, "FullName", currentEntity.QBPointsItemID)
        qbNonInvCardFeesItemList = BindQBComboBox(cmbCardFeesItem, otherCharges, "FullName", currentEntity.QBNonInvFeesItemID)
        qbTipItemList = BindQBComboBox(cmbTipItem, otherCharges, "FullName", currentEntity.QBTipItemID)
        ' Subtotal items are shown and sorted by Name rather than FullName.
        qbSubtotalItemList = BindQBComboBox(cmbSubtotalItem, qbSubtotalItemList, "Name", currentEntity.QBSubtotalItemID)
        qbTotalSalesOffsetItemList = BindQBComboBox(cmbTotalSalesOffestItem, otherCharges, "FullName", currentEntity.QBTotalSalesOffsetItemID)
        qbDiscountItemList = BindQBComboBox(cmbDiscountItem, qbDiscountItemList, "FullName", currentEntity.QBDiscountItemID)
        qbReturnItemList = BindQBComboBox(cmbReturnItem, otherCharges, "FullName", currentEntity.QBReturnItemID)
        qbBillAPAccountList = BindQBComboBox(cmbBillAPAccount, apAccounts, "AccountNumberName", currentEntity.QBBillAPAccountID)
        qbBillExciseCOGSAccountList = BindQBComboBox(cmbBillExciseCOGSAccount, cogsAccounts, "AccountNumberName", currentEntity.QBBillExciseCOGSAccountID)
        qbBillNonProductOffsetList = BindQBComboBox(cmbBillNonProductOffsetAccount, expenseAccounts, "AccountNumberName", currentEntity.QBBillNonProductOffsetAccountID)
        qbDropClearingAccountList = BindQBComboBox(cmbDropClearingAccount, cashAccounts, "AccountNumberName", currentEntity.QBDropClearingAccountID)
        qbExciseTaxAdjustmentAccountList = BindQBComboBox(cmbInvAdjustExciseTaxAdjustment, expenseAccounts, "AccountNumberName", currentEntity.QBInvAdjustExciseTaxAdjustAccountID)

        ' The DataSource is cleared first, so binding the same list object again reloads its
        ' entries.
        cmbGroupAdultMedicalBy.DataSource = Nothing
        cmbGroupAdultMedicalBy.DataSource = TreezAdultMedicalGroupByList
        ' If no grouping is saved, IndexOf looks for "". If the list has no "", the index is -1
        ' and the combo shows no selection, which SetEntityFromEntry saves as "".
        cmbGroupAdultMedicalBy.SelectedIndex = TreezAdultMedicalGroupByList.IndexOf(If(currentEntity.GroupAdultMedicalBy, ""))
        cmbGroupMedicalThirdParty.DataSource = Nothing
        cmbGroupMedicalThirdParty.DataSource = TreezAdultMedicalTypesList
        cmbGroupMedicalThirdParty.SelectedIndex = TreezAdultMedicalTypesList.IndexOf(If(currentEntity.GroupMedicalThirdPartyBy, ""))

        ' The grids are rebuilt as ResetEntity builds them, now with this file's accounts and vendors.
        dgvDropXref.CurrentCell = Nothing
        dgvDropXref.Columns.Clear()
        SetupCashDropXrefGrid()
        dgvInvAdjustXref.CurrentCell = Nothing
        dgvInvAdjustXref.Columns.Clear()
        SetupInvAdjustXrefGrid()
        dgvVendorXref.Columns.Clear()
        SetupVendorXrefGrid()
        ' Restores the caller's flag, not simply False, so a caller still setting up stays in init
        ' mode.
        initializing = hold
    End Sub

    ''' <summary>
    ''' Fetches accounts of every given type in one call, as in AccountsOfType(Bank,
    ''' OtherCurrentAsset).
    ''' </summary>
    Private Function AccountsOfType(ParamArray accountTypes() As QBSDKHelper.AccountType) As List(Of QBSDKHelper.Account)
        Return GetAccountList(accountTypeList:=accountTypes.ToList)
    End Function

    ''' <summary>
    ''' Binds a combo to a sorted copy of items, with a "&lt;Not Selected&gt;" entry (ListID "")
    ''' first, as the grids do, and selects selectedID or else that entry. No items: an empty combo.
    ''' Returns the copy, so the form's list field holds what the combo shows.
    ''' </summary>
    Private Function BindQBComboBox(Of T As New)(cmb As ComboBox, items As List(Of T), displayMember As String, selectedID As String) As List(Of T)
        ' Copies the items first, so the sort and the placeholder insert never change the caller's
        ' list. This matters because otherCharges is bound to several combos.
        Dim bound As New List(Of T)(items)
        ' With nothing to offer, the combo is emptied as ResetEntity empties it.
        If bound.Count = 0 Then
            ClearComboBox(cmb)
            Return bound
        End If
        ' Sorts by the display property, read late-bound by name, so one routine serves customers,
        ' classes, items and accounts.
        bound.Sort(Function(x, y) String.Compare(CStr(CallByName(x, displayMember, CallType.Get)), CStr(CallByName(y, displayMember, CallType.Get))))
        ' Name is set as well, because ValidateEntity reads SelectedItem.Name.
        Dim notSelected As Object = New T
        notSelected.ListID = ""
        notSelected.Name = "<Not Selected>"
        ' FullName is set only when it is the display member. Subtotal combos display Name.
        If displayMember <> "Name" Then notSelected.FullName = "<Not Selected>"
        bound.Insert(0, DirectCast(notSelected, T))
        ' Unbinds before setting the display and value members, so the old list is not re-read
        ' with the new members.
        cmb.DataSource = Nothing
        cmb.DisplayMember = displayMember
        cmb.ValueMember = "ListID"
        cmb.DataSource = bound
        ' SelectedValue is matched against ListID. A missing or Nothing ID, for example "X" with
        ' no such account, leaves the index at -1. The next line then picks the placeholder, which
        ' SetEntityFromEntry reads as "".
        cmb.SelectedValue = If(selectedID, "")
        If cmb.SelectedIndex < 0 Then cmb.SelectedIndex = 0
        Return bound
    End Function

    ''' <summary>
    ''' Empties a combo whether it is bound or not. While DataSource is set, WinForms refuses
    ''' changes to Items, so a bound combo is unbound first.
    ''' </summary>
    Private Sub ClearComboBox(ByRef comboBox As ComboBox)
        If comboBox.DataSource Is Nothing Then
            comboBox.Items.Clear()
        Else
            comboBox.DataSource = Nothing
            comboBox.Items.Add("")
            comboBox.Items.Clear()
        End If
        ' Mono keeps the last shown text in the edit box when the items go; Windows clears it.
        comboBox.Text = ""
    End Sub

    ''' <summary>
    ''' Gives every QB list field a new instance instead of clearing the old one. Controls still
    ''' bound to an old list are therefore not changed under them.
    ''' </summary>
    Private Sub EmptyLists()
        qbClassList = New List(Of QBSDKHelper.Class)
        qbCustomerList = New List(Of QBSDKHelper.Customer)
        qbPaymentItemList = New List(Of QBSDKHelper.ItemPayment)
        qbPaymentOffsetItemList = New List(Of QBSDKHelper.ItemOtherCharge)
        qbPointsItemList = New List(Of QBSDKHelper.ItemOtherCharge)
        qbNonInvCardFeesItemList = New List(Of QBSDKHelper.ItemOtherCharge)
        qbTipItemList = New List(Of QBSDKHelper.ItemOtherCharge)
        qbSubtotalItemList = New List(Of QBSDKHelper.ItemSubtotal)
        qbTaxItemList = New List(Of QBSDKHelper.ItemOtherCharge)
        qbTotalSalesOffsetItemList = New List(Of QBSDKHelper.ItemOtherCharge)
        qbDiscountItemList = New List(Of QBSDKHelper.ItemDiscount)
        qbReturnItemList = New List(Of QBSDKHelper.ItemOtherCharge)
        qbBillAPAccountList = New List(Of QBSDKHelper.Account)
        qbBillExciseCOGSAccountList = New List(Of QBSDKHelper.Account)
        qbBillNonProductOffsetList = New List(Of QBSDKHelper.Account)
        qbDropClearingAccountList = New List(Of QBSDKHelper.Account)
        qbCashDropAccountList = New List(Of QBSDKHelper.Account)
        qbInvAdjustAccountList = New List(Of QBSDKHelper.Account)
        qbVendorList = New List(Of QBSDKHelper.Vendor)
        qbNonInventoryItemList = New List(Of QBSDKHelper.ItemNonInventory)
        qbInvAssetAccountList = New List(Of QBSDKHelper.Account)
        qbCOGSAccountList = New List(Of QBSDKHelper.Account)
        qbCOGSAdultAccountList = New List(Of QBSDKHelper.Account)
        qbCOGSMedicalAccountList = New List(Of QBSDKHelper.Account)
        qbCOGS3rdPartyAccountList = New List(Of QBSDKHelper.Account)
    End Sub

    ''' <summary>
    ''' Builds a new entity from the current control values. It does not fill the product, payment
    ''' or tax cross references, which callers set.
    ''' </summary>
    Private Function SetEntityFromEntry() As TreezEntity
        Dim entityToSave As New TreezEntity

        ' The ID label is empty for a store never saved, so Id stays Nothing until Add/Update
        ' assigns a Guid.
        If String.IsNullOrEmpty(lblEntityID.Text) Then
            entityToSave.Id = Nothing
        Else
            entityToSave.Id = Guid.Parse(lblEntityID.Text)
        End If
        entityToSave.EntityName = txtEntityName.Text.Trim
        Dim ib As Integer
        ' A value that is not an integer, such as "abc", leaves ProcessBuffer unset. " 5 " is
        ' trimmed and stored as 5.
        If Integer.TryParse(txtProcessBuffer.Text.Trim, ib) Then
            entityToSave.ProcessBuffer = txtProcessBuffer.Text.Trim
        End If
        entityToSave.PartialEntityData = True 'Will be set to False later if everything is valid 
        entityToSave.TreezAPIClientID = txtAPIClientID.Text.Trim
        entityToSave.TreezAPIClientSecret = txtAPIClientSecret.Text.Trim
        Dim id As Long
        ' Same rule for the store ID. "123" is stored, while "12a" or an empty box leaves it
        ' unset.
        If Long.TryParse(txtAPIStoreId.Text.Trim, id) Then
            entityToSave.TreezAPIStoreID = Convert.ToInt64(txtAPIStoreId.Text.Trim)
        End If
        entityToSave.ExciseInCOGS = cbExciseInCOGS.Checked
        ' Combo SelectedValue is Nothing with no selection and "" for the placeholder entry, so
        ' IDs can arrive as either.
        entityToSave.QBFullFileName = cmbEntityQBFile.SelectedValue
        entityToSave.QBClassID = cmbQBClass.SelectedValue
        entityToSave.EntityType = cmbEntityType.SelectedItem
        entityToSave.ShowDiscount = cbShowDiscount.Checked
        entityToSave.ShowReturn = cbShowReturn.Checked
        entityToSave.ReceiptLastProcessed = dtReceiptLastProcessed.Value.Date
        entityToSave.BillLastProcessed = dtBillLastProcessed.Value.Date
        entityToSave.BillCreditLastProcessed = dtBillCreditLastProcessed.Value.Date
        entityToSave.DropLastProcessed = dtDropLastProcessed.Value.Date
        entityToSave.InvAdjustLastProcessed = dtInvAdjustProcessed.Value.Date
        entityToSave.ExcludeBillProcessing = cbExcludeBills.Checked
        entityToSave.ExcludeCashMovementProcessing = cbExcludeCashMovement.Checked
        entityToSave.ExcludeInvAdjustProcessing = cbExcludeInvAdjust.Checked
        entityToSave.AllowAutomatedProcess = cbAutomatedProcess.Checked

        'Product Mapping
        entityToSave.QBReceiptCustomerItemID = cmbSalesRecCustomer.SelectedValue

        'Payment Mapping
        entityToSave.QBPointsItemID = cmbPointsAccount.SelectedValue
        entityToSave.QBNonInvFeesItemID = cmbCardFeesItem.SelectedValue
        entityToSave.QBTipItemID = cmbTipItem.SelectedValue
        entityToSave.QBSubtotalItemID = cmbSubtotalItem.SelectedValue
        entityToSave.QBTotalSalesOffsetItemID = cmbTotalSalesOffestItem.SelectedValue
        ' The discount and return combos may be empty when their options are off. With no
        ' selection their IDs are stored as "".
        If Not cmbDiscountItem.SelectedIndex < 0 Then
            entityToSave.QBDiscountItemID = cmbDiscountItem.SelectedValue
        Else
            entityToSave.QBDiscountItemID = ""
        End If

        'Tax Mapping 
        If Not cmbReturnItem.SelectedIndex < 0 Then
            entityToSave.QBReturnItemID = cmbReturnItem.SelectedValue
        Else
            entityToSave.QBReturnItemID = ""
        End If
        entityToSave.BreakoutAdultMedical = cbBreakoutAdultMedical.Checked
        If Not cmbGroupAdultMedicalBy.SelectedIndex < 0 Then
            entityToSave.GroupAdultMedicalBy = cmbGroupAdultMedicalBy.SelectedItem
        Else
            entityToSave.GroupAdultMedicalBy = ""
        End If
        If Not cmbGroupMedicalThirdParty.SelectedIndex < 0 Then
            entityToSave.GroupMedicalThirdPartyBy = cmbGroupMedicalThirdParty.SelectedItem
        Else
            entityToSave.GroupMedicalThirdPartyBy = ""
        End If

        'Bill processing 
        entityToSave.QBBillAPAccountID = cmbBillAPAccount.SelectedValue
        entityToSave.QBBillExciseCOGSAccountID = cmbBillExciseCOGSAccount.SelectedValue
        entityToSave.QBBillNonProductOffsetAccountID = cmbBillNonProductOffsetAccount.SelectedValue
        entityToSave.BillTreezPORefNum = cbBillTreezPORefNum.Checked
        entityToSave.BillReducedFilter = cbReducedBillFilter.Checked
        entityToSave.VendorCreditReducedFilter = cbReducedVendorCreditFilter.Checked
        entityToSave.BillUseVendorMap = cbBillUseVendorMap.Checked

        'Cash Drop Processing 
        entityToSave.QBDropClearingAccountID = cmbDropClearingAccount.SelectedValue
        entityToSave.CashDropSummary = cbCashDropSummary.Checked
        entityToSave.QBInvAdjustExciseTaxAdjustAccountID = cmbInvAdjustExciseTaxAdjustment.SelectedValue
        Dim CashDropList As New List(Of TreezXref)
        Dim tuple As TreezXref
        ' Each grid row except the new-entry row becomes one Treez value / QB ListID pair. The
        ' Treez value is trimmed.
        For Each row As DataGridViewRow In dgvDropXref.Rows
            If Not row.IsNewRow Then
                tuple = New TreezXref
                tuple.TreezValue = row.Cells(treezCashDropToFromIdx).Value.ToString.Trim
                tuple.QBListID = row.Cells(qbCashDropAcctIdx).Value.ToString
                CashDropList.Add(tuple)
            End If
        Next
        ' Sorted case-insensitively by upper-casing, so "b", "A" becomes "A", "b". With one entry
        ' or none, nothing needs sorting.
        If CashDropList.Count > 1 Then CashDropList.Sort(Function(x, y) x.TreezValue.ToUpper.CompareTo(y.TreezValue.ToUpper))
        entityToSave.CashDropXref = CashDropList

        'Inv Adjust Reason Grid To Save 
        Dim invAdjustXrefList As New List(Of TreezXref)
        For Each row As DataGridViewRow In dgvInvAdjustXref.Rows
            If Not row.IsNewRow Then
                tuple = New TreezXref
                tuple.TreezValue = row.Cells(treezInvAdjustReasonIdx).Value.ToString.Trim
                tuple.QBListID = row.Cells(qbInvAdjustReasonAcctIdx).Value.ToString
                invAdjustXrefList.Add(tuple)
            End If
        Next
        If invAdjustXrefList.Count > 1 Then invAdjustXrefList.Sort(Function(x, y) x.TreezValue.ToUpper.CompareTo(y.TreezValue.ToUpper))
        entityToSave.InvAdjustXref = invAdjustXrefList

        'Vendor Xref Tuple List To Save 
        Dim treezVendorXrefList As New List(Of TreezXref)
        ' The vendor map is read the same way, whether or not its grid is visible.
        For Each row As DataGridViewRow In dgvVendorXref.Rows
            If Not row.IsNewRow Then
                treezVendorXrefList.Add(New TreezXref With {.TreezValue = row.Cells(treezVendorIdx).Value.ToString.Trim, .QBListID = row.Cells(qbVendorIdx).Value.ToString})
            End If
        Next
        If treezVendorXrefList.Count > 1 Then treezVendorXrefList.Sort(Function(x, y) x.TreezValue.ToUpper.CompareTo(y.TreezValue.ToUpper))
        entityToSave.VendorXref = treezVendorXrefList

        Return entityToSave
    End Function

    ''' <summary>
    ''' Removes the store at the selected index with no prompt. The button is enabled only while a
    ''' store is selected, because the selection handler enables it and ResetEntity disables it. The
    ''' list is then rebound, the form reset and the settings saved.
    ''' </summary>
    Private Sub btnEntityDelete_Click(sender As Object, e As EventArgs) Handles btnEntityDelete.Click
        entitySettingsList.RemoveAt(lbEntity.SelectedIndex)
        ResetEntityListbox()
        ResetEntity()
        SaveSettings()
    End Sub

    ''' <summary>
    ''' Rebinds lbEntity to entitySettingsList so it shows the list's current contents and order.
    ''' initializing makes the selection handler ignore the index changes that rebinding causes.
    ''' </summary>
    Private Sub ResetEntityListbox()
        initializing = True
        ' The list raises no change events, so its binding is told first that the list changed:
        ' under Mono, unbinding after the selected last entry was removed throws otherwise.
        If lbEntity.DataSource IsNot Nothing Then CType(BindingContext(lbEntity.DataSource), CurrencyManager).Refresh()
        lbEntity.DataSource = Nothing
        lbEntity.DataSource = entitySettingsList
        lbEntity.DisplayMember = "EntityName"
        lbEntity.ValueMember = "Id"
        initializing = False
    End Sub

    ''' <summary>
    ''' Loads the chosen store into the controls and into currentEntity/initialEntity as copies, so
    ''' edits stay off the saved entry until Add/Update, then selects its QB file, which opens it
    ''' and fills the QB combos and grids.
    ''' </summary>
    Private Sub lbEntity_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbEntity.SelectedIndexChanged
        ' Ignores changes made by code and the cleared selection (-1), so ResetEntity's deselect
        ' does not reload anything.
        If initializing OrElse lbEntity.SelectedIndex < 0 Then Exit Sub
        Dim entity As TreezEntity = CType(lbEntity.SelectedItem, TreezEntity)
        ' Two separate copies, so edits to currentEntity show in neither initialEntity nor the
        ' saved entry.
        currentEntity = CopyEntity(entity)
        initialEntity = CopyEntity(entity)

        initializing = True
        lblEntityID.Text = If(entity.Id.HasValue, entity.Id.Value.ToString, "")
        txtEntityName.Text = entity.EntityName
        ' Unset values show as 0, empty text or unchecked.
        txtProcessBuffer.Text = entity.ProcessBuffer.GetValueOrDefault.ToString
        txtAPIClientID.Text = entity.TreezAPIClientID
        txtAPIClientSecret.Text = entity.TreezAPIClientSecret
        txtAPIStoreId.Text = If(entity.TreezAPIStoreID.HasValue, entity.TreezAPIStoreID.Value.ToString, "")
        cmbEntityType.SelectedItem = entity.EntityType
        cbExciseInCOGS.Checked = entity.ExciseInCOGS.GetValueOrDefault
        ' The excise adjustment combo is available only when excise is not in COGS.
        cmbInvAdjustExciseTaxAdjustment.Enabled = Not cbExciseInCOGS.Checked
        cbShowDiscount.Checked = entity.ShowDiscount.GetValueOrDefault
        lblDiscountItem.Visible = cbShowDiscount.Checked
        cmbDiscountItem.Visible = cbShowDiscount.Checked
        cbShowReturn.Checked = entity.ShowReturn.GetValueOrDefault
        lblReturnItem.Visible = cbShowReturn.Checked
        cmbReturnItem.Visible = cbShowReturn.Checked
        cbBreakoutAdultMedical.Checked = entity.BreakoutAdultMedical.GetValueOrDefault
        lblMedicalGroupBy.Visible = cbBreakoutAdultMedical.Checked
        lblGroupMed3rdParty.Visible = cbBreakoutAdultMedical.Checked
        cmbGroupAdultMedicalBy.Visible = cbBreakoutAdultMedical.Checked
        cmbGroupMedicalThirdParty.Visible = cbBreakoutAdultMedical.Checked
        dtReceiptLastProcessed.Value = entity.ReceiptLastProcessed
        dtBillLastProcessed.Value = entity.BillLastProcessed
        dtBillCreditLastProcessed.Value = entity.BillCreditLastProcessed
        dtDropLastProcessed.Value = entity.DropLastProcessed
        dtInvAdjustProcessed.Value = entity.InvAdjustLastProcessed
        cbExcludeBills.Checked = entity.ExcludeBillProcessing.GetValueOrDefault
        cbExcludeCashMovement.Checked = entity.ExcludeCashMovementProcessing.GetValueOrDefault
        cbExcludeInvAdjust.Checked = entity.ExcludeInvAdjustProcessing.GetValueOrDefault
        cbAutomatedProcess.Checked = entity.AllowAutomatedProcess
        cbBillTreezPORefNum.Checked = entity.BillTreezPORefNum.GetValueOrDefault
        cbReducedBillFilter.Checked = entity.BillReducedFilter.GetValueOrDefault
        cbReducedVendorCreditFilter.Checked = entity.VendorCreditReducedFilter.GetValueOrDefault
        cbBillUseVendorMap.Checked = entity.BillUseVendorMap.GetValueOrDefault
        lblVendorXref.Visible = cbBillUseVendorMap.Checked
        dgvVendorXref.Visible = cbBillUseVendorMap.Checked
        cbCashDropSummary.Checked = entity.CashDropSummary.GetValueOrDefault
        ' The file is picked with the flag set and its change handler run below, so the QB lists
        ' are reloaded even when this store uses the same file as the last one.
        cmbEntityQBFile.SelectedIndex = Math.Max(0, qbFileList.FindIndex(Function(f) f.QBPathOrRealm = entity.QBFullFileName))
        lbEntityLastIndex = lbEntity.SelectedIndex
        btnEntityDelete.Enabled = True
        btnEntityAddUpdate.Text = "Update"
        btnEntityClear.Text = "Reset"
        initializing = False
        cmbEntityQBFile_SelectedIndexChanged(cmbEntityQBFile, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' A separate copy of a saved store, made through the XML form the settings file uses.
    ''' </summary>
    Private Function CopyEntity(entity As TreezEntity) As TreezEntity
        ' Serializes to memory and reads back. Only members the XmlSerializer writes are carried
        ' over, as in the saved settings.
        Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(TreezEntity))
        Using ms As New MemoryStream
            xs.Serialize(ms, entity)
            ' Rewinds the stream so Deserialize reads from the start of what was just written.
            ms.Position = 0
            Return CType(xs.Deserialize(ms), TreezEntity)
        End Using
    End Function
End Class

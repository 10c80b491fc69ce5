' A form that maps each Treez payment type to QuickBooks items and deposit options for the entity
' currently selected in the settings tree. LoadSettings must run first: it keeps the settings
' tree, sets the date window, builds the grid columns and combo sources, and then adds one row per
' saved mapping. Refresh asks the Treez API for the payment types seen in the date window and
' appends any that are not already in the grid. Update validates the grid and writes a sorted list
' back to the current entity before closing, while Exit closes without writing anything. The
' initializing flag is shared by every routine that adds rows, so RowEnter does not overwrite
' their values.
Imports System.ComponentModel
Imports Treez_3_API_Helper

''' <summary>Form for mapping payment types to deposit items</summary>
Public Class PaymentItemMap
    ''' <summary>Application settings tree for QuickBooks items, accounts, QBPOS Payments</summary>
    Private parentAppSettings As TreezToQBSettingsTree
    ''' <summary>Treez payment cross-reference entries used to fill the grid</summary>
    Dim treezPaymentItemXRefList As List(Of TreezToQBClassHelper.PaymentXref)
    ''' <summary>Column indexes of the payment map grid</summary>
    Dim treezPaymentItemIdx As Integer, qbPaymentItemIdx As Integer, qbPaymentOffsetItemIdx As Integer
    ''' <summary>
    ''' These indexes are set once in SetupPaymentItemMapXrefGrid, and every other method reads and
    ''' writes cells only through them, so they must be set before any row is added.
    ''' </summary>
    Dim depositCutoffIdx As Integer, qbProcessorFeeItemIdx As Integer, treezFeeAmountIdx As Integer, feesDepositIdx As Integer
    ''' <summary>Used to prevent accidental edits in the data grids</summary>
    Private initializing As Boolean

    ''' <summary>Loads the grid with the information from session settings</summary>
    Friend Sub LoadSettings(appSettings As TreezToQBSettingsTree)
        ' Every other method reads the QuickBooks lists, the store ID and the current entity
        ' through this field, so it has to be set before the grid is built.
        parentAppSettings = appSettings
        ' Under Mono the first editing combo in this window would make the window's binding context,
        ' and that ends its edit with the item's type name in the cell, so the context is made first.
        BindingContext = New BindingContext
        ' The integer is converted to text implicitly, so the box shows "30".
        txtDaysForward.Text = 30
        ' The start date is today minus 1 day minus (days - 1) days, at midnight; with 30 that is
        ' 1 + 29 = 30 days back, so a 30-day span counted from it ends yesterday.
        dtStartDate.Value = Date.Now.AddDays(-1).AddDays(-(CInt(txtDaysForward.Text) - 1)).Date
        ' The grid is built before the saved rows are loaded because LoadCurrentItems needs the
        ' column indexes and the combo data sources that this call sets.
        SetupPaymentItemMapXrefGrid()
        ' This fills the rows from the entity's saved payment map.
        LoadCurrentItems()
    End Sub

    ''' <summary>
    ''' An empty box passes validation; only text that is not an integer, or an integer below 1,
    ''' cancels the change of focus and keeps the user in the box.
    ''' </summary>
    Private Sub txtDaysForward_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtDaysForward.Validating
        Dim days As Integer = 0
        If Not String.IsNullOrEmpty(txtDaysForward.Text.Trim) Then
            If Int32.TryParse(txtDaysForward.Text.Trim, days) Then
                If days < 1 Then
                    MessageBox.Show("The Days Back greater than 0", "Invalid Value", MessageBoxButtons.OK)
                    e.Cancel = True
                End If
            Else
                MessageBox.Show("Days Back must be an integer", "Invalid Value", MessageBoxButtons.OK)
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub txtDaysForward_Validated(sender As Object, e As System.EventArgs) Handles txtDaysForward.Validated
        If Not String.IsNullOrEmpty(txtDaysForward.Text.Trim) Then
            ' This runs only after validation has passed, so the conversion succeeds and
            ' normalises the text; for example, " 007 " becomes "7".
            txtDaysForward.Text = CInt(txtDaysForward.Text).ToString
        End If
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        ' A new helper is assigned on every refresh to the TreezAPI variable declared outside this
        ' class, using the sandbox flag and web service domain from that same scope.
        TreezAPI = New Treez_3_API_Helper.TreezAPI(isTreez3Sandbox, webServiceDomain)
        Try
            ' The store ID, start date and day count are all converted inside the Try, so a blank
            ' or bad store ID or day count ends in the error message below instead of an unhandled
            ' exception.
            Dim paymentTypes As List(Of String) = TreezAPI.GetPaymentTypes(
                CInt(parentAppSettings.txtAPIStoreId.Text.Trim),
                dtStartDate.Value.Date, CInt(txtDaysForward.Text.Trim))

            Dim foundPayment As Boolean = False
            Dim rowIdx As Integer

            ' Matching is trimmed and case-insensitive, so "Cash " from the API matches an
            ' existing "CASH" row. Rows that already exist keep their mappings, and only unseen
            ' types are appended.
            For Each treezPaymentType As String In paymentTypes
                foundPayment = False
                For Each row As DataGridViewRow In dgvPaymentItemMap.Rows
                    If Not row.IsNewRow Then
                        If row.Cells(treezPaymentItemIdx).Value.ToString.ToUpper.Trim = treezPaymentType.ToUpper.Trim Then
                            foundPayment = True
                            Exit For
                        End If
                    End If
                Next
                If Not foundPayment Then
                    ' Raising the flag keeps RowEnter from rewriting the row while its cells are
                    ' being set.
                    initializing = True
                    rowIdx = dgvPaymentItemMap.Rows.Add()
                    dgvPaymentItemMap.Rows(rowIdx).Cells(treezPaymentItemIdx).Value = treezPaymentType
                    ' Empty IDs select the "<Not Selected>" placeholder in the three combo
                    ' columns, so ValidateGrid will require a choice before saving.
                    dgvPaymentItemMap.Rows(rowIdx).Cells(qbPaymentItemIdx).Value = ""
                    dgvPaymentItemMap.Rows(rowIdx).Cells(qbPaymentOffsetItemIdx).Value = ""
                    dgvPaymentItemMap.Rows(rowIdx).Cells(depositCutoffIdx).Value = ""
                    dgvPaymentItemMap.Rows(rowIdx).Cells(qbProcessorFeeItemIdx).Value = ""
                    dgvPaymentItemMap.Rows(rowIdx).Cells(treezFeeAmountIdx).Value = ""
                    dgvPaymentItemMap.Rows(rowIdx).Cells(feesDepositIdx).Value = False
                    initializing = False
                End If
            Next
            ' This message appears whether or not any new rows were added.
            MessageBox.Show("Treez Payment Types are refreshed", "Payments", MessageBoxButtons.OK)
        Catch ex As Exception
            MessageBox.Show("Error getting list of Treez Payment Types:" & vbLf & vbLf & ex.Message, "Payments", MessageBoxButtons.OK)
        End Try
    End Sub

    ''' <summary>Save the grid values to the session settings.</summary>
    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        'need to save the xref typelist
        parentAppSettings.ComboTextsToValues(dgvPaymentItemMap)
        ' When validation fails, the form stays open and ValidateGrid has already shown the
        ' message and moved the current cell to the problem.
        If ValidateGrid() Then
            Dim dgvTable As New List(Of TreezToQBClassHelper.PaymentXref)
            For Each row As DataGridViewRow In dgvPaymentItemMap.Rows
                If Not row.IsNewRow Then
                    Dim newMap As New TreezToQBClassHelper.PaymentXref
                    newMap.TreezValue = row.Cells(treezPaymentItemIdx).Value.ToString.Trim
                    newMap.QBPaymentItemListID = row.Cells(qbPaymentItemIdx).Value.ToString
                    newMap.QBPaymentOffsetListID = row.Cells(qbPaymentOffsetItemIdx).Value.ToString
                    ' Cells that were never given a value hold Nothing, so they are stored as
                    ' empty strings rather than calling ToString on them.
                    If row.Cells(depositCutoffIdx).Value Is Nothing Then
                        newMap.DepositCutoff = ""
                    Else
                        newMap.DepositCutoff = row.Cells(depositCutoffIdx).Value.ToString
                    End If
                    If row.Cells(qbProcessorFeeItemIdx).Value Is Nothing Then
                        newMap.QBProcessorFeeItemListID = ""
                    Else
                        newMap.QBProcessorFeeItemListID = row.Cells(qbProcessorFeeItemIdx).Value.ToString
                    End If
                    ' An empty fee cell is saved as no value; going by the column tooltip, that
                    ' means the Treez total fee is used. Text such as "1.50" is saved as 1.50D,
                    ' and ValidateGrid has already confirmed that it parses.
                    If String.IsNullOrEmpty(row.Cells(treezFeeAmountIdx).Value) Then
                        newMap.FeeAmount = Nothing
                    Else
                        newMap.FeeAmount = CDec(row.Cells(treezFeeAmountIdx).Value.ToString)
                    End If
                    ' The checkbox cell's Boolean is assigned as it stands.
                    newMap.SeparateFeesDeposit = row.Cells(feesDepositIdx).Value
                    dgvTable.Add(newMap)
                End If
            Next

            ' Entries are sorted by upper-cased Treez value, so "cash", "Card" and "DEBIT" are
            ' stored as Card, cash, DEBIT.
            If dgvTable.Count > 1 Then
                dgvTable.Sort(New Comparison(Of TreezToQBClassHelper.PaymentXref)(Function(x As TreezToQBClassHelper.PaymentXref,
                                                 y As TreezToQBClassHelper.PaymentXref) x.TreezValue.ToUpper.CompareTo(y.TreezValue.ToUpper)))
            End If
            ' The saved map is replaced by this new list, so rows the user deleted from the grid
            ' are dropped from the entity.
            parentAppSettings.currentEntity.PaymentItemXref = dgvTable
            ' Closing here only after a successful save means Update never leaves the form open
            ' with half-written settings.
            Me.Close()
        Else : Exit Sub
        End If
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        ' The grid is discarded without touching currentEntity, but placeholders already inserted
        ' into the shared QuickBooks lists stay there.
        Me.Close()
    End Sub

    ''' <summary>Fills the Payment Type cross-referencing grid.</summary>
    Private Sub SetupPaymentItemMapXrefGrid()
        ' The placeholders have an empty ListID so that an empty stored ID selects them in the
        ' combo, and ValidateGrid finds unselected cells by it.
        Dim defaultPaymentItem As New QBSDKHelperV2.QBSDKHelper.ItemPayment With {.ListID = "", .Name = "<Not Selected>"}
        ' Each combo column gets its own placeholder object, because each one is inserted into a
        ' different shared list.
        Dim defaultPaymentCMOffsetItem As New QBSDKHelperV2.QBSDKHelper.ItemOtherCharge With {.ListID = "", .FullName = "<Not Selected>"}
        Dim defaultProcessorFeeItem As New QBSDKHelperV2.QBSDKHelper.ItemOtherCharge With {.ListID = "", .FullName = "<Not Selected>"}

        ' These lists live in the shared settings and are sorted and changed in place. The name
        ' check keeps a second placeholder from being inserted when the form is opened again; an
        ' empty list gets the placeholder as its only entry.
        If parentAppSettings.qbPaymentItemList.Count = 0 OrElse parentAppSettings.qbPaymentItemList(0).Name <> defaultPaymentItem.Name Then
            ' Sorting uses String.CompareTo on the display name, which is culture-sensitive. The
            ' placeholder is inserted after the sort so that it stays at index 0, where the next
            ' check looks for it.
            parentAppSettings.qbPaymentItemList.Sort(New Comparison(Of QBSDKHelperV2.QBSDKHelper.ItemPayment)(Function(x As QBSDKHelperV2.QBSDKHelper.ItemPayment,
                                        y As QBSDKHelperV2.QBSDKHelper.ItemPayment) x.Name.CompareTo(y.Name)))
            parentAppSettings.qbPaymentItemList.Insert(0, defaultPaymentItem)
        End If
        ' This uses the same once-only check and sort-then-insert order as for payment items, but
        ' keyed on FullName.
        If parentAppSettings.qbPaymentOffsetItemList.Count = 0 OrElse parentAppSettings.qbPaymentOffsetItemList(0).FullName <> defaultPaymentCMOffsetItem.FullName Then
            parentAppSettings.qbPaymentOffsetItemList.Sort(New Comparison(Of QBSDKHelperV2.QBSDKHelper.ItemOtherCharge)(Function(x As QBSDKHelperV2.QBSDKHelper.ItemOtherCharge,
                                        y As QBSDKHelperV2.QBSDKHelper.ItemOtherCharge) x.FullName.CompareTo(y.FullName)))
            parentAppSettings.qbPaymentOffsetItemList.Insert(0, defaultPaymentCMOffsetItem)
        End If
        If parentAppSettings.qbProcessorFeesItemList.Count = 0 OrElse parentAppSettings.qbProcessorFeesItemList(0).FullName <> defaultProcessorFeeItem.FullName Then
            parentAppSettings.qbProcessorFeesItemList.Sort(New Comparison(Of QBSDKHelperV2.QBSDKHelper.ItemOtherCharge)(Function(x As QBSDKHelperV2.QBSDKHelper.ItemOtherCharge,
                                        y As QBSDKHelperV2.QBSDKHelper.ItemOtherCharge) x.FullName.CompareTo(y.FullName)))
            parentAppSettings.qbProcessorFeesItemList.Insert(0, defaultProcessorFeeItem)
        End If

        ' The list is always started fresh as a new empty list each time the grid is set up.
        treezPaymentItemXRefList = New List(Of TreezToQBClassHelper.PaymentXref)

        ' Rows can only come from saved settings or from Refresh, while deleting is allowed and
        ' deleted rows are simply left out at save time.
        dgvPaymentItemMap.AllowUserToAddRows = False
        dgvPaymentItemMap.AllowUserToDeleteRows = True
        Dim colIdx As Integer = 0
        CommonMethod.InsertGridTextColumn(dgvPaymentItemMap, colIdx, "Treez Payment Type", "TreezPayment", False, True, 150, "Cell", "", True, "")
        colIdx += 1
        CommonMethod.InsertGridComboBoxColumn(dgvPaymentItemMap, colIdx, "QB Payment Item", "QBPaymentItem", False, True, 30, "Fill", "", False)
        colIdx += 1
        CommonMethod.InsertGridComboBoxColumn(dgvPaymentItemMap, colIdx, "QB CM Offset Item", "QBCMOffsetItem", False, True, 30, "Fill", "", False)
        colIdx += 1
        CommonMethod.InsertGridTextColumn(dgvPaymentItemMap, colIdx, "Deposit Cutoff", "Deposit Cutoff", False, True, 70, "Cell", "Leave blank if there is not a daily cutoff time, otherwise 24-Hour HH:MM:SS", True, "")
        colIdx += 1
        CommonMethod.InsertGridComboBoxColumn(dgvPaymentItemMap, colIdx, "QB Fee Item", "QBFeeItem", False, True, 30, "Fill", "", False)
        colIdx += 1
        CommonMethod.InsertGridTextColumn(dgvPaymentItemMap, colIdx, "Fee Amount", "FeeAmount", False, True, 30, "Cell", "Enter per-item fee amount. Enter 0.00 to suppress fees. Leave blank to use Treez total fee amount.", False, "Right")
        colIdx += 1
        CommonMethod.InsertGridCheckboxColumn(dgvPaymentItemMap, colIdx, "Separate Fees Deposit", "FeesDeposit", False, True, 30, "Cell", "", False)
        colIdx += 1

        ' The indexes are looked up by column name rather than taken from colIdx, so each index
        ' follows its own column.
        treezPaymentItemIdx = dgvPaymentItemMap.Columns.IndexOf(dgvPaymentItemMap.Columns("Treez Payment Type"))
        qbPaymentItemIdx = dgvPaymentItemMap.Columns.IndexOf(dgvPaymentItemMap.Columns("QB Payment Item"))
        qbPaymentOffsetItemIdx = dgvPaymentItemMap.Columns.IndexOf(dgvPaymentItemMap.Columns("QB CM Offset Item"))
        depositCutoffIdx = dgvPaymentItemMap.Columns.IndexOf(dgvPaymentItemMap.Columns("Deposit Cutoff"))
        qbProcessorFeeItemIdx = dgvPaymentItemMap.Columns.IndexOf(dgvPaymentItemMap.Columns("QB Fee Item"))
        treezFeeAmountIdx = dgvPaymentItemMap.Columns.IndexOf(dgvPaymentItemMap.Columns("Fee Amount"))
        feesDepositIdx = dgvPaymentItemMap.Columns.IndexOf(dgvPaymentItemMap.Columns("Separate Fees Deposit"))

        ' Each combo cell stores the item's ListID as its Value and shows its Name, so saved
        ' settings hold IDs while the user sees names.
        With CType(dgvPaymentItemMap.Columns(qbPaymentItemIdx), DataGridViewComboBoxColumn)
            .DisplayMember = "Name"
            .ValueMember = "ListID"
            .DataSource = parentAppSettings.qbPaymentItemList
        End With
        ' The offset and fee combos display FullName because their items are ItemOtherCharge
        ' rather than ItemPayment.
        With CType(dgvPaymentItemMap.Columns(qbPaymentOffsetItemIdx), DataGridViewComboBoxColumn)
            .DisplayMember = "FullName"
            .ValueMember = "ListID"
            .DataSource = parentAppSettings.qbPaymentOffsetItemList
        End With
        With CType(dgvPaymentItemMap.Columns(qbProcessorFeeItemIdx), DataGridViewComboBoxColumn)
            .DisplayMember = "FullName"
            .ValueMember = "ListID"
            .DataSource = parentAppSettings.qbProcessorFeesItemList
        End With

        ' The flag stays raised for the whole fill so that RowEnter leaves the added rows alone.
        initializing = True

        If treezPaymentItemXRefList IsNot Nothing _
            AndAlso treezPaymentItemXRefList.Count > 0 Then
            For Each treezPaymentItem As TreezToQBClassHelper.PaymentXref In treezPaymentItemXRefList
                Dim rowIdx As Integer = dgvPaymentItemMap.Rows.Add()
                dgvPaymentItemMap.Rows(rowIdx).Cells(treezPaymentItemIdx).Value = treezPaymentItem.TreezValue
                If String.IsNullOrEmpty(treezPaymentItem.QBPaymentItemListID) Then
                    dgvPaymentItemMap.Rows(rowIdx).Cells(qbPaymentItemIdx).Value = defaultPaymentItem.ListID
                Else
                    ' A saved ID is kept only when exactly one list item has it. Otherwise the
                    ' placeholder's empty ID is used, so an ID missing from the QuickBooks list
                    ' shows as "<Not Selected>".
                    Dim foundItems As IEnumerable(Of QBSDKHelperV2.QBSDKHelper.ItemPayment) =
                        (From x In parentAppSettings.qbPaymentItemList Where x.ListID = treezPaymentItem.QBPaymentItemListID)
                    If foundItems.Count = 1 Then
                        dgvPaymentItemMap.Rows(rowIdx).Cells(qbPaymentItemIdx).Value = foundItems.Single.ListID
                    Else
                        dgvPaymentItemMap.Rows(rowIdx).Cells(qbPaymentItemIdx).Value = defaultPaymentItem.ListID
                    End If
                End If
                If String.IsNullOrEmpty(treezPaymentItem.QBPaymentOffsetListID) Then
                    dgvPaymentItemMap.Rows(rowIdx).Cells(qbPaymentOffsetItemIdx).Value = defaultPaymentCMOffsetItem.ListID
                Else
                    Dim foundItems As IEnumerable(Of QBSDKHelperV2.QBSDKHelper.ItemOtherCharge) = (From x In parentAppSettings.qbPaymentOffsetItemList Where x.ListID = treezPaymentItem.QBPaymentOffsetListID)
                    If foundItems.Count = 1 Then
                        dgvPaymentItemMap.Rows(rowIdx).Cells(qbPaymentOffsetItemIdx).Value = foundItems.Single.ListID
                    Else
                        dgvPaymentItemMap.Rows(rowIdx).Cells(qbPaymentOffsetItemIdx).Value = defaultPaymentCMOffsetItem.ListID
                    End If
                End If
                If String.IsNullOrEmpty(treezPaymentItem.QBProcessorFeeItemListID) Then
                    dgvPaymentItemMap.Rows(rowIdx).Cells(qbProcessorFeeItemIdx).Value = defaultProcessorFeeItem.ListID
                Else
                    Dim foundItems As IEnumerable(Of QBSDKHelperV2.QBSDKHelper.ItemOtherCharge) = (From x In parentAppSettings.qbProcessorFeesItemList Where x.ListID = treezPaymentItem.QBProcessorFeeItemListID)
                    If foundItems.Count = 1 Then
                        dgvPaymentItemMap.Rows(rowIdx).Cells(qbProcessorFeeItemIdx).Value = foundItems.Single.ListID
                    Else
                        dgvPaymentItemMap.Rows(rowIdx).Cells(qbProcessorFeeItemIdx).Value = defaultProcessorFeeItem.ListID
                    End If
                End If
                dgvPaymentItemMap.Rows(rowIdx).Cells(depositCutoffIdx).Value = treezPaymentItem.DepositCutoff
                If Not treezPaymentItem.FeeAmount.HasValue Then
                    dgvPaymentItemMap.Rows(rowIdx).Cells(treezFeeAmountIdx).Value = String.Empty
                Else
                    ' The fee is always shown with two decimals; for example, 1.5 appears as
                    ' "1.50".
                    dgvPaymentItemMap.Rows(rowIdx).Cells(treezFeeAmountIdx).Value = treezPaymentItem.FeeAmount.Value.ToString("F2")
                End If
                If Not treezPaymentItem.SeparateFeesDeposit.HasValue Then
                    ' An unset fees-deposit flag shows as an unchecked box.
                    dgvPaymentItemMap.Rows(rowIdx).Cells(feesDepositIdx).Value = False
                Else
                    dgvPaymentItemMap.Rows(rowIdx).Cells(feesDepositIdx).Value = treezPaymentItem.SeparateFeesDeposit.Value
                End If
            Next
        Else
            If dgvPaymentItemMap.Rows.Count > 0 Then
                dgvPaymentItemMap.Rows(0).Cells(qbPaymentItemIdx).Value = defaultPaymentItem.ListID
                dgvPaymentItemMap.Rows(0).Cells(qbPaymentOffsetItemIdx).Value = defaultPaymentCMOffsetItem.ListID
                dgvPaymentItemMap.Rows(0).Cells(treezFeeAmountIdx).Value = "0.00"
            End If
        End If

        initializing = False

        ' The editing handler is attached here in code, after the columns exist, rather than
        ' through Handles.
        AddHandler dgvPaymentItemMap.EditingControlShowing, AddressOf dgvPaymentItemMap_EditingControlShowing
        ' Clearing the selection means no cell is highlighted when the form first appears.
        dgvPaymentItemMap.ClearSelection()

    End Sub

    ''' <summary>
    ''' This runs each time a cell starts editing, and only the combo columns get the owner-draw
    ''' treatment and tooltip handlers.
    ''' </summary>
    Private Sub dgvPaymentItemMap_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        If TypeOf e.Control Is ComboBox Then
            Dim cb As ComboBox = TryCast(e.Control, ComboBox)
            ' The dropdown font is set to regular style rather than taking the cell's style.
            If cb IsNot Nothing Then e.CellStyle.Font = New Font(Control.DefaultFont, FontStyle.Regular)
            ' The editor starts on the cell's own value, as on Windows; Mono starts it on the last
            ' one picked in the grid, which a cell left without a choice would then take.
            If dgvPaymentItemMap.CurrentCell.Value IsNot Nothing Then cb.SelectedValue = dgvPaymentItemMap.CurrentCell.Value
            ' Owner drawing lets Cb_DrawItem paint each entry itself and show the tooltip for the
            ' highlighted one.
            cb.DrawMode = DrawMode.OwnerDrawFixed
            ' The grid reuses its editing combo, so the handlers of an earlier edit are taken off first.
            RemoveHandler cb.DrawItem, AddressOf Cb_DrawItem
            RemoveHandler cb.DropDownClosed, AddressOf Cb_DropDownClosed
            AddHandler cb.DrawItem, AddressOf Cb_DrawItem
            AddHandler cb.DropDownClosed, AddressOf Cb_DropDownClosed
        End If
    End Sub

    ''' <summary>
    ''' Entries are painted with the combo's display text, and the tooltip text is chosen from the
    ''' item's runtime type name and read through late binding.
    ''' </summary>
    Private Sub Cb_DrawItem(sender As Object, e As DrawItemEventArgs)
        ' An index of -1 arrives when there is no item to draw, for example when the list is
        ' empty, and indexing Items with it would throw.
        If e.Index < 0 Then Exit Sub
        Dim cb As ComboBox = TryCast(sender, ComboBox)
        Dim o As Object = cb.Items(e.Index)
        Dim item As String = cb.GetItemText(o)
        Dim toolTipText As String = ""
        ' ItemPayment exposes Name while Account and ItemOtherCharge expose FullName; any other
        ' type gets a fixed message.
        If o.GetType().UnderlyingSystemType.Name = "ItemPayment" Then
            toolTipText = o.Name
        ElseIf o.GetType().UnderlyingSystemType.Name = "Account" Then
            toolTipText = o.FullName
        ElseIf o.GetType().UnderlyingSystemType.Name = "ItemOtherCharge" Then
            toolTipText = o.FullName
        Else
            toolTipText = "List Type not defined"
        End If
        e.DrawBackground()
        Using br = New SolidBrush(e.ForeColor)
            e.Graphics.DrawString(item, e.Font, br, e.Bounds)
        End Using
        ' The tooltip is shown only for the focused entry while the list is open, and it
        ' disappears after 2000 ms or when the dropdown closes.
        If (e.State And DrawItemState.Focus) = DrawItemState.Focus AndAlso cb.DroppedDown Then
            ToolTip1.Show(toolTipText, cb, 2000)
        End If
        e.DrawFocusRectangle()
    End Sub

    Private Sub Cb_DropDownClosed(sender As Object, e As EventArgs)
        Dim cb As ComboBox = TryCast(sender, ComboBox)
        ' Hiding the tooltip on close keeps it from lingering over the grid once a choice is made.
        ToolTip1.Hide(cb)
    End Sub

    ''' <summary>Assigns the values to the DGV based on the current user selection in the Form</summary>
    Private Sub LoadCurrentItems()
        ' Unlike the setup loop, this copies the stored IDs straight into the cells without
        ' checking them against the combo lists.
        Dim idx As Integer
        If parentAppSettings.currentEntity.PaymentItemXref IsNot Nothing AndAlso
           parentAppSettings.currentEntity.PaymentItemXref.Count > 0 Then

            ' The flag keeps RowEnter from blanking rows while they are being added.
            initializing = True

            For Each treezPaymentItem In parentAppSettings.currentEntity.PaymentItemXref
                idx = dgvPaymentItemMap.Rows.Add()
                dgvPaymentItemMap.Rows(idx).Cells(treezPaymentItemIdx).Value = treezPaymentItem.TreezValue
                ' If a stored ID is not among a combo column's items, the grid raises DataError,
                ' and the handler at the end of the class empties the cell so that the placeholder
                ' shows.
                dgvPaymentItemMap.Rows(idx).Cells(qbPaymentItemIdx).Value = treezPaymentItem.QBPaymentItemListID
                dgvPaymentItemMap.Rows(idx).Cells(qbPaymentOffsetItemIdx).Value = treezPaymentItem.QBPaymentOffsetListID
                dgvPaymentItemMap.Rows(idx).Cells(depositCutoffIdx).Value = treezPaymentItem.DepositCutoff
                dgvPaymentItemMap.Rows(idx).Cells(qbProcessorFeeItemIdx).Value = treezPaymentItem.QBProcessorFeeItemListID
                If Not treezPaymentItem.FeeAmount.HasValue Then
                    dgvPaymentItemMap.Rows(idx).Cells(treezFeeAmountIdx).Value = String.Empty
                Else
                    dgvPaymentItemMap.Rows(idx).Cells(treezFeeAmountIdx).Value = treezPaymentItem.FeeAmount.Value.ToString("F2")
                End If
                If Not treezPaymentItem.SeparateFeesDeposit.HasValue Then
                    dgvPaymentItemMap.Rows(idx).Cells(feesDepositIdx).Value = False
                Else
                    dgvPaymentItemMap.Rows(idx).Cells(feesDepositIdx).Value = treezPaymentItem.SeparateFeesDeposit.Value
                End If
            Next
            initializing = False
        End If
    End Sub

    ''' <summary>
    ''' Only a new row is filled with blanks and an unchecked box, the same defaults that Refresh
    ''' gives an appended payment type; rows being loaded are skipped while initializing is set.
    ''' </summary>
    Private Sub dgvPaymentItemMap_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvPaymentItemMap.RowEnter
        If Not initializing Then
            If dgvPaymentItemMap.Rows(e.RowIndex).IsNewRow Then
                dgvPaymentItemMap.Rows(e.RowIndex).Cells(qbPaymentItemIdx).Value = ""
                dgvPaymentItemMap.Rows(e.RowIndex).Cells(qbPaymentOffsetItemIdx).Value = ""
                dgvPaymentItemMap.Rows(e.RowIndex).Cells(depositCutoffIdx).Value = ""
                dgvPaymentItemMap.Rows(e.RowIndex).Cells(qbProcessorFeeItemIdx).Value = ""
                dgvPaymentItemMap.Rows(e.RowIndex).Cells(treezFeeAmountIdx).Value = ""
                dgvPaymentItemMap.Rows(e.RowIndex).Cells(feesDepositIdx).Value = False
            End If
        End If
    End Sub

    ''' <summary>Validates the Data Grid Contents.</summary>
    Private Function ValidateGrid() As Boolean
        ' Every check sets the result to False rather than returning at once, so one row can
        ' produce several messages before the loop stops.
        Dim returnValue As Boolean = True
        Dim rowIdx As Integer
        For rowIdx = 0 To dgvPaymentItemMap.Rows.Count - 1
            Dim row As DataGridViewRow = dgvPaymentItemMap.Rows(rowIdx)
            If Not row.IsNewRow Then
                ' The key is trimmed and upper-cased, so " cash" and "CASH" count as the same
                ' payment type in the duplicate check below.
                Dim foundKey As String = row.Cells(treezPaymentItemIdx).FormattedValue.ToString.Trim.ToUpper
                ' Both cells are compared with late binding, so a Nothing value also equals "",
                ' and a cell still holding the placeholder counts as unselected. Or evaluates both
                ' sides.
                If dgvPaymentItemMap.Rows(rowIdx).Cells(qbPaymentItemIdx).Value = "" _
                    Or dgvPaymentItemMap.Rows(rowIdx).Cells(qbPaymentOffsetItemIdx).Value = "" Then
                    MessageBox.Show("QuickBooks Payment Item, Deposit Account, and Offset Item must be selected")
                    returnValue = False
                    ' When both cells are unselected, the payment item cell is the one focused and
                    ' opened for editing.
                    If dgvPaymentItemMap.Rows(rowIdx).Cells(qbPaymentItemIdx).Value = "" Then
                        dgvPaymentItemMap.CurrentCell = dgvPaymentItemMap.Rows(rowIdx).Cells(qbPaymentItemIdx)
                        dgvPaymentItemMap.BeginEdit(True)
                    Else
                        dgvPaymentItemMap.CurrentCell = dgvPaymentItemMap.Rows(rowIdx).Cells(qbPaymentOffsetItemIdx)
                        dgvPaymentItemMap.BeginEdit(True)
                    End If
                End If
                ' Only parseability is checked, so any text DateTime.TryParse accepts in the
                ' current culture passes, including "17:30:00" or "5:30 PM".
                If Not String.IsNullOrEmpty(dgvPaymentItemMap.Rows(rowIdx).Cells(depositCutoffIdx).Value) Then
                    Dim tempDate As DateTime
                    If Not DateTime.TryParse(dgvPaymentItemMap.Rows(rowIdx).Cells(depositCutoffIdx).Value.ToString.Trim, tempDate) Then
                        MessageBox.Show("Deposit Cutoff must be blank or a 24-hour HH:MM:SS time")
                        returnValue = False
                    End If
                End If
                If Not String.IsNullOrEmpty(dgvPaymentItemMap.Rows(rowIdx).Cells(treezFeeAmountIdx).Value) Then
                    Dim feeDec As Decimal
                    ' Decimal.TryParse uses the current culture; "abc" fails here, while "-1"
                    ' parses and is then rejected by the next check.
                    If Not Decimal.TryParse(dgvPaymentItemMap.Rows(rowIdx).Cells(treezFeeAmountIdx).Value, feeDec) Then
                        MessageBox.Show("Fee Amount must be numeric")
                        returnValue = False
                    Else
                        If feeDec < 0.0@ Then
                            MessageBox.Show("Fee Amount cannot be less than 0.00")
                            returnValue = False
                        End If
                    End If
                End If
                ' chkRowIdx tracks the position in the inner loop so that a row is not compared
                ' with itself. When two rows clash, the earlier one finds the later one first, and
                ' focus goes to the row being checked.
                Dim chkRowIdx As Integer = 0
                For Each chkRow As DataGridViewRow In dgvPaymentItemMap.Rows()
                    If Not chkRow.IsNewRow And Not rowIdx = chkRowIdx Then
                        If chkRow.Cells(treezPaymentItemIdx).FormattedValue.ToString.Trim.ToUpper = foundKey Then
                            ' The message quotes the other row's text as typed, trimmed but not
                            ' upper-cased.
                            MessageBox.Show("The Treez Payment '" & chkRow.Cells(treezPaymentItemIdx).FormattedValue.ToString.Trim &
                                             "' is already in the cross reference table.")
                            returnValue = False
                            dgvPaymentItemMap.CurrentCell = dgvPaymentItemMap.Rows(rowIdx).Cells(treezPaymentItemIdx)
                            dgvPaymentItemMap.BeginEdit(True)
                            Exit For
                        End If
                    End If
                    chkRowIdx += 1
                Next
                ' Checking stops at the first row with any failure, so problems in later rows
                ' appear only after this one is fixed and Update is clicked again.
                If Not returnValue Then Exit For
            End If
        Next
        Return returnValue
    End Function

    ''' <summary>
    ''' With this handler attached, the grid shows no error dialog of its own for a value it cannot
    ''' display, and the empty string puts the placeholder in a combo cell.
    ''' </summary>
    Private Sub dgvPaymentItemMap_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvPaymentItemMap.DataError
        dgvPaymentItemMap.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = String.Empty
    End Sub

End Class

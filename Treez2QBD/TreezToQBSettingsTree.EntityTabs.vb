' Partial form class whose event handlers keep `currentEntity` in step with the entity settings
' tabs: combo, check box and grid edits are copied into it unless the shared `initializing` flag
' is set. Three cross-reference grids (cash drop, vendor, inventory adjustment) follow the same
' cycle. `RowValidating` rejects blank or duplicate rows, and each commit rebuilds the whole
' sorted `TreezXref` list from the grid. Refresh buttons fetch value lists through
' `TreezToQBMethodHelper.TreezAPI` and append any missing rows. Helper methods repair grid combo
' cells under Mono, and shared owner-draw handlers show a tooltip for long combo items; link
' labels open modal mapping dialogs.
Partial Public Class TreezToQBSettingsTree
    Inherits System.Windows.Forms.Form

    Private Sub cmbGroupMedicalThirdParty_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbGroupMedicalThirdParty.SelectedIndexChanged
        ' The selected item itself is stored as text, not a `SelectedValue`. As in every handler
        ' here, the `initializing` guard stops programmatic loading of the controls from writing
        ' back into the entity.
        If Not initializing Then currentEntity.GroupMedicalThirdPartyBy = CType(cmbGroupMedicalThirdParty.SelectedItem, String)

    End Sub

    Private Sub cmbBillAPAccount_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbBillAPAccount.SelectedIndexChanged
        ' `SelectedValue` is the `ValueMember` of the chosen item; with no selection it is
        ' `Nothing`, and `CType` passes `Nothing` through, so the stored ID becomes `Nothing`.
        If Not initializing Then currentEntity.QBBillAPAccountID = CType(cmbBillAPAccount.SelectedValue, String)

    End Sub
    Private Sub cmbBillExciseCOGSAccount_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbBillExciseCOGSAccount.SelectedIndexChanged
        If Not initializing Then currentEntity.QBBillExciseCOGSAccountID = CType(cmbBillExciseCOGSAccount.SelectedValue, String)

    End Sub

    Private Sub cmbBillNonProductOffsetAccount_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbBillNonProductOffsetAccount.SelectedIndexChanged
        If Not initializing Then currentEntity.QBBillNonProductOffsetAccountID = CType(cmbBillNonProductOffsetAccount.SelectedValue, String)

    End Sub

    Private Sub cbBillTreezPORefNum_CheckedChanged(sender As Object, e As EventArgs) Handles cbBillTreezPORefNum.CheckedChanged
        If Not initializing Then currentEntity.BillTreezPORefNum = cbBillTreezPORefNum.Checked

    End Sub

    Private Sub cbReducedBillFilter_CheckedChanged(sender As Object, e As EventArgs) Handles cbReducedBillFilter.CheckedChanged
        If Not initializing Then currentEntity.BillReducedFilter = cbReducedBillFilter.Checked

    End Sub

    Private Sub cbReducedVendorCreditFilter_CheckedChanged(sender As Object, e As EventArgs) Handles cbReducedVendorCreditFilter.CheckedChanged
        If Not initializing Then currentEntity.VendorCreditReducedFilter = cbReducedVendorCreditFilter.Checked

    End Sub

    Private Sub cbBillUseVendorMap_CheckedChanged(sender As Object, e As EventArgs) Handles cbBillUseVendorMap.CheckedChanged
        ' The label and grid visibility follow the check box only inside the guard, so while
        ' `initializing` is set this handler changes neither the entity nor the visibility.
        If Not initializing Then
            currentEntity.BillUseVendorMap = cbBillUseVendorMap.Checked
            lblVendorXref.Visible = cbBillUseVendorMap.Checked
            dgvVendorXref.Visible = cbBillUseVendorMap.Checked
        End If
    End Sub

    ''' <summary>
    ''' Runs when focus leaves a grid row, and cancelling keeps the user in that row. The committed
    ''' new-row placeholder and loading with `initializing` set skip all checks.
    ''' </summary>
    Private Sub dgvDropXref_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs) Handles dgvDropXref.RowValidating
        If Not initializing Then
            If Not dgvDropXref.Rows(e.RowIndex).IsNewRow Then
                ' `FormattedValue` is the text the cell shows, trimmed and upper-cased, so the
                ' blank and duplicate checks ignore case and surrounding spaces.
                Dim treezValue As String = dgvDropXref.Rows(e.RowIndex).Cells(treezCashDropToFromIdx).FormattedValue.ToString.Trim.ToUpper
                Dim qbValue As String = ""
                If dgvDropXref.Rows(e.RowIndex).Cells(qbCashDropAcctIdx).Value IsNot Nothing Then qbValue = dgvDropXref.Rows(e.RowIndex).Cells(qbCashDropAcctIdx).Value.ToString.Trim.ToUpper
                ' When both values are blank, only the To/From message is shown, because it is
                ' tested first.
                If String.IsNullOrEmpty(treezValue) Or String.IsNullOrEmpty(qbValue) Then
                    If String.IsNullOrEmpty(treezValue) Then
                        MessageBox.Show("The Treez To/From value cannot be blank")
                    Else
                        MessageBox.Show("Please select a QuickBooks G/L Account")
                    End If
                    e.Cancel = True
                Else
                    ' `For Each` gives no index, so this counter tracks each row's position in
                    ' order to skip the row being validated when it is compared with itself.
                    Dim row As Integer = 0
                    For Each r As DataGridViewRow In dgvDropXref.Rows
                        If Not r.IsNewRow And Not e.RowIndex = row Then
                            ' Example: an existing row "Safe " and the edited row "safe" both
                            ' reduce to "SAFE" and the edit is rejected. One message is shown for
                            ' each matching row, and any match cancels.
                            If r.Cells(treezCashDropToFromIdx).FormattedValue.ToString.Trim.ToUpper = treezValue Then
                                MessageBox.Show("The Treez To/From value '" & r.Cells(treezCashDropToFromIdx).FormattedValue.ToString.Trim & "' is already in the cross reference table.")
                                e.Cancel = True
                            End If
                        End If
                        row += 1
                    Next
                End If
            End If
        End If

    End Sub

    Private Sub dgvDropXref_RowValidated(sender As Object, e As DataGridViewCellEventArgs) Handles dgvDropXref.RowValidated, dgvDropXref.CellEndEdit
        ' After every committed row, and every committed edit (Mono raises no RowValidated), the
        ' whole list is rebuilt from the grid, so the entity mirrors the grid, including deletions
        ' and reordering.
        If Not initializing Then currentEntity.CashDropXref = RefreshDropXref()

    End Sub

    ''' <summary>
    ''' Builds a fresh list from the grid rows rather than patching the old one, so rows deleted or
    ''' reordered in the grid are reflected in the entity.
    ''' </summary>
    Private Function RefreshDropXref() As List(Of TreezToQBClassHelper.TreezXref)
        Dim newList As New List(Of TreezToQBClassHelper.TreezXref)
        ' Must run before the rows are read, so each account cell holds the item's value member
        ' and not its shown text.
        ComboTextsToValues(dgvDropXref)
        For Each row As DataGridViewRow In dgvDropXref.Rows
            ' Do not add New row, nor a row still without its To/From value.
            If Not row.IsNewRow AndAlso row.Cells(treezCashDropToFromIdx).Value IsNot Nothing Then
                Dim xref As New TreezToQBClassHelper.TreezXref
                ' Only the To/From text is trimmed; the account ID is stored exactly as the combo
                ' cell holds it.
                xref.TreezValue = row.Cells(treezCashDropToFromIdx).Value.ToString.Trim
                xref.QBListID = row.Cells(qbCashDropAcctIdx).Value.ToString
                newList.Add(xref)
            End If
        Next

        ' Sort List
        If newList.Count > 1 Then newList.Sort(Function(x, y) x.TreezValue.ToUpper.CompareTo(y.TreezValue.ToUpper))

        ' The returned list is sorted case-insensitively, e.g. "bank", "ATM", "Safe" become "ATM",
        ' "bank", "Safe". The grid rows themselves keep the order the user sees.
        Return newList

    End Function

    Private Sub dgvDropXref_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvDropXref.RowEnter
        ' If a new row is being added, set default values.
        If Not initializing Then
            If dgvDropXref.Rows(e.RowIndex).IsNewRow Then
                ' Gives the placeholder row's combo cell the column's list before the user opens
                ' its editor (see `ColumnListToCell`).
                ColumnListToCell(dgvDropXref.Rows(e.RowIndex).Cells(qbCashDropAcctIdx))
                ' An empty string means no account has been chosen. Once the row is committed,
                ' `RowValidating` treats that as blank and asks for a selection.
                dgvDropXref.Rows(e.RowIndex).Cells(qbCashDropAcctIdx).Value = ""
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same rules as the cash-drop grid: blank vendor or account cancels, and a vendor already
    ''' present in another row (ignoring case and spaces) cancels.
    ''' </summary>
    Private Sub dgvVendorXref_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs) Handles dgvVendorXref.RowValidating
        ' Validate that both fields are filled in.
        If Not initializing Then
            If Not dgvVendorXref.Rows(e.RowIndex).IsNewRow Then
                Dim treezValue As String = dgvVendorXref.Rows(e.RowIndex).Cells(treezVendorIdx).FormattedValue.ToString.Trim.ToUpper
                Dim qbValue As String = ""
                If dgvVendorXref.Rows(e.RowIndex).Cells(qbVendorIdx).Value IsNot Nothing Then qbValue = dgvVendorXref.Rows(e.RowIndex).Cells(qbVendorIdx).Value.ToString.Trim.ToUpper
                If String.IsNullOrEmpty(treezValue) Or String.IsNullOrEmpty(qbValue) Then
                    If String.IsNullOrEmpty(treezValue) Then
                        MessageBox.Show("The Treez Vendor cannot be blank")
                    Else
                        MessageBox.Show("Please select a QuickBooks Vendor")
                    End If
                    e.Cancel = True
                Else
                    Dim row As Integer = 0
                    For Each r As DataGridViewRow In dgvVendorXref.Rows
                        If Not r.IsNewRow And Not e.RowIndex = row Then
                            If r.Cells(treezVendorIdx).FormattedValue.ToString.Trim.ToUpper = treezValue Then
                                MessageBox.Show("Treez Vendor '" & r.Cells(treezVendorIdx).FormattedValue.ToString.Trim & "' is already in the cross reference table.")
                                e.Cancel = True
                            End If
                        End If
                        row += 1
                    Next
                End If
            End If
        End If

    End Sub

    Private Sub dgvVendorXref_RowValidated(sender As Object, e As DataGridViewCellEventArgs) Handles dgvVendorXref.RowValidated, dgvVendorXref.CellEndEdit
        ' Also handles `CellEndEdit`, so the vendor list is rebuilt after every committed edit as
        ' well as after each validated row.
        If Not initializing Then currentEntity.VendorXref = RefreshVendorXref()

    End Sub

    Private Function RefreshVendorXref() As List(Of TreezToQBClassHelper.TreezXref)
        Dim newList As New List(Of TreezToQBClassHelper.TreezXref)
        ComboTextsToValues(dgvVendorXref)
        For Each row As DataGridViewRow In dgvVendorXref.Rows
            ' Do not add New row.
            If Not row.IsNewRow Then
                Dim xref As New TreezToQBClassHelper.TreezXref
                ' Unlike the other two rebuilds, only the placeholder row is skipped here, so
                ' every other row's vendor cell is read.
                xref.TreezValue = row.Cells(treezVendorIdx).Value.ToString.Trim
                xref.QBListID = row.Cells(qbVendorIdx).Value.ToString
                newList.Add(xref)
            End If
        Next

        ' Sort List
        If newList.Count > 1 Then newList.Sort(Function(x, y) x.TreezValue.ToUpper.CompareTo(y.TreezValue.ToUpper))

        Return newList

    End Function

    Private Sub dgvVendorXref_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvVendorXref.RowEnter
        ' If a new row is being added, set default values.
        If Not initializing Then
            If dgvVendorXref.Rows(e.RowIndex).IsNewRow Then
                ' Only the value is reset here; this grid's new row is not given the column's list
                ' the way the other two grids are.
                dgvVendorXref.Rows(e.RowIndex).Cells(qbVendorIdx).Value = ""
            End If
        End If

    End Sub

    Private Sub cmbDropClearingAccount_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbDropClearingAccount.SelectedIndexChanged
        If Not initializing Then currentEntity.QBDropClearingAccountID = CType(cmbDropClearingAccount.SelectedValue, String)

    End Sub

    Private Sub cbCashDropSummary_CheckedChanged(sender As Object, e As EventArgs) Handles cbCashDropSummary.CheckedChanged
        If Not initializing Then currentEntity.CashDropSummary = cbCashDropSummary.Checked
    End Sub

    Private Sub btnCashDropRefresh_Click(sender As Object, e As EventArgs) Handles btnCashDropRefresh.Click
        Try
            ' Call Treez API to get the list of Cash Movement From/To Accounts and create cross-ref if needed.
            TreezToQBMethodHelper.TreezAPI = New Treez_3_API_Helper.TreezAPI(TreezToQBMethodHelper.isTreez3Sandbox, TreezToQBMethodHelper.webServiceDomain)
            ' The store ID text is converted with `CLng`; non-numeric text throws and lands in the
            ' `Catch`, which shows the error message. `TreezAPI` is replaced on the shared helper
            ' first, so later callers use this new instance.
            Dim treezCashMovementAccounts As List(Of String) = TreezToQBMethodHelper.TreezAPI.GetCashMovementFromToListPt1(CLng(txtAPIStoreId.Text.Trim))
            ' Entries of this second list missing from the first are merged into it below.
            Dim treezCashMovementAccountsAll As List(Of String) = TreezToQBMethodHelper.TreezAPI.GetCashMovementFromToListPt2(CLng(txtAPIStoreId.Text.Trim))
            For Each ctgy As String In treezCashMovementAccountsAll
                Dim ctg = ctgy
                Dim comparer = From a In treezCashMovementAccounts
                               Where a = ctg
                ' The match is exact and case-sensitive, e.g. first list {"Bank","Safe"} and
                ' second {"Safe","Till"} merge to {"Bank","Safe","Till"}.
                If comparer.Count = 0 Then treezCashMovementAccounts.Add(ctg)
            Next
            ' After the merged list is sorted, each entry is looked up in the grid; existing rows
            ' are never removed or changed, only missing ones are appended.
            Dim hasCategory As Boolean = False
            ' Now compare the account list from Treez to the cross reference rows to see if there are any new accounts to add.
            If treezCashMovementAccounts.Count > 0 Then
                ' First sort the accounts list
                treezCashMovementAccounts.Sort(Function(x, y) x.CompareTo(y))
                ' Then compare the two lists
                For Each ctg As String In treezCashMovementAccounts
                    ' Reset for each entry, since the flag records whether this entry was found
                    ' among the grid rows.
                    hasCategory = False
                    For Each appctg As DataGridViewRow In dgvDropXref.Rows
                        If Not appctg.IsNewRow Then
                            ' Reads column 0 of each row, compared trimmed and upper-cased. So
                            ' "safe" and "Safe" in the merged list produce one grid row: the
                            ' second finds the row the first appended.
                            If ctg.Trim.ToUpper = appctg.Cells(0).Value.ToString.Trim.ToUpper Then
                                hasCategory = True
                                Exit For
                            End If
                        End If
                    Next

                    ' If we didn't find the account, it was a new one, so add it at the end.
                    If Not hasCategory Then
                        ' Setting `initializing` around the programmatic add keeps this grid's
                        ' event handlers from validating or copying the half-filled row.
                        initializing = True
                        Dim r As Integer = dgvDropXref.Rows.Add()
                        dgvDropXref.Rows(r).Cells(treezCashDropToFromIdx).Value = ctg
                        ' New rows start with no account, so the user must pick one before the row
                        ' passes validation.
                        dgvDropXref.Rows(r).Cells(qbCashDropAcctIdx).Value = ""
                        initializing = False
                    End If
                Next
                ' One rebuild after all additions brings the entity list in line with the grid. If
                ' the API returns nothing, neither the grid nor the entity changes, but the
                ' completion message still shows.
                currentEntity.CashDropXref = RefreshDropXref()
            End If
            MessageBox.Show("Treez Cash Movement From/To Accounts refresh is compelted.", "Cash Movement", MessageBoxButtons.OK)
        Catch ex As Exception
            MessageBox.Show("Error getting list for Cash Movement From/To Accounts:" & vbLf & vbLf & ex.Message)
        End Try
    End Sub


    Private Sub cmbInvAdjustExciseTaxAdjustment_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbInvAdjustExciseTaxAdjustment.SelectedIndexChanged
        If Not initializing Then currentEntity.QBInvAdjustExciseTaxAdjustAccountID = CType(cmbInvAdjustExciseTaxAdjustment.SelectedValue, String)

    End Sub

    Private Sub btnInvAdjustRefresh_Click(sender As Object, e As EventArgs) Handles btnInvAdjustRefresh.Click
        Try
            ' Call Treez API to get the list of Inventory Adjust Reasons and create cross-ref if needed.
            TreezToQBMethodHelper.TreezAPI = New Treez_3_API_Helper.TreezAPI(TreezToQBMethodHelper.isTreez3Sandbox, TreezToQBMethodHelper.webServiceDomain)
            ' The store ID is parsed as `Long` and then narrowed with `CInt`; text beyond the
            ' `Integer` range throws and is reported by the `Catch`.
            Dim treezInvAdjustReasons As List(Of String) = TreezToQBMethodHelper.TreezAPI.GetInventoryAdjustmentReasonList(CInt(CLng(txtAPIStoreId.Text.Trim)))
            Dim hasCategory As Boolean = False
            ' Now compare the reason list from Treez to the cross reference rows to see if there are any new reasons to add.
            If treezInvAdjustReasons.Count > 0 Then
                ' The reasons are not sorted, so new rows are appended in the order the API
                ' returns them. Matching against existing rows is by column 0, trimmed and
                ' case-insensitive, as in the cash-drop refresh.
                For Each adj As String In treezInvAdjustReasons
                    hasCategory = False
                    For Each appctg As DataGridViewRow In dgvInvAdjustXref.Rows
                        If Not appctg.IsNewRow Then
                            If adj.Trim.ToUpper = appctg.Cells(0).Value.ToString.Trim.ToUpper Then
                                hasCategory = True
                                Exit For
                            End If
                        End If
                    Next

                    ' If we didn't find the reason, it was a new one, so add it at the end.
                    If Not hasCategory Then
                        ' The guard keeps the grid handlers inactive during the programmatic add,
                        ' and `RefreshInvAdjustXref` after the loop copies the result into the
                        ' entity once.
                        initializing = True
                        Dim r As Integer = dgvInvAdjustXref.Rows.Add()
                        dgvInvAdjustXref.Rows(r).Cells(treezInvAdjustReasonIdx).Value = adj
                        dgvInvAdjustXref.Rows(r).Cells(qbInvAdjustReasonAcctIdx).Value = ""
                        initializing = False
                    End If
                Next
                currentEntity.InvAdjustXref = RefreshInvAdjustXref()
            End If
            MessageBox.Show("Treez Inventory Adjustment reasons refresh is compelted.", "Inventory Adjustment", MessageBoxButtons.OK)
        Catch ex As Exception
            MessageBox.Show("Error getting list Inventory Adjustment reasons:" & vbLf & vbLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same validation as the cash-drop grid, applied to the adjustment reason and its account
    ''' column.
    ''' </summary>
    Private Sub dgvInvAdjustXref_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs) Handles dgvInvAdjustXref.RowValidating
        If Not initializing Then
            If Not dgvInvAdjustXref.Rows(e.RowIndex).IsNewRow Then
                Dim treezValue As String = dgvInvAdjustXref.Rows(e.RowIndex).Cells(treezInvAdjustReasonIdx).FormattedValue.ToString.Trim.ToUpper
                Dim qbValue As String = ""
                If dgvInvAdjustXref.Rows(e.RowIndex).Cells(qbInvAdjustReasonAcctIdx).Value IsNot Nothing Then qbValue = dgvInvAdjustXref.Rows(e.RowIndex).Cells(qbInvAdjustReasonAcctIdx).Value.ToString.Trim.ToUpper
                If String.IsNullOrEmpty(treezValue) Or String.IsNullOrEmpty(qbValue) Then
                    If String.IsNullOrEmpty(treezValue) Then
                        MessageBox.Show("The Treez Inv Adjust Reason value cannot be blank")
                    Else
                        MessageBox.Show("Please select a QuickBooks COGS Account")
                    End If
                    e.Cancel = True
                Else
                    Dim row As Integer = 0
                    For Each r As DataGridViewRow In dgvInvAdjustXref.Rows
                        If Not r.IsNewRow And Not e.RowIndex = row Then
                            If r.Cells(treezInvAdjustReasonIdx).FormattedValue.ToString.Trim.ToUpper = treezValue Then
                                MessageBox.Show("The Treez Inventory Adjust value '" & r.Cells(treezInvAdjustReasonIdx).FormattedValue.ToString.Trim & "' is already in the cross reference table.")
                                e.Cancel = True
                            End If
                        End If
                        row += 1
                    Next
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' As with the other grids, `CellEndEdit` is handled too, so the entity list tracks each
    ''' committed edit.
    ''' </summary>
    Private Sub dgvInvAdjustXref_RowValidated(sender As Object, e As DataGridViewCellEventArgs) Handles dgvInvAdjustXref.RowValidated, dgvInvAdjustXref.CellEndEdit
        If Not initializing Then currentEntity.InvAdjustXref = RefreshInvAdjustXref()

    End Sub

    Private Function RefreshInvAdjustXref() As List(Of TreezToQBClassHelper.TreezXref)
        Dim newList As New List(Of TreezToQBClassHelper.TreezXref)
        ' Converts shown texts back to value members before reading, so `QBListID` receives an ID
        ' and not display text.
        ComboTextsToValues(dgvInvAdjustXref)
        For Each row As DataGridViewRow In dgvInvAdjustXref.Rows
            ' Do not add New row, nor a row still without its reason.
            If Not row.IsNewRow AndAlso row.Cells(treezInvAdjustReasonIdx).Value IsNot Nothing Then
                Dim xref As New TreezToQBClassHelper.TreezXref
                xref.TreezValue = row.Cells(treezInvAdjustReasonIdx).Value.ToString.Trim
                xref.QBListID = row.Cells(qbInvAdjustReasonAcctIdx).Value.ToString
                newList.Add(xref)
            End If
        Next

        ' Sort List
        If newList.Count > 1 Then newList.Sort(Function(x, y) x.TreezValue.ToUpper.CompareTo(y.TreezValue.ToUpper))

        Return newList

    End Function

    ''' <summary>
    ''' Under Mono a grid combo cell commits the text its item shows ("1000 · Checking") rather
    ''' than the item's ValueMember. A combo cell holding the shown text of an item, and no
    ''' item's value, gets that item's value back; on Windows the cells hold values and are left.
    ''' The list and its members are read from the column, where every grid sets them (Mono can
    ''' leave the new row's cell without them).
    ''' </summary>
    Friend Sub ComboTextsToValues(grid As DataGridView)
        ' Reads a property by name through late binding and returns it as a string, so any item
        ' type bound to the column works with its `DisplayMember` and `ValueMember` names.
        Dim member = Function(item As Object, name As String) CStr(CallByName(item, name, CallType.Get))
        ' Visits every combo cell of every row, including the new-row placeholder.
        For Each cell In grid.Rows.Cast(Of DataGridViewRow).SelectMany(Function(r) r.Cells.OfType(Of DataGridViewComboBoxCell))
            Dim column = CType(cell.OwningColumn, DataGridViewComboBoxColumn)
            ' The item list comes from the column, not the cell, since a cell may lack its own
            ' data source.
            Dim items = CType(column.DataSource, IEnumerable).Cast(Of Object)
            ' Finds the first item whose display text equals the cell's current value.
            Dim shown = items.FirstOrDefault(Function(x) Equals(member(x, column.DisplayMember), cell.Value))
            ' A cell is changed only when its value matches some item's display text and no item's
            ' value. Example: with an item shown as "Checking" whose value is "A1", a cell holding
            ' "Checking" becomes "A1", while a cell holding "A1" is left as it is.
            If shown IsNot Nothing AndAlso Not items.Any(Function(x) Equals(member(x, column.ValueMember), cell.Value)) Then cell.Value = member(shown, column.ValueMember)
        Next
    End Sub

    Private Sub dgvInvAdjustXref_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvInvAdjustXref.RowEnter
        ' If a new row is being added, set default values.
        If Not initializing Then
            If dgvInvAdjustXref.Rows(e.RowIndex).IsNewRow Then
                ' Same new-row preparation as the cash-drop grid: attach the column's list, then
                ' start with an empty account.
                ColumnListToCell(dgvInvAdjustXref.Rows(e.RowIndex).Cells(qbInvAdjustReasonAcctIdx))
                dgvInvAdjustXref.Rows(e.RowIndex).Cells(qbInvAdjustReasonAcctIdx).Value = ""
            End If
        End If

    End Sub

    ''' <summary>
    ''' Gives the new row's combo cell its column's list and members. Under Mono a grid whose columns
    ''' are rebuilt while it is shown keeps a new row without them, and its editor offers nothing.
    ''' </summary>
    Private Sub ColumnListToCell(cell As DataGridViewComboBoxCell)
        ' The cell must belong to a combo column; its display and value members are set before its
        ' data source is assigned.
        Dim column = CType(cell.OwningColumn, DataGridViewComboBoxColumn)
        cell.DisplayMember = column.DisplayMember
        cell.ValueMember = column.ValueMember
        cell.DataSource = column.DataSource
    End Sub

    Private Sub lnkMapProducts_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkMapProducts.LinkClicked
        ' Each link opens a new mapping dialog, passes it this settings form through
        ' `LoadSettings`, and blocks in `ShowDialog` until it is closed. Only then is the link
        ' marked visited.
        Dim frm As New ProductItemMap
        frm.LoadSettings(Me)
        frm.ShowDialog()
        lnkMapProducts.LinkVisited = True

    End Sub

    Private Sub lnkMapPayments_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkMapPayments.LinkClicked
        Dim frm As New PaymentItemMap
        frm.LoadSettings(Me)
        frm.ShowDialog()
        lnkMapPayments.LinkVisited = True

    End Sub

    Private Sub lnkMapTaxes_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkMapTaxes.LinkClicked
        Dim frm As New TaxItemMap
        frm.LoadSettings(Me)
        frm.ShowDialog()
        lnkMapTaxes.LinkVisited = True

    End Sub

    Private Sub cmbEntityQBFile_DrawItem(sender As Object, e As DrawItemEventArgs) Handles cmbEntityQBFile.DrawItem, cmbSalesRecCustomer.DrawItem, cmbSubtotalItem.DrawItem,
                                                                                                  cmbBillAPAccount.DrawItem, cmbBillExciseCOGSAccount.DrawItem, cmbQBClass.DrawItem,
                                                                                                  cmbDropClearingAccount.DrawItem, cmbPointsAccount.DrawItem, cmbTotalSalesOffestItem.DrawItem,
                                                                                                  cmbDiscountItem.DrawItem, cmbReturnItem.DrawItem, cmbGroupMedicalThirdParty.DrawItem,
                                                                                                  cmbGroupAdultMedicalBy.DrawItem, cmbInvAdjustExciseTaxAdjustment.DrawItem, cmbCardFeesItem.DrawItem,
                                                                                                  cmbBillNonProductOffsetAccount.DrawItem, cmbTipItem.DrawItem
        ' By using sender, one method could handle the DrawItem event of several controls.
        If e.Index >= 0 Then
            ' One owner-draw handler serves all the listed combos, so the control being drawn
            ' comes from `sender`.
            Dim cmb As ComboBox = TryCast(sender, ComboBox)
            'Get the item from the collection.
            Dim objComboItem As Object = cmb.Items(e.Index)
            ' `GetItemText` applies the combo's `DisplayMember`, so the drawn text matches what
            ' the combo would show for that item.
            Dim strItemText As String = cmb.GetItemText(objComboItem)

            'Using the DrawString method, draw each item in the combo box.
            e.DrawBackground()
            ' `e.ForeColor` already reflects the item's selected state, so highlighted items are
            ' drawn in the highlight text colour over the background `DrawBackground` painted.
            Using solidBrush As New SolidBrush(e.ForeColor)
                e.Graphics.DrawString(strItemText, e.Font, solidBrush, e.Bounds)
            End Using
            'display tooltip when item goes deeply into the dropdown 
            'and is "cut off" of the combo, for the highlighted item of the open list
            If (e.State And DrawItemState.Selected) = DrawItemState.Selected AndAlso cmb.DroppedDown Then
                ' Shows the full text of the highlighted item for 2000 ms while the list is open,
                ' so items cut off by the combo's width can still be read.
                ToolTip1.Show(strItemText, cmb, 2000)
            End If
        End If

    End Sub

    Private Sub cbExcludeBills_CheckedChanged(sender As Object, e As EventArgs) Handles cbExcludeBills.CheckedChanged
        ' Only the entity update is guarded; the tab state below is set every time the check box
        ' changes, including while settings are loaded with `initializing` set.
        If Not initializing Then currentEntity.ExcludeBillProcessing = cbExcludeBills.Checked

        For Each tp As TabPage In tcEntity.TabPages
            ' The tab is found by its caption, so this text must match the tab's caption exactly;
            ' otherwise the loop finds nothing and the tab stays enabled.
            If tp.Text = "Bills/Bill Credits" Then
                tp.Enabled = Not cbExcludeBills.Checked
                Exit For
            End If
        Next

    End Sub

    Private Sub cbExcludeCashMovement_CheckedChanged(sender As Object, e As EventArgs) Handles cbExcludeCashMovement.CheckedChanged
        ' Same pattern as the bills check box: the flag is saved outside loading, and the tab
        ' captioned "Cash Drop" is disabled while processing is excluded.
        If Not initializing Then currentEntity.ExcludeCashMovementProcessing = cbExcludeCashMovement.Checked

        For Each tp As TabPage In tcEntity.TabPages
            If tp.Text = "Cash Drop" Then
                tp.Enabled = Not cbExcludeCashMovement.Checked
                Exit For
            End If
        Next

    End Sub
    Private Sub cbExcludeInvAdjust_CheckedChanged(sender As Object, e As EventArgs) Handles cbExcludeInvAdjust.CheckedChanged
        ' Same pattern for the tab captioned "Inv Adjust".
        If Not initializing Then currentEntity.ExcludeInvAdjustProcessing = cbExcludeInvAdjust.Checked

        For Each tp As TabPage In tcEntity.TabPages
            If tp.Text = "Inv Adjust" Then
                tp.Enabled = Not cbExcludeInvAdjust.Checked
                Exit For
            End If
        Next

    End Sub

    Private Sub cmbEntityQBFile_DropDownClosed(sender As Object, e As EventArgs) Handles cmbEntityQBFile.DropDownClosed, cmbSalesRecCustomer.DropDownClosed, cmbSubtotalItem.DropDownClosed,
                                                                                                         cmbBillAPAccount.DropDownClosed, cmbBillExciseCOGSAccount.DropDownClosed, cmbQBClass.DropDownClosed,
                                                                                                         cmbDropClearingAccount.DropDownClosed, cmbPointsAccount.DropDownClosed, cmbTotalSalesOffestItem.DropDownClosed,
                                                                                                         cmbDiscountItem.DropDownClosed, cmbReturnItem.DropDownClosed, cmbGroupMedicalThirdParty.DropDownClosed,
                                                                                                         cmbGroupAdultMedicalBy.DropDownClosed, cmbInvAdjustExciseTaxAdjustment.DropDownClosed, cmbCardFeesItem.DropDownClosed,
                                                                                                         cmbBillNonProductOffsetAccount.DropDownClosed, cmbTipItem.DropDownClosed
        Dim cmb As ComboBox = TryCast(sender, ComboBox)
        ' Hides any item tooltip left by the `DrawItem` handler once the list closes, so it does
        ' not stay over the form.
        ToolTip1.Hide(cmb)

    End Sub

    Private Sub btnTestAPIConnection_Click(sender As Object, e As EventArgs) Handles btnTestAPIConnection.Click
        Dim validationMessage As String = ""
        Try
            ' `ValidateAPIConnection` signals success with an empty or `Nothing` message; any
            ' other text is shown as the failure reason, and exceptions get their own message.
            validationMessage = ValidateAPIConnection()
            If String.IsNullOrEmpty(validationMessage) Then
                MessageBox.Show("Connection to Treez was successful.", "Test Treez Connection", MessageBoxButtons.OK)
            Else
                MessageBox.Show("Connection to Treez failed." & vbLf & vbLf & validationMessage, "Test Treez Connection", MessageBoxButtons.OK)
            End If
        Catch ex As Exception
            MessageBox.Show("Exception error while testing Treez Connection:" & vbLf & vbLf & ex.Message, "Test Treez Connection", MessageBoxButtons.OK)
        End Try

    End Sub

    Private Sub dgvDropXref_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvDropXref.DataError
        ' Handling `DataError` stops the grid from showing its default error dialog when a cell
        ' value cannot be displayed, such as an ID not in the combo list.
        Dim row As DataGridViewRow = dgvDropXref.Rows(e.RowIndex)
        ' The cell is blanked instead, which makes `RowValidating` ask for a new selection when
        ' the row is left.
        row.Cells(e.ColumnIndex).Value = ""
    End Sub

    Private Sub dgvInvAdjustXref_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvInvAdjustXref.DataError
        Dim row As DataGridViewRow = dgvInvAdjustXref.Rows(e.RowIndex)
        ' Same recovery for the adjustment grid: the cell that failed to display is emptied.
        row.Cells(e.ColumnIndex).Value = ""
    End Sub

    Private Sub dgvVendorXref_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvVendorXref.DataError
        Dim row As DataGridViewRow = dgvVendorXref.Rows(e.RowIndex)
        ' Same recovery for the vendor grid.
        row.Cells(e.ColumnIndex).Value = ""
    End Sub

    Private Sub TreezToQBSettingsTree_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' If a cell is in edit mode, it won't be validated unless we
        ' shift focus from the DataGridView control
        If Not Validate() Then
            ' `Validate` fails when a grid's `RowValidating` cancelled, so the form stays open
            ' with the user in the invalid row rather than closing with the edit lost.
            e.Cancel = True
        End If
    End Sub

End Class

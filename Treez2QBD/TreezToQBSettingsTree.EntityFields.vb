' Event handlers for the entity settings panel. Each control handler copies its value into
' currentEntity, but only while the shared initializing flag is False, so loading the form does
' not write back into the entity. When the panel loses focus, panEntity_Validating compares
' currentEntity with the initialEntity snapshot, including six cross-reference lists compared
' without regard to order. If they differ, it offers to add or update the entry, validates it,
' rebuilds entitySettingsList, refreshes the list box, resets the editor and saves. Numeric text
' boxes follow a two-step pattern: Validating rejects bad input by cancelling the focus change,
' and Validated then stores the accepted value.
Imports Treez2QBD.TreezToQBClassHelper
Imports System.Xml.Schema
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Button
Imports Treez2QBD.TreezToQBMethodHelper

Partial Public Class TreezToQBSettingsTree
    Inherits System.Windows.Forms.Form

#Region "Entity"
    ''' <summary>
    ''' Runs when focus leaves the entity panel and decides whether currentEntity differs from
    ''' initialEntity. The general comparison runs first. Then each xref list is checked in turn,
    ''' and each check runs only while no difference has been found, so the first difference skips
    ''' the rest. Setting e.Cancel keeps focus on the panel after a failed validation.
    ''' </summary>
    Private Sub panEntity_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles panEntity.Validating
        ' Mono validates the panel on the first click in the window, before any store is shown.
        If currentEntity Is Nothing Then Exit Sub
        ' The save prompt below fires only when this ends up False.
        Dim entityUnchanged As Boolean = False
        ' The button caption chooses the verb in the prompt. It is "add" only when the caption is
        ' exactly "Add"; any other caption gives "update".
        Dim actionText = ""
        If btnEntityAddUpdate.Text = "Add" Then
            actionText = "add"
        Else
            actionText = "update"
        End If
        'particular entity changes
        Dim propertiesToIgnore As New List(Of String)
        ' These six lists are left out of the general comparison. Each is checked below with its
        ' own rules for Nothing, count and sorted pairwise comparison.
        propertiesToIgnore.Add("ProductXref")
        propertiesToIgnore.Add("PaymentItemXref")
        propertiesToIgnore.Add("TaxItemXref")
        propertiesToIgnore.Add("CashDropXref")
        propertiesToIgnore.Add("InvAdjustXref")
        propertiesToIgnore.Add("VendorXref")
        ' CompareObjects returns True when the objects match once the listed properties are
        ' ignored. That True seeds entityUnchanged for the list checks below.
        entityUnchanged = CompareObjects(initialEntity, currentEntity, propertiesToIgnore)
        'Treez-to-QuickBooks lists
        If entityUnchanged Then
            ' A list that is Nothing counts the same as an empty list. For example, initial
            ' Nothing and current with 0 entries stays unchanged, while initial Nothing and
            ' current with 1 entry is a change.
            If initialEntity.ProductXref Is Nothing AndAlso currentEntity.ProductXref Is Nothing Then
                'no changes
            ElseIf initialEntity.ProductXref Is Nothing Or currentEntity.ProductXref Is Nothing Then
                'there are changes due to at least one list being empty--but is it actually empty
                If initialEntity.ProductXref Is Nothing Then
                    ' Only this side can be non-Nothing here, so reading Count is reached only on
                    ' an existing list.
                    If currentEntity.ProductXref.Count > 0 Then
                        entityUnchanged = False
                    End If
                Else
                    'current must be nothing
                    If initialEntity.ProductXref.Count > 0 Then
                        entityUnchanged = False
                    End If
                End If
            Else
                ' Different lengths, such as 3 entries against 4, count as a change without
                ' comparing any entries.
                If initialEntity.ProductXref.Count <> currentEntity.ProductXref.Count Then
                    'there are changes
                    entityUnchanged = False
                Else
                    'cycle through the list and check for differences
                    'get in the same order
                    initialEntity.ProductXref.Sort(Function(x, y) x.TreezValue.Trim.ToUpper.CompareTo(y.TreezValue.Trim.ToUpper))
                    ' Both lists are sorted in place by trimmed, upper-cased TreezValue so
                    ' matching entries land at the same index. For example, ["b", "A "] and ["a",
                    ' "B"] both become key order A, B. This reorders the lists held by both
                    ' entities. List.Sort is not stable, so entries that share a key have no fixed
                    ' relative order.
                    currentEntity.ProductXref.Sort(Function(x, y) x.TreezValue.Trim.ToUpper.CompareTo(y.TreezValue.Trim.ToUpper))

                    For i = 0 To initialEntity.ProductXref.Count - 1
                        ' Entries are compared pairwise with nothing ignored, and the loop stops
                        ' at the first mismatch. With two empty lists the loop never runs and
                        ' entityUnchanged stays True.
                        entityUnchanged = CompareObjects(initialEntity.ProductXref(i), currentEntity.ProductXref(i), Nothing)
                        If entityUnchanged = False Then
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        If entityUnchanged Then
            ' Same Nothing, count and sorted pairwise check as ProductXref, applied to
            ' PaymentItemXref.
            If initialEntity.PaymentItemXref Is Nothing AndAlso currentEntity.PaymentItemXref Is Nothing Then
                'no changes
            ElseIf initialEntity.PaymentItemXref Is Nothing Or currentEntity.PaymentItemXref Is Nothing Then
                'there are changes due to at least one list being empty--but is it actually empty
                If initialEntity.PaymentItemXref Is Nothing Then
                    If currentEntity.PaymentItemXref.Count > 0 Then
                        entityUnchanged = False
                    End If
                Else
                    'current must be nothing
                    If initialEntity.PaymentItemXref.Count > 0 Then
                        entityUnchanged = False
                    End If
                End If
            Else
                If initialEntity.PaymentItemXref.Count <> currentEntity.PaymentItemXref.Count Then
                    'there are changes
                    entityUnchanged = False
                Else
                    'cycle through the list and check for differences
                    'get in the same order
                    initialEntity.PaymentItemXref.Sort(Function(x, y) x.TreezValue.Trim.ToUpper.CompareTo(y.TreezValue.Trim.ToUpper))
                    currentEntity.PaymentItemXref.Sort(Function(x, y) x.TreezValue.Trim.ToUpper.CompareTo(y.TreezValue.Trim.ToUpper))

                    For i = 0 To initialEntity.PaymentItemXref.Count - 1
                        entityUnchanged = CompareObjects(initialEntity.PaymentItemXref(i), currentEntity.PaymentItemXref(i), Nothing)
                        If entityUnchanged = False Then
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        If entityUnchanged Then
            ' Same check, applied to TaxItemXref.
            If initialEntity.TaxItemXref Is Nothing AndAlso currentEntity.TaxItemXref Is Nothing Then
                'no changes
            ElseIf initialEntity.TaxItemXref Is Nothing Or currentEntity.TaxItemXref Is Nothing Then
                'there are changes due to at least one list being empty--but is it actually empty
                If initialEntity.TaxItemXref Is Nothing Then
                    If currentEntity.TaxItemXref.Count > 0 Then
                        entityUnchanged = False
                    End If
                Else
                    'current must be nothing
                    If initialEntity.TaxItemXref.Count > 0 Then
                        entityUnchanged = False
                    End If
                End If
            Else
                If initialEntity.TaxItemXref.Count <> currentEntity.TaxItemXref.Count Then
                    'there are changes
                    entityUnchanged = False
                Else
                    'cycle through the list and check for differences
                    'get in the same order
                    initialEntity.TaxItemXref.Sort(Function(x, y) x.TreezValue.Trim.ToUpper.CompareTo(y.TreezValue.Trim.ToUpper))
                    currentEntity.TaxItemXref.Sort(Function(x, y) x.TreezValue.Trim.ToUpper.CompareTo(y.TreezValue.Trim.ToUpper))

                    For i = 0 To initialEntity.TaxItemXref.Count - 1
                        entityUnchanged = CompareObjects(initialEntity.TaxItemXref(i), currentEntity.TaxItemXref(i), Nothing)
                        If entityUnchanged = False Then
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        If entityUnchanged Then
            ' Same check, applied to CashDropXref.
            If initialEntity.CashDropXref Is Nothing AndAlso currentEntity.CashDropXref Is Nothing Then
                'no changes
            ElseIf initialEntity.CashDropXref Is Nothing Or currentEntity.CashDropXref Is Nothing Then
                'there are changes due to at least one list being empty--but is it actually empty
                If initialEntity.CashDropXref Is Nothing Then
                    If currentEntity.CashDropXref.Count > 0 Then
                        entityUnchanged = False
                    End If
                Else
                    'current must be nothing
                    If initialEntity.CashDropXref.Count > 0 Then
                        entityUnchanged = False
                    End If
                End If
            Else
                If initialEntity.CashDropXref.Count <> currentEntity.CashDropXref.Count Then
                    'there are changes
                    entityUnchanged = False
                Else
                    'cycle through the list and check for differences
                    'get in the same order
                    initialEntity.CashDropXref.Sort(Function(x, y) x.TreezValue.Trim.ToUpper.CompareTo(y.TreezValue.Trim.ToUpper))
                    currentEntity.CashDropXref.Sort(Function(x, y) x.TreezValue.Trim.ToUpper.CompareTo(y.TreezValue.Trim.ToUpper))

                    For i = 0 To initialEntity.CashDropXref.Count - 1
                        entityUnchanged = CompareObjects(initialEntity.CashDropXref(i), currentEntity.CashDropXref(i), Nothing)
                        If entityUnchanged = False Then
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        If entityUnchanged Then
            ' Same check, applied to InvAdjustXref.
            If initialEntity.InvAdjustXref Is Nothing AndAlso currentEntity.InvAdjustXref Is Nothing Then
                'no changes
            ElseIf initialEntity.InvAdjustXref Is Nothing Or currentEntity.InvAdjustXref Is Nothing Then
                'there are changes due to at least one list being empty--but is it actually empty
                If initialEntity.InvAdjustXref Is Nothing Then
                    If currentEntity.InvAdjustXref.Count > 0 Then
                        entityUnchanged = False
                    End If
                Else
                    'current must be nothing
                    If initialEntity.InvAdjustXref.Count > 0 Then
                        entityUnchanged = False
                    End If
                End If
            Else
                If initialEntity.InvAdjustXref.Count <> currentEntity.InvAdjustXref.Count Then
                    'there are changes
                    entityUnchanged = False
                Else
                    'cycle through the list and check for differences
                    'get in the same order
                    initialEntity.InvAdjustXref.Sort(Function(x, y) x.TreezValue.Trim.ToUpper.CompareTo(y.TreezValue.Trim.ToUpper))
                    currentEntity.InvAdjustXref.Sort(Function(x, y) x.TreezValue.Trim.ToUpper.CompareTo(y.TreezValue.Trim.ToUpper))

                    For i = 0 To initialEntity.InvAdjustXref.Count - 1
                        entityUnchanged = CompareObjects(initialEntity.InvAdjustXref(i), currentEntity.InvAdjustXref(i), Nothing)
                        If entityUnchanged = False Then
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        If entityUnchanged Then
            ' Same check, applied to VendorXref, the last of the six lists.
            If initialEntity.VendorXref Is Nothing AndAlso currentEntity.VendorXref Is Nothing Then
                'no changes
            ElseIf initialEntity.VendorXref Is Nothing Or currentEntity.VendorXref Is Nothing Then
                'there are changes due to at least one list being empty--but is it actually empty
                If initialEntity.VendorXref Is Nothing Then
                    If currentEntity.VendorXref.Count > 0 Then
                        entityUnchanged = False
                    End If
                Else
                    'current must be nothing
                    If initialEntity.VendorXref.Count > 0 Then
                        entityUnchanged = False
                    End If
                End If
            Else
                If initialEntity.VendorXref.Count <> currentEntity.VendorXref.Count Then
                    'there are changes
                    entityUnchanged = False
                Else
                    'cycle through the list and check for differences
                    'get in the same order
                    initialEntity.VendorXref.Sort(Function(x, y) x.TreezValue.Trim.ToUpper.CompareTo(y.TreezValue.Trim.ToUpper))
                    currentEntity.VendorXref.Sort(Function(x, y) x.TreezValue.Trim.ToUpper.CompareTo(y.TreezValue.Trim.ToUpper))

                    For i = 0 To initialEntity.VendorXref.Count - 1
                        entityUnchanged = CompareObjects(initialEntity.VendorXref(i), currentEntity.VendorXref(i), Nothing)
                        If entityUnchanged = False Then
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        'check for changes
        If entityUnchanged = False Then
            ' AndAlso evaluates atMaxEntity first, so the message box is never shown when
            ' atMaxEntity is True. In that case control goes straight to the Else branch.
            If atMaxEntity = False AndAlso MessageBox.Show("Entity changes have been made. Do you want to " & actionText & "  the changes?", "Unsaved changes", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                ' An empty or Nothing result means the settings passed. Any other text is the list
                ' of problems shown to the user below.
                Dim resultWarningText = ValidateSettings("Entity")
                'remove old version of updated entity
                If String.IsNullOrEmpty(resultWarningText) Then
                    ' For an update, the old copy is removed at lbEntity.SelectedIndex. This
                    ' depends on the list box order matching the position of each entity in
                    ' entitySettingsList.
                    If btnEntityAddUpdate.Text = "Update" Then
                        'remove entity from list
                        entitySettingsList.RemoveAt(lbEntity.SelectedIndex)
                    End If
                    'add/update item in the list
                    If currentEntity.Id Is Nothing OrElse currentEntity.Id = Guid.Empty Then
                        ' An entity with no Id, or an empty Guid, gets a new Guid the first time
                        ' it is saved. Existing Ids are kept.
                        currentEntity.Id = Guid.NewGuid()
                    End If
                    ' PartialEntityData is cleared on every entity saved through this path.
                    currentEntity.PartialEntityData = False
                    entitySettingsList.Add(currentEntity)
                    ' The list is kept ordered by EntityName after each add, using
                    ' culture-sensitive String.CompareTo.
                    entitySettingsList.Sort(Function(x, y) x.EntityName.CompareTo(y.EntityName))
                    ' Order matters here: the list box is rebuilt from the sorted list, then the
                    ' editor is reset, then the settings are saved.
                    ResetEntityListbox()
                    ResetEntity()
                    SaveSettings()
                Else
                    ' The message joins the validation text after a blank line. Cancelling below
                    ' keeps the user on the panel with the edits still pending.
                    MessageBox.Show("Please correct the following validation issues:" + vbLf + vbLf + resultWarningText)
                    'set control focus back to textbox
                    e.Cancel = True
                End If
            Else
                ' Declining the prompt, or leaving at the store limit (no prompt then), drops the
                ' pending edits through ResetEntity without saving.
                ResetEntity()
            End If
        End If
    End Sub
    ''' <summary>
    ''' A blank value passes, because Validated turns it into "0". Text that is not an integer, or
    ''' is negative, cancels the focus change. For example, " 12 " passes after trimming, "-3" fails
    ''' the range check, and "abc" fails the parse.
    ''' </summary>
    Private Sub txtProcessBuffer_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtProcessBuffer.Validating
        If initializing = False Then
            If String.IsNullOrEmpty(txtProcessBuffer.Text.Trim) Then
                'default
            Else
                Dim ProcessBufferInteger As Integer = 0
                If Integer.TryParse(txtProcessBuffer.Text.Trim, ProcessBufferInteger) Then
                    'must be 0 or greater
                    If ProcessBufferInteger < 0 Then
                        MessageBox.Show("The Processing Buffer must be 0 or greater.", "Processing Buffer Error", MessageBoxButtons.OK)
                        e.Cancel = True
                    End If
                Else
                    MessageBox.Show("The Processing Buffer must be an integer.", "Processing Buffer Error", MessageBoxButtons.OK)
                    e.Cancel = True
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Runs only after Validating accepted the text. Blank text is rewritten as "0" before it is
    ''' stored, so the entity never receives an empty buffer.
    ''' </summary>
    Private Sub txtProcessBuffer_Validated(sender As Object, e As System.EventArgs) Handles txtProcessBuffer.Validated
        If initializing = False AndAlso currentEntity IsNot Nothing Then
            If String.IsNullOrEmpty(txtProcessBuffer.Text.Trim) Then
                'change to default
                txtProcessBuffer.Text = "0"
            End If
            If String.IsNullOrEmpty(txtProcessBuffer.Text.Trim) = False Then
                ' The trimmed text is stored as it stands; it already passed the integer check in
                ' Validating.
                currentEntity.ProcessBuffer = txtProcessBuffer.Text.Trim
            End If
        End If

    End Sub
    ''' <summary>
    ''' Copies the client ID on every keystroke, not on validation. UpdateTreezTestButton runs even
    ''' during initialization.
    ''' </summary>
    Private Sub txtAPIClientID_TextChanged(sender As Object, e As System.EventArgs) Handles txtAPIClientID.TextChanged
        If initializing = False Then
            currentEntity.TreezAPIClientID = txtAPIClientID.Text.Trim
        End If
        UpdateTreezTestButton()
    End Sub
    ''' <summary>
    ''' Same per-keystroke copy as the client ID, for the secret. Neither field affects the test
    ''' button's visibility.
    ''' </summary>
    Private Sub txtAPIClientSecret_TextChanged(sender As Object, e As System.EventArgs) Handles txtAPIClientSecret.TextChanged
        If initializing = False Then
            currentEntity.TreezAPIClientSecret = txtAPIClientSecret.Text.Trim
        End If
        UpdateTreezTestButton()
    End Sub
    ''' <summary>
    ''' The store ID must parse as Int64 and be at least 1. When allowAllEntity is False, it must
    ''' also match a StoreID in assignedEntityList. For example, "0" fails the range check, and "42"
    ''' fails when no assigned entry has StoreID 42. A blank value passes.
    ''' </summary>
    Private Sub txtAPIStoreId_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtAPIStoreId.Validating
        If initializing = False Then
            If String.IsNullOrEmpty(txtAPIStoreId.Text.Trim) = False Then
                Dim StoreIdInteger As Int64 = 0
                If Int64.TryParse(txtAPIStoreId.Text.Trim, StoreIdInteger) Then
                    'must be 1 or greater
                    If StoreIdInteger < 1 Then
                        MessageBox.Show("The Treez Store ID must be greater than 0.", "Store ID Error", MessageBoxButtons.OK)
                        e.Cancel = True
                    Else
                        If allowAllEntity = False Then
                            ' Find returns Nothing when no assigned entry has this StoreID, which
                            ' triggers the access message below.
                            Dim checkAssignedEntity = assignedEntityList.Find(Function(x) (x.StoreID = StoreIdInteger))
                            If checkAssignedEntity Is Nothing Then
                                Dim myMessage = "Your account does not allow access to the entered store."
                                myMessage = myMessage & vbLf & "Contact Lanmevex to enable this store."
                                MessageBox.Show(myMessage, "Invalid Store", MessageBoxButtons.OK)
                                e.Cancel = True
                            End If
                        End If
                    End If
                Else
                    MessageBox.Show("The Treez Store ID must be an integer.", "Store ID Error", MessageBoxButtons.OK)
                    e.Cancel = True
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' After validation, blank text clears TreezAPIStoreID to Nothing. Otherwise the text, already
    ''' accepted by the Int64 parse in Validating, is converted and stored. The test button is
    ''' refreshed in both cases.
    ''' </summary>
    Private Sub txtAPIStoreId_Validated(sender As Object, e As System.EventArgs) Handles txtAPIStoreId.Validated
        If initializing = False AndAlso currentEntity IsNot Nothing Then
            If String.IsNullOrEmpty(txtAPIStoreId.Text.Trim) = False Then
                currentEntity.TreezAPIStoreID = Convert.ToInt64(txtAPIStoreId.Text.Trim)
            Else
                currentEntity.TreezAPIStoreID = Nothing
            End If
        End If
        UpdateTreezTestButton()
    End Sub
    ''' <summary>
    ''' The test button hides only when not initializing and the store ID text is blank. During
    ''' initialization it always stays visible.
    ''' </summary>
    Private Sub UpdateTreezTestButton()
        Dim canTestConnection = True
        If initializing = False Then
            If String.IsNullOrEmpty(txtAPIStoreId.Text.Trim) Then
                canTestConnection = False
            End If
        End If
        If canTestConnection Then
            btnTestAPIConnection.Visible = True
        Else
            btnTestAPIConnection.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Checking this box disables the inventory-adjustment excise combo and forces it to index 0,
    ''' which the inline note labels None. Unchecking re-enables the combo but keeps whatever
    ''' selection it has.
    ''' </summary>
    Private Sub cbExciseInCOGS_CheckedChanged(sender As Object, e As System.EventArgs) Handles cbExciseInCOGS.CheckedChanged
        If initializing = False Then
            currentEntity.ExciseInCOGS = cbExciseInCOGS.Checked
            cmbInvAdjustExciseTaxAdjustment.Enabled = Not cbExciseInCOGS.Checked
            If cbExciseInCOGS.Checked Then
                cmbInvAdjustExciseTaxAdjustment.SelectedIndex = 0 'None
                cmbInvAdjustExciseTaxAdjustment.Refresh()
            End If
        End If
    End Sub
    ''' <summary>
    ''' If the chosen file differs from ActiveQBFileAndPath while a file is open, that file is
    ''' closed and the status label reset. UpdateQBControls then runs, and ActiveQBFileAndPath is
    ''' refreshed from qbconn. Finally the three mapping links are enabled only when a file name is
    ''' set, and their visited state is cleared either way.
    ''' </summary>
    Private Sub cmbEntityQBFile_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbEntityQBFile.SelectedIndexChanged
        If initializing = False Then
            currentEntity.QBFullFileName = cmbEntityQBFile.SelectedValue
            If currentEntity.QBFullFileName.Equals(ActiveQBFileAndPath) = False Then
                'disconnect from current file
                If String.IsNullOrEmpty(ActiveQBFileAndPath) = False Then
                    CloseQBFile()
                    lblQBFileStatus.Text = "Not Connected"
                    lblQBFileStatus.Refresh()
                End If
            End If
            'QB file changed
            UpdateQBControls()

            ' ActiveQBFileAndPath is read from qbconn after UpdateQBControls. The comparison above
            ' on the next change uses this value.
            ActiveQBFileAndPath = qbconn.CurrentQBCompanyFileName
            If String.IsNullOrEmpty(currentEntity.QBFullFileName) = False Then
                lnkMapProducts.Enabled = True
                lnkMapProducts.LinkVisited = False
                lnkMapPayments.Enabled = True
                lnkMapPayments.LinkVisited = False
                lnkMapTaxes.Enabled = True
                lnkMapTaxes.LinkVisited = False
            Else
                lnkMapProducts.Enabled = False
                lnkMapProducts.LinkVisited = False
                lnkMapPayments.Enabled = False
                lnkMapPayments.LinkVisited = False
                lnkMapTaxes.Enabled = False
                lnkMapTaxes.LinkVisited = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' SelectedValue is Nothing when no item is selected, so the class ID can become Nothing here.
    ''' </summary>
    Private Sub cmbQBClass_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbQBClass.SelectedIndexChanged
        If initializing = False Then
            currentEntity.QBClassID = cmbQBClass.SelectedValue
        End If
    End Sub
    ''' <summary>
    ''' This stores the selected item itself, not a SelectedValue.
    ''' </summary>
    Private Sub cmbEntityType_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbEntityType.SelectedIndexChanged
        If initializing = False Then
            currentEntity.EntityType = cmbEntityType.SelectedItem
        End If
    End Sub
    ''' <summary>
    ''' Only the date part of the picker value is kept, so a time chosen in the afternoon is stored
    ''' as midnight of that day. The other last-processed pickers below follow the same rule.
    ''' </summary>
    Private Sub dtReceiptLastProcessed_ValueChanged(sender As Object, e As System.EventArgs) Handles dtReceiptLastProcessed.ValueChanged
        If initializing = False Then
            currentEntity.ReceiptLastProcessed = dtReceiptLastProcessed.Value.Date
        End If
    End Sub
    Private Sub dtBillLastProcessed_ValueChanged(sender As Object, e As System.EventArgs) Handles dtBillLastProcessed.ValueChanged
        If initializing = False Then
            currentEntity.BillLastProcessed = dtBillLastProcessed.Value.Date
        End If
    End Sub
    Private Sub dtBillCreditLastProcessed_ValueChanged(sender As Object, e As System.EventArgs) Handles dtBillCreditLastProcessed.ValueChanged
        If initializing = False Then
            currentEntity.BillCreditLastProcessed = dtBillCreditLastProcessed.Value.Date
        End If
    End Sub
    Private Sub dtDropLastProcessed_ValueChanged(sender As Object, e As System.EventArgs) Handles dtDropLastProcessed.ValueChanged
        If initializing = False Then
            currentEntity.DropLastProcessed = dtDropLastProcessed.Value.Date
        End If
    End Sub
    Private Sub dtInvAdjustProcessed_ValueChanged(sender As Object, e As System.EventArgs) Handles dtInvAdjustProcessed.ValueChanged
        If initializing = False Then
            currentEntity.InvAdjustLastProcessed = dtInvAdjustProcessed.Value.Date
        End If
    End Sub
    ''' <summary>
    ''' The checkbox state is copied straight into AllowAutomatedProcess.
    ''' </summary>
    Private Sub cbAutomatedProcess_CheckedChanged(sender As Object, e As System.EventArgs) Handles cbAutomatedProcess.CheckedChanged
        If initializing = False Then
            currentEntity.AllowAutomatedProcess = cbAutomatedProcess.Checked
        End If
    End Sub
    ''' <summary>
    ''' These QB item combos each copy SelectedValue straight into the matching entity ID. With no
    ''' selection, that value is Nothing.
    ''' </summary>
    Private Sub cmbSalesRecCustomer_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbSalesRecCustomer.SelectedIndexChanged
        If initializing = False Then
            currentEntity.QBReceiptCustomerItemID = cmbSalesRecCustomer.SelectedValue
        End If
    End Sub
    Private Sub cmbPointsAccount_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbPointsAccount.SelectedIndexChanged
        If initializing = False Then
            currentEntity.QBPointsItemID = cmbPointsAccount.SelectedValue
        End If
    End Sub
    Private Sub cmbCardFeesItem_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbCardFeesItem.SelectedIndexChanged
        If initializing = False Then
            currentEntity.QBNonInvFeesItemID = cmbCardFeesItem.SelectedValue
        End If
    End Sub
    Private Sub cmbTipItem_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbTipItem.SelectedIndexChanged
        If initializing = False Then
            currentEntity.QBTipItemID = cmbTipItem.SelectedValue
        End If
    End Sub
    Private Sub cmbSubtotalItem_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbSubtotalItem.SelectedIndexChanged
        If initializing = False Then
            currentEntity.QBSubtotalItemID = cmbSubtotalItem.SelectedValue
        End If
    End Sub
    Private Sub cmbTotalSalesOffestItem_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbTotalSalesOffestItem.SelectedIndexChanged
        If initializing = False Then
            currentEntity.QBTotalSalesOffsetItemID = cmbTotalSalesOffestItem.SelectedValue
        End If
    End Sub
    ''' <summary>
    ''' Showing discounts needs at least one entry in qbDiscountItemList. If the list is empty and
    ''' the box is checked, setting Checked to False raises this handler again in the unchecked
    ''' state, which clears the item and hides the combo. The outer call then shows the message and
    ''' repeats the same clearing, which changes nothing further.
    ''' </summary>
    Private Sub cbShowDiscount_CheckedChanged(sender As Object, e As System.EventArgs) Handles cbShowDiscount.CheckedChanged
        If initializing = False Then
            If qbDiscountItemList.Count = 0 And cbShowDiscount.Checked Then
                cbShowDiscount.Checked = False
                MessageBox.Show("Discounts cannot be shown." & vbLf & "QuickBooks does not have an active Discount item.", "Show Discounts", MessageBoxButtons.OK)
            End If
            If cbShowDiscount.Checked = False Then
                ' Clearing the combo and blanking the ID together keeps the entity consistent,
                ' whether or not changing the index raises the item handler below.
                cmbDiscountItem.SelectedIndex = -1
                currentEntity.QBDiscountItemID = ""
            End If
            currentEntity.ShowDiscount = cbShowDiscount.Checked
            lblDiscountItem.Visible = cbShowDiscount.Checked
            cmbDiscountItem.Visible = cbShowDiscount.Checked
        End If
    End Sub
    ''' <summary>
    ''' An index of -1 means no selection, and the ID is stored as an empty string rather than
    ''' Nothing.
    ''' </summary>
    Private Sub cmbDiscountItem_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbDiscountItem.SelectedIndexChanged
        If initializing = False Then
            If cmbDiscountItem.SelectedIndex >= 0 Then
                currentEntity.QBDiscountItemID = cmbDiscountItem.SelectedValue
            Else
                currentEntity.QBDiscountItemID = ""
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same rule as discounts: returns need at least one entry in qbReturnItemList, and unchecking
    ''' clears and hides the return item.
    ''' </summary>
    Private Sub cbShowReturn_CheckedChanged(sender As Object, e As System.EventArgs) Handles cbShowReturn.CheckedChanged
        If initializing = False Then
            If qbReturnItemList.Count = 0 And cbShowReturn.Checked Then
                cbShowReturn.Checked = False
                MessageBox.Show("Returns cannot be shown." & vbLf & "QuickBooks does not have an active Other Charge item.", "Show Returns", MessageBoxButtons.OK)
            End If
            If cbShowReturn.Checked = False Then
                cmbReturnItem.SelectedIndex = -1
                currentEntity.QBReturnItemID = ""
            End If
            currentEntity.ShowReturn = cbShowReturn.Checked
            lblReturnItem.Visible = cbShowReturn.Checked
            cmbReturnItem.Visible = cbShowReturn.Checked
        End If
    End Sub
    ''' <summary>
    ''' An index of -1 stores an empty return ID, matching the cleared state set when returns are
    ''' unchecked.
    ''' </summary>
    Private Sub cmbReturnItem_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbReturnItem.SelectedIndexChanged
        If initializing = False Then
            If cmbReturnItem.SelectedIndex >= 0 Then
                currentEntity.QBReturnItemID = cmbReturnItem.SelectedValue
            Else
                currentEntity.QBReturnItemID = ""
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unchecking clears both grouping choices in the combos and in the entity, then hides them.
    ''' Checking only shows the combos, and both values stay empty until one is picked.
    ''' </summary>
    Private Sub cbBreakoutAdultMedical_CheckedChanged(sender As Object, e As System.EventArgs) Handles cbBreakoutAdultMedical.CheckedChanged
        If initializing = False Then
            If cbBreakoutAdultMedical.Checked = False Then
                cmbGroupAdultMedicalBy.SelectedIndex = -1
                currentEntity.GroupAdultMedicalBy = ""
                cmbGroupMedicalThirdParty.SelectedIndex = -1
                currentEntity.GroupMedicalThirdPartyBy = ""
            End If
            currentEntity.BreakoutAdultMedical = cbBreakoutAdultMedical.Checked
            lblMedicalGroupBy.Visible = cbBreakoutAdultMedical.Checked
            cmbGroupAdultMedicalBy.Visible = cbBreakoutAdultMedical.Checked
            lblGroupMed3rdParty.Visible = cbBreakoutAdultMedical.Checked
            cmbGroupMedicalThirdParty.Visible = cbBreakoutAdultMedical.Checked
        End If
    End Sub
    ''' <summary>
    ''' Stores the selected item of the grouping combo, as cmbEntityType does.
    ''' </summary>
    Private Sub cmbGroupAdultMedicalBy_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbGroupAdultMedicalBy.SelectedIndexChanged
        If initializing = False Then
            currentEntity.GroupAdultMedicalBy = cmbGroupAdultMedicalBy.SelectedItem
        End If
    End Sub
#End Region

End Class

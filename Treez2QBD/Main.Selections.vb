' Menu and selection handlers of the main form decide which processing rows (checkbox, button and
' date pickers) are offered for the location chosen in cmbSelectLocation. Picking an item resets
' the title, passes last-processed dates to SetButtonAndDate or blanks excluded rows through
' SuppressButtonAndDate, warns about entities with incomplete settings and defaults the
' process-through date. Ticking cbSelectDates then replaces that single through-date with
' per-category start and end pickers, and the ValueChanged handlers keep each end date on or after
' its start and rebuild the row when a start date moves. ViewLogs separately opens a chosen log or
' summary file from the log folder in the program registered for its extension. Form state read
' here includes initializing, hideGUI, processAllCount, entityStart and incompleteSettings.
Imports System.Configuration
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports APIHelper
Imports ApplicationUpdater
Imports ExcelHelper
Imports QBSDKHelperV2

Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "Menu Bar Selections"

    ''' <summary>
    ''' Shared, so it reads no form fields; the only outside value it uses is
    ''' TreezToQBMethodHelper.logFolder as the starting folder.
    ''' </summary>
    Private Shared Sub ViewLogs()
        Dim openLogFileDialog As New OpenFileDialog
        Try
            openLogFileDialog.AddExtension = True
            openLogFileDialog.AddExtension = True
            openLogFileDialog.InitialDirectory = TreezToQBMethodHelper.logFolder
            ' The logs are named "*.Log"; both cases are listed because Mono matches the patterns
            ' case-sensitively.
            openLogFileDialog.Filter = "All Logs and Summaries|*.log; *.Log; *.xlsx|All Logs|*.log; *.Log|All Summaries|*.xlsx|Error Logs and Summaries|*Error*.log; *Error*.Log; *Error*.xlsx"

            ' ShowDialog blocks until the user picks a file or cancels; any result other than OK
            ' leaves the method with nothing launched.
            Dim logDialogResult As DialogResult = openLogFileDialog.ShowDialog()

            If logDialogResult = DialogResult.OK Then
                If openLogFileDialog.CheckFileExists = True And openLogFileDialog.CheckPathExists = True Then
                    Dim logProcess As New Process
                    logProcess.StartInfo = New ProcessStartInfo(openLogFileDialog.FileName)
                    ' UseShellExecute = True makes the operating system open the file with the
                    ' program registered for its extension, so a .log and a .xlsx each open in
                    ' their own viewer instead of being run as executables.
                    logProcess.StartInfo.UseShellExecute = True
                    logProcess.Start()
                End If
            End If
        Catch ex As Exception
            ' Any failure, such as a file type with no registered program, is shown with its
            ' message and stack trace instead of being thrown back to the menu handler.
            MessageBox.Show("Exception when attempting to access the Log files" & vbLf & vbLf & "Message: " & ex.Message & vbLf & vbLf & "Stack Trace: " & ex.StackTrace, "Log FIles Error", MessageBoxButtons.OK)
        End Try

    End Sub

    ''' <summary>
    ''' Checked shows the per-category start pickers and hides the single process-through date;
    ''' unchecked does the reverse. An end picker is shown only when its start picker's own checkbox
    ''' is ticked at the moment this handler runs.
    ''' </summary>
    Private Sub cbSelectDates_CheckedChanged(sender As Object, e As EventArgs) Handles cbSelectDates.CheckedChanged
        If cbSelectDates.Checked = True Then
            'enable selected date fields
            dtStartReceipts.Visible = True
            If dtStartReceipts.Checked = True Then
                dtEndReceipts.Visible = True
            Else
                dtEndReceipts.Visible = False
            End If

            ' If(flag, False) treats an unset exclusion flag as not excluded, so the bills and
            ' vendor-credit pickers appear unless ExcludeBillProcessing is explicitly True.
            ' Receipts have no exclusion flag and are always offered.
            If If(CType(cmbSelectLocation.SelectedItem, TreezEntity).ExcludeBillProcessing, False) <> True Then
                dtStartBills.Visible = True
                If dtStartBills.Checked = True Then
                    dtEndBills.Visible = True
                Else
                    dtEndBills.Visible = False
                End If

                'enable vendor credits processing
                dtStartVendorCredits.Visible = True
                If dtStartVendorCredits.Checked = True Then
                    dtEndVendorCredits.Visible = True
                Else
                    dtEndVendorCredits.Visible = False
                End If

            End If
            'Treez2QBD cash movement begin updates

            If If(CType(cmbSelectLocation.SelectedItem, TreezEntity).ExcludeCashMovementProcessing, False) <> True Then
                'enable cash drop processing
                dtStartCashDrop.Visible = True
                If dtStartCashDrop.Checked = True Then
                    dtEndCashDrop.Visible = True
                Else
                    dtEndCashDrop.Visible = False
                End If

            End If

            'Treez2QBD cash movement end updates

            If If(CType(cmbSelectLocation.SelectedItem, TreezEntity).ExcludeInvAdjustProcessing, False) <> True Then
                'enable inventory adjust processing
                dtStartInvAdjustment.Visible = True
                If dtStartInvAdjustment.Checked = True Then
                    dtEndInvAdjustment.Visible = True
                Else
                    dtEndInvAdjustment.Visible = False
                End If

            End If

            'hide processing thru date field
            lblProcessThruDate.Visible = False
            dtProcessThruDate.Visible = False
        Else
            'disable seleted date
            dtStartReceipts.Visible = False
            ' Unchecking hides every start and end picker regardless of the exclusion flags, so
            ' none of them stays on screen from the checked state.
            dtStartBills.Visible = False
            dtStartVendorCredits.Visible = False
            'Treez2QBD cash movement begin updates
            dtStartCashDrop.Visible = False
            'Treez2QBD cash movement end updates
            dtStartInvAdjustment.Visible = False
            dtEndReceipts.Visible = False
            dtEndBills.Visible = False
            dtEndVendorCredits.Visible = False
            'Treez2QBD cash movement begin updates
            dtEndCashDrop.Visible = False
            'Treez2QBD cash movement end updates
            dtEndInvAdjustment.Visible = False

            'enable processing thru date field
            lblProcessThruDate.Visible = True
            dtProcessThruDate.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' Three paths: an index of 0 or below in a list of more than one item clears and hides every
    ''' row; the two combined entries set up rows and check every qualifying entity; any other entry
    ''' sets rows from that entity's own dates. Only an entity with incomplete settings leaves
    ''' early; the other paths reach the common reset at the end.
    ''' </summary>
    Private Sub cmbSelectLocation_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSelectLocation.SelectedIndexChanged
        If initializing Then
            'do not want menu selection event to execute if the application is initializing
        Else
            'clear previous GUI selections when a new file is selected
            Text = "Treez to QuickBooks Desktop"
            ' Index 0 is cleared only when other items exist; with one item in the list, index 0
            ' goes to the Else branch and is set up like a location. An index of -1, meaning
            ' nothing is selected, also lands here.
            If cmbSelectLocation.SelectedIndex <= 0 And cmbSelectLocation.Items.Count > 1 Then
                'clear fields once Process All or Process Automated is selected
                lblReceiptsProcessed.Text = ""
                lblBillsProcessed.Text = ""
                lblVendorCreditsProcessed.Text = ""
                lblDropProcessed.Text = ""
                lblInvAdjustmentProcessed.Text = ""

                ' An empty SelectedTreezLocation marks that no location is chosen; the other
                ' branch stores the combo text instead.
                SelectedTreezLocation = ""

                cbSelectDates.Visible = False
                lblSelectDates.Visible = False
                lblStartDate.Visible = False
                lblEndDate.Visible = False
                dtProcessThruDate.Visible = False
                lblProcessThruDate.Visible = False

                ' Each row is unchecked, disabled and hidden together so no checked row from the
                ' previous location is left behind.
                cbProcessReceipts.Checked = False
                btnProcessReceipts.Enabled = False
                cbProcessReceipts.Visible = False

                cbProcessBills.Checked = False
                btnProcessBills.Enabled = False
                cbProcessBills.Visible = False

                cbProcessVendorCredits.Checked = False
                btnProcessVendorCredits.Enabled = False
                cbProcessVendorCredits.Visible = False

                cbCashDrop.Checked = False
                btnCashDrop.Enabled = False
                cbCashDrop.Visible = False

                cbInvAdjustment.Checked = False
                btnInvAdjustment.Enabled = False
                cbInvAdjustment.Visible = False

                cbProcessSelected.Visible = False
                cbProcessSelected.Checked = False
                btnProcessSelected.Visible = False
                btnProcessSelected.Enabled = False
            Else
                'setup GUI selections with last processed dates
                'for individual selection
                cbSelectDates.Visible = True
                lblSelectDates.Visible = True
                lblStartDate.Visible = True
                lblEndDate.Visible = True
                ' The process-selected controls are shown but reset to unchecked and disabled, so
                ' every new choice starts with nothing selected.
                cbProcessSelected.Visible = True
                cbProcessSelected.Checked = False
                btnProcessSelected.Visible = True
                btnProcessSelected.Enabled = False


                ' Stored for both the combined entries and single entities; LoadSettings later
                ' receives this text when the settings dialog is opened.
                SelectedTreezLocation = cmbSelectLocation.Text

                ' The two combined entries are recognised by their display text, not by their
                ' index.
                If cmbSelectLocation.Text = processAllVerbiage Or cmbSelectLocation.Text = processAutomatedVerbiage Then
                    ' In the combined modes receipts get Nothing as their last-processed date,
                    ' while the other rows pass the selected item's stored dates.
                    SetButtonAndDate(lblReceiptsProcessed, btnProcessReceipts, cbProcessReceipts, Nothing, dtStartReceipts, dtEndReceipts)

                    ' The exclusion flags here are read from the selected combined entry itself,
                    ' not from each individual entity.
                    If If(CType(cmbSelectLocation.SelectedItem, TreezEntity).ExcludeBillProcessing, False) <> True Then
                        SetButtonAndDate(lblBillsProcessed, btnProcessBills, cbProcessBills, CType(cmbSelectLocation.SelectedItem, TreezEntity).BillLastProcessed, dtStartBills, dtEndBills)
                        SetButtonAndDate(lblVendorCreditsProcessed, btnProcessVendorCredits, cbProcessVendorCredits, CType(cmbSelectLocation.SelectedItem, TreezEntity).BillCreditLastProcessed, dtStartVendorCredits, dtEndVendorCredits)
                    Else
                        ' Excluded rows go through SuppressButtonAndDate with Nothing in place of
                        ' a date.
                        SuppressButtonAndDate(lblBillsProcessed, btnProcessBills, cbProcessBills, Nothing, dtStartBills, dtEndBills)
                        SuppressButtonAndDate(lblVendorCreditsProcessed, btnProcessVendorCredits, cbProcessVendorCredits, Nothing, dtStartVendorCredits, dtEndVendorCredits)
                    End If
                    'Treez2QBD cash movement begin updates
                    If If(CType(cmbSelectLocation.SelectedItem, TreezEntity).ExcludeCashMovementProcessing, False) <> True Then
                        SetButtonAndDate(lblDropProcessed, btnCashDrop, cbCashDrop, CType(cmbSelectLocation.SelectedItem, TreezEntity).DropLastProcessed, dtStartCashDrop, dtEndCashDrop)
                    Else
                        SuppressButtonAndDate(lblDropProcessed, btnCashDrop, cbCashDrop, Nothing, dtStartCashDrop, dtEndCashDrop)
                    End If
                    'Treez2QBD cash movement end updates

                    If If(CType(cmbSelectLocation.SelectedItem, TreezEntity).ExcludeInvAdjustProcessing, False) <> True Then
                        SetButtonAndDate(lblInvAdjustmentProcessed, btnInvAdjustment, cbInvAdjustment, CType(cmbSelectLocation.SelectedItem, TreezEntity).InvAdjustLastProcessed, dtStartInvAdjustment, dtEndInvAdjustment)
                    Else
                        SuppressButtonAndDate(lblInvAdjustmentProcessed, btnInvAdjustment, cbInvAdjustment, Nothing, dtStartInvAdjustment, dtEndInvAdjustment)
                    End If

                    Dim treezItem As New TreezEntity

                    ' A new list is built on each combined selection, so names found for an
                    ' earlier selection are dropped.
                    incompleteSettings = New List(Of String)

                    ' With processAllVerbiage every entity is checked; with
                    ' processAutomatedVerbiage only entities whose AllowAutomatedProcess is set
                    ' are checked.
                    Dim allVerbiageSelected As Boolean = False
                    If cmbSelectLocation.Text = processAllVerbiage Then
                        allVerbiageSelected = True
                    End If

                    ' The loop runs from entityStart to the last item, so entries before
                    ' entityStart are never examined.
                    For entityCnt As Integer = entityStart To cmbSelectLocation.Items.Count - 1
                        treezItem = CType(cmbSelectLocation.Items(entityCnt), TreezEntity)
                        If allVerbiageSelected Or treezItem.AllowAutomatedProcess Then
                            ' An entity is incomplete when PartialEntityData is True or unset
                            ' (Nothing becomes True), or when either cross-reference list is
                            ' missing or empty. Example: PartialEntityData = False, three
                            ' PaymentItemXref entries, an empty TaxItemXref: the first line gives
                            ' False, the second gives True, and the name is added.
                            Dim incompleteSettingsFound As Boolean? = If(treezItem.PartialEntityData, True)
                            incompleteSettingsFound = If((treezItem.PaymentItemXref Is Nothing OrElse treezItem.PaymentItemXref.Count = 0) Or treezItem.TaxItemXref Is Nothing OrElse treezItem.TaxItemXref.Count = 0, True, incompleteSettingsFound)
                            If incompleteSettingsFound Then
                                incompleteSettings.Add(treezItem.EntityName)
                            End If
                        End If
                    Next

                    'if any vendors are selected for processing and have incomplete settings, give a warning
                    If incompleteSettings.Count > 0 Then
                        ' Names are joined with line feeds, adding the separator only before the
                        ' second and later names: A and B become A, vbLf, B with no leading break.
                        Dim incompleteEntities As String = ""
                        For Each element As String In incompleteSettings
                            If String.IsNullOrEmpty(incompleteEntities) Then

                            Else
                                incompleteEntities = incompleteEntities & vbLf
                            End If
                            incompleteEntities = incompleteEntities & element
                        Next

                        ' A modal box waits for a click, so the warning is skipped when hideGUI is
                        ' set.
                        If hideGUI Then
                            'do not display message box for silent processsing
                        Else
                            MessageBox.Show("Entities with incomplete settings will not be processed: " & vbLf & vbLf & incompleteEntities, "Incomplete Settings", MessageBoxButtons.OK)
                        End If

                    End If


                    ' The combined modes default the through-date to yesterday and do not apply
                    ' ProcessBuffer, unlike the single-entity branch.
                    Dim lastDate As DateTime = DateTime.Now.AddDays(-1)
                    dtProcessThruDate.Value = lastDate
                    lblProcessThruDate.Visible = True
                    dtProcessThruDate.Visible = True
                Else
                    ' The title gains the entity text in parentheses; demoText is appended after
                    ' it in the common tail.
                    Text = Text & " (" & cmbSelectLocation.Text & ")"
                    'set receipts and get last processed
                    SetButtonAndDate(lblReceiptsProcessed, btnProcessReceipts, cbProcessReceipts, CType(cmbSelectLocation.SelectedItem, TreezEntity).ReceiptLastProcessed, dtStartReceipts, dtEndReceipts)


                    If If(CType(cmbSelectLocation.SelectedItem, TreezEntity).ExcludeBillProcessing, False) <> True Then
                        SetButtonAndDate(lblBillsProcessed, btnProcessBills, cbProcessBills, CType(cmbSelectLocation.SelectedItem, TreezEntity).BillLastProcessed, dtStartBills, dtEndBills)
                        SetButtonAndDate(lblVendorCreditsProcessed, btnProcessVendorCredits, cbProcessVendorCredits, CType(cmbSelectLocation.SelectedItem, TreezEntity).BillCreditLastProcessed, dtStartVendorCredits, dtEndVendorCredits)
                    Else
                        SuppressButtonAndDate(lblBillsProcessed, btnProcessBills, cbProcessBills, Nothing, dtStartBills, dtEndBills)
                        SuppressButtonAndDate(lblVendorCreditsProcessed, btnProcessVendorCredits, cbProcessVendorCredits, Nothing, dtStartVendorCredits, dtEndVendorCredits)
                    End If
                    'Treez2QBD cash drop begin updates

                    If If(CType(cmbSelectLocation.SelectedItem, TreezEntity).ExcludeCashMovementProcessing, False) <> True Then
                        SetButtonAndDate(lblDropProcessed, btnCashDrop, cbCashDrop, CType(cmbSelectLocation.SelectedItem, TreezEntity).DropLastProcessed, dtStartCashDrop, dtEndCashDrop)
                    Else
                        SuppressButtonAndDate(lblDropProcessed, btnCashDrop, cbCashDrop, Nothing, dtStartCashDrop, dtEndCashDrop)
                    End If

                    'Treez2QBD cash drop end updates

                    If If(CType(cmbSelectLocation.SelectedItem, TreezEntity).ExcludeInvAdjustProcessing, False) <> True Then
                        SetButtonAndDate(lblInvAdjustmentProcessed, btnInvAdjustment, cbInvAdjustment, CType(cmbSelectLocation.SelectedItem, TreezEntity).InvAdjustLastProcessed, dtStartInvAdjustment, dtEndInvAdjustment)
                    Else
                        SuppressButtonAndDate(lblInvAdjustmentProcessed, btnInvAdjustment, cbInvAdjustment, Nothing, dtStartInvAdjustment, dtEndInvAdjustment)
                    End If

                    'enable processing thru date field, default it to yesterday less the process buffer
                    Dim processBuffer As Integer = 0
                    ' A missing ProcessBuffer counts as 0. With a buffer of 2, AddDays(-1 - 2)
                    ' sets the through-date to three days before today.
                    If CType(cmbSelectLocation.SelectedItem, TreezEntity).ProcessBuffer.HasValue Then
                        processBuffer = CType(cmbSelectLocation.SelectedItem, TreezEntity).ProcessBuffer.Value
                    End If
                    Dim lastDate As DateTime = DateTime.Now.AddDays(-1 - processBuffer)
                    ' The clamp in dtProcessThruDate_Validated runs when focus leaves the control,
                    ' not on this assignment.
                    dtProcessThruDate.Value = lastDate
                    lblProcessThruDate.Visible = True
                    dtProcessThruDate.Visible = True

                    ' Uses the same completeness rule as the loop in the combined branch, applied
                    ' to the selected entity only.
                    Dim incompleteSettingsFound As Boolean? = If(CType(cmbSelectLocation.SelectedItem, TreezEntity).PartialEntityData, True)

                    incompleteSettingsFound = If((CType(cmbSelectLocation.SelectedItem, TreezEntity).PaymentItemXref Is Nothing OrElse CType(cmbSelectLocation.SelectedItem, TreezEntity).PaymentItemXref.Count = 0) Or CType(cmbSelectLocation.SelectedItem, TreezEntity).TaxItemXref Is Nothing OrElse CType(cmbSelectLocation.SelectedItem, TreezEntity).TaxItemXref.Count = 0, True, incompleteSettingsFound)

                    If incompleteSettingsFound Then
                        ' Both answers exit the handler, skipping the demoText suffix and the
                        ' date-picker reset at its end.
                        If MessageBox.Show("Settings information for " & CType(cmbSelectLocation.SelectedItem, TreezEntity).EntityName & " is incomplete." & vbLf & vbLf & " Do you want to complete the setup?", "Incomplete Setup", MessageBoxButtons.YesNo) = DialogResult.No Then
                            Exit Sub
                        Else
                            Dim editSettingsDialog As New TreezToQBSettingsTree

                            ' The modal dialog is loaded with the stored location text and True
                            ' before it opens, and is disposed right after it closes because
                            ' ShowDialog does not dispose the form.
                            editSettingsDialog.LoadSettings(SelectedTreezLocation, True)
                            editSettingsDialog.ShowDialog()
                            editSettingsDialog.Dispose()

                            'updating the appSettings object here handles a bug where the EditSettings dialog is accessed from the menu, but a setting with a drop down list is reset
                            If String.IsNullOrEmpty(My.Settings.CommonDataFolder) Then
                            Else
                                ' appSettings is rebuilt from CommonDataFolder after the dialog
                                ' closes; with an empty CommonDataFolder the current object is
                                ' kept.
                                TreezToQBMethodHelper.appSettings = New AppSettings(My.Settings.CommonDataFolder)
                            End If

                            Exit Sub
                        End If
                    End If
                End If


            End If

            ' Common tail for every path that does not exit early. Clearing cbSelectDates raises
            ' its CheckedChanged only when it was ticked, which hides the pickers and shows the
            ' through-date; the explicit hides below cover the case where it was already clear.
            Text = Text & demoText
            cbSelectDates.Checked = False
            dtStartReceipts.Visible = False
            dtStartBills.Visible = False
            dtStartVendorCredits.Visible = False
            dtStartCashDrop.Visible = False
            dtStartInvAdjustment.Visible = False
            dtEndReceipts.Visible = False
            dtEndBills.Visible = False
            dtEndVendorCredits.Visible = False
            dtEndCashDrop.Visible = False
            dtEndInvAdjustment.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' A moved start date reruns SetButtonAndDate for the receipts row. Indexes above
    ''' processAllCount pass the selected entity's ReceiptLastProcessed; lower indexes pass Nothing,
    ''' as the combined branch does.
    ''' </summary>
    Private Sub dtStartReceipts_ValueChanged(sender As Object, e As EventArgs) Handles dtStartReceipts.ValueChanged
        If cmbSelectLocation.SelectedIndex > processAllCount Then
            SetButtonAndDate(lblReceiptsProcessed, btnProcessReceipts, cbProcessReceipts, CType(cmbSelectLocation.SelectedItem, TreezEntity).ReceiptLastProcessed, dtStartReceipts, dtEndReceipts)
        Else
            SetButtonAndDate(lblReceiptsProcessed, btnProcessReceipts, cbProcessReceipts, Nothing, dtStartReceipts, dtEndReceipts)
        End If

    End Sub
    ''' <summary>
    ''' Compares dates only, so the end date can never precede the start date: a start on the 10th
    ''' and an end on the 8th snap the end to the start value, time of day included.
    ''' </summary>
    Private Sub dtEndReceipts_ValueChanged(sender As Object, e As EventArgs) Handles dtEndReceipts.ValueChanged
        If dtEndReceipts.Checked Then
            If dtEndReceipts.Value.Date < dtStartReceipts.Value.Date Then
                dtEndReceipts.Value = dtStartReceipts.Value
            End If
        Else
            ' With the end box unticked the value is reset to now; Checked is cleared again after
            ' the assignment so the end box stays unticked.
            dtEndReceipts.Value = DateTime.Now
            dtEndReceipts.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as receipts, using BillLastProcessed for entities above processAllCount.
    ''' </summary>
    Private Sub dtStartBills_ValueChanged(sender As Object, e As EventArgs) Handles dtStartBills.ValueChanged
        If cmbSelectLocation.SelectedIndex > processAllCount Then
            SetButtonAndDate(lblBillsProcessed, btnProcessBills, cbProcessBills, CType(cmbSelectLocation.SelectedItem, TreezEntity).BillLastProcessed, dtStartBills, dtEndBills)
        Else
            SetButtonAndDate(lblBillsProcessed, btnProcessBills, cbProcessBills, Nothing, dtStartBills, dtEndBills)
        End If
    End Sub
    ''' <summary>
    ''' Keeps the bills end date on or after the bills start date, or resets it to now and unticked
    ''' when its box is clear.
    ''' </summary>
    Private Sub dtEndBills_ValueChanged(sender As Object, e As EventArgs) Handles dtEndBills.ValueChanged
        If dtEndBills.Checked Then
            If dtEndBills.Value.Date < dtStartBills.Value.Date Then
                dtEndBills.Value = dtStartBills.Value
            End If
        Else
            dtEndBills.Value = DateTime.Now
            dtEndBills.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Vendor credits use BillCreditLastProcessed, the same date the selection handler passes for
    ''' this row.
    ''' </summary>
    Private Sub dtStartVendorCredits_ValueChanged(sender As Object, e As EventArgs) Handles dtStartVendorCredits.ValueChanged
        If cmbSelectLocation.SelectedIndex > processAllCount Then
            SetButtonAndDate(lblVendorCreditsProcessed, btnProcessVendorCredits, cbProcessVendorCredits, CType(cmbSelectLocation.SelectedItem, TreezEntity).BillCreditLastProcessed, dtStartVendorCredits, dtEndVendorCredits)
        Else
            SetButtonAndDate(lblVendorCreditsProcessed, btnProcessVendorCredits, cbProcessVendorCredits, Nothing, dtStartVendorCredits, dtEndVendorCredits)
        End If
    End Sub
    ''' <summary>
    ''' Same end-date rule as receipts and bills, applied to the vendor-credit pickers.
    ''' </summary>
    Private Sub dtEndVendorCredits_ValueChanged(sender As Object, e As EventArgs) Handles dtEndVendorCredits.ValueChanged
        If dtEndVendorCredits.Checked Then
            If dtEndVendorCredits.Value.Date < dtStartVendorCredits.Value.Date Then
                dtEndVendorCredits.Value = dtStartVendorCredits.Value
            End If
        Else
            dtEndVendorCredits.Value = DateTime.Now
            dtEndVendorCredits.Checked = False
        End If

    End Sub
    'Treez2QBD cash movement begin updates

    Private Sub dtStartCashDrop_ValueChanged(sender As Object, e As EventArgs) Handles dtStartCashDrop.ValueChanged
        ' Cash drops use DropLastProcessed for entities above processAllCount and Nothing
        ' otherwise.
        If cmbSelectLocation.SelectedIndex > processAllCount Then
            SetButtonAndDate(lblDropProcessed, btnCashDrop, cbCashDrop, CType(cmbSelectLocation.SelectedItem, TreezEntity).DropLastProcessed, dtStartCashDrop, dtEndCashDrop)
        Else
            SetButtonAndDate(lblDropProcessed, btnCashDrop, cbCashDrop, Nothing, dtStartCashDrop, dtEndCashDrop)
        End If
    End Sub

    ''' <summary>
    ''' Same end-date rule, applied to the cash-drop pickers.
    ''' </summary>
    Private Sub dtEndCashDrop_ValueChanged(sender As Object, e As EventArgs) Handles dtEndCashDrop.ValueChanged
        If dtEndCashDrop.Checked Then
            If dtEndCashDrop.Value.Date < dtStartCashDrop.Value.Date Then
                dtEndCashDrop.Value = dtStartCashDrop.Value
            End If
        Else
            dtEndCashDrop.Value = DateTime.Now
            dtEndCashDrop.Checked = False
        End If

    End Sub

    'Treez2QBD cash movement end updates

    Private Sub dtStartInvAdjustment_ValueChanged(sender As Object, e As EventArgs) Handles dtStartInvAdjustment.ValueChanged
        ' Inventory adjustments use InvAdjustLastProcessed for entities above processAllCount and
        ' Nothing otherwise.
        If cmbSelectLocation.SelectedIndex > processAllCount Then
            SetButtonAndDate(lblInvAdjustmentProcessed, btnInvAdjustment, cbInvAdjustment, CType(cmbSelectLocation.SelectedItem, TreezEntity).InvAdjustLastProcessed, dtStartInvAdjustment, dtEndInvAdjustment)
        Else
            SetButtonAndDate(lblInvAdjustmentProcessed, btnInvAdjustment, cbInvAdjustment, Nothing, dtStartInvAdjustment, dtEndInvAdjustment)
        End If
    End Sub
    ''' <summary>
    ''' Same end-date rule, applied to the inventory-adjustment pickers.
    ''' </summary>
    Private Sub dtEndInvAdjustment_ValueChanged(sender As Object, e As EventArgs) Handles dtEndInvAdjustment.ValueChanged
        If dtEndInvAdjustment.Checked Then
            If dtEndInvAdjustment.Value.Date < dtStartInvAdjustment.Value.Date Then
                dtEndInvAdjustment.Value = dtStartInvAdjustment.Value
            End If
        Else
            dtEndInvAdjustment.Value = DateTime.Now
            dtEndInvAdjustment.Checked = False
        End If

    End Sub

    Private Sub dtProcessThruDate_Validated(sender As Object, e As EventArgs) Handles dtProcessThruDate.Validated
        ' Limits the through-date to no later than one day before now, comparing full date-times:
        ' yesterday's date at a clock time later than the current one is also pulled back to
        ' DateTime.Now.AddDays(-1).
        If dtProcessThruDate.Value > DateTime.Now.AddDays(-1) Then
            dtProcessThruDate.Value = DateTime.Now.AddDays(-1)
        End If

    End Sub

#End Region

End Class

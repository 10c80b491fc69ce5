' Moves each store's data into its company file, for either the single store picked in
' cmbSelectLocation or every eligible store in that list. Each click handler follows the same
' steps. It resets the two summary lists and picks the stores to run. For each store it opens the
' file and runs one or more categories. After the run it closes the file, shows and saves the
' summaries, and puts the combo box back to index 0. The handlers share form state: summaryList
' and summaryErrorList collect rows during a run, msg is reused as scratch text for logs and
' dialogs, initializing is raised around programmatic index changes, and hideGUI gates every
' dialog shown here. Failures are caught per category (ProcessSelected) or per store
' (ProcessStore) and recorded through ProcessingError, so one failing store never stops the loop.
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs every checked category for the chosen store, or for each eligible store when the
    ''' selection is a whole-list entry. Category failures are caught inside ProcessSelected, so the
    ''' loop always moves on to the next store.
    ''' </summary>
    Private Sub btnProcessSelected_Click(sender As Object, e As EventArgs) Handles btnProcessSelected.Click
        ' Fresh lists on every click keep rows from an earlier run out of this run's grids and
        ' spreadsheet.
        summaryList = New CommonClass.SummaryList
        summaryErrorList = New CommonClass.SummaryList

        ' Reset before processing because it is read only at the end, to choose the wording of the
        ' completion message.
        manualCreditsProcessed = False
        ' Captured before the loop, because the loop changes SelectedIndex and with it
        ' cmbSelectLocation.Text. The loop compares this saved text with processAllVerbiage.
        origSelection = cmbSelectLocation.Text
        ResizeMain()

        WaitCursor()

        ' Indexes above processAllCount are single TreezEntity items. Indexes at or below it start
        ' the loop. For example, with processAllCount = 1, index 3 runs one store while index 0 or
        ' 1 loops.
        If cmbSelectLocation.SelectedIndex > processAllCount Then
            ProcessSelected(CType(cmbSelectLocation.SelectedItem, TreezToQBClassHelper.TreezEntity))
        Else
            ' Starts at entityStart, so the leading whole-list entries are never cast to
            ' TreezEntity.
            For i As Integer = entityStart To cmbSelectLocation.Items.Count - 1
                Dim entityName As String = CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).EntityName
                ' Deferred LINQ query that runs when Count is read. A store whose name appears in
                ' incompleteSettings gets a count above zero and is skipped.
                Dim nonAutomationSettings = From setting As String In incompleteSettings
                                            Where setting = entityName
                ' Non-short-circuit And, so both sides are evaluated. A store runs only if it is
                ' not in incompleteSettings and either the saved selection equals
                ' processAllVerbiage or the store's AllowAutomatedProcess is set. For example,
                ' under any other whole-list entry, a store with AllowAutomatedProcess False is
                ' skipped.
                If nonAutomationSettings.Count = 0 And (origSelection = processAllVerbiage Or CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).AllowAutomatedProcess) Then
                    ' initializing is True only while the index is changed by code, not by the
                    ' user.
                    initializing = True
                    ' Selecting the item makes cmbSelectLocation.Text and SelectedItem refer to
                    ' this store, which the title line and the ProcessSelected call below read.
                    cmbSelectLocation.SelectedIndex = i
                    cmbSelectLocation.Refresh()
                    initializing = False

                    ' The title is rebuilt from the base text on each store, so store names do not
                    ' pile up across iterations.
                    Me.Text = "Treez to QuickBooks Desktop"
                    Me.Text = Me.Text & " (" & cmbSelectLocation.Text & ")"

                    ' Green with the store name while it runs. The label is reset to black and
                    ' empty after the whole run.
                    lblQBFileStatus.ForeColor = Color.Green
                    lblQBFileStatus.Text = entityName
                    ' Refresh repaints at once, because the handler keeps the UI thread busy until
                    ' every store is done.
                    lblQBFileStatus.Refresh()

                    ' No CloseQBFile call sits between stores in this loop. The file is closed
                    ' once, after the loop.
                    ProcessSelected(CType(cmbSelectLocation.SelectedItem, TreezToQBClassHelper.TreezEntity))
                End If
            Next
        End If

        ' A single close covers both the single-store path and the loop.
        CloseQBFile()

        ' Grids and the spreadsheet are updated only for non-empty lists, so a clean run leaves
        ' the error grid as it was.
        If summaryList.ItemList.Count > 0 Then
            DisplaySummary(dgvSummary, summaryList)
            UpdateSummarySpreadsheet("Processing", dgvSummary)
        End If

        If summaryErrorList.ItemList.Count > 0 Then
            DisplaySummary(dgvSummaryError, summaryErrorList)
            UpdateSummarySpreadsheet("Processing Error", dgvSummaryError)
        End If

        ' With manualCreditsProcessed set, the credits note replaces " with issues." whether or
        ' not errors were recorded. For example, errors plus manual credits give "Selected
        ' processing completed", two line feeds, then the credits note.
        If Not hideGUI Then
            msg = "Selected processing completed"
            If summaryErrorList.ItemList.Count > 0 Then
                If manualCreditsProcessed Then
                    msg += vbLf + vbLf + "Manual Credits and/or Revert Credits were processed in Treez." + vbLf + vbLf + "Please review processing logs."
                Else
                    msg += " with issues." + vbLf + vbLf + "Please review processing logs."
                End If
            Else
                If manualCreditsProcessed Then
                    msg += vbLf + vbLf + "Manual Credits and/or Revert Credits were processed in Treez." + vbLf + vbLf + "Please review processing logs."
                End If
            End If
            MessageBox.Show(msg, "Processing Complete", MessageBoxButtons.OK)
        End If

        ' Returning to index 0 puts the selection back on the first entry, whatever the user
        ' picked before the run.
        cmbSelectLocation.SelectedIndex = 0
        lblQBFileStatus.ForeColor = Color.Black
        lblQBFileStatus.Text = ""
        lblQBFileStatus.Refresh()

        NormalCursor()

    End Sub

    ''' <summary>
    ''' Runs the checked categories on one store's open file in a fixed order: receipts, bills,
    ''' vendor credits, cash movements, inventory adjustments. Each category has its own Try, so a
    ''' failure is recorded under that category's name and the later categories still run.
    ''' </summary>
    Private Sub ProcessSelected(entity As TreezToQBClassHelper.TreezEntity)
        ' A file that does not open is recorded like a failed category, and no category runs.
        Try
            OpenQBFile(entity.QBFullFileName)
        Catch ex As Exception
            ProcessingError(ex, "Error opening the QuickBooks file", entity, "QuickBooks File")
            Exit Sub
        End Try
        ' Sales receipts are gated only by the checkbox. No per-store exclude flag applies to
        ' them.
        If cbProcessReceipts.Checked Then
            'Sale Receipt
            msg = "-- Sales Receipt Processing is started for Treez Store " & entity.TreezAPIStoreID.ToString & " --"
            CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
            Try
                ProcessReceipts(entity)
            Catch ex As Exception
                ProcessingError(ex, "Error processing Sales Receipts", entity, "Sales Receipts")
            End Try
        End If
        ' GetValueOrDefault treats an unset nullable flag as False, so a store with no value runs
        ' bills and vendor credits. True excludes both categories together.
        If Not entity.ExcludeBillProcessing.GetValueOrDefault() Then
            If cbProcessBills.Checked Then
                'Bills
                msg = "-- Bills Processing is started for Treez Store " & entity.TreezAPIStoreID.ToString & " --"
                CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
                Try
                    ProcessBills(entity)
                Catch ex As Exception
                    ProcessingError(ex, "Error processing Bills", entity, "Bills")
                End Try
            End If
            If cbProcessVendorCredits.Checked Then
                'Credits
                msg = "-- Vendor Credits Processing is started for Treez Store " & entity.TreezAPIStoreID.ToString & " --"
                CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
                Try
                    ProcessVendorCredits(entity)
                Catch ex As Exception
                    ProcessingError(ex, "Error processing Vendor Credits", entity, "Vendor Credits")
                End Try
            End If
        End If
        ' Same nullable rule as for bills. An unset ExcludeCashMovementProcessing lets cash
        ' movements run when cbCashDrop is checked.
        If Not entity.ExcludeCashMovementProcessing.GetValueOrDefault() Then
            If cbCashDrop.Checked Then
                'Cash Drops
                msg = "-- Cash Movements Processing is started for Treez Store " & entity.TreezAPIStoreID.ToString & " --"
                CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
                Try
                    ProcessCashMovements(entity)
                Catch ex As Exception
                    ProcessingError(ex, "Error processing Cash Movements", entity, "Cash Movement")
                End Try
            End If
        End If
        ' An unset ExcludeInvAdjustProcessing counts as False, so inventory adjustments run when
        ' cbInvAdjustment is checked.
        If Not entity.ExcludeInvAdjustProcessing.GetValueOrDefault() Then
            If cbInvAdjustment.Checked Then
                'Inv Adjustments
                msg = "-- Inventory Adjustments Processing is started for Treez Store " & entity.TreezAPIStoreID.ToString & " --"
                CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
                Try
                    ProcessInventoryAdjustments(entity)
                Catch ex As Exception
                    ProcessingError(ex, "Error processing Inventory Adjustments", entity, "Inv Adjustments")
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records one failed category or company file. It shows a dialog unless hideGUI is set, adds a
    ''' row to both summary lists and writes the message to the main log. The error log also gets
    ''' the stack trace.
    ''' </summary>
    Private Sub ProcessingError(ex As Exception, basicMsg As String, entity As TreezToQBClassHelper.TreezEntity, process As String)
        ' Only the dialog depends on hideGUI. The summary rows and the log entries are written
        ' either way.
        If Not hideGUI Then
            MessageBox.Show(basicMsg, "Processing Error", MessageBoxButtons.OK)
        End If
        ' msg is overwritten here, so a caller that reads msg after this call gets the error text.
        msg = basicMsg & ". See logs for more information."
        ' The same row goes into both lists: the main grid shows failures next to successful rows,
        ' and the error grid shows only failures. Requires TreezAPIStoreID to hold a value,
        ' because .Value on an empty nullable throws InvalidOperationException.
        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, process, Nothing, msg)
        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, process, Nothing, msg)
        ' The main log gets one combined line. The error log gets the message and the stack trace
        ' as separate entries.
        CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, basicMsg & " Message: " & ex.Message, False)
        CommonMethod.LogEntry(TreezToQBMethodHelper.logErrorFile, basicMsg, True)
        CommonMethod.LogEntry(TreezToQBMethodHelper.logErrorFile, "   Message: " & ex.Message, True)
        CommonMethod.LogEntry(TreezToQBMethodHelper.logErrorFile, "   Stack Trace: " & ex.StackTrace, True)
        ' Only one level of inner exception is logged. Deeper nesting is not walked.
        If ex.InnerException IsNot Nothing Then
            CommonMethod.LogEntry(TreezToQBMethodHelper.logErrorFile, basicMsg & "   Inner Exception Message: " & ex.InnerException.Message, True)
            CommonMethod.LogEntry(TreezToQBMethodHelper.logErrorFile, basicMsg & "   Inner Stack Trace: " & ex.InnerException.StackTrace, True)
        End If

    End Sub

    ''' <summary>
    ''' Opens the store's company file and runs one category on it. A file that does not open or a
    ''' category that throws is recorded by ProcessingError, so the caller goes on with the next store.
    ''' </summary>
    Private Sub ProcessStore(entity As TreezToQBClassHelper.TreezEntity, process As Action(Of TreezToQBClassHelper.TreezEntity), basicMsg As String, processName As String)
        ' Opening the file sits in the same Try as the category, so a failed open is reported
        ' under the category's message and name. ProcessSelected reports a failed open as
        ' "QuickBooks File" instead.
        Try
            OpenQBFile(entity.QBFullFileName)
            ' process is passed with AddressOf, for example ProcessReceipts, and is called with
            ' the same entity whose file was just opened.
            process(entity)
        Catch ex As Exception
            ProcessingError(ex, basicMsg, entity, processName)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as Process Selected, but for Sales Receipts only. A store whose file does not open
    ''' or whose processing throws is recorded by ProcessingError, and the next store still runs.
    ''' </summary>
    Private Sub btnProcessReceipts_Click(sender As Object, e As EventArgs) Handles btnProcessReceipts.Click
        summaryList = New CommonClass.SummaryList
        summaryErrorList = New CommonClass.SummaryList

        ' manualCreditsProcessed is neither reset nor read on this path, so the completion message
        ' never carries the credits note.
        origSelection = cmbSelectLocation.Text
        ResizeMain()

        WaitCursor()

        ' A single-store run closes the file right after ProcessStore. The loop branch closes once
        ' after the last store.
        If cmbSelectLocation.SelectedIndex > processAllCount Then
            ' The start line is logged by the handler because ProcessStore writes no log entry of
            ' its own.
            msg = "-- Sales Receipt Processing is started for Treez Store " & CType(cmbSelectLocation.SelectedItem, TreezToQBClassHelper.TreezEntity).TreezAPIStoreID.ToString & " --"
            CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
            ProcessStore(CType(cmbSelectLocation.SelectedItem, TreezToQBClassHelper.TreezEntity), AddressOf ProcessReceipts, "Error processing Sales Receipts", "Sales Receipts")
            CloseQBFile()
        Else
            For i As Integer = entityStart To cmbSelectLocation.Items.Count - 1
                Dim entityName As String = CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).EntityName
                Dim nonAutomationSettings = From setting As String In incompleteSettings
                                            Where setting = entityName
                If nonAutomationSettings.Count = 0 And (origSelection = processAllVerbiage Or CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).AllowAutomatedProcess) Then
                    initializing = True
                    cmbSelectLocation.SelectedIndex = i
                    cmbSelectLocation.Refresh()
                    initializing = False

                    Me.Text = "Treez to QuickBooks Desktop"
                    ' The store name goes into the title only when SelectedTreezLocation is
                    ' non-empty. The name is read from the item itself, not from
                    ' cmbSelectLocation.Text.
                    If Not String.IsNullOrEmpty(SelectedTreezLocation) Then
                        Me.Text = Me.Text & " (" & CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).EntityName & ")"
                    End If
                    ' demoText is appended whether or not the store name was added.
                    Me.Text = Me.Text & demoText
                    lblQBFileStatus.ForeColor = Color.Green
                    lblQBFileStatus.Text = entityName
                    lblQBFileStatus.Refresh()

                    msg = "-- Sales Receipt Processing is started for Treez Store " & CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).TreezAPIStoreID.ToString & " --"
                    CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
                    ' Unlike ProcessSelected, only receipts run here and no per-store exclude flag
                    ' is consulted.
                    ProcessStore(CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity), AddressOf ProcessReceipts, "Error processing Sales Receipts", "Sales Receipts")
                End If
            Next
            CloseQBFile()
        End If

        If summaryList.ItemList.Count > 0 Then
            DisplaySummary(dgvSummary, summaryList)
            UpdateSummarySpreadsheet("Processing", dgvSummary)
        End If

        If summaryErrorList.ItemList.Count > 0 Then
            DisplaySummary(dgvSummaryError, summaryErrorList)
            UpdateSummarySpreadsheet("Processing Error", dgvSummaryError)
        End If

        If Not hideGUI Then
            msg = "Sales Receipt processing completed"
            If summaryErrorList.ItemList.Count > 0 Then
                ' Errors add " with issues." and the log hint. A clean run shows just the base
                ' message.
                msg = msg & " with issues." & vbLf & vbLf & "Please review processing logs."
            End If
            MessageBox.Show(msg, "Processing Complete", MessageBoxButtons.OK)
        End If

        cmbSelectLocation.SelectedIndex = 0
        lblQBFileStatus.ForeColor = Color.Black
        lblQBFileStatus.Text = ""
        lblQBFileStatus.Refresh()

        NormalCursor()

    End Sub

    ''' <summary>
    ''' Same flow as the Sales Receipts handler, but runs ProcessBills. ExcludeBillProcessing is
    ''' read only in ProcessSelected, not on this path.
    ''' </summary>
    Private Sub btnProcessBills_Click(sender As Object, e As EventArgs) Handles btnProcessBills.Click
        summaryList = New CommonClass.SummaryList
        summaryErrorList = New CommonClass.SummaryList

        origSelection = cmbSelectLocation.Text
        ResizeMain()

        WaitCursor()

        If cmbSelectLocation.SelectedIndex > processAllCount Then
            msg = "-- Bills Processing is started for Treez Store " & CType(cmbSelectLocation.SelectedItem, TreezToQBClassHelper.TreezEntity).TreezAPIStoreID.ToString & " --"
            CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
            ' A failure here is recorded under "Bills" with the bills error text, including a file
            ' that does not open.
            ProcessStore(CType(cmbSelectLocation.SelectedItem, TreezToQBClassHelper.TreezEntity), AddressOf ProcessBills, "Error processing Bills", "Bills")
            CloseQBFile()
        Else
            For i As Integer = entityStart To cmbSelectLocation.Items.Count - 1
                Dim entityName As String = CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).EntityName
                Dim nonAutomationSettings = From setting As String In incompleteSettings
                                            Where setting = entityName
                ' Uses the same eligibility rule as the other handlers: not listed in
                ' incompleteSettings, and either selected through processAllVerbiage or allowed to
                ' automate.
                If nonAutomationSettings.Count = 0 And (origSelection = processAllVerbiage Or CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).AllowAutomatedProcess) Then
                    initializing = True
                    cmbSelectLocation.SelectedIndex = i
                    cmbSelectLocation.Refresh()
                    initializing = False

                    Me.Text = "Treez to QuickBooks Desktop"
                    If Not String.IsNullOrEmpty(SelectedTreezLocation) Then
                        Me.Text = Me.Text & " (" & CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).EntityName & ")"
                    End If
                    Me.Text = Me.Text & demoText
                    lblQBFileStatus.ForeColor = Color.Green
                    lblQBFileStatus.Text = entityName
                    lblQBFileStatus.Refresh()

                    msg = "-- Bills Processing is started for Treez Store " & CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).TreezAPIStoreID.ToString & " --"
                    CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
                    ProcessStore(CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity), AddressOf ProcessBills, "Error processing Bills", "Bills")
                End If
            Next
            CloseQBFile()
        End If

        If summaryList.ItemList.Count > 0 Then
            DisplaySummary(dgvSummary, summaryList)
            UpdateSummarySpreadsheet("Processing", dgvSummary)
        End If

        If summaryErrorList.ItemList.Count > 0 Then
            DisplaySummary(dgvSummaryError, summaryErrorList)
            UpdateSummarySpreadsheet("Processing Error", dgvSummaryError)
        End If

        If Not hideGUI Then
            ' Without errors the dialog shows only this text, and with hideGUI set no dialog
            ' appears at all.
            msg = "Bills processing completed"
            If summaryErrorList.ItemList.Count > 0 Then
                msg = msg & " with issues." & vbLf & vbLf & "Please review processing logs."
            End If
            MessageBox.Show(msg, "Processing Complete", MessageBoxButtons.OK)
        End If

        cmbSelectLocation.SelectedIndex = 0
        lblQBFileStatus.ForeColor = Color.Black
        lblQBFileStatus.Text = ""
        lblQBFileStatus.Refresh()

        NormalCursor()

    End Sub

    ''' <summary>
    ''' Same flow as the Sales Receipts handler, but runs ProcessVendorCredits. Like
    ''' btnProcessSelected_Click, it resets and later reads manualCreditsProcessed to word the
    ''' completion message.
    ''' </summary>
    Private Sub btnProcessVendorCredits_Click(sender As Object, e As EventArgs) Handles btnProcessVendorCredits.Click
        summaryList = New CommonClass.SummaryList
        summaryErrorList = New CommonClass.SummaryList

        ' Reset so the credits note at the end reflects only this click.
        manualCreditsProcessed = False
        origSelection = cmbSelectLocation.Text
        ResizeMain()

        WaitCursor()

        If cmbSelectLocation.SelectedIndex > processAllCount Then
            msg = "-- Vendor Credits Processing is started for Treez Store " & CType(cmbSelectLocation.SelectedItem, TreezToQBClassHelper.TreezEntity).TreezAPIStoreID.ToString & " --"
            CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
            ' ExcludeBillProcessing, which ProcessSelected uses to skip vendor credits, is not
            ' read on this path.
            ProcessStore(CType(cmbSelectLocation.SelectedItem, TreezToQBClassHelper.TreezEntity), AddressOf ProcessVendorCredits, "Error processing Vendor Credits", "Vendor Credits")
            CloseQBFile()
        Else
            For i As Integer = entityStart To cmbSelectLocation.Items.Count - 1
                Dim entityName As String = CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).EntityName
                Dim nonAutomationSettings = From setting As String In incompleteSettings
                                            Where setting = entityName
                If nonAutomationSettings.Count = 0 And (origSelection = processAllVerbiage Or CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).AllowAutomatedProcess) Then
                    initializing = True
                    cmbSelectLocation.SelectedIndex = i
                    cmbSelectLocation.Refresh()
                    initializing = False

                    Me.Text = "Treez to QuickBooks Desktop"
                    If Not String.IsNullOrEmpty(SelectedTreezLocation) Then
                        Me.Text = Me.Text & " (" & CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).EntityName & ")"
                    End If
                    Me.Text = Me.Text & demoText
                    lblQBFileStatus.ForeColor = Color.Green
                    lblQBFileStatus.Text = entityName
                    lblQBFileStatus.Refresh()

                    msg = "-- Vendor Credits Processing is started for Treez Store " & CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).TreezAPIStoreID.ToString & " --"
                    CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
                    ProcessStore(CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity), AddressOf ProcessVendorCredits, "Error processing Vendor Credits", "Vendor Credits")
                End If
            Next
            CloseQBFile()
        End If

        If summaryList.ItemList.Count > 0 Then
            DisplaySummary(dgvSummary, summaryList)
            UpdateSummarySpreadsheet("Processing", dgvSummary)
        End If

        If summaryErrorList.ItemList.Count > 0 Then
            DisplaySummary(dgvSummaryError, summaryErrorList)
            UpdateSummarySpreadsheet("Processing Error", dgvSummaryError)
        End If

        If Not hideGUI Then
            msg = "Vendor Credits processing completed"
            If summaryErrorList.ItemList.Count > 0 Then
                ' The credits note takes precedence over " with issues.", matching
                ' btnProcessSelected_Click.
                If manualCreditsProcessed Then
                    msg += vbLf + vbLf + "Manual Credits and/or Revert Credits were processed in Treez." + vbLf + vbLf + "Please review processing logs."
                Else
                    msg += " with issues." + vbLf + vbLf + "Please review processing logs."
                End If
            Else
                If manualCreditsProcessed Then
                    msg += vbLf + vbLf + "Manual Credits and/or Revert Credits were processed in Treez." + vbLf + vbLf + "Please review processing logs."
                End If
            End If
            MessageBox.Show(msg, "Processing Complete", MessageBoxButtons.OK)
        End If

        cmbSelectLocation.SelectedIndex = 0
        lblQBFileStatus.ForeColor = Color.Black
        lblQBFileStatus.Text = ""
        lblQBFileStatus.Refresh()

        NormalCursor()
    End Sub

    ''' <summary>
    ''' Same flow as the Sales Receipts handler, but runs ProcessCashMovements. The log line says
    ''' "Cash Drop", while the error text and summary rows say "Cash Movements" and "Cash Movement".
    ''' </summary>
    Private Sub btnCashDrop_Click(sender As Object, e As EventArgs) Handles btnCashDrop.Click
        summaryList = New CommonClass.SummaryList
        summaryErrorList = New CommonClass.SummaryList

        origSelection = cmbSelectLocation.Text
        ResizeMain()

        WaitCursor()

        If cmbSelectLocation.SelectedIndex > processAllCount Then
            msg = "-- Cash Drop Processing is started for Treez Store " & CType(cmbSelectLocation.SelectedItem, TreezToQBClassHelper.TreezEntity).TreezAPIStoreID.ToString & " --"
            CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
            ' ExcludeCashMovementProcessing is read only in ProcessSelected, so this button runs
            ' the store regardless of that flag.
            ProcessStore(CType(cmbSelectLocation.SelectedItem, TreezToQBClassHelper.TreezEntity), AddressOf ProcessCashMovements, "Error processing Cash Movements", "Cash Movement")
            CloseQBFile()
        Else
            For i As Integer = entityStart To cmbSelectLocation.Items.Count - 1
                Dim entityName As String = CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).EntityName
                Dim nonAutomationSettings = From setting As String In incompleteSettings
                                            Where setting = entityName
                If nonAutomationSettings.Count = 0 And (origSelection = processAllVerbiage Or CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).AllowAutomatedProcess) Then
                    initializing = True
                    cmbSelectLocation.SelectedIndex = i
                    cmbSelectLocation.Refresh()
                    initializing = False

                    Me.Text = "Treez to QuickBooks Desktop"
                    If Not String.IsNullOrEmpty(SelectedTreezLocation) Then
                        Me.Text = Me.Text & " (" & CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).EntityName & ")"
                    End If
                    Me.Text = Me.Text & demoText
                    lblQBFileStatus.ForeColor = Color.Green
                    lblQBFileStatus.Text = entityName
                    lblQBFileStatus.Refresh()

                    msg = "-- Cash Drop Processing is started for Treez Store " & CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).TreezAPIStoreID.ToString & " --"
                    CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
                    ProcessStore(CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity), AddressOf ProcessCashMovements, "Error processing Cash Movements", "Cash Movement")

                End If
            Next
            CloseQBFile()
        End If

        If summaryList.ItemList.Count > 0 Then
            DisplaySummary(dgvSummary, summaryList)
            UpdateSummarySpreadsheet("Processing", dgvSummary)
        End If

        If summaryErrorList.ItemList.Count > 0 Then
            DisplaySummary(dgvSummaryError, summaryErrorList)
            UpdateSummarySpreadsheet("Processing Error", dgvSummaryError)
        End If

        If Not hideGUI Then
            ' The completion text names journal entries, while the log and summary rows use the
            ' cash movement wording.
            msg = "Cash movement Journal Entry processing completed"
            If summaryErrorList.ItemList.Count > 0 Then
                msg = msg & " with issues." & vbLf & vbLf & "Please review processing logs."
            End If
            MessageBox.Show(msg, "Processing Complete", MessageBoxButtons.OK)
        End If

        cmbSelectLocation.SelectedIndex = 0
        lblQBFileStatus.ForeColor = Color.Black
        lblQBFileStatus.Text = ""
        lblQBFileStatus.Refresh()
        NormalCursor()
    End Sub

    ''' <summary>
    ''' Same flow as the Sales Receipts handler, but runs ProcessInventoryAdjustments. Failures are
    ''' recorded under "Inv Adjustments".
    ''' </summary>
    Private Sub btnInvAdjustment_Click(sender As Object, e As EventArgs) Handles btnInvAdjustment.Click
        summaryList = New CommonClass.SummaryList
        summaryErrorList = New CommonClass.SummaryList

        origSelection = cmbSelectLocation.Text
        ResizeMain()

        WaitCursor()

        If cmbSelectLocation.SelectedIndex > processAllCount Then
            msg = "-- Inventory Adjustments Processing is started for Treez Store " & CType(cmbSelectLocation.SelectedItem, TreezToQBClassHelper.TreezEntity).TreezAPIStoreID.ToString & " --"
            CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
            ' ExcludeInvAdjustProcessing is read only in ProcessSelected, so this path runs the
            ' store regardless of that flag.
            ProcessStore(CType(cmbSelectLocation.SelectedItem, TreezToQBClassHelper.TreezEntity), AddressOf ProcessInventoryAdjustments, "Error processing Inventory Adjustments", "Inv Adjustments")
            CloseQBFile()
        Else
            For i As Integer = entityStart To cmbSelectLocation.Items.Count - 1
                Dim entityName As String = CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).EntityName
                Dim nonAutomationSettings = From setting As String In incompleteSettings
                                            Where setting = entityName
                If nonAutomationSettings.Count = 0 And (origSelection = processAllVerbiage Or CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).AllowAutomatedProcess) Then
                    initializing = True
                    cmbSelectLocation.SelectedIndex = i
                    cmbSelectLocation.Refresh()
                    initializing = False

                    Me.Text = "Treez to QuickBooks Desktop"
                    If Not String.IsNullOrEmpty(SelectedTreezLocation) Then
                        Me.Text = Me.Text & " (" & CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).EntityName & ")"
                    End If
                    Me.Text = Me.Text & demoText
                    lblQBFileStatus.ForeColor = Color.Green
                    lblQBFileStatus.Text = entityName
                    lblQBFileStatus.Refresh()

                    msg = "-- Inventory Adjustments Processing is started for Treez Store " & CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity).TreezAPIStoreID.ToString & " --"
                    CommonMethod.LogEntry(TreezToQBMethodHelper.logFile, msg, False)
                    ProcessStore(CType(cmbSelectLocation.Items(i), TreezToQBClassHelper.TreezEntity), AddressOf ProcessInventoryAdjustments, "Error processing Inventory Adjustments", "Inv Adjustments")
                End If
            Next
            ' One close after the loop, as in the other multi-store handlers.
            CloseQBFile()
        End If

        If summaryList.ItemList.Count > 0 Then
            DisplaySummary(dgvSummary, summaryList)
            UpdateSummarySpreadsheet("Processing", dgvSummary)
        End If

        If summaryErrorList.ItemList.Count > 0 Then
            DisplaySummary(dgvSummaryError, summaryErrorList)
            UpdateSummarySpreadsheet("Processing Error", dgvSummaryError)
        End If

        If Not hideGUI Then
            msg = "Inventory adjustment Journal Entry processing completed"
            If summaryErrorList.ItemList.Count > 0 Then
                msg = msg & " with issues." & vbLf & vbLf & "Please review processing logs."
            End If
            MessageBox.Show(msg, "Processing Complete", MessageBoxButtons.OK)
        End If

        cmbSelectLocation.SelectedIndex = 0
        lblQBFileStatus.ForeColor = Color.Black
        lblQBFileStatus.Text = ""
        lblQBFileStatus.Refresh()
        NormalCursor()
    End Sub

    ''' <summary>
    ''' Bound to both the menu item and the button. Me.Close raises FormClosed, which releases the
    ''' shared connection.
    ''' </summary>
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles menuFileExit.Click, btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The connection is held on TreezToQBMethodHelper rather than on the form, so it is checked
    ''' for Nothing and closed only if one was created.
    ''' </summary>
    Private Sub Main_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        'Close QB Connection
        If TreezToQBMethodHelper.qbconn IsNot Nothing Then TreezToQBMethodHelper.qbconn.Close()
    End Sub

    ''' <summary>
    ''' Layout is recomputed by ResizeObjects on every resize, including the resizes that ResizeMain
    ''' triggers at the start of each run.
    ''' </summary>
    Private Sub Main_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ResizeObjects()
    End Sub

End Class

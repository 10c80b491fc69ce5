''' <summary>
''' Lets a user pick a location entity, open its QuickBooks company file, choose a date range and
''' transaction kinds, and delete the matching transactions from that file. LoadSettings resets the
''' controls and fills the entity combo. Picking an entity opens its file and reads the book closing
''' date, and the start-date picker then refuses any date on or before that closing date. Process
''' runs one delete routine for each ticked kind. Each routine queries by date range, keeps only
''' items for the location's class (and its memo marker, customer or ref number), then deletes them
''' one by one and logs every outcome. The form then returns to its unselected state: ResetLocation
''' closes the file, and the initializing flag keeps change handlers from acting while LoadSettings
''' sets values.
''' </summary>
Public Class DeleteTransactions
#Region "Module Variables"
    ''' <summary>
    ''' Display text of the chosen entity, taken from the combo when a real entity is picked.
    ''' </summary>
    Private selectedTreezLocation As String
    ''' <summary>
    ''' Data source of the entity combo; index 0 always holds the placeholder entry, so real
    ''' entities start at index 1.
    ''' </summary>
    Private treezEntityList As List(Of TreezToQBClassHelper.TreezEntity)
    ''' <summary>
    ''' Taken from the clock when settings load; it is the starting value of both date pickers.
    ''' </summary>
    Private defaultProcessDate As Date
    ''' <summary>
    ''' True only while LoadSettings assigns control values, so the handlers that test it skip their
    ''' checks during setup.
    ''' </summary>
    Private initializing As Boolean
    Private lbEntityLastIndex As Integer          'if canceling
    ''' <summary>
    ''' Read from the open file when an entity is picked; only the accounting closing date is used
    ''' from it.
    ''' </summary>
    Private preferences As QBSDKHelperV2.QBSDKHelper.Preferences
    ''' <summary>
    ''' Nothing means no closing date applies: no file is picked, the preferences could not be read,
    ''' or the file has none. When set, it holds a date only, and the start date must fall after it.
    ''' </summary>
    Private bookCloseDate As Date?
    ''' <summary>
    ''' Shared buffer for log and dialog text; the per-item catch blocks declare their own local
    ''' msg, which hides this field there.
    ''' </summary>
    Private msg As String
#End Region

#Region "Form Handlers"
    ''' <summary>
    ''' Puts the form into its not-connected state with no entity and no kinds chosen; any exception
    ''' is shown and the remaining setup steps are skipped.
    ''' </summary>
    Friend Sub LoadSettings()
        Try
            ' No file is open yet, so no closing date can be known.
            defaultProcessDate = Date.Now
            bookCloseDate = Nothing

            lblStatus.Text = ""
            lblQBFileStatus.ForeColor = Color.Red
            lblQBFileStatus.Text = "Not Connected"

            ' load treez entity selections
            Call SetupLocationSelection()

            lbEntityLastIndex = -1

            '---------------------------------------------------------------------------------
            ' set date and entity selections
            initializing = True

            ' Setting these values raises ValueChanged and CheckedChanged; the initializing flag
            ' set just above keeps the closed-period check and the Process-button logic from
            ' running.
            dtStartDelete.Value = defaultProcessDate
            dtStartDelete.Enabled = False
            dtEndDelete.Value = defaultProcessDate
            ' With the end date unchecked, every query uses the start date as both ends of its
            ' range, so only that one day is processed.
            dtEndDelete.Checked = False
            ' Must follow the date assignments, because dtStartDelete_ValueChanged enables this
            ' group even while initializing.
            gbTransactions.Enabled = False

            cbSales.Checked = False
            cbCashMovement.Checked = False
            cbInvAdjust.Checked = False
            ' Process stays off until a location is chosen and at least one kind is ticked.
            btnProcess.Enabled = False

            initializing = False
        Catch ex As Exception
            MessageBox.Show("Error Initializing Delete Transactions Form: " & vbLf & vbLf & ex.Message, "Initialize Error")
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' Builds the combo's entity list from the application settings, drops entities this subscriber
    ''' has no rights to, and puts a placeholder first.
    ''' </summary>
    Private Sub SetupLocationSelection()
        ' A separate list, so the removals and the placeholder insert below leave
        ' appSettings.TreezEntitySettings itself unchanged; the entity objects are shared, not
        ' copied.
        treezEntityList = New List(Of TreezToQBClassHelper.TreezEntity)

        ' copy the treez entity locations from the other list
        If appSettings.TreezEntitySettings IsNot Nothing Then
            For Each treezEntity In appSettings.TreezEntitySettings
                treezEntityList.Add(treezEntity)
            Next
        End If

        ' remove items from list if the subscriber is does not have entity rights
        If allowAllEntity = False Then
            ' Walks backwards so RemoveAt does not shift the entries still to be visited.
            For x As Integer = treezEntityList.Count - 1 To 0 Step -1
                Dim selectedTreezEntity = treezEntityList(x)
                ' An entity stays only if some assigned entry's Entity, upper-cased, equals the
                ' text of the entity's store ID exactly.
                Dim entity = assignedEntityList.Find(Function(t) t.Entity.ToUpper = selectedTreezEntity.TreezAPIStoreID.Value.ToString)
                If entity Is Nothing Then
                    treezEntityList.RemoveAt(x)
                End If
            Next
        End If

        ' Placeholder with only a display name; choosing it again later makes the selection
        ' handler reset the form.
        Dim blank As New TreezToQBClassHelper.TreezEntity
        blank.EntityName = "<Select Entity>"
        treezEntityList.Insert(0, blank)

        cmbSelectLocation.DisplayMember = "EntityName"
        cmbSelectLocation.ValueMember = "EntityName"
        ' Binding and then selecting index 0 can raise SelectedIndexChanged. With real entities
        ' present, that path goes through ResetLocation.
        cmbSelectLocation.DataSource = treezEntityList
        cmbSelectLocation.SelectedIndex = 0

        ' if only one entity, select your assigned location
        If treezEntityList.Count = 2 Then
            Dim treezEntity As TreezToQBClassHelper.TreezEntity = treezEntityList(1)
            Dim qbfileinfoList = appSettings.QBFileInfoList.Where(Function(t) t.QBPathOrRealm = treezEntity.QBFullFileName)
            If qbfileinfoList.Count = 1 Then
                lblStatus.Text = ""
            Else
                lblStatus.Text = ""
                MessageBox.Show("Error looking up QuickBooks file informtion." & vbLf & vbLf &
                                "Verify QuickBooks File and Entity settings.", "QB Error")
            End If
        End If
    End Sub


    ''' <summary>
    ''' Opens the company file of the picked entity, shows the connection state, enables the date
    ''' and kind inputs, and loads the closing date used to guard the start date.
    ''' </summary>
    Private Sub cmbSelectLocation_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSelectLocation.SelectedIndexChanged
        ' Ignored while LoadSettings is assigning control values.
        If initializing Then
            Exit Sub
        End If

        ' if trying to reselect the first item because they need to select a new location
        If cmbSelectLocation.SelectedIndex <= 0 And cmbSelectLocation.Items.Count > 1 Then
            ResetLocation()
            Exit Sub
        End If

        Try
            ' set the location to process and set the status based on whether a company is selected
            selectedTreezLocation = cmbSelectLocation.Text

            ' enable the rest of the processing selection
            dtStartDelete.Enabled = True
            dtEndDelete.Enabled = True
            gbTransactions.Enabled = True

            ' Cleared before the new file is opened, so a closing date from a previously picked
            ' file cannot carry over if this file's preferences cannot be read.
            bookCloseDate = Nothing

            ' SelectedItem is typed Object, so QBFullFileName is resolved late at run time.
            ' Whether the open worked is judged afterwards with isValidQBConnection, not by a
            ' return value.
            Call Main.OpenQBFile(cmbSelectLocation.SelectedItem.QBFullFileName)
            If Not qbconn.isValidQBConnection(connInfo) Then
                lblQBFileStatus.ForeColor = Color.Red
                lblQBFileStatus.Text = "Not connected to QuickBooks"
                lblQBFileStatus.Refresh()
            Else
                lblQBFileStatus.ForeColor = Color.Green
                ' Only the file name is shown, not its folder.
                lblQBFileStatus.Text = System.IO.Path.GetFileName(ActiveQBFileAndPath)
                lblQBFileStatus.Refresh()
            End If

            ' get the bill closing date
            If qbconn.isValidQBConnection(connInfo) Then
                ' Preferences are read only over a valid connection. On an SDK error the handler
                ' exits with bookCloseDate still Nothing, so no closed-period limit applies to the
                ' start date.
                Dim pq As New QBSDKHelperV2.QBSDKHelper.PreferencesQuery
                preferences = pq.GetPreferences(qbconn, qbResponse)
                If Not qbResponse.isValidResponse Then
                    MessageBox.Show("QB SDK error retrieving the Preferences." & vbLf & vbLf &
                        "Code: " & qbResponse.StatusCode & vbLf & vbLf &
                        "Message: " & qbResponse.StatusMessage, "SDK Error")
                    Exit Sub
                Else
                    If preferences.AccountingPreferences.ClosingDate IsNot Nothing Then
                        ' Time of day is dropped, so the start-date check compares whole days.
                        bookCloseDate = preferences.AccountingPreferences.ClosingDate.Value.Date
                    End If
                End If
            End If
        Catch ex As Exception
            ' Exceptions from opening the file or reading preferences end up here; bookCloseDate
            ' stays Nothing in that case.
            MessageBox.Show("Cannot retrieve the Preferences for the selected QuickBooks file." & vbLf & vbLf & ex.Message, "File Error")
            Exit Sub
        End Try


    End Sub


    ''' <summary>
    ''' Closing the form raises FormClosed, which closes the QuickBooks connection.
    ''' </summary>
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub


    ''' <summary>
    ''' Returns the form to its pre-selection state. It is used when the placeholder is picked and
    ''' after every Process run, so a new entity must be chosen before anything else is processed.
    ''' </summary>
    Private Sub ResetLocation()
        bookCloseDate = Nothing

        ' turn off entry controls
        gbTransactions.Enabled = False
        btnProcess.Enabled = False

        dtStartDelete.Enabled = False
        dtEndDelete.Enabled = False

        ' clear the form
        dtEndDelete.Checked = False
        ' Unticking these raises cbSales_CheckedChanged, which also leaves Process disabled.
        cbSales.Checked = False
        cbBills.Checked = False
        cbVendorCredits.Checked = False
        cbCashMovement.Checked = False
        cbInvAdjust.Checked = False

        ' reset location and QB
        Call CloseQBFile()
        cmbSelectLocation.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' One handler for all five kind boxes: Process is enabled while at least one box is ticked.
    ''' For example, ticking only Bills enables it, and unticking Bills again disables it.
    ''' </summary>
    Private Sub cbSales_CheckedChanged(sender As Object, e As EventArgs) Handles cbSales.CheckedChanged, cbBills.CheckedChanged, cbVendorCredits.CheckedChanged, cbCashMovement.CheckedChanged, cbInvAdjust.CheckedChanged
        If initializing Then Exit Sub
        If cbSales.Checked Or cbBills.Checked Or cbVendorCredits.Checked Or cbCashMovement.Checked Or cbInvAdjust.Checked Then
            btnProcess.Enabled = True
        Else
            btnProcess.Enabled = False
        End If
    End Sub


    ''' <summary>
    ''' Keeps the start date after the closed period and the end date no earlier than the start
    ''' date. For example, if the closing date is the last day of a month, a start on or before it
    ''' becomes the first day of the next month.
    ''' </summary>
    Private Sub dtStartDelete_ValueChanged(sender As Object, e As EventArgs) Handles dtStartDelete.ValueChanged
        If Not initializing Then
            If bookCloseDate IsNot Nothing Then
                ' Comparison with the nullable date is safe here because bookCloseDate was just
                ' checked for Nothing.
                If dtStartDelete.Value.Date <= bookCloseDate Then
                    ' Setting Value inside its own handler raises ValueChanged again. That second
                    ' pass finds the date past the closing date and only applies the end-date
                    ' clamp.
                    dtStartDelete.Value = bookCloseDate.Value.AddDays(1)
                    MessageBox.Show("Start Date is in a closed period. Setting the date outside of the closed period date.", "Invalid Start Date")
                End If
            End If
        End If

        ' make sure end delete date is not before the start date
        If dtEndDelete.Checked And dtEndDelete.Value < dtStartDelete.Value Then
            dtEndDelete.Value = dtStartDelete.Value
        End If

        ' turn on transaction selections
        gbTransactions.Enabled = True
    End Sub


    Private Sub dtEndDelete_ValueChanged(sender As Object, e As EventArgs) Handles dtEndDelete.ValueChanged
        ' make sure end delete date is not before the start weeks ending date
        If dtEndDelete.Checked And dtEndDelete.Value < dtStartDelete.Value Then
            dtEndDelete.Value = dtStartDelete.Value
        End If
    End Sub

    ''' <summary>
    ''' Runs each ticked kind in a fixed order, with sales receipts before their cost-of-goods
    ''' journal entries. Each routine catches and logs its own errors, so one failing kind does not
    ''' stop the later ones. Afterwards the file is closed and the form reset.
    ''' </summary>
    Private Sub btnProcess_Click(sender As Object, e As EventArgs) Handles btnProcess.Click
        Call WaitCursor()

        If cbSales.Checked Then
            Call DeleteSalesReceiptTransactions()
            ' Sales also removes the journal entries whose ref number is exactly "Sales COGS"
            ' within the same range and class.
            Call DeleteJournalEntryTransactions("Sales COGS", "Sales COGS")
        End If

        If cbBills.Checked Then
            Call DeleteBillTransactions()
        End If

        If cbVendorCredits.Checked Then
            Call DeleteVendorCreditTransactions()
        End If

        If cbCashMovement.Checked Then
            ' The first argument is the exact ref number searched for; the second only labels the
            ' messages.
            Call DeleteJournalEntryTransactions("Treez EOD", "Cash Movement")
        End If

        If cbInvAdjust.Checked Then
            Call DeleteJournalEntryTransactions("TreezInvAdj", "Inventory Adjustments")
        End If

        ' Shown even when some deletes failed; those failures are only in the logs or earlier
        ' dialogs.
        MessageBox.Show("Processing is completed.", "Delete Transactions")

        Call ResetLocation()

        Call RegularCursor()
    End Sub
#End Region

    ''' <summary>
    ''' Closes the connection whichever way the form is closed.
    ''' </summary>
    Private Sub DeleteTransactions_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If qbconn IsNot Nothing Then
            qbconn.Close()
        End If
    End Sub

#Region "QuickBooks Setup, Configuration, Company Files, Processing, and Other functions"

    ' closes connection to QB
    Private Sub CloseQBFile()
        ' While closing, the status label still names the file, because ActiveQBFileAndPath is
        ' cleared afterwards.
        Call WaitCursor()
        lblQBFileStatus.ForeColor = Color.Red
        lblQBFileStatus.Text = "Closing Connection to " & System.IO.Path.GetFileName(ActiveQBFileAndPath)
        lblQBFileStatus.Refresh()

        If qbconn IsNot Nothing Then
            qbconn.Close()
        End If
        qbComp = Nothing
        ' An empty path makes every delete loop skip its items.
        ActiveQBFileAndPath = ""

        lblQBFileStatus.ForeColor = Color.Red
        lblQBFileStatus.Text = "Not connected"
        lblQBFileStatus.Refresh()

        Call RegularCursor()
    End Sub

    ''' <summary>
    ''' A query or filter that throws leaves its kind with nothing to delete: the user is told why
    ''' and the error is logged.
    ''' </summary>
    Private Sub QueryException(txnType As String, ex As Exception)
        msg = "Exception error finding the " & txnType & " to delete, none is deleted." & vbLf & vbLf & ex.Message
        MessageBox.Show(msg, "Exception Error")
        ' Written both to the processing log and to the error log, with a different final flag for
        ' each.
        LogEntry(logFile, msg, False)
        LogEntry(logErrorFile, msg, True)
    End Sub

    Private Sub RegularCursor()
        UseWaitCursor = False
        Cursor = Cursors.Default
        ' DoEvents lets the cursor change take effect before the long SDK calls that follow block
        ' the UI thread.
        Application.DoEvents()
    End Sub

    Private Sub WaitCursor()
        ' Both the form cursor and UseWaitCursor are set; RegularCursor undoes both.
        Cursor = Cursors.WaitCursor
        UseWaitCursor = True
        Application.DoEvents()
    End Sub


    ' delete the transactions from quickbooks if any
    Private Sub DeleteSalesReceiptTransactions()
        ' Queries sales receipts for the location's receipt customer within the date range, keeps
        ' those whose class is the location's class, and deletes each, logging every result.
        Dim salesReceiptList As New List(Of QBSDKHelperV2.QBSDKHelper.SalesReceipt)
        Dim classID As String
        Try
            Dim srq As New QBSDKHelperV2.QBSDKHelper.SalesReceiptQuery
            Dim customerIDList As New List(Of String)
            ' The customer filter holds just the one customer ID stored on the selected entity.
            customerIDList.Add(cmbSelectLocation.SelectedItem.QBReceiptCustomerItemID)
            srq.EntityFilter.ListIDList = customerIDList
            ' Range rule shared by all four routines: the end date is used only when it is checked
            ' and later than the start; otherwise the range is the start date alone.
            srq.DateRangeFilter.FromTxnDate = dtStartDelete.Value

            If dtEndDelete.Checked And dtEndDelete.Value > dtStartDelete.Value Then
                srq.DateRangeFilter.ToTxnDate = dtEndDelete.Value
            Else
                srq.DateRangeFilter.ToTxnDate = dtStartDelete.Value
            End If

            salesReceiptList = srq.QueryList(qbconn, qbResponse)
            ' An invalid SDK response counts as nothing found, with no message.
            If Not qbResponse.isValidResponse Then
                salesReceiptList = New List(Of QBSDKHelperV2.QBSDKHelper.SalesReceipt)
            End If

            classID = cmbSelectLocation.SelectedItem.QBClassID

            ' remove any sales receipt that's class is not correct
            If salesReceiptList.Count > 0 Then
                ' Backwards, so removals do not shift the receipts still to be checked.
                For x As Integer = salesReceiptList.Count - 1 To 0 Step -1
                    Dim sr As QBSDKHelperV2.QBSDKHelper.SalesReceipt = salesReceiptList(x)
                    Dim foundMatchingClass As Boolean = False

                    ' sales receipt only has one class
                    If sr.ClassRef.ListID = classID Then
                        foundMatchingClass = True
                    End If

                    If Not foundMatchingClass Then
                        salesReceiptList.RemoveAt(x)
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any exception while querying or filtering empties the list, so no receipt is
            ' deleted, and is shown and logged.
            salesReceiptList = New List(Of QBSDKHelperV2.QBSDKHelper.SalesReceipt)
            QueryException("Sales Receipts", ex)
        End Try

        If salesReceiptList.Count > 0 Then
            Try
                For Each salesReceipt In salesReceiptList
                    Try
                        ' With no file open, each receipt is skipped without a message.
                        If Not String.IsNullOrEmpty(ActiveQBFileAndPath) Then
                            Dim refNumber = salesReceipt.RefNumber
                            ' Captured before Delete so they can still be logged after it.
                            Dim txnDate = salesReceipt.TxnDate.Value

                            Dim subTotal = salesReceipt.Subtotal.Value

                            ' The outcome comes back in qbResponse. A failure is logged, not
                            ' shown, and the loop moves on to the next receipt.
                            salesReceipt.Delete(qbconn, qbResponse)
                            If Not qbResponse.isValidResponse Then
                                msg = "QB SDK deleting Sales Receipt Ref Number " & refNumber & " from " & txnDate.ToShortDateString & ". See Processing Error Log."
                                LogEntry(logFile, msg, False)
                                LogEntry(logErrorFile, msg, True)

                                ' The error log gets the code and message on one line, then the
                                ' message again on its own line.
                                msg = vbTab & "Code: " & qbResponse.StatusCode & vbTab & "Message: " & qbResponse.StatusMessage
                                LogEntry(logErrorFile, msg, True)

                                msg = vbTab & "Message: " & qbResponse.StatusMessage
                                LogEntry(logErrorFile, msg, True)
                            Else
                                msg = "Sales Receipt Ref Number '" & refNumber & "' from " & txnDate.ToShortDateString & " is deleted."
                                LogEntry(logFile, msg, False)
                            End If
                        End If
                    Catch ex As Exception
                        ' Each failing receipt opens its own dialog, and the loop continues with
                        ' the next one.
                        Dim msg = "Exception error deleting Sales Receipt, See logs for more information."
                        LogEntry(logFile, msg, False)

                        msg = "Exception error deleting Sales Receipt" & vbLf & vbLf & ex.Message
                        ' The inner exception is appended only when it has text.
                        If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                            msg &= vbLf & vbLf & "Inner Exception: " & ex.InnerException.Message
                        End If

                        MessageBox.Show(msg, "Exception Error")
                        LogEntry(logFile, msg, False)
                        LogEntry(logErrorFile, msg, True)
                    End Try
                Next
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub DeleteBillTransactions()
        ' Queries all bills in the date range with their lines, keeps those whose memo carries the
        ' vendor-invoice marker and whose every expense line is in the location's class, then
        ' deletes each one.
        Dim classID As String
        Dim billList As New List(Of QBSDKHelperV2.QBSDKHelper.Bill)

        Try
            Dim bq As New QBSDKHelperV2.QBSDKHelper.BillQuery
            bq.DateRangeFilter.FromTxnDate = dtStartDelete.Value
            If dtEndDelete.Checked And dtEndDelete.Value > dtStartDelete.Value Then
                bq.DateRangeFilter.ToTxnDate = dtEndDelete.Value
            Else
                bq.DateRangeFilter.ToTxnDate = dtStartDelete.Value
            End If
            ' Line items are needed because the class is read from the expense lines, not from the
            ' bill header.
            bq.IncludeLineItems = True

            billList = bq.QueryList(qbconn, qbResponse)
            If Not qbResponse.isValidResponse Then
                billList = New List(Of QBSDKHelperV2.QBSDKHelper.Bill)
            End If

            classID = cmbSelectLocation.SelectedItem.QBClassID  ' only one class per location

            ' remove any bill that is not from this treez vendor invoice
            If billList.Count > 0 Then
                For x As Integer = billList.Count - 1 To 0 Step -1
                    Dim bill As QBSDKHelperV2.QBSDKHelper.Bill = billList(x)

                    ' check if the memo either contains the vendor invoice number or was one treez created
                    If Not bill.Memo.ToUpper.Contains("TreezVendorInvoice".ToUpper) Then
                        billList.RemoveAt(x)
                        Continue For
                    End If

                    ' check whether bill has formats of right class
                    For Each billLine In bill.LineExpenseList
                        ' Every expense line must carry the location's class. For example, with
                        ' three lines of which the second has another class, the bill is removed
                        ' from the list and not deleted.
                        If billLine.ClassRef.ListID = classID Then
                            ' do nothing
                        Else
                            billList.RemoveAt(x)
                            ' Leaving the loop at once keeps RemoveAt(x) from running twice for
                            ' the same bill.
                            Exit For    ' if any class line not match then bill has to be deleted
                        End If
                    Next
                    ' A bill with no expense lines has no class of this location and is left.
                    If bill.LineExpenseList.Count = 0 Then billList.RemoveAt(x)
                Next
            End If
        Catch ex As Exception
            billList = New List(Of QBSDKHelperV2.QBSDKHelper.Bill)
            QueryException("Bills", ex)
        End Try

        If billList.Count > 0 Then
            Try
                For Each bill In billList
                    Try
                        ' With no file open, each bill is skipped without a message.
                        If Not String.IsNullOrEmpty(ActiveQBFileAndPath) Then
                            Dim vendorName = bill.VendorRef.FullName    ' bill only has one vendor
                            Dim refNumber = bill.RefNumber
                            Dim txnDate As Date = bill.TxnDate.Value
                            ' Kept only for the messages, where it is formatted as currency with
                            ' two decimals.
                            Dim amount = bill.AmountDue.Value

                            bill.Delete(qbconn, qbResponse)

                            ' A failed delete is logged to both logs along with the SDK code and
                            ' message, and the loop continues.
                            If Not qbResponse.isValidResponse Then
                                msg = "QB SDK error deleting Bill '" & refNumber & "' for " & amount.ToString("C2") & " from " & vendorName & " on " & txnDate.ToShortDateString & ". See Processing Error Log."
                                LogEntry(logFile, msg, False)
                                LogEntry(logErrorFile, msg, True)

                                msg = vbTab & "Code: " & qbResponse.StatusCode & vbTab & "Message: " & qbResponse.StatusMessage
                                LogEntry(logErrorFile, msg, True)

                                msg = vbTab & "Message: " & qbResponse.StatusMessage
                                LogEntry(logErrorFile, msg, True)
                            Else
                                msg = "Bill '" & refNumber & "' for " & amount.ToString("C2") & " from " & vendorName & " on " & txnDate.ToShortDateString & " is deleted."
                                LogEntry(logFile, msg, False)
                            End If
                        End If
                    Catch ex As Exception
                        ' Each failing bill opens its own dialog; the loop continues with the next
                        ' bill.
                        Dim msg = "Exception error deleting Bill, See logs for more information."
                        LogEntry(logFile, msg, False)

                        msg = "Exception error deleting Bill" & vbLf & vbLf & ex.Message
                        If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                            msg &= vbLf & vbLf & "Inner Exception: " & ex.InnerException.Message
                        End If

                        MessageBox.Show(msg, "Exception Error")
                        LogEntry(logFile, msg, False)
                        LogEntry(logErrorFile, msg, True)

                    End Try
                Next
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub DeleteVendorCreditTransactions()
        ' Works the same way as DeleteBillTransactions, but for vendor credits, whose memo must
        ' carry the vendor-credit marker; the credit amount is logged instead of the amount due.
        Dim classID As String
        Dim creditMemoList As New List(Of QBSDKHelperV2.QBSDKHelper.VendorCredit)

        Try
            Dim vcq As New QBSDKHelperV2.QBSDKHelper.VendorCreditQuery
            vcq.DateRangeFilter.FromTxnDate = dtStartDelete.Value
            If dtEndDelete.Checked And dtEndDelete.Value > dtStartDelete.Value Then
                vcq.DateRangeFilter.ToTxnDate = dtEndDelete.Value
            Else
                vcq.DateRangeFilter.ToTxnDate = dtStartDelete.Value
            End If
            ' Lines are needed for the class check below.
            vcq.IncludeLineItems = True

            creditMemoList = vcq.QueryList(qbconn, qbResponse)
            If Not qbResponse.isValidResponse Then
                creditMemoList = New List(Of QBSDKHelperV2.QBSDKHelper.VendorCredit)
            End If

            classID = cmbSelectLocation.SelectedItem.QBClassID     ' only one class per location

            ' remove any bill that is not from this treez vendor credit
            If creditMemoList.Count > 0 Then
                For x As Integer = creditMemoList.Count - 1 To 0 Step -1
                    Dim creditMemo As QBSDKHelperV2.QBSDKHelper.VendorCredit = creditMemoList(x)

                    ' check if the memo either contains the vendor invoice number or was one treez created
                    If Not creditMemo.Memo.ToUpper.Contains("TreezVendorCredit".ToUpper) Then
                        creditMemoList.RemoveAt(x)
                        Continue For
                    End If

                    ' check whether bill has formats of right class
                    For Each creditMemoLine In creditMemo.LineExpenseList
                        ' Every expense line must be in the location's class; one line of any
                        ' other class keeps the credit out of the list.
                        If creditMemoLine.ClassRef.ListID = classID Then
                            ' do nothing
                        Else
                            creditMemoList.RemoveAt(x)
                            ' Stops after one removal so the same index is not removed twice.
                            Exit For    ' if any class line not match then bill has to be deleted
                        End If
                    Next
                    ' A credit with no expense lines has no class of this location and is left.
                    If creditMemo.LineExpenseList.Count = 0 Then creditMemoList.RemoveAt(x)
                Next
            End If
        Catch ex As Exception
            creditMemoList = New List(Of QBSDKHelperV2.QBSDKHelper.VendorCredit)
            QueryException("Vendor Credits", ex)
        End Try

        If creditMemoList.Count > 0 Then
            Try
                For Each creditMemo In creditMemoList
                    Try
                        If Not String.IsNullOrEmpty(ActiveQBFileAndPath) Then
                            ' get vendor name
                            Dim vendorName = creditMemo.VendorRef.FullName    ' bill only has one vendor in v16 SDK
                            Dim refNumber = creditMemo.RefNumber
                            Dim txnDate As Date = creditMemo.TxnDate.Value
                            ' Used only in the messages, formatted as currency.
                            Dim amount = creditMemo.CreditAmount.Value

                            ' The result is read from qbResponse; failures are logged and the loop
                            ' goes on.
                            creditMemo.Delete(qbconn, qbResponse)

                            If Not qbResponse.isValidResponse Then
                                msg = "QB SDK error deleting Vendor Credit '" & refNumber & "' for " & amount.ToString("C2") & " from " & vendorName & " on " & txnDate.ToShortDateString & ". See Processing Error Log."
                                LogEntry(logFile, msg, False)
                                LogEntry(logErrorFile, msg, True)

                                msg = vbTab & "Code: " & qbResponse.StatusCode & vbTab & "Message: " & qbResponse.StatusMessage
                                LogEntry(logErrorFile, msg, True)

                                msg = vbTab & "Message: " & qbResponse.StatusMessage
                                LogEntry(logErrorFile, msg, True)
                            Else
                                msg = "Vendor Credit '" & refNumber & "' for " & amount.ToString("C2") & " from " & vendorName & " on " & txnDate.ToShortDateString & " is deleted."
                                LogEntry(logFile, msg, False)
                            End If
                        End If
                    Catch ex As Exception
                        ' Shown and logged once for each failing credit.
                        Dim msg = "Exception error deleting Vendor Credit, See logs for more information."
                        LogEntry(logFile, msg, False)

                        msg = "Exception error deleting Vendor Credit" & vbLf & vbLf & ex.Message
                        If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                            msg &= vbLf & vbLf & "Inner Exception: " & ex.InnerException.Message
                        End If

                        MessageBox.Show(msg, "Exception Error")
                        LogEntry(logFile, msg, False)
                        LogEntry(logErrorFile, msg, True)

                    End Try
                Next
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Deletes the journal entries in the date range whose ref number equals docRef and that have
    ''' at least one line in the location's class; txnType only labels the messages.
    ''' </summary>
    Private Sub DeleteJournalEntryTransactions(docRef As String, txnType As String)
        Dim classID As String
        Dim journalEntryList As New List(Of QBSDKHelperV2.QBSDKHelper.JournalEntry)

        Try
            Dim jq As New QBSDKHelperV2.QBSDKHelper.JournalEntryQuery
            jq.DateRangeFilter.FromTxnDate = dtStartDelete.Value
            If dtEndDelete.Checked And dtEndDelete.Value > dtStartDelete.Value Then
                jq.DateRangeFilter.ToTxnDate = dtEndDelete.Value
            Else
                jq.DateRangeFilter.ToTxnDate = dtStartDelete.Value
            End If
            ' From and To are both set to docRef, so only entries with exactly that ref number are
            ' returned.
            jq.RefNumberFilter.FromRefNumber = docRef
            jq.RefNumberFilter.ToRefNumber = docRef

            ' Lines are needed because the class is read from each debit or credit line.
            jq.IncludeLineItems = True

            journalEntryList = jq.QueryList(qbconn, qbResponse)
            If Not qbResponse.isValidResponse Then
                journalEntryList = New List(Of QBSDKHelperV2.QBSDKHelper.JournalEntry)
            End If

            classID = cmbSelectLocation.SelectedItem.QBClassID

            ' remove any journal entry that is not for this location's class
            If journalEntryList.Count > 0 Then
                For x As Integer = journalEntryList.Count - 1 To 0 Step -1
                    Dim journalEntry As QBSDKHelperV2.QBSDKHelper.JournalEntry = journalEntryList(x)
                    Dim foundMatchingClass As Boolean = False

                    ' check whether journal entry has formats of right class. only one class whole entry
                    For Each entryLine In journalEntry.DebitCreditList
                        ' Unlike bills and credits, one matching line is enough to keep an entry.
                        ' For example, an entry with one line of this class and one of another is
                        ' still deleted.
                        If entryLine.ClassRef.ListID = classID Then
                            foundMatchingClass = True
                            Exit For
                        End If
                    Next

                    If Not foundMatchingClass Then
                        journalEntryList.RemoveAt(x)
                    End If
                Next
            End If

        Catch ex As Exception
            ' Any exception while querying or filtering empties the list, so nothing is deleted
            ' for this kind, and is shown and logged.
            journalEntryList = New List(Of QBSDKHelperV2.QBSDKHelper.JournalEntry)
            QueryException(txnType & " Journal Entries", ex)
        End Try

        If journalEntryList.Count > 0 Then
            ' There is no outer Try here; each entry's own Try catches its exceptions, so one
            ' failure does not stop the loop.
            For Each journalEntry In journalEntryList
                Try
                    ' With no file open, each entry is skipped silently.
                    If Not String.IsNullOrEmpty(ActiveQBFileAndPath) Then
                        Dim refNumber = journalEntry.RefNumber
                        Dim txnDate As Date = journalEntry.TxnDate.Value

                        ' Outcome comes back in qbResponse; a failure is logged, not shown.
                        journalEntry.Delete(qbconn, qbResponse)
                        If Not qbResponse.isValidResponse Then
                            msg = "QB SDK deleting " & txnType & " Journal entry Ref Number " & refNumber & " from " & txnDate.ToShortDateString & ". See Processing Error Log."
                            LogEntry(logFile, msg, False)
                            LogEntry(logErrorFile, msg, True)

                            msg = vbTab & "Code: " & qbResponse.StatusCode & vbTab & "Message: " & qbResponse.StatusMessage
                            LogEntry(logErrorFile, msg, True)

                            msg = vbTab & "Message: " & qbResponse.StatusMessage
                            LogEntry(logErrorFile, msg, True)
                        Else
                            msg = txnType & " Journal Entry Ref Number '" & refNumber & "' with Journal Date " & txnDate.ToShortDateString & " is deleted."
                            LogEntry(logFile, msg, False)
                        End If
                    End If
                Catch ex As Exception
                    ' Each failing entry opens its own dialog before the loop continues.
                    Dim msg = "Exception error deleting the " & txnType & " Journal Entry, See logs for more information."
                    LogEntry(logFile, msg, False)

                    msg = "Exception error deleting the " & txnType & " Journal Entry" & vbLf & vbLf & ex.Message
                    If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                        msg &= vbLf & vbLf & "Inner Exception: " & ex.InnerException.Message
                    End If

                    MessageBox.Show(msg, "Exception Error")
                    LogEntry(logFile, msg, False)
                    LogEntry(logErrorFile, msg, True)
                End Try
            Next
        End If
    End Sub
#End Region

End Class

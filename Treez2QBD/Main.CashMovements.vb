Imports System.IO
Imports Treez2QBD.TreezToQBClassHelper
Imports QBSDKHelperV2.QBSDKHelper

Partial Public Class Main
    Inherits Form

    ' Process cash movements
    ' Post a Journal Entry for each cash movement day from Treez. Each movement credits the account
    ' mapped to where the cash came from and debits the account mapped to where it went
    Private Sub ProcessCashMovements(entity As TreezEntity)
        ' Hide processing summary and show Treez selected date or processing date
        dgvSummary.Visible = False
        lblProcessSummary.Visible = False

        ' Set range of dates to process
        Dim currentDate As DateTime, endDate As DateTime
        ' Both the checkbox and the start picker must be checked for a manual range; if either is
        ' unchecked, the run starts from the last processed date. A manual range never saves the
        ' last processed date, so it can re-run past days without moving the automatic start
        ' point.
        Dim isDateRange As Boolean = cbSelectDates.Checked And dtStartCashDrop.Checked
        ' Once False, this stays False for the rest of the run, so the last processed date is not
        ' saved for the failed day or any later day and the next run starts again at the failed
        ' day. Later days that did post are then caught by the already-in-QuickBooks check.
        Dim isSuccess As Boolean = True
        ' Read only on the automatic path when the process-thru picker is hidden.
        Dim processBuffer As Integer

        ' Determine if date range has been selected; otherwise, use process thru date
        If isDateRange Then
            ' Taking .Date drops the time of day, so the loop below steps whole calendar days. If
            ' the end date is before the start date, for example start the 5th and end the 3rd,
            ' the While loop never runs and only the header messages are written.
            currentDate = dtStartCashDrop.Value.Date
            If dtEndCashDrop.Checked Then
                endDate = dtEndCashDrop.Value.Date
            Else
                ' With no end date, the range is the single start day.
                endDate = currentDate
            End If
        Else
            ' Get starting date which is day after last date processed
            currentDate = entity.DropLastProcessed.AddDays(1)
            ' Whether the process-thru picker is visible decides between the user's chosen end
            ' date and the buffer calculation below.
            If dtProcessThruDate.Visible Then
                endDate = dtProcessThruDate.Value.Date
            Else
                ' Process thru date is the number of buffer days before yesterday
                processBuffer = 0
                ' A null buffer counts as zero, which makes yesterday the last day processed.
                If entity.ProcessBuffer.HasValue Then processBuffer = entity.ProcessBuffer.Value
                ' Worked example: on the 10th with a buffer of 2, endDate is the 7th. Date.Now
                ' keeps its time of day, but the loop compares .Date on both sides, so the time is
                ' ignored. If DropLastProcessed is already on or after endDate, no day is
                ' processed.
                endDate = Date.Now.AddDays(-1 - processBuffer)
            End If
        End If

        ' Display message on GUI
        If isDateRange Then
            If dtEndCashDrop.Checked Then
                msg = "Processing selected dates " & currentDate.ToShortDateString & " through " & endDate.ToShortDateString
            Else
                ' In this branch endDate was set equal to currentDate, so either value names the
                ' single day.
                msg = "Processing selected date " & endDate.ToShortDateString
            End If
        Else
            ' Both sides use .Date because DropLastProcessed, and so currentDate, may carry a time
            ' of day on this path.
            If currentDate.Date = endDate.Date Then
                msg = "Processing date " & endDate.ToShortDateString
            Else
                msg = "Processing dates " & currentDate.ToShortDateString & " through " & endDate.ToShortDateString
            End If
        End If
        ' This header row is keyed to the first day of the run. It sits before the Try, so
        ' entity.TreezAPIStoreID must have a value here or the exception leaves this method
        ' uncaught.
        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
        LogEntry(logFile, msg)

        ' The QB account of a Treez from/to name: its ListID, "1" when the name is excluded from the
        ' cash drop, and "" when it is not mapped (or mapped to <None>).
        Dim mapAccount = Function(treezName As String) As String
                             ' A missing cross-reference list is treated as empty, so every name
                             ' then maps to "" and is reported as unmapped. The match ignores
                             ' case, and the caller has already trimmed the name.
                             Dim xrefQ = From x In If(entity.CashDropXref, New List(Of TreezXref))
                                         Where String.Equals(x.TreezValue, treezName, StringComparison.OrdinalIgnoreCase)
                             ' Exactly one matching row is required. Zero rows or duplicate rows
                             ' both return "", and a row with a null QBListID also gives "".
                             If xrefQ.Count = 1 Then Return If(xrefQ.Single.QBListID, "")
                             Return ""
                         End Function

        ' Total of the movements posted for the day, used only in the success message.
        Dim addedTotal As Decimal

        ' This outer Try covers setup such as the connection check. Per-day failures are caught by
        ' the inner Try, so one bad day does not end the run.
        Try
            ' With no company file configured, no day is processed.
            If Not String.IsNullOrEmpty(entity.QBFullFileName) Then
                ' With no valid connection, the label turns red and no day is processed, but the
                ' completion line below is still logged.
                If Not qbconn.isValidQBConnection(connInfo) Then
                    lblQBFileStatus.ForeColor = Color.Red
                    lblQBFileStatus.Text = "Not connected"
                    lblQBFileStatus.Refresh()
                Else
                    If entity.TreezAPIStoreID.HasValue Then
                        Dim storeInfo As String = "Store ID - " & entity.TreezAPIStoreID.Value.ToString
                        ' The result only sets checkedIn, and processing continues either way.
                        If APIHelper.CheckinModule.GeneralProductActivity(storeInfo, CInt("42"), isTestWebAPI, My.Settings.ZALROVIOUserName, webServiceDomain) Then checkedIn = True
                    End If

                    ' Loop to process each day
                    While currentDate.Date <= endDate.Date
                        ' These are declared inside the loop, so each day starts with fresh query
                        ' results.
                        Dim dropQuery As JournalEntryQuery
                        Dim jeList As List(Of JournalEntry)
                        Dim isExistInQB As Boolean

                        ' Reset each day so the success message reports only that day's total.
                        addedTotal = 0
                        msg = "Processing " & entity.EntityName & " cash movement Journal Entries for " & currentDate.ToShortDateString
                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                        LogEntry(logFile, msg)
                        lblStatus.Text = msg
                        lblStatus.Refresh()

                        ' Each day gets its own Try so that an exception is recorded against that
                        ' date and the loop moves on to the next day.
                        Try
                            ' 1. Query QuickBooks for a cash movement Journal Entry of this store on this date
                            ' The RefNumber filter and the RefNumber of the new entry must stay identical.
                            dropQuery = New JournalEntryQuery
                            ' From and To are the same date, which limits the query to entries
                            ' dated exactly this day.
                            dropQuery.DateRangeFilter.FromTxnDate = currentDate
                            dropQuery.DateRangeFilter.ToTxnDate = currentDate
                            dropQuery.RefNumberFilter.FromRefNumber = "Treez EOD"
                            dropQuery.RefNumberFilter.ToRefNumber = "Treez EOD"
                            ' The class check below reads each entry's DebitCreditList, so line
                            ' items are requested with the query.
                            dropQuery.IncludeLineItems = True

                            ' The shared qbResponse field receives the status of this query.
                            jeList = dropQuery.QueryList(qbconn, qbResponse)
                            isExistInQB = False
                            ' An entry counts as posted only if one of its lines carries this store's
                            ' class, so stores sharing one company file each get their own entry.
                            For Each je As JournalEntry In jeList
                                For Each line As QBDebitCredit In je.DebitCreditList
                                    ' VB string equality treats Nothing and "" as equal. A store
                                    ' with no class therefore treats any unclassed "Treez EOD"
                                    ' line on that date as its own entry. Exit For leaves only the
                                    ' line loop, and the flag stays True.
                                    If line.ClassRef.ListID = entity.QBClassID Then
                                        isExistInQB = True
                                        Exit For
                                    End If
                                Next
                            Next

                            If Not isExistInQB Then
                                ' Get cash movements from Treez
                                TreezAPI = New Treez_3_API_Helper.TreezAPI(isTreez3Sandbox, webServiceDomain)
                                Dim movementList As List(Of Treez_3_API_Helper.TreezAPI.CashMovement) = TreezAPI.GetCashMovements(entity.TreezAPIStoreID.Value, currentDate)

                                ' An empty list goes to the "no data" message. A non-empty list
                                ' can still end with no lines if every movement is skipped, which
                                ' is handled after the loop.
                                If movementList.Count > 0 Then
                                    Dim journalAddEntry As New JournalEntry
                                    ' .Date keeps the transaction date free of a time component,
                                    ' matching the date-only query above.
                                    journalAddEntry.TxnDate = currentDate.Date
                                    journalAddEntry.RefNumber = "Treez EOD"
                                    journalAddEntry.IsAdjustment = False
                                    journalAddEntry.DebitCreditList = New List(Of QBDebitCredit)
                                    ' With CashDropSummary the lines are consolidated per QB account,
                                    ' debits and credits apart, and posted after the loop.
                                    Dim isSummary As Boolean = entity.CashDropSummary.GetValueOrDefault()
                                    ' Both lists are filled through UpdateSummaryList only in
                                    ' summary mode. In detail mode they stay empty, so the posting
                                    ' loops after the movement loop add nothing.
                                    Dim debitSummaryList As New List(Of CashDropSummaryItem)
                                    Dim creditSummaryList As New List(Of CashDropSummaryItem)
                                    ' Adds one line, with the store's class when one is set. The
                                    ' already-posted check above matches on this same class.
                                    Dim addLine = Sub(lineType As DebitCreditType, accountID As String, lineAmount As Decimal, memo As String)
                                                      ' The lambda captures journalAddEntry and entity, so
                                                      ' every line lands on today's entry with today's
                                                      ' store class.
                                                      Dim lineItem As New QBDebitCredit
                                                      lineItem.LineType = lineType
                                                      lineItem.AccountRef.ListID = accountID
                                                      lineItem.Amount = lineAmount
                                                      lineItem.Memo = memo
                                                      ' With no class set, lines go out unclassed, which
                                                      ' the already-posted check above then matches
                                                      ' against Nothing.
                                                      If Not String.IsNullOrEmpty(entity.QBClassID) Then lineItem.ClassRef.ListID = entity.QBClassID
                                                      journalAddEntry.DebitCreditList.Add(lineItem)
                                                  End Sub

                                    For Each movement As Treez_3_API_Helper.TreezAPI.CashMovement In movementList
                                        ' Rounding happens before the zero test. For example,
                                        ' 12.345 becomes 12.35, -12.345 becomes -12.35, and 0.004
                                        ' becomes 0 and is skipped.
                                        Dim amount As Decimal = Math.Round(movement.Amount, 2, MidpointRounding.AwayFromZero)
                                        ' A null name becomes "" and leading or trailing spaces
                                        ' are removed before the cross-reference lookup.
                                        Dim fromName As String = If(movement.FromAccount, "").Trim
                                        Dim toName As String = If(movement.ToAccount, "").Trim
                                        ' Zero amounts are dropped before mapping, so they never
                                        ' produce unmapped-account warnings.
                                        If amount = 0 Then Continue For
                                        ' A negative amount moves the cash the other way.
                                        If amount < 0 Then
                                            ' The names are re-read from the raw movement and
                                            ' swapped. For example, -50 from Safe to Register
                                            ' becomes 50 from Register to Safe.
                                            fromName = If(movement.ToAccount, "").Trim
                                            toName = If(movement.FromAccount, "").Trim
                                            amount = -amount
                                        End If

                                        ' Cash leaves the from side and arrives at the to side, so
                                        ' the from account is credited and the to account is
                                        ' debited for the same amount, keeping each movement
                                        ' balanced.
                                        Dim creditAccount As String = mapAccount(fromName)
                                        Dim debitAccount As String = mapAccount(toName)
                                        ' "C2" formats the amount as currency in the current
                                        ' culture, for example $1,250.00.
                                        Dim movementText As String = "from '" & fromName & "' to '" & toName & "' for " & amount.ToString("C2")

                                        ' A name without a QB account leaves the movement out.
                                        If creditAccount = "" Or debitAccount = "" Then
                                            ' When both sides are unmapped, only the from name is
                                            ' reported. The movement is still excluded once, with
                                            ' an error row.
                                            msg = "Treez cash movement account '" & If(creditAccount = "", fromName, toName) & "' is not mapped to a QB account in the cross reference. Excluding the movement " & movementText
                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                            LogEntry(logFile, msg)
                                            Continue For
                                        End If

                                        ' A movement between two excluded names does not touch QB.
                                        If creditAccount = "1" And debitAccount = "1" Then
                                            ' This case is logged as information, not as an error,
                                            ' and the amount does not count toward addedTotal.
                                            msg = "  Treez cash movement " & movementText & " is excluded from the Cash Drop."
                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                            LogEntry(logFile, msg)
                                            Continue For
                                        End If

                                        ' An excluded side is posted to the clearing account, so the entry
                                        ' still balances.
                                        If creditAccount = "1" Or debitAccount = "1" Then
                                            ' Without a clearing account, a half-excluded movement
                                            ' cannot be balanced, so it is dropped and reported as
                                            ' an error.
                                            If String.IsNullOrEmpty(entity.QBDropClearingAccountID) Then
                                                msg = "Cash Drop Clearing Account is not set. Excluding the movement " & movementText
                                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                                summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                                LogEntry(logFile, msg)
                                                Continue For
                                            End If
                                            ' Example: from an excluded Register to a mapped Bank
                                            ' credits the clearing account and debits Bank. Only
                                            ' one side can be "1" here, because the both-excluded
                                            ' case was skipped above.
                                            If creditAccount = "1" Then creditAccount = entity.QBDropClearingAccountID
                                            If debitAccount = "1" Then debitAccount = entity.QBDropClearingAccountID
                                        End If

                                        ' Each movement is counted once, not once per line.
                                        ' Movements of 100 and 25 report a total of 125.00 even
                                        ' though the entry holds 250.00 in lines.
                                        addedTotal += amount
                                        If isSummary Then
                                            ' The names go along with the account and amount. The
                                            ' per-movement "is added" message is written only in
                                            ' detail mode.
                                            UpdateSummaryList(debitSummaryList, toName, debitAccount, amount, "debit", entity, currentDate)
                                            UpdateSummaryList(creditSummaryList, fromName, creditAccount, amount, "credit", entity, currentDate)
                                        Else
                                            ' The memo uses the names after any swap, so it reads
                                            ' in the direction the cash actually moved.
                                            addLine(DebitCreditType.Debit, debitAccount, amount, fromName & " to " & toName)
                                            addLine(DebitCreditType.Credit, creditAccount, amount, fromName & " to " & toName)
                                            msg = "    Treez cash movement " & movementText & " is added."
                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                            LogEntry(logFile, msg)
                                        End If
                                    Next

                                    ' Summarized: one debit line per QB account debited and one
                                    ' credit line per QB account credited.
                                    For Each summaryItem As CashDropSummaryItem In debitSummaryList
                                        ' All debit lines are added before all credit lines. Each
                                        ' summary item adds one line carrying its accumulated
                                        ' amount.
                                        addLine(DebitCreditType.Debit, summaryItem.AccountID, summaryItem.LineAmount, "Treez cash movements")
                                    Next
                                    For Each summaryItem As CashDropSummaryItem In creditSummaryList
                                        addLine(DebitCreditType.Credit, summaryItem.AccountID, summaryItem.LineAmount, "Treez cash movements")
                                    Next

                                    ' Post the Journal Entry if line items are valid
                                    If journalAddEntry.DebitCreditList.Count = 0 Then
                                        msg = "No cash movement data or invalid data for Treez accounts mapped in settings data. Cash movement Journal Entry is not added."
                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                        LogEntry(logFile, "No cash movement for Treez accounts mapped in settings data on " & currentDate.ToShortDateString & ". Cash movement Journal Entry is not added.")
                                    Else
                                        Try
                                            ' Add reports its status through the shared
                                            ' qbResponse, which is checked on the next line
                                            ' instead of relying on an exception.
                                            journalAddEntry.Add(qbconn, qbResponse)
                                            If qbResponse.isValidResponse Then
                                                msg = "Cash Movement Journal Entry Ref Number '" & journalAddEntry.RefNumber & "' is added. Total amount: " & addedTotal.ToString("C2")
                                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                                LogEntry(logFile, msg)
                                            Else
                                                ' Setting isSuccess to False stops the last
                                                ' processed date from moving for this day and for
                                                ' all later days in this run.
                                                isSuccess = False
                                                msg = "Cash movement Journal Entry not added. QuickBooks SDK error while adding Journal Entry. See logs for more information."
                                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                                summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                                LogEntry(logFile, "Cash movement Journal Entry not added: QuickBooks SDK error while adding Journal Entry for " & currentDate.ToShortDateString)
                                                LogEntry(logFile, "Error Code: " & qbResponse.StatusCode.ToString & ", Message: " & qbResponse.StatusMessage)
                                                LogEntry(logErrorFile, "Cash movement Journal Entry not added: QuickBooks SDK error while adding Journal Entry for " & currentDate.ToShortDateString, True)
                                                LogEntry(logErrorFile, "Error Code: " & qbResponse.StatusCode.ToString & ", Message: " & qbResponse.StatusMessage, True)
                                            End If
                                        Catch ex As Exception
                                            ' A thrown error from Add is treated like an invalid
                                            ' response: the day is marked failed and the date is
                                            ' not saved.
                                            isSuccess = False
                                            msg = "Exception error adding the Journal Entry. See logs for more information."
                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                            LogEntry(logFile, "QB SDK error adding the Journal Entry: " & ex.Message)
                                            LogEntry(logErrorFile, "QB SDK error adding the Journal Entry: " & ex.Message, True)
                                            ' The inner exception is logged only to the error
                                            ' file, and only when it has a message.
                                            If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                                LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                                            End If
                                        End Try
                                    End If
                                Else
                                    ' No entry is posted, but the day still counts as processed,
                                    ' so its date can be saved below.
                                    msg = "No cash movement data in Treez on " & currentDate.ToShortDateString & ". Cash movement Journal Entry is not added."
                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                    LogEntry(logFile, msg)
                                End If
                            Else
                                ' An already-posted day also counts as processed. Saving its date
                                ' lets the automatic start point move past it.
                                msg = "WARNING - Cash movement Journal Entry is already in QuickBooks for " & currentDate.ToShortDateString & ". Cash movement Journal Entry is not added."
                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                LogEntry(logFile, msg)
                            End If

                            ' Save the current date as last processed date in the settings file
                            ' Only save if date range has not been used manually
                            If isSuccess And Not isDateRange Then
                                ' Reference equality: entity must be the instance held in appSettings.
                                Dim entityQ = From entityData As TreezToQBClassHelper.TreezEntity In appSettings.TreezEntitySettings
                                              Where entityData Is entity
                                              Select entityData
                                ' Count and Single each run the query. If the entity is not the
                                ' instance held in appSettings, the count is 0 and no date is
                                ' saved, without any message.
                                If entityQ.Count = 1 Then
                                    ' The date is saved after each day, not at the end, so a run
                                    ' that stops partway resumes after the last day that
                                    ' completed.
                                    entityQ.Single.DropLastProcessed = currentDate
                                    ' The full settings path is rebuilt and the whole file is
                                    ' written once for each processed day.
                                    strXMLAppSettingsFullFileName = Path.Combine(My.Settings.CommonDataFolder, My.Settings.SettingsXMLFileName)
                                    Try
                                        ' Save Settings file updates
                                        appSettings.Save(strXMLAppSettingsFullFileName)
                                        ' Display the last processed date
                                        lblDropProcessed.Text = currentDate.ToShortDateString
                                        lblDropProcessed.Refresh()
                                    Catch ex As Exception
                                        ' A failed save does not set isSuccess to False, so later
                                        ' days in the run still try to save their dates.
                                        msg = "Exception while saving Last Process Date. See logs for more information."
                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                                        LogEntry(logErrorFile, "Exception while saving Last Process Date: " & ex.Message, True)
                                        ' When hideGUI is set, the failure is recorded only in the
                                        ' summary and the error log.
                                        If Not hideGUI Then MessageBox.Show("Error saving the updated Settings data", "Settings File Save Error", MessageBoxButtons.OK)
                                        If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                            LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                                        End If
                                    End Try
                                End If
                            End If

                        Catch ex As Exception
                            ' An exception for one day is logged, and the loop continues with the
                            ' next day; the last processed date no longer moves.
                            isSuccess = False
                            ' This goes only to the error summary and the error log. The
                            ' completion row below is still written for the day.
                            msg = "Exception while processing cash movement Journal Entries on " & currentDate.ToShortDateString & ". See logs for more information."
                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                            LogEntry(logErrorFile, "Exception while processing cash movement Journal Entries on " & currentDate.ToShortDateString & ": " & ex.Message, True)
                            If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                            End If
                        End Try

                        ' Written for every day, whether it posted, was skipped or threw.
                        msg = "Cash movement Journal Entry processing completed for " & currentDate.ToShortDateString
                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
                        LogEntry(logFile, entity.EntityName & " " & msg)
                        ' The loop advances one day at a time until it passes endDate.
                        currentDate = currentDate.AddDays(1)
                    End While
                End If
            End If

            ' The status label is cleared after the loop, including when no day ran.
            lblStatus.Text = ""
            lblStatus.Refresh()

            ' This completion line is logged even when no company file was set or the connection
            ' was invalid.
            LogEntry(logFile, "-- Cash movement Journal Entry processing is completed --")
        Catch ex As Exception
            msg = "Exception while processing cash movement Journal Entries. See logs for more information."
            ' currentDate holds the day reached when the outer exception occurred, so the error
            ' row points at that day.
            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", currentDate, msg)
            LogEntry(logErrorFile, "Exception while processing cash movement Journal Entries: " & ex.Message, True)
            ' The message box appears only when hideGUI is off. The log entries above and below
            ' are written either way.
            If Not hideGUI Then MessageBox.Show("Error processing cash movement Journal Entries:" & vbLf & vbLf & ex.Message)
            If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
            End If
        End Try
    End Sub
End Class

' Posts Treez inventory adjustments for one store entity into QuickBooks as journal entries, one
' entry per day. The range of days comes either from the manually selected dates or runs from the
' day after the entity's last processed date through a thru date. For each day it first queries
' QuickBooks for an entry with the fixed reference number that carries the store's class. Only if
' none is found does it fetch that day's adjustments, map each adjustment type and product type to
' accounts through the entity's two cross references, and build debit and credit lines, split
' across an excise account when that setting applies. In automatic mode, each day that finishes
' without failure is saved as the entity's last processed date in the settings file, so the next
' run starts after it. Progress and problems go to the form-level msg, summaryList,
' summaryErrorList and the log files, while qbconn, qbResponse, connInfo, appSettings and hideGUI
' are shared form state this method reads or fills.
Imports System.IO
Imports Treez_3_API_Helper.TreezAPI
Imports Treez2QBD.TreezToQBClassHelper
Imports QBSDKHelperV2.QBSDKHelper

Partial Public Class Main
    Inherits Form

    ' Process inventory adjustments
    ' Post a Journal Entry for each inventory adjustment day from Treez with a detailed line item for each
    ' adjustment
    Private Sub ProcessInventoryAdjustments(entity As TreezEntity)
        ' Set when any adjustment of the day has no product type. It is cleared at the start of
        ' each day, and if it is still set after the loop over adjustments, it empties the whole
        ' day's line list so nothing posts for that day.
        Dim isInvalidProductXref As Boolean = False
        ' Hide processing summary and show Treez selected date or processing date
        dgvSummary.Visible = False
        ' The summary grid and its label are hidden while processing runs, and this method never
        ' makes them visible again, so whatever calls it decides when the summary is shown.
        lblProcessSummary.Visible = False

        ' Set range of dates to process
        Dim currentDate As DateTime, endDate As DateTime
        ' Starts True and is set False by a rejected QuickBooks add or by an exception for a day.
        ' Nothing resets it, so after the first failing day no later day in this call moves the
        ' last processed date.
        Dim isSuccess As Boolean = True
        Dim processBuffer As Integer

        ' Determine if date range has been selected; otherwise, use process thru date
        If cbSelectDates.Checked And dtStartInvAdjustment.Checked Then
            ' Manual mode needs both the select-dates box and the start picker checked. The time
            ' part of the picker is dropped so the day comparisons in the loop line up.
            currentDate = dtStartInvAdjustment.Value.Date
            If dtEndInvAdjustment.Checked Then
                ' Only the date part of the end picker is kept, so the last selected day is
                ' included by the loop's date comparison.
                endDate = dtEndInvAdjustment.Value.Date
            Else
                ' With no end picker checked, exactly one day is processed. In automatic mode
                ' below, the start is the day after InvAdjustLastProcessed, so a day already
                ' recorded is not fetched again by an unattended run.
                endDate = currentDate
            End If
        Else
            ' Define time range to query
            ' Get starting date which is day after last date processed
            currentDate = entity.InvAdjustLastProcessed.AddDays(1)
            ' Process thru date
            If dtProcessThruDate.Visible Then
                ' If process thru date is specified in the GUI, use that date through date to process
                endDate = dtProcessThruDate.Value.Date
            Else
                ' If process thru date is not specified in the GUI, use the number of process day offset
                ' settings to determine the through date to process
                processBuffer = 0
                ' A missing buffer counts as zero. Example: run on day D with a buffer of 2, the
                ' end is D minus 3; with no buffer the end is yesterday. The end keeps the current
                ' time of day, which does not matter because the loop compares only date parts.
                If entity.ProcessBuffer.HasValue Then processBuffer = entity.ProcessBuffer.Value
                ' Process thru date is the number of buffer days before the present day
                ' "-1" is needed to process through yesterday
                endDate = Date.Now.AddDays(-1 - processBuffer)
            End If
        End If

        ' Display message on GUI
        If cbSelectDates.Checked And dtStartInvAdjustment.Checked Then
            ' The message follows the range rule above: manual single-day mode reports endDate,
            ' which equals currentDate there.
            If dtEndInvAdjustment.Checked Then
                msg = "Processing selected dates " & currentDate.ToShortDateString & " through " & endDate.ToShortDateString
            Else
                msg = "Processing selected date " & endDate.ToShortDateString
            End If
        Else
            ' In automatic mode a start already past the end still reports a range, and the loop
            ' below then runs zero times.
            If currentDate.Date = endDate.Date Then
                msg = "Processing date " & endDate.ToShortDateString
            Else
                msg = "Processing dates " & currentDate.ToShortDateString & " through " & endDate.ToShortDateString
            End If
        End If
        ' Summary rows carry the entity name, store ID text, the area label, the day and the
        ' message. Each row reads TreezAPIStoreID.Value, so this method relies on the store ID
        ' having a value.
        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
        ' Almost every message in this method goes both to the summary list and to logFile,
        ' usually with the same text.
        LogEntry(logFile, msg)

        ' Sum of absolute amounts of the adjustments that received lines on the current day. It is
        ' reset per day and used only in the posted-entry message, which appears only when the sum
        ' is above zero.
        Dim addedTotal As Decimal

        ' The outer handler catches failures outside the per-day block, such as in the connection
        ' check or the check-in call. It logs them against the day currentDate holds at that
        ' moment and ends the run; no date is saved from here.
        Try
            ' With no QuickBooks file name on the entity, nothing is processed and control goes
            ' straight to clearing the status label.
            If Not String.IsNullOrEmpty(entity.QBFullFileName) Then
                ' If the connection test with connInfo fails, only the file status label is
                ' updated and no day is processed.
                If Not qbconn.isValidQBConnection(connInfo) Then
                    lblQBFileStatus.ForeColor = Color.Red
                    lblQBFileStatus.Text = "Not connected"
                    lblQBFileStatus.Refresh()
                Else
                    ' The check-in call only sets the form-level checkedIn flag when it returns
                    ' True; the day loop below runs whatever it returns.
                    If entity.TreezAPIStoreID.HasValue Then
                        Dim storeInfo As String = "Store ID - " & entity.TreezAPIStoreID.Value.ToString
                        If APIHelper.CheckinModule.GeneralProductActivity(storeInfo, CInt("42"), isTestWebAPI, My.Settings.ZALROVIOUserName, webServiceDomain) Then checkedIn = True
                    End If

                    ' Loop to process each day
                    While currentDate.Date <= endDate.Date
                        Dim adjustQuery As JournalEntryQuery
                        Dim jeList As List(Of JournalEntry)
                        Dim isExistInQB As Boolean

                        ' Per-day state is reset here so a missing product type or a running total
                        ' from one day never carries into the next.
                        isInvalidProductXref = False
                        addedTotal = 0
                        ' Refresh repaints the status label immediately instead of waiting for the
                        ' form's next paint.
                        msg = "Processing " & entity.EntityName & " inventory adjustment Journal Entries for " & currentDate.ToShortDateString
                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                        LogEntry(logFile, "Processing " & entity.EntityName & " inventory adjustment Journal Entries for " & currentDate.ToShortDateString)
                        lblStatus.Text = "Processing " & entity.EntityName & " inventory adjustment Journal Entries for " & currentDate.ToShortDateString
                        lblStatus.Refresh()

                        ' Everything from the duplicate check through saving the date sits inside
                        ' this handler for the day.
                        Try
                            ' 1. Query QuickBooks Journal Entry to make sure there are no Journal Entries for inventory adjustments for this date
                            ' Create the Journal Entry query object
                            adjustQuery = New JournalEntryQuery
                            ' The query covers exactly one transaction day, so it returns entries
                            ' with this reference on this day whichever entity posted them.
                            adjustQuery.DateRangeFilter.FromTxnDate = currentDate
                            adjustQuery.DateRangeFilter.ToTxnDate = currentDate
                            ' From and To are both the fixed reference, so only entries with
                            ' exactly that reference number are returned.
                            adjustQuery.RefNumberFilter.FromRefNumber = "TreezInvAdj"
                            adjustQuery.RefNumberFilter.ToRefNumber = "TreezInvAdj"
                            ' Line items are needed because the store is recognised only through
                            ' the class on the lines, not on the entry itself.
                            adjustQuery.IncludeLineItems = True

                            ' Execute the query and validate
                            jeList = adjustQuery.QueryList(qbconn, qbResponse)
                            ' An entry counts as already posted for this store when any of its
                            ' lines carries the entity's class ListID. Entries whose lines have
                            ' other classes do not block this day.
                            isExistInQB = False
                            Dim storeClassID As String = entity.QBClassID
                            If jeList.Count > 0 Then
                                For Each je As JournalEntry In jeList
                                    For Each line As QBDebitCredit In je.DebitCreditList
                                        If line.ClassRef.ListID = storeClassID Then
                                            isExistInQB = True
                                            Exit For
                                        End If
                                    Next
                                Next
                            End If

                            ' Only a day with no matching entry is fetched from Treez. An existing
                            ' entry leads to a warning row, and the day still counts as processed,
                            ' so its date is saved below.
                            If Not isExistInQB Then
                                ' Get inventory adjustments from Treez
                                Dim adjustList As List(Of Treez_3_API_Helper.TreezAPI.InventoryAdjustment)

                                ' A new API helper is built for each day, pointed at the sandbox
                                ' or the live service by isTreez3Sandbox, and the store ID is
                                ' passed as an Integer together with the day.
                                TreezAPI = New Treez_3_API_Helper.TreezAPI(isTreez3Sandbox, webServiceDomain)
                                adjustList = TreezAPI.GetInventoryAdjustments(CInt(entity.TreezAPIStoreID.Value), currentDate)

                                ' Build the Journal Entry object to add with valid line items
                                If adjustList.Count > 0 Then
                                    Dim journalAddEntry As JournalEntry
                                    Dim debitAccount As String
                                    Dim creditAccount As String
                                    ' Create a QB JournalEntry and populate the fields
                                    journalAddEntry = New JournalEntry
                                    ' Every line of the day goes into this single entry, dated to
                                    ' the day and given the fixed reference number the duplicate
                                    ' query above looks for.
                                    journalAddEntry.TxnDate = currentDate.Date
                                    journalAddEntry.RefNumber = "TreezInvAdj"
                                    journalAddEntry.IsAdjustment = False
                                    ' The line list starts empty, so a day where every adjustment
                                    ' is skipped leaves Count at zero and reaches the not-added
                                    ' message below.
                                    journalAddEntry.DebitCreditList = New List(Of QBDebitCredit)

                                    ' Each adjustment yields zero, two or three lines. An
                                    ' adjustment with a missing mapping, a zero amount or matching
                                    ' asset and adjustment accounts adds nothing, while the others
                                    ' still post.
                                    For Each adjustment As Treez_3_API_Helper.TreezAPI.InventoryAdjustment In adjustList
                                        ' Return number rounded to two decimal places
                                        Dim amount As Decimal
                                        Dim exciseTaxAmount As Decimal
                                        Dim balanceAmount As Decimal
                                        Dim isSinglePair As Boolean

                                        ' A blank product type cannot be mapped to an inventory
                                        ' asset account. It is reported, shown in a dialog unless
                                        ' the GUI is hidden, and flags the whole day. The message
                                        ' reads adjustment.Date.Value, so that date is relied on
                                        ' here.
                                        If String.IsNullOrEmpty(adjustment.Product_Type) Then
                                            msg = "Treez Product Type is missing for transaction(s) on " & adjustment.Date.Value.ToShortDateString & " for Reason '" & adjustment.Type & "'"
                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                            LogEntry(logFile, msg)
                                            If Not hideGUI Then MessageBox.Show(msg, "Error", MessageBoxButtons.OK)
                                            ' Setting the flag does not stop the loop, so later
                                            ' adjustments of the day are still checked and
                                            ' reported, even though all lines are discarded
                                            ' afterwards.
                                            isInvalidProductXref = True
                                        Else
                                            ' Both costs are rounded to cents with midpoints away
                                            ' from zero, so 12.345 becomes 12.35 and -12.345
                                            ' becomes -12.35. The balance is amount minus the
                                            ' rounded PreExciseCost; for 100.00 and 80.00 it is
                                            ' 20.00.
                                            amount = Math.Round(adjustment.TotalCost, 2, MidpointRounding.AwayFromZero)
                                            exciseTaxAmount = Math.Round(adjustment.PreExciseCost, 2, MidpointRounding.AwayFromZero)
                                            balanceAmount = amount - exciseTaxAmount
                                            ' A zero balance leaves exciseTaxAmount equal to
                                            ' amount and picks the single-pair path even when the
                                            ' excise setup applies.
                                            If balanceAmount = 0 Then
                                                exciseTaxAmount = amount
                                                balanceAmount = 0
                                            End If

                                            ' The two account variables are declared outside the
                                            ' adjustment loop, so they are cleared here for each
                                            ' adjustment before the branches fill them.
                                            debitAccount = ""
                                            creditAccount = ""
                                            ' Determine if adjustment is using Excise Tax configuration
                                            If (Not entity.QBInvAdjustExciseTaxAdjustAccountID Is Nothing) AndAlso Not entity.ExciseInCOGS.GetValueOrDefault() Then
                                                ' Adjustment is using Excise Tax configuration. Amount is split into 2 lines when there is a balance
                                                isSinglePair = balanceAmount = 0
                                            Else
                                                ' Without an excise adjust account, or with
                                                ' ExciseInCOGS True, every non-zero adjustment posts
                                                ' as one debit and one credit of the full amount. A
                                                ' null ExciseInCOGS counts as False through
                                                ' GetValueOrDefault.
                                                isSinglePair = True
                                            End If

                                            ' A zero rounded amount adds no lines and is not
                                            ' reported; a TotalCost of 0.004 rounds to 0.00 and
                                            ' the adjustment is dropped.
                                            If isSinglePair Then
                                                ' Do not post 0 $ line
                                                If amount <> 0 Then
                                                    ' Increase or decrease based on positive or negative amount
                                                    Dim adjustXrefList As List(Of TreezXref) = entity.InvAdjustXref
                                                    ' The adjustment type is trimmed and upper-cased
                                                    ' before matching, so a cross-reference entry
                                                    ' matches only when its TreezValue is stored in that
                                                    ' form. Product types below are matched exactly as
                                                    ' received.
                                                    Dim adjType As String = adjustment.Type.Trim.ToUpper
                                                    Dim adjAccountID As String = ""
                                                    ' The query is deferred, so Count and each later
                                                    ' Single rerun the filter over InvAdjustXref.
                                                    ' Exactly one match is required: a missing type and
                                                    ' a duplicated entry both skip this adjustment.
                                                    Dim mapToQBAccountValueQ = From x In adjustXrefList
                                                                               Where x.TreezValue = adjType
                                                    ' Make sure mapping is valid
                                                    If mapToQBAccountValueQ.Count = 1 Then
                                                        ' Map found
                                                        adjAccountID = mapToQBAccountValueQ.Single.QBListID
                                                    Else
                                                        ' Map not found. 
                                                        ' This is an error. Program should have already validated mapping at start of processing
                                                        ' Log Error
                                                        msg = "Treez Inventory Adjustment Type '" & adjustment.Type & " is not mapped in the cross reference. Excluding Inventory Asset Product Type " & adjustment.Product_Type & " for " & amount.ToString("C2")
                                                        ' An unmapped adjustment type goes only to the
                                                        ' summary and the log, not to summaryErrorList.
                                                        ' Continue For drops just this adjustment, and the
                                                        ' rest of the day still posts.
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                        LogEntry(logFile, "Treez Inventory Adjustment Type '" & adjustment.Type & " is not mapped in the cross reference. Excluding Inventory Asset Product Type " & adjustment.Product_Type & " for " & amount.ToString("C2"))
                                                        Continue For
                                                    End If

                                                    ' Get Treez Product Type value
                                                    Dim productTypeAccountID As String = ""
                                                    ' The product type must map to exactly one
                                                    ' ProductXref entry, whose QBInventoryAssetListID
                                                    ' becomes the inventory asset account for this
                                                    ' adjustment.
                                                    Dim typeAccountIDXrefFoundQ = From x In entity.ProductXref
                                                                                  Where x.TreezValue = adjustment.Product_Type
                                                    ' Make sure mapping is found
                                                    If typeAccountIDXrefFoundQ.Count = 1 Then
                                                        ' Mapping was found - use it
                                                        productTypeAccountID = typeAccountIDXrefFoundQ.Single.QBInventoryAssetListID
                                                    Else
                                                        ' Mapping is not found
                                                        ' This is an error. Program should have already validated mapping at start of processing
                                                        ' Log Error
                                                        msg = "Treez Product Type '" & adjustment.Product_Type.Trim.ToUpper & " is not mapped in the cross reference. Excluding Adjustment Type '" & adjustment.Type & "' to Product Type " & adjustment.Product_Type & " for " & amount.ToString("C2")
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                        ' A missing product mapping, unlike an unmapped
                                                        ' adjustment type, is also added to
                                                        ' summaryErrorList. It still drops only this
                                                        ' adjustment and leaves isSuccess untouched, so the
                                                        ' day posts and its date is saved.
                                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                        LogEntry(logFile, "Treez Product Type '" & adjustment.Product_Type.Trim.ToUpper & " is not mapped in the cross reference. Excluding Adjustment Type '" & adjustment.Type & "' to Product Type " & adjustment.Product_Type & " for " & amount.ToString("C2"))
                                                        Continue For
                                                    End If

                                                    ' Increasing negative to post with a negative DEBIT
                                                    ' Decreasing negative to post with a negative CREDIT
                                                    If productTypeAccountID = adjAccountID Then
                                                        ' Unable to post Journal Entry with both COGS and Inventory adjust account going to same account
                                                        ' Ticket 483
                                                        msg = "Inventory adjustments Journal Entry entry not added."
                                                        ' When the inventory asset account and the
                                                        ' adjustment account are the same, the adjustment is
                                                        ' left out entirely: no lines are added, addedTotal is
                                                        ' not increased, and the rest of the day still
                                                        ' posts. The excluded amount shown is the unrounded
                                                        ' TotalCost.
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                        LogEntry(logFile, "Processing " & entity.EntityName & " inventory adjustments Journal Entry entry not added.")
                                                        msg = "  Treez Inventory Asset Account and COGS Account are set to the same QuickBooks G/L account. Excluded Amount: " & adjustment.TotalCost.ToString("C2")
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                        LogEntry(logFile, "  Treez Inventory Asset Account and COGS Account are set to the same QuickBooks G/L account. Excluded Amount: " & adjustment.TotalCost.ToString("C2"))

                                                    Else
                                                        ' Continue processing if accounts are not the same
                                                        ' Accumulate total inventory adjustments amount
                                                        addedTotal += Math.Abs(amount)

                                                        ' Debit/Credit accounts are based on positive
                                                        ' Increasing positive 16 - DEBIT COGS CREDIT inventory
                                                        ' Decreasing positive 17 - CREDIT COGS DEBIT inventory
                                                        ' Increasing positive 18 - DEBIT COGS CREDIT inventory
                                                        ' Decreasing positive 19 - CREDIT COGS DEBIT inventory
                                                        If amount > 0 Then
                                                            ' Increase is a DEBIT to COGS (adjust) account based on positive number
                                                            debitAccount = productTypeAccountID
                                                            ' For a positive amount the asset account is debited
                                                            ' and the adjustment account credited. For TotalCost
                                                            ' -25.00 the branch below instead debits the
                                                            ' adjustment account and credits the asset account
                                                            ' 25.00.
                                                            creditAccount = adjAccountID
                                                        Else
                                                            ' Decrease is a CREDIT to COGS (adjust) account based on negative number
                                                            debitAccount = adjAccountID
                                                            creditAccount = productTypeAccountID
                                                            ' The amount is made positive only after the sides
                                                            ' are chosen, so both lines carry a non-negative
                                                            ' amount and the later messages print the positive
                                                            ' figure.
                                                            amount = Math.Abs(amount)
                                                        End If

                                                        ' Add debit and credit lines to Journal Entry
                                                        ' Debit Line Add
                                                        Dim debitItem As QBDebitCredit = New QBDebitCredit
                                                        ' On this path exactly two lines are added per
                                                        ' adjustment, debit first, then credit.
                                                        debitItem.LineType = DebitCreditType.Debit
                                                        debitItem.AccountRef.ListID = debitAccount
                                                        debitItem.Amount = amount
                                                        ' The memo joins the raw product type with the
                                                        ' matched TreezValue, which is the trimmed
                                                        ' upper-case type. Single reruns the deferred query
                                                        ' and finds the one match confirmed above.
                                                        debitItem.Memo = adjustment.Product_Type & " (" & mapToQBAccountValueQ.Single.TreezValue & ")"
                                                        ' The class is set only when the entity has one; the
                                                        ' duplicate check at the start of each day tells
                                                        ' stores apart by this class ListID.
                                                        If Not String.IsNullOrEmpty(entity.QBClassID) Then debitItem.ClassRef.ListID = entity.QBClassID

                                                        journalAddEntry.DebitCreditList.Add(debitItem)

                                                        ' Credit Line Add
                                                        Dim creditItem As QBDebitCredit = New QBDebitCredit
                                                        ' The credit mirrors the debit with the same amount,
                                                        ' memo and class, which keeps each pair balanced on
                                                        ' its own.
                                                        creditItem.LineType = DebitCreditType.Credit
                                                        creditItem.AccountRef.ListID = creditAccount
                                                        creditItem.Amount = amount
                                                        creditItem.Memo = adjustment.Product_Type & " (" & mapToQBAccountValueQ.Single.TreezValue & ")"
                                                        If Not String.IsNullOrEmpty(entity.QBClassID) Then creditItem.ClassRef.ListID = entity.QBClassID
                                                        journalAddEntry.DebitCreditList.Add(creditItem)
                                                        ' One log line is written per adjustment that
                                                        ' produced lines, after both lines are in the list.
                                                        CommonMethod.LogEntry(logFile, "Processing " & entity.EntityName & " inventory adjustments Journal Entry line is created.")

                                                        ' Comparing the debit account with the asset account
                                                        ' tells an increase from a decrease, since the asset
                                                        ' account is debited only when amount was positive.
                                                        ' The message wording treats the adjustment account
                                                        ' as the COGS account.
                                                        If debitAccount = productTypeAccountID Then
                                                            msg = "    COGS Account for Type '" & adjustment.Type & "' is decreased. Inventory Asset Account for '" & adjustment.Product_Type & "' is increased. Amount: " & amount.ToString("C2")
                                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                            LogEntry(logFile, "  COGS Account for Type '" & adjustment.Type & "' is decreased. Inventory Asset Account for '" & adjustment.Product_Type & "' is increased. Amount: " & amount.ToString("C2"))

                                                        Else
                                                            msg = "    COGS Account for Type '" & adjustment.Type & "' is increased. Inventory Asset Account for '" & adjustment.Product_Type & "' is decreased. Amount: " & amount.ToString("C2")
                                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                            LogEntry(logFile, "  COGS Account for Type '" & adjustment.Type & "' is increased. Inventory Asset Account for '" & adjustment.Product_Type & "' is decreased. Amount: " & amount.ToString("C2"))
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                ' Split path, used only when the excise setup
                                                ' applies and the balance is non-zero. The asset
                                                ' side is split into an exciseTaxAmount line on the
                                                ' asset account and a balance line on the excise
                                                ' adjust account, while the adjustment account
                                                ' carries the full amount.
                                                Dim exciseDebitAccount As String
                                                Dim exciseCreditAccount As String
                                                exciseDebitAccount = ""
                                                exciseCreditAccount = ""
                                                ' The mapping lookups below repeat those of the
                                                ' single-pair path: the same exactly-one-match rule,
                                                ' the same per-adjustment skip on a miss, and a zero
                                                ' amount again adds nothing.
                                                If amount <> 0 Then
                                                    ' Increase or decrease based on positive or negative amount
                                                    Dim adjustXrefList As List(Of TreezXref) = entity.InvAdjustXref
                                                    Dim adjType As String = adjustment.Type.Trim.ToUpper
                                                    Dim adjAccountID As String = ""
                                                    Dim mapToQBAccountValueQ = From x In adjustXrefList
                                                                               Where x.TreezValue = adjType

                                                    ' Make sure mapping is valid
                                                    If mapToQBAccountValueQ.Count = 1 Then
                                                        ' Map found
                                                        adjAccountID = mapToQBAccountValueQ.Single.QBListID
                                                    Else
                                                        ' Map not found. 
                                                        ' This is an error. Program should have already validated mapping at start of processing
                                                        ' Log Error
                                                        msg = "Treez Inventory Adjustment Type '" & adjustment.Type & " is not mapped in the cross reference. Excluding Inventory Asset Product Type " & adjustment.Product_Type & " for " & amount.ToString("C2")
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                        LogEntry(logFile, "Treez Inventory Adjustment Type '" & adjustment.Type & " is not mapped in the cross reference. Excluding Inventory Asset Product Type " & adjustment.Product_Type & " for " & amount.ToString("C2"))
                                                        Continue For
                                                    End If

                                                    ' Get Treez Product Type value
                                                    Dim productTypeAccountID As String = ""
                                                    Dim typeAccountIDXrefFoundQ = From x In entity.ProductXref
                                                                                  Where x.TreezValue = adjustment.Product_Type

                                                    ' Make sure mapping is found
                                                    If typeAccountIDXrefFoundQ.Count = 1 Then
                                                        ' Mapping was found - use it
                                                        productTypeAccountID = typeAccountIDXrefFoundQ.Single.QBInventoryAssetListID
                                                    Else
                                                        ' Mapping is not found
                                                        ' This is an error. Program should have already validated mapping at start of processing
                                                        ' Log Error
                                                        msg = "Treez Product Type '" & adjustment.Product_Type.Trim.ToUpper & " is not mapped in the cross reference. Excluding Adjustment Type '" & adjustment.Type & "' to Product Type " & adjustment.Product_Type & " for " & amount.ToString("C2")
                                                        ' As on the single-pair path, a missing product
                                                        ' mapping also reaches summaryErrorList but leaves
                                                        ' isSuccess and the rest of the day untouched.
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                        LogEntry(logFile, "Treez Product Type '" & adjustment.Product_Type.Trim.ToUpper & " is not mapped in the cross reference. Excluding Adjustment Type '" & adjustment.Type & "' to Product Type " & adjustment.Product_Type & " for " & amount.ToString("C2"))
                                                        Continue For
                                                    End If

                                                    ' Accumulate total inventory adjustments amount
                                                    addedTotal += Math.Abs(amount)

                                                    ' Debit/Credit accounts are based on positive
                                                    ' Increasing positive 16 - DEBIT COGS CREDIT inventory
                                                    ' Decreasing positive 17 - CREDIT COGS DEBIT inventory
                                                    ' Increasing positive 18 - DEBIT COGS CREDIT inventory
                                                    ' Decreasing positive 19 - CREDIT COGS DEBIT inventory
                                                    If amount > 0 Then
                                                        ' Increase is a DEBIT to COGS (adjust) account based on positive number
                                                        debitAccount = productTypeAccountID
                                                        ' Increase example: amount 100.00, exciseTaxAmount
                                                        ' 80.00 and balance 20.00 give debits of 80.00 to
                                                        ' the asset account and 20.00 to the excise adjust
                                                        ' account, and a credit of 100.00 to the adjustment
                                                        ' account.
                                                        exciseDebitAccount = entity.QBInvAdjustExciseTaxAdjustAccountID
                                                        creditAccount = adjAccountID
                                                    Else
                                                        ' Decrease is a CREDIT to COGS (adjust) account based on negative number
                                                        debitAccount = adjAccountID
                                                        creditAccount = productTypeAccountID
                                                        ' Decrease example: TotalCost -100.00 and
                                                        ' PreExciseCost -80.00 become 100.00 and 80.00. This
                                                        ' gives a debit of 100.00 to the adjustment account
                                                        ' and credits of 80.00 to the asset account and
                                                        ' 20.00 to the excise account.
                                                        exciseCreditAccount = entity.QBInvAdjustExciseTaxAdjustAccountID
                                                        amount = Math.Abs(amount)
                                                        exciseTaxAmount = Math.Abs(exciseTaxAmount)
                                                        ' Recomputing from the absolute values turns the
                                                        ' earlier -20.00 into 20.00 in the example above;
                                                        ' the sign test on balanceAmount further down
                                                        ' depends on this recomputed value.
                                                        balanceAmount = amount - exciseTaxAmount
                                                    End If

                                                    Dim debitItem As QBDebitCredit = New QBDebitCredit
                                                    debitItem.LineType = DebitCreditType.Debit
                                                    debitItem.AccountRef.ListID = debitAccount
                                                    ' exciseDebitAccount is set only for an increase, so it
                                                    ' alone decides whether this first debit carries
                                                    ' exciseTaxAmount or the full amount.
                                                    If Not String.IsNullOrEmpty(exciseDebitAccount) Then
                                                        debitItem.Amount = exciseTaxAmount
                                                    Else
                                                        debitItem.Amount = amount
                                                    End If

                                                    debitItem.Memo = adjustment.Product_Type & " (" & mapToQBAccountValueQ.Single.TreezValue & ")"
                                                    If Not String.IsNullOrEmpty(entity.QBClassID) Then debitItem.ClassRef.ListID = entity.QBClassID

                                                    ' The first debit is added before any excise debit,
                                                    ' so the line order is the main debit, the excise
                                                    ' debit, then the credits.
                                                    journalAddEntry.DebitCreditList.Add(debitItem)
                                                    ' Add Excise Tax
                                                    If Not String.IsNullOrEmpty(exciseDebitAccount) Then
                                                        ' A new QBDebitCredit is created rather than
                                                        ' changing the one already in the list, so the first
                                                        ' debit keeps its own account and amount.
                                                        debitItem = New QBDebitCredit
                                                        debitItem.LineType = DebitCreditType.Debit
                                                        debitItem.AccountRef.ListID = exciseDebitAccount
                                                        ' The excise debit carries the balance, so together
                                                        ' with the first debit it adds up to the full amount
                                                        ' credited below.
                                                        debitItem.Amount = balanceAmount
                                                        debitItem.Memo = adjustment.Product_Type & " (" & mapToQBAccountValueQ.Single.TreezValue & ")"
                                                        If Not String.IsNullOrEmpty(entity.QBClassID) Then debitItem.ClassRef.ListID = entity.QBClassID
                                                        journalAddEntry.DebitCreditList.Add(debitItem)
                                                    End If

                                                    Dim creditItem As QBDebitCredit = New QBDebitCredit
                                                    creditItem.LineType = DebitCreditType.Credit
                                                    creditItem.AccountRef.ListID = creditAccount
                                                    ' exciseCreditAccount is set only for a decrease, so it
                                                    ' alone decides whether this credit carries
                                                    ' exciseTaxAmount or the full amount.
                                                    If Not String.IsNullOrEmpty(exciseCreditAccount) Then
                                                        creditItem.Amount = exciseTaxAmount
                                                    Else
                                                        creditItem.Amount = amount
                                                    End If

                                                    creditItem.Memo = adjustment.Product_Type & " (" & mapToQBAccountValueQ.Single.TreezValue & ")"
                                                    If Not String.IsNullOrEmpty(entity.QBClassID) Then creditItem.ClassRef.ListID = entity.QBClassID
                                                    journalAddEntry.DebitCreditList.Add(creditItem)

                                                    ' Add Excise Tax
                                                    If Not String.IsNullOrEmpty(exciseCreditAccount) Then
                                                        ' A positive balance is credited to the excise
                                                        ' account; a negative one is posted as a debit of
                                                        ' its absolute value. Example: amount 100.00 and
                                                        ' exciseTaxAmount 120.00 give balance -20.00, so the
                                                        ' asset credit of 120.00 is matched by debits of
                                                        ' 100.00 and 20.00.
                                                        If balanceAmount > 0 Then
                                                            creditItem = New QBDebitCredit
                                                            creditItem.LineType = DebitCreditType.Credit
                                                            creditItem.AccountRef.ListID = exciseCreditAccount
                                                            creditItem.Amount = balanceAmount
                                                            creditItem.Memo = adjustment.Product_Type & " (" & mapToQBAccountValueQ.Single.TreezValue & ")"
                                                            If Not String.IsNullOrEmpty(entity.QBClassID) Then creditItem.ClassRef.ListID = entity.QBClassID
                                                            journalAddEntry.DebitCreditList.Add(creditItem)

                                                        Else
                                                            debitItem = New QBDebitCredit
                                                            debitItem.LineType = DebitCreditType.Debit
                                                            debitItem.AccountRef.ListID = exciseCreditAccount
                                                            debitItem.Amount = -balanceAmount
                                                            debitItem.Memo = adjustment.Product_Type & " (" & mapToQBAccountValueQ.Single.TreezValue & ")"
                                                            If Not String.IsNullOrEmpty(entity.QBClassID) Then debitItem.ClassRef.ListID = entity.QBClassID
                                                            journalAddEntry.DebitCreditList.Add(debitItem)

                                                        End If
                                                    End If

                                                    CommonMethod.LogEntry(logFile, "Processing " & entity.EntityName & " inventory adjustments Journal Entry line is created.")

                                                    ' Same wording rule as on the single-pair path. The
                                                    ' amount shown is the full amount, not the split
                                                    ' parts.
                                                    If debitAccount = productTypeAccountID Then
                                                        msg = "    COGS Account for Type '" & adjustment.Type & "' is decreased. Inventory Asset Account for '" & adjustment.Product_Type & "' is increased. Amount: " & amount.ToString("C2")
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                        LogEntry(logFile, "  COGS Account for Type '" & adjustment.Type & "' is decreased. Inventory Asset Account for '" & adjustment.Product_Type & "' is increased. Amount: " & amount.ToString("C2"))

                                                    Else
                                                        msg = "    COGS Account for Type '" & adjustment.Type & "' is increased. Inventory Asset Account for '" & adjustment.Product_Type & "' is decreased. Amount: " & amount.ToString("C2")
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                        LogEntry(logFile, "  COGS Account for Type '" & adjustment.Type & "' is increased. Inventory Asset Account for '" & adjustment.Product_Type & "' is decreased. Amount: " & amount.ToString("C2"))
                                                    End If
                                                End If
                                            End If

                                        End If
                                    Next
                                    ' One blank product type anywhere in the day replaces the list
                                    ' with an empty one, so none of that day's lines post.
                                    ' isSuccess is not changed, so the day's date is still saved
                                    ' below in automatic mode.
                                    If isInvalidProductXref Then
                                        journalAddEntry.DebitCreditList = New List(Of QBDebitCredit)
                                    End If

                                    ' Post the Journal Entry if line items are valid
                                    If journalAddEntry.DebitCreditList.Count = 0 Then
                                        ' An empty list here comes from every adjustment being
                                        ' skipped or from the blank product type rule. In both
                                        ' cases no entry is added and the day is treated as done.
                                        msg = "No inventory adjustment data or invalid data for Treez items mapped in settings data. Inventory adjustment Journal Entry is not added."
                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                        LogEntry(logFile, "No inventory adjustment for Treez items mapped in settings data on " & currentDate.ToShortDateString & ". Inventory adjustment Journal Entry is not added.")
                                    Else
                                        ' Errors thrown by the add are caught here rather than by
                                        ' the day's handler. They mark the run as failed, but the
                                        ' save step below still runs, where isSuccess now stops
                                        ' it.
                                        Try
                                            If journalAddEntry.DebitCreditList.Count > 0 Then
                                                ' Add sends the entry through qbconn and fills
                                                ' qbResponse, whose status is checked next.
                                                journalAddEntry.Add(qbconn, qbResponse)
                                                If qbResponse.isValidResponse Then
                                                    ' addedTotal counts absolute amounts, so a +30.00
                                                    ' and a -20.00 adjustment are reported as 50.00, not
                                                    ' the net 10.00.
                                                    If addedTotal > 0 Then
                                                        msg = "Inventory Adjustments Journal Entry Ref Number '" & journalAddEntry.RefNumber & "' is added."
                                                        msg &= " Total amount: " & addedTotal.ToString("C2")
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                        LogEntry(logFile, "Inventory Adjustments Journal Entry Ref Number '" & journalAddEntry.RefNumber & "' is added." & " Total amount: " & addedTotal.ToString("C2"))
                                                    End If
                                                Else
                                                    ' A rejected add marks the run failed, so neither
                                                    ' this day nor any later day in this call is saved
                                                    ' as last processed, and the next automatic run
                                                    ' starts again from this day.
                                                    isSuccess = False
                                                    msg = "Inventory adjustment Journal Entry not added. QuickBooks SDK error while adding Journal Entry. See logs for more information."
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                    summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                    LogEntry(logFile, "Inventory adjustment Journal Entry not added: QuickBooks SDK error while adding Journal Entry for " & currentDate.ToShortDateString)
                                                    ' The QuickBooks status code and message go to both
                                                    ' logs; the summary row only points to them.
                                                    LogEntry(logFile, "Error Code: " & qbResponse.StatusCode.ToString & ", Message: " & qbResponse.StatusMessage)
                                                    LogEntry(logErrorFile, "Inventory adjustment Journal Entry not added: QuickBooks SDK error while adding Journal Entry for " & currentDate.ToShortDateString, True)
                                                    LogEntry(logErrorFile, "Error Code: " & qbResponse.StatusCode.ToString & ", Message: " & qbResponse.StatusMessage, True)
                                                End If
                                            Else
                                                msg = "Journal Entry is not added due to no valid debit or credit line."
                                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                                LogEntry(logFile, "Journal Entry is not added due to no valid debit or credit line.")

                                            End If
                                        Catch ex As Exception
                                            isSuccess = False
                                            msg = "Exception error adding the Journal Entry. See logs for more information."
                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                            LogEntry(logFile, "QB SDK error adding the Journal Entry: " & ex.Message)
                                            LogEntry(logErrorFile, "QB SDK error adding the Journal Entry: " & ex.Message, True)
                                            ' The inner exception message, when present, is logged
                                            ' as well, because the outer message alone may not
                                            ' show the cause.
                                            If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                                LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                                            End If
                                        End Try
                                    End If
                                Else
                                    ' An empty Treez result for the day is not a failure; in
                                    ' automatic mode the day is still saved as processed.
                                    msg = "No inventory adjustment data in Treez on " & currentDate.ToShortDateString & ". Inventory adjustment Journal Entry is not added."
                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                    LogEntry(logFile, "No inventory adjustment data in Treez on " & currentDate.ToShortDateString & ". Inventory adjustment Journal Entry is not added.")
                                End If
                            Else
                                ' A day already in QuickBooks is reported as a warning and then
                                ' saved as processed like a completed day, so rerunning a range
                                ' does not post the same day twice.
                                msg = "WARNING - Inventory adjustment Journal Entry is already in QuickBooks for " & currentDate.ToShortDateString & ". Inventory adjustment Journal Entry is not added."
                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                LogEntry(logFile, "WARNING - Inventory adjustment Journal Entry is already in QuickBooks for " & currentDate.ToShortDateString & ". Inventory adjustment Journal Entry is not added.")

                            End If

                            ' Save the current date as last processed date in the settings file
                            ' Only save if date range has not been used manually
                            If isSuccess And Not (cbSelectDates.Checked And dtStartInvAdjustment.Checked) Then
                                ' Update Inventory Adjustment last processed date in app settings
                                Dim entityQ = From entityData As TreezToQBClassHelper.TreezEntity In appSettings.TreezEntitySettings
                                              Where entityData Is entity
                                              Select entityData
                                ' The entity is found in appSettings.TreezEntitySettings by
                                ' reference with Is, so this method must receive the same object
                                ' the settings hold; a copy would match nothing and no date would
                                ' be saved.
                                If entityQ.Count = 1 Then
                                    ' The date is stored after each day rather than once at the
                                    ' end, so days completed before a later failure stay recorded.
                                    entityQ.Single.InvAdjustLastProcessed = currentDate
                                    ' The whole settings document is written to the common data
                                    ' folder each time a day is saved.
                                    strXMLAppSettingsFullFileName = Path.Combine(My.Settings.CommonDataFolder, My.Settings.SettingsXMLFileName)
                                    Try
                                        ' Save Settings file updates
                                        appSettings.Save(strXMLAppSettingsFullFileName)
                                        ' Display the last processed date
                                        lblInvAdjustmentProcessed.Text = currentDate.ToShortDateString
                                        lblInvAdjustmentProcessed.Refresh()
                                    Catch ex As Exception
                                        ' A failed save is reported, and shown unless the GUI is
                                        ' hidden, but isSuccess is not changed, so later days
                                        ' still try to save their own dates.
                                        msg = "Exception while saving Last Process Date. See logs for more information."
                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                                        LogEntry(logErrorFile, "Exception while saving Last Process Date: " & ex.Message, True)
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
                            msg = "Exception while processing inventory adjustment Journal Entries on " & currentDate.ToShortDateString & ". See logs for more information."
                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                            LogEntry(logErrorFile, "Exception while processing inventory adjustment Journal Entries on " & currentDate.ToShortDateString & ": " & ex.Message, True)
                            If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                            End If
                        End Try

                        ' The completion row is written for every day, whether it posted, was
                        ' skipped, or hit an exception.
                        msg = "Inventory adjustments Journal Entry processing completed for " & currentDate.ToShortDateString
                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
                        LogEntry(logFile, entity.EntityName & " Inventory adjustments Journal Entry processing completed for " & currentDate.ToShortDateString)
                        ' Advancing after the handler means every day in the range is visited even
                        ' when one throws; the loop ends once currentDate passes endDate.
                        currentDate = currentDate.AddDays(1)
                    End While
                End If
            End If

            ' The status label is cleared on every normal exit, including when the file name is
            ' empty or the connection test fails.
            lblStatus.Text = ""
            lblStatus.Refresh()

            LogEntry(logFile, "-- Inventory adjustment Journal Entry processing is completed --")
        Catch ex As Exception
            msg = "Exception while processing inventory adjustment Journal Entries. See logs for more information."
            ' The row is tagged with currentDate as it stood when the exception occurred, which
            ' may be a day partway through the range.
            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Inv Adjustments", currentDate, msg)
            LogEntry(logErrorFile, "Exception while processing inventory adjustment Journal Entries: " & ex.Message, True)
            ' The dialog is shown only when the GUI is visible; in hidden mode the error logs and
            ' summaryErrorList are the only record.
            If Not hideGUI Then MessageBox.Show("Error processing inventory adjustment Journal Entries:" & vbLf & vbLf & ex.Message)
            If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
            End If
        End Try
    End Sub
End Class

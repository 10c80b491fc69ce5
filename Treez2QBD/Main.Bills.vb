' Imports Treez purchase-order invoice lines into QuickBooks bills for one store entity, one day
' at a time. The days come from the date pickers or follow the entity's last processed day. For
' each day, every invoice line's vendor is resolved through the entity's vendor cross-reference
' and then found or added in QuickBooks. Consecutive lines with the same vendor and ref build one
' bill, whose expense lines are grouped by consecutive item name. A bill is posted only when the
' next vendor or ref begins or the day ends, and only if none of its lines failed and no matching
' bill already exists.
Imports System.IO
Imports System.Management
Imports System.Security.Cryptography
Imports APIHelper
Imports ExcelHelper
Imports QBSDKHelperV2
Imports Treez_3_API_Helper

Partial Public Class Main
    Inherits Form

#Region "Full Bills Update - By Vendor"

    ''' <summary>
    ''' Runs the whole bill import for entity and reports results through summaryList,
    ''' summaryErrorList, logFile and logErrorFile, not through a return value or thrown exception,
    ''' since every exception is caught inside. It relies on state kept outside the method: qbconn
    ''' and connInfo for QuickBooks, appSettings for the saved settings, hideGUI to suppress message
    ''' boxes, and the date controls on the form. entity.TreezAPIStoreID is read with .Value in
    ''' summary entries, so the entity is expected to carry a store ID.
    ''' </summary>
    Private Sub ProcessBills(ByVal entity As TreezEntity)

        ' The summary grid and its caption are hidden at the start of the run, and nothing in this
        ' method makes them visible again.
        dgvSummary.Visible = False
        lblProcessSummary.Visible = False

        ' bill and l_BillExpenseLine are the bill and expense line being built. The previous*
        ' variables hold the vendor, ref and item of that bill. bProcessed means the current bill
        ' has no invalid line and its lookup of an existing bill did not fail. bValidBill means
        ' nothing in the whole run was invalid. bAdded means the current day added at least one
        ' bill.
        Dim bill As QBSDKHelper.Bill = Nothing
        Dim l_BillExpenseLine As QBSDKHelper.BillExpenseLine = Nothing
        ' Collects Treez vendor names that vendor mapping could not resolve, across all days of
        ' the run, for the single popup after the last day.
        Dim vendorNames As New List(Of String)
        Dim dteStart As Date
        Dim dteEnd As Date
        ' vendor carries over from line to line and from bill to bill. It holds the QuickBooks
        ' vendor last found, added or queried, and both the check before a new bill is built and
        ' that bill's VendorRef read it.
        Dim vendor As New QBSDKHelper.Vendor()
        Dim vendorXrefEntry As TreezXref
        Dim previousVendorName As String = ""
        Dim vendorFullName As String = ""
        Dim billRefNumber As String = Nothing
        Dim billMemo As String = Nothing
        Dim previousBillRefNumber As String = Nothing
        Dim previousItemName As String = Nothing
        Dim bProcessed As Boolean = True
        Dim bAdded As Boolean = False
        Dim bValidBill As Boolean = True
        ' Sum of the rounded excise amounts for the bill being built when excise is not folded
        ' into the item lines; it becomes one extra expense line when the bill is flushed.
        Dim dAccumCOGSExciseAmount As Decimal = 0

        ' There are two ways to choose the days. If the manual-selection box and the start picker
        ' are both checked, the picked start is used, and the end is the end picker, or the start
        ' itself when that picker is unchecked, so a single day runs. Both ends are inclusive
        ' because the loop below compares with <=.
        If cbSelectDates.Checked And dtStartBills.Checked Then
            dteStart = dtStartBills.Value().Date
            dteEnd = If(dtEndBills.Checked, dtEndBills.Value().Date, dteStart)
        Else
            ' In the automatic case the run resumes the day after BillLastProcessed, the last day
            ' on which an automatic run added a bill without any invalid data earlier in that run.
            dteStart = entity.BillLastProcessed.AddDays(1)
            ' The automatic end is the thru-date picker when it is shown. Otherwise it is today
            ' minus one day minus ProcessBuffer, with an unset buffer counted as 0. Example: with
            ' a buffer of 2, the last day processed is three days before today. Date.Now keeps its
            ' time of day here, but every comparison below uses .Date. If the start is already
            ' past the end, the loop never runs.
            dteEnd = If(dtProcessThruDate.Visible, dtProcessThruDate.Value().Date, Date.Now.AddDays(-1 - If(entity.ProcessBuffer.HasValue, entity.ProcessBuffer.Value, 0)))
        End If

        ' The opening message repeats the test above so its wording matches how the range was
        ' chosen. In the automatic case, a range that starts and ends on the same day is reported
        ' as a single date.
        If cbSelectDates.Checked And dtStartBills.Checked Then
            If dtEndBills.Checked Then
                msg = "Processing selected dates " & dteStart.ToShortDateString & " through " & dteEnd.ToShortDateString()
            Else
                msg = "Processing selected date " & dteEnd.ToShortDateString()
            End If
        Else
            If dteStart.Date = dteEnd.Date Then
                msg = "Processing date " & dteEnd.ToShortDateString()
            Else
                msg = "Processing dates " & dteStart.ToShortDateString & " through " & dteEnd.ToShortDateString()
            End If
        End If

        ' The first summary entry is dated with the range start and is written before the company
        ' file and connection are checked, so it appears even when no day is processed.
        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)

        LogEntry(logFile, msg, False)

        Try

            ' An entity with no QuickBooks company file name is passed over without a message:
            ' control goes straight to clearing the status label and logging completion.
            If Not String.IsNullOrEmpty(entity.QBFullFileName) Then
                ' A failed connection check only turns the file status label red. No summary or
                ' error entry is written, and no day is processed.
                If Not qbconn.isValidQBConnection(connInfo) Then
                    lblQBFileStatus.ForeColor = Color.Red
                    lblQBFileStatus.Text = "Not connected to QuickBooks"
                    lblQBFileStatus.Refresh()
                Else

                    If entity.TreezAPIStoreID.HasValue Then
                        Dim description As String = "Store ID - " & entity.TreezAPIStoreID.Value.ToString()
                        ' Records product activity for this store through the check-in module. The
                        ' result only sets the shared checkedIn flag, and a False result does not
                        ' stop bill processing.
                        If CheckinModule.GeneralProductActivity(description, CInt("42"), isTestWebAPI, My.Settings.ZALROVIOUserName, webServiceDomain) Then
                            checkedIn = True
                        End If
                    End If

                    ' One pass per day, including dteEnd. Each day's bills are built and posted on
                    ' their own. dteStart advances at the bottom, outside the per-day Try, so a
                    ' day that throws is reported and the next day still runs.
                    While dteStart.Date <= dteEnd.Date

                        msg = "Processing " & entity.EntityName & " Bills for " & dteStart.ToShortDateString()
                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)

                        LogEntry(logFile, "Processing " & entity.EntityName & " Bills for " & dteStart.ToShortDateString(), False)

                        lblStatus.Text = "Processing " & entity.EntityName & " Bills for " & dteStart.ToShortDateString()
                        lblStatus.Refresh()

                        ' Per-day reset. bValidBill is not reset here, so once any day in this run
                        ' clears it, no later day moves BillLastProcessed either. The previous
                        ' vendor and ref are cleared too, so the day's first line always opens a
                        ' bill, even with the vendor and ref of the previous day's last bill.
                        previousVendorName = ""
                        previousBillRefNumber = Nothing
                        bill = Nothing
                        l_BillExpenseLine = Nothing
                        dAccumCOGSExciseAmount = 0
                        bProcessed = True
                        bAdded = False

                        ' An exception that no inner handler catches ends the current day at once.
                        ' A bill still being built for that day is neither sent nor reported, and
                        ' BillLastProcessed does not move for that day.
                        Try

                            'Fetch P.O. data from Treez
                            Dim demoLoc As String = demoLocation
                            If String.IsNullOrEmpty(demoLoc) Then
                                demoLoc = entity.TreezLocation
                            End If

                            Dim invoiceLines As List(Of TreezAPI.Invoice)

                            ' A new API client is created for each day. GetInvoices returns the
                            ' invoice lines for one store and one day. The rest of the loop
                            ' depends on their order, because bills and expense lines are split
                            ' only where consecutive values change.
                            TreezAPI = New TreezAPI(isTreez3Sandbox, webServiceDomain)
                            invoiceLines = TreezAPI.GetInvoices(entity.TreezAPIStoreID.Value, dteStart)

                            ' An empty day writes a notice and adds no bill, so bAdded stays False
                            ' and this day alone never moves BillLastProcessed.
                            If invoiceLines.Count > 0 Then

                                For Each invoiceLine As TreezAPI.Invoice In invoiceLines

                                    ' The vendor is trimmed before every use except
                                    ' previousVendorName, the comparison that opens a new bill,
                                    ' and some messages. A blank vendor sends the line to the
                                    ' error branch at the bottom, which clears bProcessed and
                                    ' bValidBill.
                                    If Not String.IsNullOrEmpty(invoiceLine.Vendor.Trim()) Then

                                        ' A missing cross-reference list is created on first use,
                                        ' so the Find and Add calls below always have a list to
                                        ' work on.
                                        If entity.VendorXref Is Nothing Then
                                            entity.VendorXref = New List(Of TreezXref)
                                        End If

                                        ' The lookup is an exact, case-sensitive match on the
                                        ' trimmed Treez vendor name. The case-insensitive order
                                        ' kept by the sort below plays no part in it.
                                        vendorXrefEntry = entity.VendorXref.Find(Function(item) item.TreezValue = invoiceLine.Vendor.Trim)

                                        'Vendor xref
                                        If vendorXrefEntry Is Nothing Then
                                            ' A Treez vendor seen for the first time gets an entry
                                            ' with no QuickBooks ListID. The entry is added and
                                            ' the settings file saved even when vendor mapping is
                                            ' off, so the saved list grows as new vendors appear
                                            ' in the data.
                                            vendorXrefEntry = New TreezXref()
                                            vendorXrefEntry.TreezValue = invoiceLine.Vendor.Trim()
                                            entity.VendorXref.Add(vendorXrefEntry)

                                            ' The list is sorted by upper-cased name, so the saved
                                            ' list reads in case-insensitive order. Example:
                                            ' entries beta, Alpha and GAMMA sort as Alpha, beta,
                                            ' GAMMA.
                                            entity.VendorXref.Sort(Function(x, y) x.TreezValue.ToUpper().CompareTo(y.TreezValue.ToUpper()))
                                            ' The list is copied onto the stored settings entry
                                            ' with the same EntityName only when exactly one such
                                            ' entry exists. With none or several, the new entry
                                            ' stays only on this entity object and is not saved.
                                            Dim matchingEntities = appSettings.TreezEntitySettings.Where(Function(x) x.EntityName = entity.EntityName)
                                            If matchingEntities.Count = 1 Then
                                                matchingEntities.Single().VendorXref = entity.VendorXref
                                                ' Save
                                                strXMLAppSettingsFullFileName = Path.Combine(My.Settings.CommonDataFolder, My.Settings.SettingsXMLFileName)
                                                Try
                                                    ' A failed save is reported, logged and shown unless
                                                    ' hideGUI is set. Processing of this line then goes
                                                    ' on with the in-memory entry.
                                                    appSettings.Save(strXMLAppSettingsFullFileName)
                                                Catch ex As Exception
                                                    msg = "Exception while saving updating Vendor Map settings. See logs for more information."
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", Nothing, msg)
                                                    summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", Nothing, msg)
                                                    LogEntry(logErrorFile, "Exception while updating Vendor Map settings: " & ex.Message, True)
                                                    If Not hideGUI Then MessageBox.Show("Error saving the updated Vendor Map settings", "Settings File Save Error", MessageBoxButtons.OK)
                                                    If ex.InnerException IsNot Nothing Then
                                                        If Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                                            LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                                                        End If
                                                    End If
                                                End Try
                                            End If

                                        End If

                                        ' The adjusted name is the QuickBooks vendor name when
                                        ' mapping is off. If it comes back empty with mapping off,
                                        ' the line lands in the blank-adjusted-vendor branch
                                        ' further down.
                                        vendorFullName = AdjustVendorName(invoiceLine.Vendor.Trim())

                                        ' With mapping on, the cross-reference decides the
                                        ' QuickBooks vendor and the adjusted name is discarded. An
                                        ' entry with no ListID, or whose ListID no longer finds a
                                        ' vendor, empties vendorFullName. The line is then
                                        ' skipped, the day is marked invalid, and the Treez name
                                        ' is collected for the popup shown after the last day.
                                        If entity.BillUseVendorMap.HasValue AndAlso entity.BillUseVendorMap.Value Then
                                            If String.IsNullOrEmpty(vendorXrefEntry.QBListID) Then
                                                ' vendorNames keeps each unmapped or invalid Treez
                                                ' vendor once for the whole run, however many lines
                                                ' or days mention it.
                                                Dim foundEntry As String = vendorNames.Find(Function(name) name = invoiceLine.Vendor.Trim())

                                                If foundEntry Is Nothing Then
                                                    vendorNames.Add(invoiceLine.Vendor.Trim)
                                                End If

                                                msg = "Vendor Mapping is enabled and a QB Vendor is not mapped to Treez Vendor '" & invoiceLine.Vendor.Trim() & "'. Update the mapping settings and reprocess Bills."
                                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                LogEntry(logFile, entity.EntityName & " Vendor Mapping is enabled and a QB Vendor is not mapped to Treez Vendor '" & invoiceLine.Vendor.Trim() & "'. Update the mapping settings and reprocess Bills.", False)
                                                vendorFullName = ""
                                            Else
                                                ' Validate mapping
                                                Dim vendorQuery As New QBSDKHelper.VendorQuery()
                                                ' The mapped vendor is looked up by ListID. An empty
                                                ' Name in the result is treated as not in
                                                ' QuickBooks.
                                                vendorQuery.ListIDList.Add(vendorXrefEntry.QBListID)
                                                vendor = vendorQuery.QuerySingle(qbconn, qbResponse)
                                                If String.IsNullOrEmpty(vendor.Name) Then
                                                    Dim foundEntry As String = vendorNames.Find(Function(name) name = invoiceLine.Vendor.Trim())

                                                    If foundEntry Is Nothing Then
                                                        vendorNames.Add(invoiceLine.Vendor.Trim)
                                                    End If

                                                    msg = "The QB Vendor mapped to Treez Vendor '" & invoiceLine.Vendor.Trim() & "' is not in QuickBooks. Update the mapping settings and reprocess Bills."
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                    LogEntry(logFile, entity.EntityName & " The QB Vendor mapped to Treez Vendor '" & invoiceLine.Vendor.Trim() & "' is not in QuickBooks. Update the mapping settings and reprocess Bills.", False)
                                                    vendorFullName = ""
                                                Else
                                                    ' The QuickBooks name replaces the Treez name, so
                                                    ' the vendor lookup, the existence check and the new
                                                    ' bill below all use the mapped vendor.
                                                    vendorFullName = vendor.Name
                                                    ' The mapping notice is written, once per line, only
                                                    ' when the two names differ by more than letter
                                                    ' case.
                                                    If invoiceLine.Vendor.Trim().ToUpper() <> vendorFullName.ToUpper() Then
                                                        msg = "Treez Vendor '" & invoiceLine.Vendor.Trim() & "' is mapped to QB Vendor '" & vendorFullName & "'"
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                        LogEntry(logFile, entity.EntityName & " " & msg, False)
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' vendorFullName is the QuickBooks vendor name for this
                                        ' line. An empty value means the line cannot go on any
                                        ' bill.
                                        If Not String.IsNullOrEmpty(vendorFullName) Then

                                            ' previousVendorName holds the raw Treez name set
                                            ' further down, so the query is skipped only when that
                                            ' raw name equals vendorFullName. The per-day reset
                                            ' clears it, so the first line of each day always
                                            ' queries. When the query is skipped, vendor keeps its
                                            ' earlier result.
                                            If previousVendorName <> vendorFullName Then

                                                Dim vendorQuery As New QBSDKHelper.VendorQuery()
                                                vendorQuery.FullNameList.Add(vendorFullName)
                                                ' vendor is overwritten here, and a new bill's
                                                ' VendorRef is later taken from it. An empty Name
                                                ' marks a vendor QuickBooks does not have, which
                                                ' leads to adding it.
                                                vendor = vendorQuery.QuerySingle(qbconn, qbResponse)

                                                If String.IsNullOrEmpty(vendor.Name) Then

                                                    If invoiceLine.Vendor.Trim() <> vendorFullName Then
                                                        msg = "Full Treez Vendor '" & invoiceLine.Vendor.Trim() & "' is not in QuickBooks. Vendor will be added as '" & vendorFullName & "'."
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                        LogEntry(logFile, entity.EntityName & " Full Treez Vendor '" & invoiceLine.Vendor.Trim() & "' is not in QuickBooks. Vendor will be added as '" & vendorFullName & "'.", False)
                                                    Else
                                                        msg = "Vendor '" & vendorFullName & "' is not in QuickBooks. Vendor will be added."
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                        LogEntry(logFile, entity.EntityName & " Vendor '" & vendorFullName & "' is not in QuickBooks. Vendor will be added.", False)
                                                    End If

                                                    'Add Vendor
                                                    vendor = New QBSDKHelper.Vendor
                                                    ' The new vendor gets the QuickBooks name. When that
                                                    ' differs from the Treez name, the full Treez name
                                                    ' is kept in an additional note on the vendor.
                                                    vendor.Name = vendorFullName
                                                    vendor.IsActive = True

                                                    If invoiceLine.Vendor.Trim() <> vendorFullName Then
                                                        Dim additionalNote As New QBSDKHelper.QBAdditionalNote
                                                        additionalNote.Note = "Full Treez Vendor Name: " & invoiceLine.Vendor.Trim
                                                        vendor.AdditionalNotesList.Add(additionalNote)
                                                    End If

                                                    Try
                                                        ' On an invalid response or an exception, vendor is
                                                        ' replaced with an empty Vendor. Its blank Name then
                                                        ' stops a bill from being built for this vendor, and
                                                        ' the bill warning further down says the vendor
                                                        ' could not be added.
                                                        vendor.Add(qbconn, qbResponse)

                                                        If qbResponse.isValidResponse Then
                                                            msg = "Vendor '" & vendorFullName & "' successfully added in QuickBooks."
                                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                            LogEntry(logFile, entity.EntityName & " Vendor '" & vendorFullName & "' successfully added in QuickBooks.", False)
                                                        Else
                                                            vendor = New QBSDKHelper.Vendor

                                                            msg = "Vendor not added: QuickBooks SDK error while processing Vendor '" & vendorFullName & "'. See logs for more information."
                                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                            LogEntry(logFile, "Vendor not added: QuickBooks SDK error while processing " & entity.EntityName & ", Vendor " & vendorFullName, False)
                                                            LogEntry(logFile, "Error Code: " & qbResponse.StatusCode.ToString & ", Message: " & qbResponse.StatusMessage, False)
                                                            LogEntry(logErrorFile, "Vendor not added: QuickBooks SDK error while processing " & entity.EntityName & ", Vendor " & vendorFullName, True)
                                                            LogEntry(logErrorFile, "Error Code: " & qbResponse.StatusCode.ToString & ", Message: " & qbResponse.StatusMessage, True)
                                                        End If

                                                    Catch ex As Exception
                                                        vendor = New QBSDKHelper.Vendor

                                                        msg = "Vendor not added: Exception error while processing Vendor '" & vendorFullName & "'. See logs for more information."
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                        LogEntry(logFile, "Vendor not added: Exception error while processing " & entity.EntityName & ", Vendor " & vendorFullName, False)
                                                        LogEntry(logFile, "Error message: " & ex.Message, False)
                                                        LogEntry(logErrorFile, "Vendor not added: Exception error while processing " & entity.EntityName & ", Vendor " & vendorFullName, True)
                                                        LogEntry(logErrorFile, "Error message: " & ex.Message, True)

                                                        If Not hideGUI Then
                                                            MessageBox.Show("Error adding Vendor:" & vbLf & vbLf & ex.Message)
                                                        End If

                                                        If ex.InnerException IsNot Nothing Then
                                                            If Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                                                LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                                                            End If
                                                        End If
                                                    End Try
                                                End If
                                            End If

                                            ' Picks the bill ref and memo text. BillTreezPORefNum
                                            ' is read with .Value, so it must be set. With it on,
                                            ' the Treez PO number is the ref and the vendor
                                            ' invoice goes to the memo. Otherwise the vendor
                                            ' invoice is the ref and the PO number the memo,
                                            ' falling back to the PO number and an empty memo when
                                            ' no vendor invoice is given. Example: PO P1 with no
                                            ' vendor invoice gives ref P1 and no memo.
                                            If entity.BillTreezPORefNum.Value Then
                                                billRefNumber = invoiceLine.TreezPO
                                                billMemo = invoiceLine.VendorInvoice
                                            Else
                                                If String.IsNullOrEmpty(invoiceLine.VendorInvoice) Then
                                                    billRefNumber = invoiceLine.TreezPO
                                                    msg = "Vendor Invoice (Treez External ID) is not provided. Using the Treez PO Number '" & billRefNumber & "' as the Vendor Invoice"
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                    LogEntry(logFile, "Vendor Invoice (Treez External ID) is not provided. Using the Treez PO Number " & billRefNumber & " as the Vendor Invoice", False)
                                                    billMemo = ""
                                                Else
                                                    billRefNumber = invoiceLine.VendorInvoice
                                                    billMemo = invoiceLine.TreezPO
                                                End If
                                            End If

                                            ' Process Bill
                                            If String.IsNullOrEmpty(previousVendorName) Or previousVendorName <> invoiceLine.Vendor Or (previousBillRefNumber Is Nothing OrElse previousBillRefNumber <> billRefNumber) Then
                                                ' The pending bill is sent only if one was built and
                                                ' neither its lookup nor its lines cleared bProcessed.
                                                ' Otherwise its lines are dropped, and bProcessed is
                                                ' set back to True for the new bill further down.
                                                If Not bill Is Nothing And bProcessed Then

                                                    ' The line being built has not yet been attached to
                                                    ' the bill. Here it is attached only when its total
                                                    ' is not zero, unlike the end-of-day flush, which
                                                    ' attaches it whatever its total.
                                                    If Not l_BillExpenseLine Is Nothing AndAlso l_BillExpenseLine.Amount.Value <> 0 Then
                                                        bill.LineExpenseList.Add(l_BillExpenseLine)
                                                    End If

                                                    ' Excise kept out of the item lines becomes one more
                                                    ' expense line on the excise COGS account, summed
                                                    ' over the whole bill. Example: excise of 1.20 on
                                                    ' one line and 0.80 on another gives a single 2.00
                                                    ' line.
                                                    If dAccumCOGSExciseAmount <> 0 Then
                                                        l_BillExpenseLine = New QBSDKHelper.BillExpenseLine
                                                        l_BillExpenseLine.AccountRef.ListID = entity.QBBillExciseCOGSAccountID

                                                        l_BillExpenseLine.Amount = dAccumCOGSExciseAmount
                                                        If Not String.IsNullOrEmpty(entity.QBClassID) Then
                                                            l_BillExpenseLine.ClassRef.ListID = entity.QBClassID
                                                        End If
                                                        ' The excise line takes the entity's class, like the
                                                        ' item lines, when a class is configured.
                                                        bill.LineExpenseList.Add(l_BillExpenseLine)
                                                    End If

                                                    Try

                                                        Dim vendorQuery As New QBSDKHelper.VendorQuery()
                                                        vendorQuery.FullNameList.Add(bill.VendorRef.FullName)

                                                        ' The pending bill's own vendor is looked up, and
                                                        ' vendor keeps the incoming line's vendor for the new
                                                        ' bill. An empty Name from this query drops the
                                                        ' pending bill and clears both flags.
                                                        If String.IsNullOrEmpty(vendorQuery.QuerySingle(qbconn, qbResponse).Name) Then   ' Bill not added
                                                            msg = "Vendor '" & bill.VendorRef.FullName & "' is not in QuickBooks. Bill Ref '" & bill.RefNumber & "' is not added"
                                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                            LogEntry(logFile, "Vendor " & bill.VendorRef.FullName & " is not in QuickBooks. Bill Ref " & bill.RefNumber & " is not added", False)
                                                            LogEntry(logErrorFile, "Vendor " & bill.VendorRef.FullName & "is not in QuickBooks. Bill Ref " & bill.RefNumber & " is not added", True)
                                                            bValidBill = False
                                                            bProcessed = False
                                                        Else

                                                            ' A bill with no lines at all is reported as a $0.00
                                                            ' bill and is not sent. A bill whose lines add up to
                                                            ' zero still has lines and is sent.
                                                            If (bill.LineItemList.Count > 0 Or bill.LineExpenseList.Count > 0) Then
                                                                bill.Add(qbconn, qbResponse)

                                                                If qbResponse.isValidResponse Then
                                                                    bAdded = True
                                                                    ' previousBillRefNumber still holds the pending
                                                                    ' bill's ref here, because it is updated only after
                                                                    ' the new bill is opened below.
                                                                    msg = "Bill created. Vendor '" & bill.VendorRef.FullName & "', Bill Ref '" & previousBillRefNumber & "' for " & bill.AmountDue.Value.ToString("C2")
                                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                                    LogEntry(logFile, "Bill created: Vendor " & bill.VendorRef.FullName & ", Bill Ref " & previousBillRefNumber & " on " & dteStart.ToShortDateString(), False)
                                                                Else
                                                                    msg = "Bill not added. QuickBooks SDK error while processing Bill Ref '" & previousBillRefNumber & "' for  Vendor " & vendorFullName & ". See logs for more information"
                                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                                    summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                                    LogEntry(logFile, "Bill not added: QuickBooks SDK error while processing Bill Ref " & previousBillRefNumber & "for  Vendor " & vendorFullName & " on " & dteStart.ToShortDateString(), False)
                                                                    LogEntry(logFile, "Error Code: " & qbResponse.StatusCode.ToString & ", Message: " & qbResponse.StatusMessage, False)
                                                                    LogEntry(logErrorFile, "Bill not added: QuickBooks SDK error while processing Bill Ref " & previousBillRefNumber & "for  Vendor " & vendorFullName & " on " & dteStart.ToShortDateString(), True)
                                                                    LogEntry(logErrorFile, "Error Code: " & qbResponse.StatusCode.ToString & ", Message: " & qbResponse.StatusMessage, True)
                                                                End If
                                                            Else
                                                                msg = "Bill '" & bill.RefNumber & "' is not added in QuickBooks. The adjusted Bill Amount Is $0.00"
                                                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                                summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                                LogEntry(logFile, "Vendor " & bill.VendorRef.FullName & ", bill " & bill.RefNumber & " on " & dteStart.ToShortDateString() & " is not added in QuickBooks. The adjusted Bill Amount Is $0.00", False)
                                                                LogEntry(logErrorFile, "Vendor " & bill.VendorRef.FullName & ", bill " & bill.RefNumber & " on " & dteStart.ToShortDateString() & " is not added in QuickBooks. The adjusted Bill Amount Is $0.00", True)
                                                            End If
                                                        End If

                                                    Catch ex As Exception
                                                        ' An exception during the vendor lookup or Add drops
                                                        ' the pending bill and marks the run invalid.
                                                        ' previousVendorName still names the pending bill's
                                                        ' Treez vendor at this point.
                                                        msg = "Bill not added. Exception error while processing Bill for Vendor '" & previousVendorName & "'. See logs for more information."
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                        LogEntry(logFile, "QuickBooks SDK error while processing " & entity.EntityName & " Bill for Vendor " & previousVendorName & " on " & dteStart.ToShortDateString(), False)
                                                        LogEntry(logFile, "Error message: " & ex.Message, False)
                                                        LogEntry(logErrorFile, "QuickBooks SDK error while processing " & entity.EntityName & " Bill for Vendor " & previousVendorName & " on " & dteStart.ToShortDateString(), True)
                                                        LogEntry(logErrorFile, "Error message: " & ex.Message, True)

                                                        If ex.InnerException IsNot Nothing Then
                                                            If Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                                                LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                                                            End If
                                                        End If

                                                        bValidBill = False
                                                        bProcessed = False

                                                        If Not hideGUI Then
                                                            MessageBox.Show(ex.Message)
                                                        End If
                                                    End Try
                                                End If

                                                ' From here the incoming line opens its own bill,
                                                ' whether or not the pending one was sent.
                                                msg = "Processing Bill for Vendor '" & invoiceLine.Vendor.Trim & "'"
                                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                LogEntry(logFile, "Processing " & entity.EntityName & " Bill for " & dteStart.ToShortDateString() & ", Vendor " & invoiceLine.Vendor.Trim, False)
                                                lblStatus.Text = "Processing " & entity.EntityName & " Bill for " & dteStart.ToShortDateString() & ", Vendor " & invoiceLine.Vendor.Trim
                                                lblStatus.Refresh()

                                                ' The builders and the excise total are cleared for
                                                ' the new bill, and bProcessed goes back to True, so
                                                ' a failure recorded on the previous bill does not
                                                ' carry over.
                                                bill = Nothing
                                                l_BillExpenseLine = Nothing

                                                dAccumCOGSExciseAmount = 0
                                                bProcessed = True

                                                ' Does Bill already exist by REF NO
                                                Dim billQuery As New QBSDKHelper.BillQuery()
                                                ' The existence check matches on vendor and ref, and
                                                ' also on the same transaction day unless the
                                                ' reduced filter is on. With the reduced filter, a
                                                ' bill with that vendor and ref on any day counts.
                                                billQuery.EntityFilter.FullNameList.Add(vendorFullName)

                                                ' Do not use DateRangefilter for reduced bill filter
                                                If Not entity.BillReducedFilter.HasValue OrElse entity.BillReducedFilter.Value = False Then
                                                    billQuery.DateRangeFilter.FromTxnDate = dteStart
                                                    billQuery.DateRangeFilter.ToTxnDate = dteStart
                                                End If

                                                ' The ref is looked up as it is posted below: a vendor invoice keeps its last 20 characters.
                                                billQuery.RefNumberFilter.FromRefNumber = If(entity.BillTreezPORefNum.Value, billRefNumber, Strings.Right(billRefNumber, 20))
                                                ' From and To are the same value, so only that exact
                                                ' ref matches.
                                                billQuery.RefNumberFilter.ToRefNumber = billQuery.RefNumberFilter.FromRefNumber
                                                ' Line items are requested because the class test
                                                ' below reads the expense lines of the bills found.
                                                billQuery.IncludeLineItems = True

                                                Dim foundBill As Boolean
                                                foundBill = False

                                                ' The class used to recognise this entity's own
                                                ' bills among those the query returns.
                                                Dim classID As String = entity.QBClassID

                                                ' A missing ref skips the lookup, builds no bill,
                                                ' and clears both flags in the Else branch below.
                                                If Not String.IsNullOrEmpty(billRefNumber) Then

                                                    ' An exception from the query is reported and clears
                                                    ' both flags: the bill may exist, so the one built
                                                    ' below is not sent.
                                                    Try
                                                        Dim bills = billQuery.QueryList(qbconn, qbResponse)
                                                        If bills.Count > 0 Then
                                                            For Each queryBill As QBSDKHelper.Bill In bills
                                                                For Each queryExpLine As QBSDKHelper.BillExpenseLine In queryBill.LineExpenseList
                                                                    ' A bill found by the query counts only if one of
                                                                    ' its expense lines carries this entity's class. A
                                                                    ' bill with the same vendor and ref whose expense
                                                                    ' lines all carry another class, or that has no
                                                                    ' expense lines, does not block a new one.
                                                                    If queryExpLine.ClassRef.ListID = classID Then
                                                                        foundBill = True
                                                                        Exit For
                                                                    End If
                                                                Next
                                                                If foundBill Then
                                                                    Exit For
                                                                End If
                                                            Next
                                                        End If
                                                    Catch ex As Exception
                                                        msg = "Bill not added. Exception error while looking for Bill Ref '" & billRefNumber & "' in QuickBooks. See logs for more information."
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                        LogEntry(logErrorFile, "Exception while looking for Bill Ref " & billRefNumber & " on " & dteStart.ToShortDateString() & ": " & ex.Message, True)
                                                        bValidBill = False
                                                        bProcessed = False
                                                    End Try

                                                    ' Process the bill if not found.
                                                    If Not foundBill And Not String.IsNullOrEmpty(vendor.Name) Then

                                                        'Add bill

                                                        bill = New QBSDKHelper.Bill

                                                        ' VendorRef uses vendor.Name, the name QuickBooks
                                                        ' returned or the one just added, not the Treez
                                                        ' name. This is the name the flush looks up again
                                                        ' before sending.
                                                        bill.VendorRef.FullName = vendor.Name
                                                        bill.APAccountRef.ListID = entity.QBBillAPAccountID
                                                        ' The bill is dated on the processing day, with no
                                                        ' time part.
                                                        bill.TxnDate = dteStart.Date
                                                        If entity.BillTreezPORefNum.Value Then
                                                            bill.RefNumber = billRefNumber
                                                            If Not String.IsNullOrEmpty(billMemo) Then
                                                                bill.Memo = "(TreezVendorInvoice) Vendor Invoice: " & billMemo
                                                            End If
                                                        Else
                                                            ' A ref over 20 characters keeps only its last 20 in
                                                            ' RefNumber. Example: a 25-character vendor invoice
                                                            ' keeps characters 6 to 25, and the memo carries the
                                                            ' full ref, then billMemo when there is one. When the
                                                            ' two are the same, the memo carries it once. The
                                                            ' PO-ref branch above never shortens the ref.
                                                            If billRefNumber.Length > 20 Then
                                                                Dim strMemo As String
                                                                strMemo = "(TreezVendorInvoice) "
                                                                If billRefNumber <> billMemo Then
                                                                    strMemo = strMemo & "Full Vendor Invoice " & billRefNumber
                                                                    If Not String.IsNullOrEmpty(billMemo) Then
                                                                        strMemo = strMemo & ", Internal ID: " & billMemo
                                                                    End If
                                                                Else
                                                                    If Not String.IsNullOrEmpty(billMemo) Then
                                                                        strMemo = strMemo & "Full Internal ID: " & billMemo
                                                                    End If
                                                                End If
                                                                ' RefNumber keeps the same last 20 characters that
                                                                ' the existence query searched for, so a later run
                                                                ' over this day finds this bill and does not add it
                                                                ' twice.
                                                                bill.RefNumber = Strings.Right(billRefNumber, 20)
                                                                bill.Memo = strMemo
                                                            Else
                                                                bill.RefNumber = billRefNumber
                                                                If Not String.IsNullOrEmpty(billMemo) Then
                                                                    bill.Memo = "(TreezVendorInvoice) Internal ID: " & billMemo
                                                                End If
                                                            End If
                                                        End If
                                                    Else
                                                        ' A found bill or an unusable vendor leaves bill as
                                                        ' Nothing, so every line of this group is ignored
                                                        ' and nothing is posted. Neither warning clears
                                                        ' bProcessed or bValidBill, so another bill added
                                                        ' that day can still move BillLastProcessed.
                                                        If foundBill Then
                                                            msg = "WARNING - Bill is not created QuickBooks. Bill exists For Vendor '" & invoiceLine.Vendor & "', bill Ref '" & billRefNumber & "' on " & dteStart.ToShortDateString
                                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                            LogEntry(logFile, "WARNING - Bill is not created QuickBooks. Bill exists For Vendor " & invoiceLine.Vendor & ", bill Ref " & billRefNumber & " on " & dteStart.ToShortDateString, False)
                                                            LogEntry(logErrorFile, "WARNING - Bill is not created QuickBooks. Bill exists For Vendor " & invoiceLine.Vendor & ", bill Ref " & billRefNumber & " on " & dteStart.ToShortDateString, True)
                                                        Else
                                                            msg = "WARNING - Bill is not created: Vendor '" & invoiceLine.Vendor & "' is not in QuickBooks And could not be added."
                                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                            LogEntry(logFile, "WARNING - Bill is not created: Vendor " & invoiceLine.Vendor & " is not in QuickBooks And could not be added.", False)
                                                            LogEntry(logErrorFile, "WARNING - Bill is not created: Vendor " & invoiceLine.Vendor & " is not in QuickBooks And could not be added.", True)
                                                        End If
                                                    End If 'Add Bill
                                                Else
                                                    ' Without a ref no bill can be matched or built, so
                                                    ' this group's lines are dropped and the whole run
                                                    ' is marked invalid.
                                                    msg = "Bill Is Not created: Treez Data for Vendor '" & invoiceLine.Vendor & "' does Not have a Bill Ref (Treez External ID)"
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                    summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                    LogEntry(logFile, "Bill Is Not created: Treez Data for Vendor " & invoiceLine.Vendor & " on " & dteStart.ToShortDateString() & " does Not have a Bill Ref (Treez External ID)", False)
                                                    LogEntry(logErrorFile, "Bill Is Not created Treez Data for Vendor " & invoiceLine.Vendor & " on " & dteStart.ToShortDateString() & " does Not have a Bill Ref (Treez External ID)", True)
                                                    bValidBill = False
                                                    bProcessed = False
                                                End If

                                                ' These are recorded even when no bill was built.
                                                ' Following lines with the same raw vendor and ref
                                                ' then reach the bill Is Nothing test and are
                                                ' ignored, instead of repeating the lookup and the
                                                ' warning.
                                                previousBillRefNumber = billRefNumber
                                                previousVendorName = invoiceLine.Vendor
                                                previousItemName = Nothing
                                            End If

                                            ' Add bill
                                            If Not bill Is Nothing Then
                                                ' Expense lines are grouped by runs of the same
                                                ' ItemName, and a change of item attaches the
                                                ' current line to the bill. Example: items X, X, Y,
                                                ' X give three lines, X1+X2, then Y, then X4,
                                                ' because only consecutive names are merged.
                                                If Not previousItemName Is Nothing AndAlso previousItemName <> invoiceLine.ItemName Then
                                                    bill.LineExpenseList.Add(l_BillExpenseLine)
                                                    l_BillExpenseLine = Nothing
                                                End If

                                                ' A negative amount or excise marks the bill
                                                ' invalid, yet the value is still added to the line
                                                ' below. The whole bill is then dropped at the next
                                                ' flush because bProcessed is False.
                                                If invoiceLine.LineAmount < 0 Or invoiceLine.LineExciseTaxAmount < 0 Then

                                                    ' A value of exactly -1 in either field gets the
                                                    ' missing-data wording; any other negative value
                                                    ' gets the less-than-zero wording.
                                                    If invoiceLine.LineAmount = -1 Or invoiceLine.LineExciseTaxAmount = -1 Then
                                                        msg = "Treez amount is missing, open a ticket with Treez about the missing data."
                                                    Else
                                                        msg = "Treez amount is less than zero."
                                                    End If
                                                    ' The popup appears only when dialogs are shown
                                                    ' and ItemName is non-blank.
                                                    If Not hideGUI AndAlso Not String.IsNullOrEmpty(invoiceLine.ItemName.Trim) Then
                                                        MessageBox.Show(msg, "Amount Data Error", MessageBoxButtons.OK)
                                                    End If
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                    summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                    LogEntry(logFile, msg, False)
                                                    LogEntry(logErrorFile, msg, True)
                                                    bValidBill = False
                                                    bProcessed = False
                                                End If

                                                ' A new line starts at zero so the amounts below can
                                                ' be added with +=. Its account comes from the
                                                ' product cross-reference for this ItemName.
                                                If l_BillExpenseLine Is Nothing Then

                                                    l_BillExpenseLine = New QBSDKHelper.BillExpenseLine()
                                                    l_BillExpenseLine.Amount = 0
                                                    If Not String.IsNullOrEmpty(entity.QBClassID) Then
                                                        l_BillExpenseLine.ClassRef.ListID = entity.QBClassID
                                                    End If

                                                    'Add Billable Status = Not Billable
                                                    If Not String.IsNullOrEmpty(l_BillExpenseLine.CustomerRef.ListID) Or Not String.IsNullOrEmpty(l_BillExpenseLine.CustomerRef.FullName) Then
                                                        ' The billable status is set only when the line
                                                        ' carries a customer reference by ListID or by name.
                                                        l_BillExpenseLine.BillableStatus = "NotBillable"
                                                    End If

                                                    ' Item xref
                                                    Dim matchings = entity.ProductXref.Where(Function(b) b.TreezValue = invoiceLine.ItemName)
                                                    ' Exactly one product entry with this exact ItemName
                                                    ' is required. Zero or several leave the account
                                                    ' empty and clear both flags, and the logs say which
                                                    ' of the two cases occurred.
                                                    If matchings.Count = 1 Then
                                                        l_BillExpenseLine.AccountRef.ListID = matchings.Single().QBInventoryAssetListID
                                                    Else
                                                        msg = "Bill is not created Treez. Data for Vendor '" & invoiceLine.Vendor & "'. Inventory Asset for '" & invoiceLine.ItemName & "' is missing."
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                        LogEntry(logFile, "Bill is not created. Treez Data for Vendor " & invoiceLine.Vendor & " on " & dteStart.ToShortDateString(), False)
                                                        LogEntry(logErrorFile, "Bill is not created. Treez Data for Vendor " & invoiceLine.Vendor & " on " & dteStart.ToShortDateString(), True)
                                                        If matchings.Count = 0 Then
                                                            LogEntry(logFile, "Inventory Asset for '" & invoiceLine.ItemName & "' is missing.", False)
                                                            LogEntry(logErrorFile, "Inventory Asset for '" & invoiceLine.ItemName & "' is missing.", True)
                                                        Else
                                                            LogEntry(logFile, "Multiple Inventory Asset entries for '" & invoiceLine.ItemName & "'.", False)
                                                        End If
                                                        LogEntry(logFile, "Bill Not created. Treez Product Type '" & invoiceLine.ItemName & "' is mapped incorrectly.", False)
                                                        LogEntry(logErrorFile, "Bill Not created. Treez Product Type '" & invoiceLine.ItemName & "' is mapped incorrectly.", True)
                                                        bValidBill = False
                                                        bProcessed = False
                                                    End If
                                                    ' previousItemName is set only when a line is
                                                    ' started. It is the value the item-change test
                                                    ' above compares against.
                                                    previousItemName = invoiceLine.ItemName
                                                End If

                                                Dim dLineAmount As Decimal = invoiceLine.LineAmount
                                                Dim dLineExciseTaxAmount As Decimal = invoiceLine.LineExciseTaxAmount
                                                ' Each amount is rounded to cents, away from zero,
                                                ' before it is summed, so the line total is a sum of
                                                ' rounded values. Example: 10.005 rounds to 10.01
                                                ' and -2.345 to -2.35, and two lines of 0.005 add
                                                ' 0.02, not 0.01.
                                                l_BillExpenseLine.Amount += Math.Round(dLineAmount, 2, MidpointRounding.AwayFromZero)

                                                ' Excise tax into COGS account or as separate line
                                                If entity.ExciseInCOGS.HasValue AndAlso entity.ExciseInCOGS.Value = True Then
                                                    ' With ExciseInCOGS on, excise is folded into the
                                                    ' item line and so posts to that line's inventory
                                                    ' asset account.
                                                    l_BillExpenseLine.Amount += Math.Round(dLineExciseTaxAmount, 2, MidpointRounding.AwayFromZero)
                                                Else
                                                    ' Otherwise the excise waits in
                                                    ' dAccumCOGSExciseAmount until the bill is flushed,
                                                    ' then becomes one line on the excise COGS account.
                                                    dAccumCOGSExciseAmount += Math.Round(dLineExciseTaxAmount, 2, MidpointRounding.AwayFromZero)
                                                End If
                                            End If
                                        Else
                                            ' With mapping on, the unmapped or invalid vendor was
                                            ' already reported above, so this branch only clears
                                            ' the flags below.
                                            If entity.BillUseVendorMap.HasValue AndAlso entity.BillUseVendorMap.Value Then
                                            Else
                                                msg = "Treez adjusted vendor is blank (Starts with a "":""?). PO ID '" & invoiceLine.Vendor.Trim() & "' is not processed"
                                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                LogEntry(logFile, "Treez adjusted vendor is blank (Starts with "":""?). PO ID " & invoiceLine.Vendor.Trim() & " is not processed", False)
                                                LogEntry(logErrorFile, "Treez adjusted vendor is blank (Starts with "":""?). PO ID " & invoiceLine.Vendor.Trim() & " is not processed", True)
                                            End If
                                            ' Clearing bProcessed here also stops the pending bill
                                            ' from an earlier line from being sent at the next
                                            ' flush, although this line never joins it. Clearing
                                            ' bValidBill keeps BillLastProcessed where it is for
                                            ' the rest of the run.
                                            bValidBill = False
                                            bProcessed = False
                                        End If
                                    Else
                                        msg = "Treez distributor is blank. Item is not processed"
                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                        LogEntry(logFile, "Treez 'po_report' distributor is blank. Item is not processed", False)
                                        LogEntry(logErrorFile, "Treez 'po_report' distributor is blank. Item is not processed", True)
                                        ' As with a blank adjusted vendor, the pending bill is
                                        ' dropped at the next flush, and no later day in the run
                                        ' moves BillLastProcessed.
                                        bValidBill = False
                                        bProcessed = False
                                    End If
                                Next

                                'Process the last vendor bill
                                If Not bill Is Nothing And bProcessed Then

                                    ' The end-of-day flush repeats the mid-day one for the day's
                                    ' last bill, but attaches the open line even when its total is
                                    ' zero.
                                    If Not l_BillExpenseLine Is Nothing Then
                                        bill.LineExpenseList.Add(l_BillExpenseLine)
                                    End If

                                    ' The accumulated excise, when not zero, becomes the bill's
                                    ' last expense line, as in the mid-day flush.
                                    If dAccumCOGSExciseAmount <> 0 Then

                                        l_BillExpenseLine = New QBSDKHelper.BillExpenseLine

                                        l_BillExpenseLine.AccountRef.ListID = entity.QBBillExciseCOGSAccountID

                                        l_BillExpenseLine.Amount = dAccumCOGSExciseAmount
                                        If Not String.IsNullOrEmpty(entity.QBClassID) Then
                                            l_BillExpenseLine.ClassRef.ListID = entity.QBClassID
                                        End If

                                        bill.LineExpenseList.Add(l_BillExpenseLine)
                                    End If

                                    Try

                                        Dim vendorQuery As New QBSDKHelper.VendorQuery()
                                        ' Unlike the mid-day flush, this lookup uses
                                        ' vendorFullName, the vendor of the day's last line, and
                                        ' overwrites vendor. An exception here or in Add is
                                        ' reported and clears both flags.
                                        vendorQuery.FullNameList.Add(vendorFullName)
                                        vendor = vendorQuery.QuerySingle(qbconn, qbResponse)

                                        If String.IsNullOrEmpty(vendor.Name) Then   ' Bill not added
                                            msg = "Vendor '" & bill.VendorRef.FullName & "' is not in QuickBooks. Bill Ref '" & bill.RefNumber & "' is not added"
                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                            LogEntry(logFile, "Vendor " & bill.VendorRef.FullName & " is not in QuickBooks. Bill Ref " & bill.RefNumber & " is not added", False)
                                            LogEntry(logErrorFile, "Vendor " & bill.VendorRef.FullName & "is not in QuickBooks. Bill Ref " & bill.RefNumber & " is not added", True)
                                            bValidBill = False
                                            bProcessed = False
                                        Else
                                            ' Here too, a bill with no lines is reported as $0.00
                                            ' and is not sent.
                                            If (bill.LineItemList.Count > 0) Or (bill.LineExpenseList.Count > 0) Then
                                                bill.Add(qbconn, qbResponse)

                                                If qbResponse.isValidResponse Then
                                                    bAdded = True
                                                    ' bAdded set here, or by the mid-day flush, is what
                                                    ' lets this day move BillLastProcessed below.
                                                    msg = "Bill created. Vendor '" & bill.VendorRef.FullName & "', Bill Ref '" & previousBillRefNumber & "' for " & bill.AmountDue.Value.ToString("C2")
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                    LogEntry(logFile, "Bill created: Vendor " & bill.VendorRef.FullName & ", Bill Ref " & previousBillRefNumber & " on " & dteStart.ToShortDateString(), False)
                                                Else
                                                    msg = "Bill not added. QuickBooks SDK error while processing Bill Ref '" & previousBillRefNumber & "' for  Vendor '" & vendorFullName & "'. See logs for more information."
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                    summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString(), "Bills", dteStart, msg)
                                                    LogEntry(logFile, "Bill not added: QuickBooks SDK error while processing Bill Ref " & previousBillRefNumber & "for  Vendor " & vendorFullName & " on " & dteStart.ToShortDateString(), False)
                                                    LogEntry(logFile, "Error Code: " & qbResponse.StatusCode.ToString & ", Message: " & qbResponse.StatusMessage, False)
                                                    LogEntry(logErrorFile, "Bill not added: QuickBooks SDK error while processing Bill Ref " & previousBillRefNumber & "for  Vendor " & vendorFullName & " on " & dteStart.ToShortDateString(), True)
                                                    LogEntry(logErrorFile, "Error Code: " & qbResponse.StatusCode.ToString & ", Message: " & qbResponse.StatusMessage, True)
                                                End If
                                            Else
                                                msg = "Vendor '" & bill.VendorRef.FullName & "', Bill '" & bill.RefNumber & "' is not added in QuickBooks. The adjusted Bill Amount Is $0.00"
                                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                                LogEntry(logFile, "Vendor " & bill.VendorRef.FullName & ", bill " & bill.RefNumber & " on " & dteStart.ToShortDateString() & " is not added in QuickBooks. The adjusted Bill Amount Is $0.00", False)
                                                LogEntry(logErrorFile, "Vendor " & bill.VendorRef.FullName & ", bill " & bill.RefNumber & " on " & dteStart.ToShortDateString() & " is not added in QuickBooks. The adjusted Bill Amount Is $0.00", True)
                                            End If
                                        End If

                                    Catch ex As Exception
                                        ' An exception while sending the last bill is logged with
                                        ' any inner message, shown unless hideGUI is set, and
                                        ' marks the whole run invalid.
                                        msg = "QuickBooks SDK error while processing Bill for Vendor '" & previousVendorName & "'. See logs for more information "
                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                        LogEntry(logFile, "QuickBooks SDK error while processing " & entity.EntityName & " Bill for Vendor " & previousVendorName & " on " & dteStart.ToShortDateString(), False)
                                        LogEntry(logFile, "Error message: " & ex.Message, False)
                                        LogEntry(logErrorFile, "QuickBooks SDK error while processing " & entity.EntityName & " Bill for Vendor " & previousVendorName & " on " & dteStart.ToShortDateString(), True)
                                        LogEntry(logErrorFile, "Error message: " & ex.Message, True)
                                        If ex.InnerException IsNot Nothing Then
                                            If Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                                LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                                            End If
                                        End If
                                        bValidBill = False
                                        bProcessed = False
                                        If Not hideGUI Then
                                            MessageBox.Show(ex.Message)
                                        End If
                                    End Try

                                End If

                            Else
                                msg = "No PO's in Treez. Bills are not added."
                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                                LogEntry(logFile, "No PO's in Treez on " & dteStart.ToShortDateString() & ". Bills are not added.", False)
                            End If

                            'Update Last Process Date
                            If bAdded And bValidBill And Not (cbSelectDates.Checked And dtStartBills.Checked) Then    'Bill was added and not invalid

                                'Update bill start data after vendor runs
                                Dim matchingEntities = appSettings.TreezEntitySettings.Where(Function(x) x.EntityName = entity.EntityName)
                                ' BillLastProcessed moves to this day only when the day added at
                                ' least one bill, nothing in the run so far was invalid, and the
                                ' dates were not picked by hand. The stored entry must be unique
                                ' by EntityName. The file is saved at once, so progress from
                                ' earlier days is kept if a later day fails.
                                If matchingEntities.Count = 1 Then
                                    matchingEntities.Single().BillLastProcessed = dteStart
                                    ' Save
                                    strXMLAppSettingsFullFileName = Path.Combine(My.Settings.CommonDataFolder, My.Settings.SettingsXMLFileName)
                                    Try
                                        appSettings.Save(strXMLAppSettingsFullFileName)
                                        ' The label shows the new day only after the save
                                        ' succeeded.
                                        lblBillsProcessed.Text = dteStart.ToShortDateString()
                                        lblBillsProcessed.Refresh()
                                    Catch ex As Exception
                                        msg = "Exception while saving Last Process Date. See logs for more information."
                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", Nothing, msg)
                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", Nothing, msg)
                                        LogEntry(logErrorFile, "Exception while saving Last Process Date: " & ex.Message, True)
                                        If Not hideGUI Then
                                            MessageBox.Show("Error saving the updated Settings data", "Settings File Save Error", MessageBoxButtons.OK)
                                        End If
                                        If ex.InnerException IsNot Nothing Then
                                            If Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                                LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                                            End If
                                        End If
                                    End Try
                                End If
                            End If

                        Catch ex As Exception
                            ' A day's failure goes to the summary and error lists. The message
                            ' below still records the day as completed, and the loop moves on.
                            msg = "Exception while processing Bills on " & dteStart.ToShortDateString() & ". See logs for more information"
                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                            LogEntry(logErrorFile, "Exception while processing Bills on " & dteStart.ToShortDateString() & ": " & ex.Message, True)
                            If ex.InnerException IsNot Nothing Then
                                If Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                    LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                                End If
                            End If
                        End Try

                        msg = "Bills processing completed for " & dteStart.ToShortDateString()
                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", dteStart, msg)
                        LogEntry(logFile, entity.EntityName & " Bills processing completed for " & dteStart.ToShortDateString(), False)

                        ' The loop advances by whole days. Any time of day carried by dteStart
                        ' stays, which does no harm because the loop test uses .Date.
                        dteStart = dteStart.AddDays(1)

                    End While

                    ' After the last day, the Treez vendors that mapping could not resolve are
                    ' listed once each in a single popup, unless hideGUI is set.
                    If vendorNames.Count > 0 Then
                        msg = "Vendor Mapping is enabled and one or more QB Vendors are not mapped to Treez Vendor or are invalid." & vbLf & vbLf &
                            "Update the mapping settings and reprocess Bills." & vbLf
                        For Each Value As String In vendorNames
                            msg &= vbLf & Value
                        Next

                        If Not hideGUI Then
                            MessageBox.Show(msg, "Unmapped Vendors", MessageBoxButtons.OK)
                        End If
                    End If

                End If
            End If

            ' This point is reached after every run that did not throw outside the per-day
            ' handler, including an entity with no company file and a failed connection check, so
            ' completion is logged in those cases too.
            lblStatus.Text = ""
            lblStatus.Refresh()

            LogEntry(logFile, "-- Bills Processing is completed --", False)

        Catch ex As Exception
            ' Catches what falls outside the per-day handler, such as failures in the connection
            ' check, the check-in call or the final popup. The store ID is read again here with
            ' .Value.
            msg = "Exception while processing Bills. See logs for more information."
            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", Nothing, msg)
            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", Nothing, msg)
            LogEntry(logErrorFile, "Exception while processing Bills: " & ex.Message, True)
            If Not hideGUI Then
                MessageBox.Show("Error processing Bills:" & vbLf & vbLf & ex.Message)
            End If
            If ex.InnerException IsNot Nothing Then
                If Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                    LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                End If
            End If
        End Try

    End Sub
#End Region

End Class

' Imports Treez vendor credits into QuickBooks for one entity, one day at a time, over an
' inclusive day range taken from the form's date pickers or from the day after the entity's saved
' last-processed date. Each day's Treez rows are read in order. Each row's vendor is resolved
' through the vendor map, a name lookup or a vendor add, and consecutive rows with the same vendor
' and credit number are summed into one QuickBooks vendor credit with expense lines per run of
' item names plus an optional excise line. A group's credit is written when the next group begins
' and after the day's last row. In automatic mode, a clean day that wrote a credit becomes the
' saved last-processed date.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports APIHelper
Imports ExcelHelper
Imports QBSDKHelperV2
Imports Treez_3_API_Helper

Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "Process Functions"

#Region "Vendor Credits Processing"

    ''' <summary>
    ''' processing Vendors Credits
    ''' </summary>
    Private Sub ProcessVendorCredits(entity As TreezToQBClassHelper.TreezEntity)
        'Summary
        dgvSummary.Visible = False
        ' Both summary controls are hidden while this run adds to summaryList, and nothing in this
        ' method makes them visible again.
        lblProcessSummary.Visible = False

        ' The credit being built for the current group. Nothing means the group has no header.
        ' That is the case before the day's first group, after a matching credit was found in
        ' QuickBooks, after a missing credit number or vendor, and after a group change that
        ' reported manual or revert credits. Rows of such a group add no lines.
        Dim VendorCredit As QBSDKHelperV2.QBSDKHelper.VendorCredit = Nothing
        ' The line that sums consecutive rows with one item name. It joins VendorCredit when the
        ' item name changes, and at a group's end only when its amount is not zero.
        Dim ExpenseLine As QBSDKHelperV2.QBSDKHelper.VendorCreditExpenseLine = Nothing

        ' Distinct trimmed Treez vendor names whose map entry has no QuickBooks ListID, or points
        ' to a vendor that QuickBooks does not return. It is filled across all days and listed in
        ' one message box after the last day.
        Dim vendorErrorList As New List(Of String)

        ' The day being processed. It moves forward one day at the end of each pass of the day
        ' loop, and only its Date part is compared.
        Dim VendorCreditProcessDate As Date
        ' Inclusive last day. When it is earlier than the start day the day loop never runs, so
        ' nothing is fetched, written or saved.
        Dim VendorCreditLastProcessDate As Date
        ' Holds the result of the latest vendor query or add. An instance whose Name is empty
        ' stands for not found or not added, and the header step builds no credit while it is
        ' empty. When the name lookup is skipped for a row, this keeps the earlier row's vendor.
        Dim Vendor As New QBSDKHelperV2.QBSDKHelper.Vendor
        ' Map entry for the current row's trimmed Treez vendor, either found in entity.VendorXref
        ' or newly added to it.
        Dim TreezXref As TreezToQBClassHelper.TreezXref

        ' CurrVendorName and QBVendorCreditNumber together form the key of the credit group
        ' being built. They are part of the per-day reset.
        Dim CurrVendorName As String = ""
        ' The QuickBooks name used for the current row: the adjusted Treez name, or the mapped
        ' vendor's name when the vendor map is on. An empty value sends the row to the
        ' blank-vendor branch, which skips it and flags an error.
        Dim QBVendorFullName As String = ""
        ' Trimmed Treez vendor of the latest row that reached the amount steps. It names the
        ' vendor in the manual and revert credit messages.
        Dim vendorKey As String = ""
        ' Credit number derived from each row. Depending on BillTreezPORefNum it is the Treez PO
        ' number or the Vendor Invoice, and it serves both as part of the group key and as the
        ' QuickBooks ref number.
        Dim TreezVendorCreditNumber As String = Nothing
        ' The other of the two Treez identifiers, or empty when the Vendor Invoice is missing. It
        ' only ends up in the memo.
        Dim TreezVendorCreditInternalID As String = Nothing
        ' Credit number of the group being built. It is Nothing at the start of each day, so the
        ' day's first row always opens a group, and it changes only after the header step of a new
        ' group.
        Dim QBVendorCreditNumber As String = Nothing
        ' Item name of the expense line being summed. It is set to Nothing at each group change,
        ' so a new group never continues the previous group's item run.
        Dim CurrProduct As String = Nothing
        ' Memo text for credit numbers longer than 20 characters. Only the last 20 characters of
        ' such a number fit in the ref, so the memo keeps the full value.
        Dim SummaryMemo As String

        ' True while the pending credit may be written. Errors clear it, and it is set True again
        ' at each group change and at each new day, so an error drops only the credit in progress
        ' when it happened.
        Dim process As Boolean = True
        ' Set when a credit is written on the current day, and cleared at the start of each day.
        ' The last-processed date moves only when it is set.
        Dim vendorCreditCreated As Boolean = False
        ' Cleared by a blank vendor, an unmapped or missing mapped vendor, a missing credit
        ' number, a vendor not found before a write, a failed lookup of an existing credit, or a
        ' write exception. A failed vendor add, an SDK rejection of a credit, a settings save
        ' failure and a per-day exception leave it as it is.
        Dim entityOK As Boolean = True
        ' Sum of the group's rounded excise tax when excise is not kept in COGS. At the group's
        ' end it becomes one extra line on the excise COGS account. Example: rows with excise 1.25
        ' and 2.10 give one excise line of 3.35.
        Dim ExciseAmount As Decimal = 0
        ' Manual credit total of the rows since the last group change. It is only reported in
        ' messages and is never posted to QuickBooks.
        Dim ManualCreditAmount As Decimal = 0
        Dim PurchaseLineAmount As Decimal = 0
        ' Revert credit total, kept, reset and reported the same way as the manual credit total.
        Dim RevertCreditAmount As Decimal = 0
        Dim ExciseLineAmount As Decimal = 0

        ' Multi-line description of manual and revert credits. Whether it is empty decides which
        ' reset branch runs at a group change. The text itself is not put on any credit.
        Dim manualMemo As String = ""
        ' One-line form of the same description, written to the summary and the log.
        Dim manualSummaryMemo As String = ""

        'set the process date range
        If cbSelectDates.Checked And dtStartVendorCredits.Checked Then
            ' With dates selected, the chosen start day is used and the entity's saved
            ' last-processed date is ignored.
            VendorCreditProcessDate = dtStartVendorCredits.Value.Date
            If dtEndVendorCredits.Checked Then
                ' An end day is used only when its picker is checked.
                VendorCreditLastProcessDate = dtEndVendorCredits.Value.Date
            Else
                ' Without an end day, the run covers the start day alone.
                VendorCreditLastProcessDate = VendorCreditProcessDate
            End If
        Else
            ' Automatic runs start the day after the saved date. Example: a saved date of the 10th
            ' gives a first day of the 11th.
            VendorCreditProcessDate = entity.BillCreditLastProcessed.AddDays(1)
            ' A visible process-through picker sets the last day, and the entity's buffer is then
            ' not used.
            If dtProcessThruDate.Visible Then
                VendorCreditLastProcessDate = dtProcessThruDate.Value.Date
            Else
                Dim processBuffer As Integer = 0
                If entity.ProcessBuffer.HasValue Then processBuffer = entity.ProcessBuffer.Value
                ' Otherwise the last day lies one day plus the buffer before now. Example: with a
                ' buffer of 2 and now on the 15th, the last day is the 12th. The time of day is
                ' kept, but the loop compares dates only.
                VendorCreditLastProcessDate = Now.AddDays(-1 - processBuffer)
            End If
        End If

        ' The start message repeats the selected-dates test so its wording matches the range built
        ' above.
        If cbSelectDates.Checked And dtStartVendorCredits.Checked Then
            If dtEndVendorCredits.Checked Then
                msg = String.Concat("Processing selected dates ", VendorCreditProcessDate.ToShortDateString, " through ", VendorCreditLastProcessDate.ToShortDateString)
            Else
                ' For a single selected day, start and end are the same, so either date prints the
                ' same text.
                msg = String.Concat("Processing selected date ", VendorCreditLastProcessDate.ToShortDateString)
            End If
        Else
            ' An automatic range of one day is reported as a single date.
            If VendorCreditProcessDate.Date = VendorCreditLastProcessDate.Date Then
                msg = String.Concat("Processing date ", VendorCreditLastProcessDate.ToShortDateString)
            Else
                msg = String.Concat("Processing dates ", VendorCreditProcessDate.ToShortDateString, " through ", VendorCreditLastProcessDate.ToShortDateString)
            End If
        End If
        ' Every summary row reads TreezAPIStoreID.Value, so the entity must have a store ID.
        ' Without one, Nullable.Value throws here, before the Try below, and the exception leaves
        ' this method.
        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
        CommonMethod.LogEntry(logFile, msg, False)

        ' This Try catches what the per-day Try does not: the connection check, the check-in, the
        ' day loop's own statements and the unmapped-vendor message.
        Try
            ' An entity without a QuickBooks file skips all processing. Only the status label is
            ' cleared and the completion line is logged.
            If Not String.IsNullOrEmpty(entity.QBFullFileName) Then
                'make sure the file connection is still open
                If qbconn.isValidQBConnection(connInfo) = False Then
                    lblQBFileStatus.ForeColor = Color.Red
                    lblQBFileStatus.Text = "Not connected to QuickBooks"
                    lblQBFileStatus.Refresh()
                Else

                    ' The check-in runs once per call, before the first day. It sets checkedIn
                    ' only when the call returns True, and its result does not stop processing.
                    If entity.TreezAPIStoreID.HasValue Then
                        'API Check-In
                        Dim checkInData As String = String.Concat("Store ID - ", entity.TreezAPIStoreID.Value.ToString)
                        If CheckinModule.GeneralProductActivity(checkInData, "42", isTestWebAPI, My.Settings.ZALROVIOUserName, webServiceDomain) Then checkedIn = True
                    End If

                    ' Each pass handles one calendar day. Per-day state and the Treez client are
                    ' rebuilt inside the pass.
                    While VendorCreditProcessDate.Date <= VendorCreditLastProcessDate.Date
                        'processing for a bill credit date
                        msg = String.Concat("Processing ", entity.EntityName, " Vendor Credits for ", VendorCreditProcessDate.ToShortDateString)
                        ' Each day gets its own start row in the summary, under the day's date.
                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate,
                                        msg)
                        CommonMethod.LogEntry(logFile, String.Concat("Processing ", entity.EntityName, " Vendor Credits for ", VendorCreditProcessDate.ToShortDateString), False)
                        lblStatus.Text = String.Concat("Processing ", entity.EntityName, " Vendor Credits for ", VendorCreditProcessDate.ToShortDateString)
                        lblStatus.Refresh()

                        ' Per-day state is cleared so that amounts and a pending credit never
                        ' cross into the next day, and the day's first row always starts a group.
                        CurrVendorName = ""
                        QBVendorCreditNumber = Nothing
                        VendorCredit = Nothing
                        ExpenseLine = Nothing
                        ExciseAmount = 0
                        ManualCreditAmount = 0
                        RevertCreditAmount = 0
                        process = True
                        vendorCreditCreated = False

                        'get Treez vendor credit data
                        Try
                            Dim useTreezLocation As String = demoLocation
                            If String.IsNullOrEmpty(useTreezLocation) Then useTreezLocation = entity.TreezLocation

                            ' A new Treez client is created for each day and stored in the form's
                            ' TreezAPI field.
                            TreezAPI = New Treez_3_API_Helper.TreezAPI(isTreez3Sandbox, webServiceDomain)
                            ' Rows for one store and one day. The grouping below depends on the
                            ' order in which they come back.
                            Dim allVendorCredits As List(Of Treez_3_API_Helper.TreezAPI.Invoice) =
                                TreezAPI.GetVendorCredits(entity.TreezAPIStoreID.Value, VendorCreditProcessDate)

                            ' With no rows the day writes nothing, so vendorCreditCreated stays
                            ' False and the saved date does not move.
                            If allVendorCredits.Count > 0 Then
                                ' Each row is handled fully before the next one: vendor
                                ' resolution, amount sums, a possible group change that writes the
                                ' previous credit and builds a new header, and then the row's line
                                ' amounts.
                                For Each treezVendorCredit In allVendorCredits
                                    ' A row whose trimmed vendor is empty adds no amounts and
                                    ' leaves the group key as it was. Clearing process drops the
                                    ' credit in progress.
                                    If String.IsNullOrEmpty(treezVendorCredit.Vendor.Trim) Then
                                        msg = "Treez 'po_returns' vendor is blank. Item is not processed"
                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                        CommonMethod.LogEntry(logFile, "Treez 'po_returns' vendor is blank. Item is not processed", False)
                                        CommonMethod.LogEntry(logErrorFile, "Treez 'po_returns' vendor is blank. Item is not processed", True)

                                        entityOK = False
                                        process = False
                                    Else
                                        'check if the Vendor Xref exists, if not add it
                                        If entity.VendorXref Is Nothing Then entity.VendorXref = New List(Of TreezToQBClassHelper.TreezXref)

                                        ' Case-sensitive exact match on the trimmed Treez vendor
                                        ' name.
                                        TreezXref = entity.VendorXref.Find(Function(t) t.TreezValue = treezVendorCredit.Vendor.Trim)
                                        If TreezXref Is Nothing Then
                                            ' A new entry has a Treez value but no QuickBooks
                                            ' ListID, so with the vendor map on, this row is
                                            ' reported as unmapped below.
                                            TreezXref = New TreezToQBClassHelper.TreezXref
                                            TreezXref.TreezValue = treezVendorCredit.Vendor.Trim
                                            entity.VendorXref.Add(TreezXref)
                                            ' After each addition the list is kept ordered by
                                            ' Treez value, ignoring case.
                                            entity.VendorXref.Sort(Function(x, y) x.TreezValue.ToUpper.CompareTo(y.TreezValue.ToUpper))

                                            'update the vendor xref in app settings
                                            Dim useEntity = appSettings.TreezEntitySettings.
                                            Where(Function(t) t.DeactiveDate Is Nothing AndAlso
                                                      t.EntityName = entity.EntityName AndAlso
                                                      t.TreezAPIStoreID = entity.TreezAPIStoreID AndAlso
                                                      Not String.IsNullOrEmpty(t.QBFullFileName))
                                            ' Exactly one active settings entity with the same
                                            ' name, the same store ID and a QuickBooks file must
                                            ' match. Otherwise the new entry stays only on the
                                            ' in-memory entity and nothing is saved. VendorXref is
                                            ' a List, so the assignment makes both hold the same
                                            ' list.
                                            If useEntity.Count = 1 Then
                                                useEntity.Single.VendorXref = entity.VendorXref
                                                'save the xml
                                                strXMLAppSettingsFullFileName = System.IO.Path.Combine(My.Settings.CommonDataFolder, My.Settings.SettingsXMLFileName)
                                                Try
                                                    ' A save failure is reported and logged, but
                                                    ' processing of the row goes on with the in-memory
                                                    ' mapping.
                                                    appSettings.Save(strXMLAppSettingsFullFileName)
                                                Catch ex As Exception
                                                    'Set the Error Message
                                                    msg = "Exception while saving updating Vendor Map settings. See logs for more information."
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", Nothing, msg)
                                                    summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Bills", Nothing, msg)
                                                    CommonMethod.LogEntry(logErrorFile, String.Concat("Exception while updating Vendor Map settings: ", ex.Message), True)
                                                    If hideGUI = False Then
                                                        MessageBox.Show("Error saving the updated Vendor Map settings", "Settings File Save Error")
                                                    End If

                                                    'see if an inner exception
                                                    If Not ex.InnerException Is Nothing Then
                                                        If Not String.IsNullOrEmpty(ex.InnerException.Message) Then CommonMethod.LogEntry(logErrorFile, String.Concat(vbTab, "Inner Exception: ", ex.InnerException.Message), True)
                                                    End If
                                                End Try
                                            Else
                                                'should never get here
                                            End If
                                        End If

                                        'adjust vendor name if needed
                                        QBVendorFullName = AdjustVendorName(treezVendorCredit.Vendor.Trim)

                                        'if vendor mapping is used, check if a valid QB Vendor is mapped
                                        'VendorXref is to get a valid QB Vendor. Vendor Choice or adjusted vendor name is to get Class, Bill AP Account, etc.
                                        If entity.BillUseVendorMap.HasValue AndAlso entity.BillUseVendorMap.Value Then
                                            'use the QB Vendor mapped to the Treez Vendor
                                            If String.IsNullOrEmpty(TreezXref.QBListID) Then
                                                ' Find returns Nothing when the name is absent, so
                                                ' each vendor name is listed only once.
                                                Dim found = vendorErrorList.Find(Function(t) t = treezVendorCredit.Vendor.Trim)
                                                If found Is Nothing Then vendorErrorList.Add(treezVendorCredit.Vendor.Trim)
                                                msg = String.Concat("Vendor Mapping is enabled and a QB Vendor is not mapped to Treez Vendor '", treezVendorCredit.Vendor.Trim, "'. Update the mapping settings and reprocess Vendor Credits.")
                                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                CommonMethod.LogEntry(logFile, String.Concat(entity.EntityName, " Vendor Mapping is enabled and a QB Vendor is not mapped to Treez Vendor '", treezVendorCredit.Vendor.Trim, "'. Update the mapping settings and reprocess Vendor Credits."), False)
                                                ' An empty name sends this row to the blank-vendor
                                                ' branch at the end of the row handling. That branch
                                                ' also flags an error and clears process.
                                                QBVendorFullName = ""
                                            Else
                                                'check that there is a Vendor in QB
                                                Dim vq As New QBSDKHelper.VendorQuery
                                                vq.ListIDList.Add(TreezXref.QBListID)
                                                ' Looks the vendor up by the mapped ListID. An empty
                                                ' Name on the result is read as not found.
                                                Vendor = vq.QuerySingle(qbconn, qbResponse)

                                                If String.IsNullOrEmpty(Vendor.Name) Then
                                                    Dim found = vendorErrorList.Find(Function(t) t = treezVendorCredit.Vendor.Trim)
                                                    If found Is Nothing Then vendorErrorList.Add(treezVendorCredit.Vendor.Trim)
                                                    msg = String.Concat("The QB Vendor mapped to Treez Vendor '", treezVendorCredit.Vendor.Trim, "' is not in QuickBooks. Update the mapping settings and reprocess Vendor Credits.")
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                    CommonMethod.LogEntry(logFile, String.Concat(entity.EntityName, " The QB Vendor mapped to Treez Vendor '", treezVendorCredit.Vendor.Trim, "' is not in QuickBooks. Update the mapping settings and reprocess Vendor Credits."), False)
                                                    QBVendorFullName = ""
                                                Else
                                                    'use the QB Vendor mapped to the Treez Vendor
                                                    QBVendorFullName = Vendor.Name
                                                    ' The mapping is reported only when the names differ
                                                    ' when case is ignored.
                                                    If treezVendorCredit.Vendor.Trim.ToUpper <> QBVendorFullName.ToUpper Then
                                                        msg = String.Concat("Treez Vendor '", treezVendorCredit.Vendor.Trim, "' is mapped to QB Vendor '", QBVendorFullName, "'")
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                        CommonMethod.LogEntry(logFile, String.Concat(entity.EntityName, " ", msg), False)
                                                    End If
                                                End If
                                            End If
                                        End If

                                        If Not String.IsNullOrEmpty(QBVendorFullName) Then
                                            ' CurrVendorName holds the trimmed Treez name of the
                                            ' current group, not the QuickBooks name, so this
                                            ' lookup is skipped only when the two are equal.
                                            ' Example: a Treez vendor Acme mapped to Acme Inc
                                            ' never matches, so every such row is looked up again.
                                            If CurrVendorName <> QBVendorFullName Then
                                                'does this vendor exists in QB - exists and mapped, or exists and added
                                                Dim vq As New QBSDKHelper.VendorQuery
                                                vq.FullNameList.Add(QBVendorFullName)
                                                ' The looked-up vendor replaces Vendor. Its Name is
                                                ' what the header step puts on a new credit.
                                                Vendor = vq.QuerySingle(qbconn, qbResponse)
                                                ' When the lookup by QBVendorFullName (adjusted or
                                                ' mapped) finds nothing, a vendor is added under it.
                                                If String.IsNullOrEmpty(Vendor.Name) Then
                                                    ' The message names both forms when the QuickBooks
                                                    ' name differs from the Treez name.
                                                    If treezVendorCredit.Vendor.Trim <> QBVendorFullName Then
                                                        msg = String.Concat("Full Treez Vendor '", treezVendorCredit.Vendor.Trim, "' is not in QuickBooks. Vendor will be added as '", QBVendorFullName, "'.")
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                        CommonMethod.LogEntry(logFile, String.Concat(entity.EntityName, " Full Treez Vendor '", treezVendorCredit.Vendor.Trim, "' is not in QuickBooks. Vendor will be added as '", QBVendorFullName, "'."), False)
                                                    Else
                                                        msg = String.Concat("Vendor '", QBVendorFullName, "' is not in QuickBooks. Vendor will be added.")
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                        CommonMethod.LogEntry(logFile, String.Concat(entity.EntityName, " Vendor '", QBVendorFullName, "' is not in QuickBooks. Vendor will be added."), False)
                                                    End If

                                                    Vendor = New QBSDKHelperV2.QBSDKHelper.Vendor
                                                    Vendor.Name = QBVendorFullName
                                                    ' The new vendor gets the QuickBooks name and is
                                                    ' active. No other fields are filled here.
                                                    Vendor.IsActive = True
                                                    'add the full treez vendor name to the QB Vendor
                                                    If treezVendorCredit.Vendor.Trim <> QBVendorFullName Then
                                                        ' When the name was changed, the full Treez name is
                                                        ' kept in a note on the new vendor.
                                                        Dim vanote As New QBSDKHelper.QBAdditionalNote
                                                        vanote.Note = String.Concat("Full Treez Vendor Name: ", treezVendorCredit.Vendor.Trim)
                                                        Vendor.AdditionalNotesList.Add(vanote)
                                                    End If

                                                    Try
                                                        Vendor.Add(qbconn, qbResponse)
                                                        ' Success is judged only by isValidResponse. On
                                                        ' success Vendor keeps the name just set, so a
                                                        ' credit can be built for it.
                                                        If qbResponse.isValidResponse Then
                                                            msg = String.Concat("Vendor '", QBVendorFullName, "' successfully added in QuickBooks.")
                                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                            CommonMethod.LogEntry(logFile, String.Concat(entity.EntityName, " Vendor '", QBVendorFullName, "' successfully added in QuickBooks."), False)
                                                        Else
                                                            ' A rejected add leaves Vendor with no name, so no
                                                            ' header is built for this group. entityOK and
                                                            ' process are not cleared.
                                                            Vendor = New QBSDKHelperV2.QBSDKHelper.Vendor
                                                            msg = String.Concat("Vendor not added. QuickBooks SDK error while processing Vendor '", QBVendorFullName, "'. See logs for more information.")
                                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                            CommonMethod.LogEntry(logFile, String.Concat("Vendor not added: QuickBooks SDK error while processing ", entity.EntityName, ", Vendor ", QBVendorFullName), False)
                                                            CommonMethod.LogEntry(logFile, String.Concat("Error Code: ", qbResponse.StatusCode.ToString, ", Message: ", qbResponse.StatusMessage), False)
                                                            CommonMethod.LogEntry(logErrorFile, String.Concat("Vendor not added: QuickBooks SDK error while processing ", entity.EntityName, ", Vendor ", QBVendorFullName), True)
                                                            CommonMethod.LogEntry(logErrorFile, String.Concat("Error Code: ", qbResponse.StatusCode.ToString, ", Message: ", qbResponse.StatusMessage), True)
                                                        End If
                                                    Catch ex As Exception
                                                        ' An exception is handled like a rejected add:
                                                        ' Vendor is left empty and the group gets no header.
                                                        Vendor = New QBSDKHelperV2.QBSDKHelper.Vendor
                                                        msg = String.Concat("Vendor not added. Exception error while processing Vendor '", QBVendorFullName, "'. See logs for more information.")
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                        CommonMethod.LogEntry(logFile, String.Concat("Vendor not added: Exception error while processing ", entity.EntityName, ", Vendor ", QBVendorFullName), False)
                                                        CommonMethod.LogEntry(logFile, String.Concat("Error message: ", ex.Message), False)
                                                        CommonMethod.LogEntry(logErrorFile, String.Concat("Vendor not added: Exception error while processing ", entity.EntityName, ", Vendor ", QBVendorFullName), True)
                                                        CommonMethod.LogEntry(logErrorFile, String.Concat("Error message: ", ex.Message), True)
                                                        If hideGUI = False Then MessageBox.Show(String.Concat("Error adding Vendor:", vbLf, vbLf, ex.Message))

                                                        If Not ex.InnerException Is Nothing Then
                                                            If Not String.IsNullOrEmpty(ex.InnerException.Message) Then CommonMethod.LogEntry(logErrorFile, String.Concat(vbTab, "Inner Exception: ", ex.InnerException.Message), True)
                                                        End If
                                                    End Try
                                                End If
                                            End If


                                            'adjust Manual and/or Revert Credits
                                            ManualCreditAmount += treezVendorCredit.ManualCredit
                                            ' These sums grow before the group-change test. At a
                                            ' group change they therefore hold the earlier rows
                                            ' plus this row, and the block below reports them and
                                            ' then sets them to zero.
                                            RevertCreditAmount += treezVendorCredit.RevertCredit

                                            'get the QB credit ref number
                                            'additional logic to get the Treez Invoice or Internal ID if adding additional info from Treez
                                            '(A) Vendor Credit Ref: Append Vendor Invoice, just Vendor Invoice or just Internal ID
                                            '(B) Memo: append Internal ID if exists
                                            'add the treez external id to the memo
                                            vendorKey = treezVendorCredit.Vendor.Trim

                                            ' BillTreezPORefNum is read with .Value and must have
                                            ' a value. When it is True, the PO number is the
                                            ' credit number and the Vendor Invoice is the internal
                                            ' ID. Example: PO P-17 and invoice V-9 give number
                                            ' P-17 and internal ID V-9.
                                            If entity.BillTreezPORefNum.Value Then
                                                TreezVendorCreditNumber = treezVendorCredit.TreezPO              'Credit Number (Treez po#)
                                                TreezVendorCreditInternalID = treezVendorCredit.VendorInvoice        'Vendor Invoice is Vendor Credit Internal ID
                                            Else
                                                ' Otherwise the Vendor Invoice is preferred as the
                                                ' number, with the PO as internal ID. A missing
                                                ' invoice falls back to the PO, and the internal ID
                                                ' is then empty.
                                                If String.IsNullOrEmpty(treezVendorCredit.VendorInvoice) Then
                                                    TreezVendorCreditNumber = treezVendorCredit.TreezPO              'Credit Number (Treez po#)
                                                    msg = String.Concat("Vendor Invoice (Treez External ID) is not provided. Using Treez 'po_number' ", TreezVendorCreditNumber, " as the Vendor Credit Ref Number")
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                    CommonMethod.LogEntry(logFile, String.Concat("Vendor Invoice (Treez External ID) is not provided. Using Treez 'po_number' ", TreezVendorCreditNumber, " as the Vendor Credit Ref Number"), False)
                                                    TreezVendorCreditInternalID = ""
                                                Else
                                                    ' Example: PO P-17 and invoice V-9 give number V-9
                                                    ' and internal ID P-17.
                                                    TreezVendorCreditNumber = treezVendorCredit.VendorInvoice        'Vendor Invoice is Credit Number
                                                    TreezVendorCreditInternalID = treezVendorCredit.TreezPO          'Credit Number (Treez po#) is Vendor Credit Internal ID
                                                End If

                                            End If

                                            'Vendor Selection
                                            '     Add Vendor Credit to existing Vendor, new Vendor Credit is Treez vendor is not equal to current Vendor Credit vendor
                                            '     Add Vendor Credit to existing Vendor, new Vendor Credit is Vendor Credit number is not equal to current Vendor Credit vendor
                                            '     Create Vendor Credit Header, current Vendor Credit is blank (start) or new Vendor Credit
                                            '             SO saving totals, going to next Vendor Credit, OR have processed the last invoice

                                            If String.IsNullOrEmpty(CurrVendorName) Or CurrVendorName <> treezVendorCredit.Vendor.Trim Or (QBVendorCreditNumber Is Nothing OrElse QBVendorCreditNumber <> TreezVendorCreditNumber) Then
                                                ' This block runs on a group change: the first row,
                                                ' a trimmed vendor that differs from the group's
                                                ' vendor, or a credit number that differs from the
                                                ' group's number. Rows of one credit must arrive
                                                ' next to each other, or a returning vendor and
                                                ' number start a second group. The credit being
                                                ' built is written only while process is true. A
                                                ' failed lookup of an existing credit, a blank
                                                ' vendor, a missing ref, a vendor not found in
                                                ' QuickBooks or a write exception since the header
                                                ' was built drops that whole credit.
                                                If Not VendorCredit Is Nothing And process Then
                                                    ' Amount is nullable and read with .Value. A line
                                                    ' whose total is zero is left out.
                                                    If Not ExpenseLine Is Nothing AndAlso ExpenseLine.Amount.Value <> 0 Then VendorCredit.LineExpenseList.Add(ExpenseLine)                                           'add the last line item

                                                    'process the excise amount if any
                                                    If ExciseAmount <> 0 Then
                                                        ' Excise that is not kept in COGS becomes one line
                                                        ' on the excise COGS account, with the entity class
                                                        ' when one is set.
                                                        ExpenseLine = New QBSDKHelperV2.QBSDKHelper.VendorCreditExpenseLine
                                                        ExpenseLine.AccountRef.ListID = entity.QBBillExciseCOGSAccountID
                                                        ExpenseLine.Amount = ExciseAmount
                                                        If Not String.IsNullOrEmpty(entity.QBClassID) Then ExpenseLine.ClassRef.ListID = entity.QBClassID
                                                        VendorCredit.LineExpenseList.Add(ExpenseLine)
                                                    End If

                                                    'write Vendor Credit
                                                    Try
                                                        ' The credit's own vendor is looked up again just
                                                        ' before writing, and a vendor not found keeps the
                                                        ' credit out and flags the run. Vendor keeps the new
                                                        ' row's vendor for the header step of the new group.
                                                        Dim vq As New QBSDKHelper.VendorQuery
                                                        vq.FullNameList.Add(VendorCredit.VendorRef.FullName)
                                                        If String.IsNullOrEmpty(vq.QuerySingle(qbconn, qbResponse).Name) Then
                                                            'if vendor does not exists - do not add the Vendor Credit
                                                            msg = String.Concat("Vendor '", VendorCredit.VendorRef.FullName, "' is not in QuickBooks. Credit Ref '", VendorCredit.RefNumber, "' is not added")
                                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                            CommonMethod.LogEntry(logFile, String.Concat("Vendor ", VendorCredit.VendorRef.FullName, " is not in QuickBooks. Credit Ref ", VendorCredit.RefNumber, " is not added"), False)
                                                            CommonMethod.LogEntry(logErrorFile, String.Concat("Vendor ", VendorCredit.VendorRef.FullName, "is not in QuickBooks. Credit Ref ", VendorCredit.RefNumber, " is not added"), True)

                                                            ' Flags the run. process is set back to True for the
                                                            ' new group further down this block, so the effect
                                                            ' that lasts is the cleared entityOK.
                                                            entityOK = False
                                                            process = False
                                                        Else
                                                            ' A credit with no lines at all is reported instead
                                                            ' of written.
                                                            If VendorCredit.LineItemList.Count > 0 Or VendorCredit.LineExpenseList.Count > 0 Then
                                                                VendorCredit.Add(qbconn, qbResponse)
                                                                If qbResponse.isValidResponse Then

                                                                    ' One written credit is enough for the day to
                                                                    ' qualify for the date save.
                                                                    vendorCreditCreated = True
                                                                    ' CreditAmount is read with .Value after the add.
                                                                    msg = String.Concat("Vendor Credit created. Vendor '", VendorCredit.VendorRef.FullName, "', Vendor Credit Ref '", QBVendorCreditNumber, "' for ", VendorCredit.CreditAmount.Value.ToString("C2"))
                                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                                    CommonMethod.LogEntry(logFile, String.Concat("Vendor Credit created: Vendor ", VendorCredit.VendorRef.FullName, ", Vendor Credit Ref ", QBVendorCreditNumber, " on ", VendorCreditProcessDate.ToShortDateString), False)
                                                                Else
                                                                    ' An SDK rejection is reported as an error but
                                                                    ' leaves entityOK and process as they were.
                                                                    msg = String.Concat("Vendor Credit not added. QuickBooks SDK error while processing Vendor Credit Ref '", QBVendorCreditNumber, "' for  Vendor '", QBVendorFullName, "'. See logs for more information.")
                                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                                    summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                                    CommonMethod.LogEntry(logFile, String.Concat("Vendor Credit not added: QuickBooks SDK error while processing Vendor Credit Ref ", QBVendorCreditNumber, " for  Vendor ", QBVendorFullName, " on ", VendorCreditProcessDate.ToShortDateString), False)
                                                                    CommonMethod.LogEntry(logFile, String.Concat("Error Code: ", qbResponse.StatusCode.ToString, ", Message: ", qbResponse.StatusMessage), False)
                                                                    CommonMethod.LogEntry(logErrorFile, String.Concat("Vendor Credit not added: QuickBooks SDK error while processing Vendor Credit Ref ", QBVendorCreditNumber, " for  Vendor ", QBVendorFullName, " on ", VendorCreditProcessDate.ToShortDateString), True)
                                                                    CommonMethod.LogEntry(logErrorFile, String.Concat("Error Code: ", qbResponse.StatusCode.ToString, ", Message: ", qbResponse.StatusMessage), True)
                                                                End If
                                                            Else
                                                                ' Reached when no line was added, for example a
                                                                ' single item whose amounts summed to zero and no
                                                                ' excise.
                                                                msg = String.Concat("Vendor '", VendorCredit.VendorRef.FullName, "', Vendor Credit Ref '", VendorCredit.RefNumber, "' is not added in QuickBooks on ", VendorCreditProcessDate.ToShortDateString, " for ", VendorCredit.CreditAmount.Value.ToString("C2"))
                                                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                                summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                                CommonMethod.LogEntry(logFile, String.Concat("Vendor ", VendorCredit.VendorRef.FullName, ", Vendor Credit Ref ", VendorCredit.RefNumber, " on ", VendorCreditProcessDate.ToShortDateString, " for ", VendorCredit.CreditAmount.Value.ToString("C2")), False)
                                                                CommonMethod.LogEntry(logErrorFile, String.Concat("Vendor ", VendorCredit.VendorRef.FullName, ", Vendor Credit Ref ", VendorCredit.RefNumber, " on ", VendorCreditProcessDate.ToShortDateString, " for ", VendorCredit.CreditAmount.Value.ToString("C2")), True)
                                                            End If
                                                        End If
                                                    Catch ex As Exception
                                                        ' CurrVendorName still holds the finished group's
                                                        ' Treez vendor here, because it is updated only
                                                        ' after the header step.
                                                        msg = String.Concat("Exception error while processing Vendor Credit for Vendor '", CurrVendorName, "'. See logs for more information.")
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                        CommonMethod.LogEntry(logFile, String.Concat("QuickBooks SDK error while processing ", entity.EntityName, " Vendor Credit for Vendor ", CurrVendorName, " on ", VendorCreditProcessDate.ToShortDateString), False)
                                                        CommonMethod.LogEntry(logFile, String.Concat("Error message: ", ex.Message), False)
                                                        CommonMethod.LogEntry(logErrorFile, String.Concat("QuickBooks SDK error while processing ", entity.EntityName, " Vendor Credit for Vendor ", CurrVendorName, " on ", VendorCreditProcessDate.ToShortDateString), True)
                                                        CommonMethod.LogEntry(logErrorFile, String.Concat("Error message: ", ex.Message), True)
                                                        If Not ex.InnerException Is Nothing Then
                                                            If Not String.IsNullOrEmpty(ex.InnerException.Message) Then CommonMethod.LogEntry(logErrorFile, String.Concat(vbTab, "Inner Exception: ", ex.InnerException.Message), True)
                                                        End If
                                                        ' As with a vendor not found, process is set True
                                                        ' again later in this block, so only the cleared
                                                        ' entityOK lasts.
                                                        entityOK = False
                                                        process = False

                                                        ' The message box appears only when the GUI is
                                                        ' shown.
                                                        If hideGUI = False Then MessageBox.Show(ex.Message)
                                                    End Try

                                                End If

                                                'check for manual and/or revert credit
                                                'reset the Manual and Revert Credit Memo for memo of preceding vendor credit
                                                manualMemo = ""
                                                manualSummaryMemo = ""
                                                ' manualCreditsProcessed is a form-level flag. This
                                                ' method sets it here and after the last group and
                                                ' never clears it.
                                                If ManualCreditAmount <> 0 Or RevertCreditAmount <> 0 Then
                                                    manualCreditsProcessed = True

                                                    ' vendorKey is the new row's vendor, because it was
                                                    ' set before the group-change test.
                                                    manualMemo = String.Concat("Manual Credits and/or Revert Credits were processed in Treez.", vbLf, vbLf, "Vendor :   ", vbTab, vendorKey)
                                                    manualSummaryMemo = String.Concat("Manual Credits and/or Revert Credits were processed in Treez for Vendor ", vendorKey, " on ", VendorCreditProcessDate.ToShortDateString)
                                                    If ManualCreditAmount <> 0 Then
                                                        ' Amounts use two-decimal currency format. Example:
                                                        ' a manual total of 12.5 adds a manual credit entry
                                                        ' of 12.50 in the current culture's currency.
                                                        manualMemo = String.Concat(manualMemo, vbLf, "Manual Credit: ", vbTab, ManualCreditAmount.ToString("C2"))
                                                        manualSummaryMemo = String.Concat(manualSummaryMemo, "   Manual Credit: ", ManualCreditAmount.ToString("C2"))
                                                    End If
                                                    If RevertCreditAmount <> 0 Then
                                                        manualMemo = String.Concat(manualMemo, vbLf, "Revert Credit: ", vbTab, RevertCreditAmount.ToString("C2"))
                                                        manualSummaryMemo = String.Concat(manualSummaryMemo, "   Revert Credit: ", RevertCreditAmount.ToString("C2"))
                                                    End If

                                                End If

                                                ' When there are manual or revert credits, this
                                                ' branch clears the pending state but queries
                                                ' nothing and builds no header, so the group that
                                                ' starts with this row adds no lines. Otherwise the
                                                ' header path below runs.
                                                If Not String.IsNullOrEmpty(manualMemo) Then
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, manualSummaryMemo)
                                                    CommonMethod.LogEntry(logFile, manualSummaryMemo, False)

                                                    VendorCredit = Nothing
                                                    ExpenseLine = Nothing
                                                    ExciseAmount = 0
                                                    ManualCreditAmount = 0
                                                    RevertCreditAmount = 0

                                                    process = True
                                                Else
                                                    ' Normal path: the group is announced and its state
                                                    ' reset, and an existing credit is looked for before
                                                    ' a new header is built.
                                                    msg = String.Concat("Processing Vendor Credit for Vendor '", treezVendorCredit.Vendor.Trim, "'")
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                    CommonMethod.LogEntry(logFile, String.Concat("Processing ", entity.EntityName, " Vendor Credit for ", VendorCreditProcessDate.ToShortDateString, ", Vendor ", treezVendorCredit.Vendor.Trim), False)
                                                    lblStatus.Text = String.Concat("Processing ", entity.EntityName, " Vendor Credit for ", VendorCreditProcessDate.ToShortDateString, ", Vendor ", treezVendorCredit.Vendor.Trim)
                                                    lblStatus.Refresh()

                                                    VendorCredit = Nothing
                                                    ExpenseLine = Nothing
                                                    ExciseAmount = 0
                                                    ManualCreditAmount = 0
                                                    RevertCreditAmount = 0
                                                    process = True

                                                    'dont get vendor credit - if one already exists for the "reduced" filter criterias
                                                    Dim bc As New QBSDKHelper.VendorCreditQuery
                                                    ' An existing credit is looked for by QuickBooks
                                                    ' vendor name and ref number as it is posted below.
                                                    bc.EntityFilter.FullNameList.Add(QBVendorFullName)
                                                    'check if using the reduce filter
                                                    If Not entity.VendorCreditReducedFilter.HasValue OrElse entity.VendorCreditReducedFilter.Value = False Then
                                                        'only use the date range if not using the reduced filter
                                                        bc.DateRangeFilter.FromTxnDate = VendorCreditProcessDate
                                                        ' Without the reduced filter the search covers this
                                                        ' day only. With it, a credit of any date matches.
                                                        bc.DateRangeFilter.ToTxnDate = VendorCreditProcessDate
                                                    End If
                                                    ' In PO mode the search uses the full number.
                                                    ' Otherwise it uses the last 20 characters, the same
                                                    ' value the header uses as ref when the number is
                                                    ' longer than 20. Example: a 24-character number is
                                                    ' searched by its last 20 characters.
                                                    bc.RefNumberFilter.FromRefNumber = If(entity.BillTreezPORefNum.Value, TreezVendorCreditNumber, Strings.Right(TreezVendorCreditNumber, 20))
                                                    ' Equal from and to values make this an exact ref
                                                    ' match.
                                                    bc.RefNumberFilter.ToRefNumber = bc.RefNumberFilter.FromRefNumber
                                                    ' Line items are needed to compare each line's class
                                                    ' below.
                                                    bc.IncludeLineItems = True

                                                    Dim creditFound As Boolean = False
                                                    ' An existing credit counts as a duplicate only when
                                                    ' one of its lines carries the entity class. VB
                                                    ' string equality treats Nothing and empty as equal,
                                                    ' so with no entity class, a line whose class ListID
                                                    ' is empty or Nothing counts.
                                                    Dim useClass As String = entity.QBClassID
                                                    ' A row without a credit number builds no header and
                                                    ' is reported as an error.
                                                    If Not String.IsNullOrEmpty(TreezVendorCreditNumber) Then
                                                        'look through all line items for a line with the same class

                                                        Try
                                                            ' A failed query is reported and clears process:
                                                            ' the credit may exist, so the one built below is
                                                            ' not written.
                                                            Dim vendorCreditList As List(Of QBSDKHelper.VendorCredit) = bc.QueryList(qbconn, qbResponse)
                                                            ' Every returned credit is scanned, expense lines
                                                            ' first and then item lines.
                                                            If vendorCreditList.Count > 0 Then
                                                                For Each vc In vendorCreditList

                                                                    'Expense Lines
                                                                    For Each el In vc.LineExpenseList
                                                                        'if there is an Expense line item, use it
                                                                        If el.ClassRef.ListID = useClass Then
                                                                            creditFound = True
                                                                            ' Leaves the expense-line loop. The test that
                                                                            ' follows then leaves the credit loop.
                                                                            Exit For
                                                                        End If
                                                                    Next
                                                                    If creditFound Then Exit For

                                                                    'Item Lines
                                                                    For Each item In vc.LineItemList
                                                                        If item.isGroupItem Then
                                                                            ' For a group item, each line inside the group is
                                                                            ' checked.
                                                                            For Each gItem In item.VendorCreditGroup.GroupItemList
                                                                                'if there is an Item line item, use it
                                                                                If gItem.ClassRef.ListID = useClass Then
                                                                                    creditFound = True
                                                                                    ' Exit For here leaves only the group's inner loop.
                                                                                    ' Scanning goes on, but creditFound stays True.
                                                                                    Exit For
                                                                                End If
                                                                            Next
                                                                        Else
                                                                            'if there is an Item line item, use it
                                                                            If item.VendorCreditNonGroup.ClassRef.ListID = useClass Then
                                                                                creditFound = True
                                                                                ' Leaves the item loop. The outer loop then moves to
                                                                                ' the next credit with creditFound still True.
                                                                                Exit For
                                                                            End If
                                                                        End If
                                                                    Next
                                                                Next
                                                            End If
                                                        Catch ex As Exception
                                                            ' A query exception leaves creditFound False, so a
                                                            ' header is still built below but is not written.
                                                            msg = String.Concat("Vendor Credit not added. Exception error while looking for Vendor Credit Ref '", TreezVendorCreditNumber, "' in QuickBooks. See logs for more information.")
                                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                            CommonMethod.LogEntry(logErrorFile, String.Concat("Exception while looking for Vendor Credit Ref ", TreezVendorCreditNumber, " on ", VendorCreditProcessDate.ToShortDateString, ": ", ex.Message), True)
                                                            entityOK = False
                                                            process = False
                                                        End Try

                                                        ' A header is built only when no matching credit was
                                                        ' found and Vendor has a name. Otherwise the warning
                                                        ' below is logged, and the rows of this group add no
                                                        ' lines.
                                                        If Not creditFound And Not String.IsNullOrEmpty(Vendor.Name) Then
                                                            ' The header takes the resolved vendor name, the
                                                            ' entity's AP account and the processed day without
                                                            ' its time.
                                                            VendorCredit = New QBSDKHelperV2.QBSDKHelper.VendorCredit
                                                            VendorCredit.VendorRef.FullName = Vendor.Name                       'QB Vendor Credit "vendor" is the Treez Vendor Choice
                                                            VendorCredit.APAccountRef.ListID = entity.QBBillAPAccountID
                                                            VendorCredit.TxnDate = VendorCreditProcessDate.Date
                                                            ' In PO mode the number goes into the ref in full,
                                                            ' without the 20-character cut used in the other
                                                            ' mode.
                                                            If entity.BillTreezPORefNum.Value Then
                                                                'set the Credit Ref to PO #
                                                                VendorCredit.RefNumber = TreezVendorCreditNumber
                                                                'memo = vendor credit id
                                                                If Not String.IsNullOrEmpty(TreezVendorCreditInternalID) Then VendorCredit.Memo = String.Concat("(TreezVendorCredit) Vendor Invoice: ", TreezVendorCreditInternalID)
                                                            Else
                                                                'if Vendor Invoice is more than 20 characters, add Vendor Invoice to the Credit Ref and Internal ID to the Memo, order of use is Vendor Invoice and Internal ID
                                                                If TreezVendorCreditNumber.Length > 20 Then
                                                                    'object to build detail memo
                                                                    SummaryMemo = "(TreezVendorCredit) "
                                                                    ' In this branch the number is the Vendor Invoice
                                                                    ' (or the PO number when there is none) and the
                                                                    ' internal ID is the PO number (or empty). The memo
                                                                    ' keeps the full number, then the internal ID when
                                                                    ' there is one. When both hold the same text, the
                                                                    ' memo carries it once.
                                                                    If TreezVendorCreditNumber <> TreezVendorCreditInternalID Then
                                                                        ' Example: number ABCD1234EFGH5678IJKL9012 (24
                                                                        ' characters) and internal ID P-17 give the memo
                                                                        ' (TreezVendorCredit) Full Vendor Invoice
                                                                        ' ABCD1234EFGH5678IJKL9012, Internal ID: P-17.
                                                                        SummaryMemo = String.Concat(SummaryMemo, "Full Vendor Invoice ", TreezVendorCreditNumber)
                                                                        If Not String.IsNullOrEmpty(TreezVendorCreditInternalID) Then SummaryMemo = String.Concat(SummaryMemo, ", Internal ID: ", TreezVendorCreditInternalID)
                                                                    Else
                                                                        If Not String.IsNullOrEmpty(TreezVendorCreditInternalID) Then SummaryMemo = String.Concat(SummaryMemo, "Full Internal ID: ", TreezVendorCreditInternalID)
                                                                    End If

                                                                    ' In the same example the ref becomes
                                                                    ' 1234EFGH5678IJKL9012, the last 20 characters,
                                                                    ' which matches the search filter above.
                                                                    VendorCredit.RefNumber = Strings.Right(TreezVendorCreditNumber, 20)       'last 20 characters are the Credit Ref
                                                                    VendorCredit.Memo = SummaryMemo
                                                                Else
                                                                    ' A number of 20 characters or fewer is used in
                                                                    ' full. The memo then holds only the internal ID,
                                                                    ' when there is one.
                                                                    VendorCredit.RefNumber = TreezVendorCreditNumber                    'Vendor Invoice (or Credit Number) is Credit Ref
                                                                    If Not String.IsNullOrEmpty(TreezVendorCreditInternalID) Then VendorCredit.Memo = String.Concat("Internal ID: ", TreezVendorCreditInternalID)
                                                                End If
                                                            End If
                                                        Else
                                                            ' Reported only as a warning, so entityOK stays set.
                                                            ' This group's rows add no lines because
                                                            ' VendorCredit is Nothing.
                                                            msg = String.Concat("WARNING - Vendor Credit is not created. QuickBooks Vendor Credit exists for Vendor '", treezVendorCredit.Vendor.Trim, "', Ref Number '", TreezVendorCreditNumber, "'")
                                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                            CommonMethod.LogEntry(logFile, String.Concat("WARNING - Vendor Credit Is Not created: QuickBooks Vendor Credit exists for Vendor ", treezVendorCredit.Vendor.Trim, ", Ref Number ", TreezVendorCreditNumber, " on ", VendorCreditProcessDate.ToShortDateString), False)
                                                        End If
                                                    Else
                                                        'vendor credit without a Treez po_number - do not create a vendor credit
                                                        msg = String.Concat("Vendor Credit is not created. Treez data for Vendor '", treezVendorCredit.Vendor.Trim, "' does not have a Credit Ref (Treez External ID)")
                                                        ' Written to the summary, the error list and both
                                                        ' logs, and the run is flagged.
                                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                        CommonMethod.LogEntry(logFile, String.Concat("Vendor Credit is not created: Treez data for Vendor ", treezVendorCredit.Vendor.Trim, " on ", VendorCreditProcessDate.ToShortDateString, " does not have a Credit Ref (Treez External ID)"), False)
                                                        CommonMethod.LogEntry(logErrorFile, String.Concat("Vendor Credit is not created: Treez data for Vendor ", treezVendorCredit.Vendor.Trim, " on ", VendorCreditProcessDate.ToShortDateString, " does not have a Credit Ref (Treez External ID)"), True)
                                                        entityOK = False
                                                        process = False
                                                    End If
                                                End If

                                                ' The group key is updated whatever the header step
                                                ' produced. Later rows with the same vendor and
                                                ' number therefore do not start another group, even
                                                ' when no header exists.
                                                QBVendorCreditNumber = TreezVendorCreditNumber
                                                CurrVendorName = treezVendorCredit.Vendor.Trim
                                                CurrProduct = Nothing
                                            End If

                                            'create the LineItem
                                            'Vendor Credit is always a Vendor Credit, so always add LineItem, but if Excise Status is Options, accumulate Excise amount and create separate line item

                                            If Not VendorCredit Is Nothing Then
                                                'Item GL is set by Item ID
                                                '    if Vendor credit has product changes, add previous invoice if exists, and go to the next invoice
                                                '          Else add the line to the vendor credit
                                                'This process adds a line if Excise status is in Line

                                                If Not CurrProduct Is Nothing AndAlso CurrProduct <> treezVendorCredit.ItemName Then
                                                    ' On a new item name the current line is added as it
                                                    ' is, even when its amount is zero, and a new line
                                                    ' is started below.
                                                    VendorCredit.LineExpenseList.Add(ExpenseLine)
                                                    ExpenseLine = Nothing
                                                End If

                                                ' A new line is started when none is open: at a
                                                ' group's first row or after an item change.
                                                ' Example: rows X 5.00, X 3.00 and Y 2.00 give line
                                                ' X 8.00, added when Y arrives, and line Y 2.00,
                                                ' added at the group's end.
                                                If ExpenseLine Is Nothing And PurchaseLineAmount = 0 And ExciseLineAmount = 0 Then
                                                    ExpenseLine = New QBSDKHelper.VendorCreditExpenseLine
                                                    ExpenseLine.Amount = 0
                                                    ' Each line gets the entity class when one is set.
                                                    ' That is the same class the duplicate search
                                                    ' matches on.
                                                    If Not String.IsNullOrEmpty(entity.QBClassID) Then ExpenseLine.ClassRef.ListID = entity.QBClassID
                                                    ' BillableStatus is set only when the line has a
                                                    ' customer reference. Otherwise it is left unset.
                                                    If String.IsNullOrEmpty(ExpenseLine.CustomerRef.ListID) And String.IsNullOrEmpty(ExpenseLine.CustomerRef.FullName) Then
                                                    Else
                                                        'This file will be always quickbooks desktop, so billable status always had a valid value
                                                        ExpenseLine.BillableStatus = "NotBillable"
                                                    End If

                                                    'they will have to manually update the GL accounts accounts. 
                                                    'determine if the Treez item Nonproduct from treez, then entity variable of QBBillNonProductOffsetAccountID if exists
                                                    If treezVendorCredit.ItemName.ToUpper = "Non-Product".ToUpper And Not String.IsNullOrEmpty(entity.QBBillNonProductOffsetAccountID) Then
                                                        ' Non-Product rows, matched ignoring case, go to the
                                                        ' non-product offset account when one is configured.
                                                        ' Other rows use the product map below.
                                                        ExpenseLine.AccountRef.ListID = entity.QBBillNonProductOffsetAccountID
                                                    Else
                                                        'find the product by its Treez product type (the item name) in the product XREF, as Bills do
                                                        Dim productXrefs = entity.ProductXref.Where(Function(t) t.TreezValue = treezVendorCredit.ItemName)
                                                        ' The inventory asset account comes from the product
                                                        ' mapped by product type. With no mapping or with several
                                                        ' mappings, the account is left unset.
                                                        If productXrefs.Count = 1 Then
                                                            ExpenseLine.AccountRef.ListID = productXrefs.Single.QBInventoryAssetListID
                                                        End If
                                                    End If

                                                    ' The item name is recorded only when a line is
                                                    ' started. The item-change test compares later rows
                                                    ' against it.
                                                    CurrProduct = treezVendorCredit.ItemName
                                                End If

                                                Dim AmountNoTax As Decimal = 0
                                                ' TryParse leaves 0 when the text does not parse, so
                                                ' such a row adds nothing. Parsing uses the current
                                                ' culture.
                                                Decimal.TryParse(treezVendorCredit.LineAmount, AmountNoTax)
                                                Dim ExciseTaxAmount As Decimal = 0
                                                ' Each amount is rounded to cents, with midpoints
                                                ' away from zero, before it is added. Example: a
                                                ' line amount of 10.005 and excise of 0.125 become
                                                ' 10.01 and 0.13. With excise in COGS the line grows
                                                ' by 10.14. Otherwise 10.01 goes to the line and
                                                ' 0.13 to ExciseAmount.
                                                Decimal.TryParse(treezVendorCredit.LineExciseTaxAmount, ExciseTaxAmount)

                                                'add LineItem amount to current Expense LineExpenseList
                                                ExpenseLine.Amount += Math.Round(AmountNoTax, 2, MidpointRounding.AwayFromZero)

                                                'if Excise Taxes are "in COGS" sum excise tax, else add to Excise Account Line
                                                If entity.ExciseInCOGS.HasValue AndAlso entity.ExciseInCOGS.Value = True Then
                                                    'add Excise Taxes to current Expense LineExpenseList amount
                                                    ExpenseLine.Amount += Math.Round(ExciseTaxAmount, 2, MidpointRounding.AwayFromZero)
                                                Else
                                                    'add to excise amount
                                                    ExciseAmount += Math.Round(ExciseTaxAmount, 2, MidpointRounding.AwayFromZero)
                                                End If
                                            End If

                                        Else
                                            ' Reached when QBVendorFullName is empty: either the
                                            ' adjusted name came back blank, or the vendor map
                                            ' gave no usable vendor.
                                            msg = String.Concat("Treez adjusted vendor is blank (Starts with "":""?). PO ID '", treezVendorCredit.Vendor.Trim, "' is not processed")
                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                            CommonMethod.LogEntry(logFile, String.Concat("Treez adjusted vendor is blank (Starts with "":""?). PO ID ", treezVendorCredit.Vendor.Trim, " is not processed"), False)
                                            CommonMethod.LogEntry(logErrorFile, String.Concat("Treez adjusted vendor is blank (Starts with "":""?). PO ID ", treezVendorCredit.Vendor.Trim, " is not processed"), True)
                                            ' The row adds nothing, and clearing process drops the
                                            ' credit in progress.
                                            entityOK = False
                                            process = False
                                        End If
                                    End If
                                Next

                                'create the last Vendor Credit
                                'same process as above
                                If Not VendorCredit Is Nothing And process Then
                                    'add the last Expense Line
                                    If Not ExpenseLine Is Nothing AndAlso ExpenseLine.Amount.Value <> 0 Then VendorCredit.LineExpenseList.Add(ExpenseLine)                                           'add the last line item

                                    ' Same excise step as at a group change, applied to the day's
                                    ' last group.
                                    If ExciseAmount <> 0 Then
                                        ExpenseLine = New QBSDKHelperV2.QBSDKHelper.VendorCreditExpenseLine
                                        ExpenseLine.AccountRef.ListID = entity.QBBillExciseCOGSAccountID
                                        ExpenseLine.Amount = ExciseAmount
                                        If Not String.IsNullOrEmpty(entity.QBClassID) Then ExpenseLine.ClassRef.ListID = entity.QBClassID
                                        VendorCredit.LineExpenseList.Add(ExpenseLine)
                                    End If

                                    'write Vendor Credit
                                    Try
                                        Dim vq As New QBSDKHelper.VendorQuery
                                        vq.FullNameList.Add(QBVendorFullName)
                                        ' Before the final write, the lookup uses QBVendorFullName
                                        ' and stores the result in Vendor.
                                        Vendor = vq.QuerySingle(qbconn, qbResponse)
                                        If String.IsNullOrEmpty(Vendor.Name) Then
                                            'if vendor does not exists - do not add the vendorCredit
                                            msg = String.Concat("Vendor '", VendorCredit.VendorRef.FullName, "' is not in QuickBooks. Vendor Credit Ref '", VendorCredit.RefNumber, "' is not added")
                                            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                            CommonMethod.LogEntry(logFile, String.Concat("Vendor ", VendorCredit.VendorRef.FullName, " is not in QuickBooks. Vendor Credit Ref ", VendorCredit.RefNumber, " is not added"), False)
                                            CommonMethod.LogEntry(logErrorFile, String.Concat("Vendor ", VendorCredit.VendorRef.FullName, "is not in QuickBooks. Vendor Credit Ref ", VendorCredit.RefNumber, " is not added"), True)

                                            entityOK = False
                                            process = False
                                        Else
                                            ' A credit with no lines is reported instead of
                                            ' written.
                                            If VendorCredit.LineItemList.Count > 0 Or VendorCredit.LineExpenseList.Count > 0 Then
                                                VendorCredit.Add(qbconn, qbResponse)
                                                If qbResponse.isValidResponse Then
                                                    ' Setting this lets the day's date be saved below,
                                                    ' as long as no error was flagged.
                                                    vendorCreditCreated = True
                                                    msg = String.Concat("Vendor Credit created. Vendor '", VendorCredit.VendorRef.FullName, "', Vendor Credit Ref '", QBVendorCreditNumber, "' for ", VendorCredit.CreditAmount.Value.ToString("C2"))
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                    CommonMethod.LogEntry(logFile, String.Concat("Vendor Credit created: Vendor ", VendorCredit.VendorRef.FullName, ", Vendor Credit Ref ", QBVendorCreditNumber, " on ", VendorCreditProcessDate.ToShortDateString), False)
                                                Else
                                                    msg = String.Concat("Vendor Credit not added. QuickBooks SDK error while processing Vendor Credit Ref '", QBVendorCreditNumber, "' for Vendor '", QBVendorFullName, "'. See logs for more information.")
                                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                    summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                    CommonMethod.LogEntry(logFile, String.Concat("Vendor Credit not added: QuickBooks SDK error while processing Vendor Credit Ref ", QBVendorCreditNumber, "for  Vendor ", QBVendorFullName, " on ", VendorCreditProcessDate.ToShortDateString), False)
                                                    CommonMethod.LogEntry(logFile, String.Concat("Error Code: ", qbResponse.StatusCode.ToString, ", Message: ", qbResponse.StatusMessage), False)
                                                    CommonMethod.LogEntry(logErrorFile, String.Concat("Vendor Credit not added: QuickBooks SDK error while processing Vendor Credit Ref ", QBVendorCreditNumber, "for  Vendor ", QBVendorFullName, " on ", VendorCreditProcessDate.ToShortDateString), True)
                                                    CommonMethod.LogEntry(logErrorFile, String.Concat("Error Code: ", qbResponse.StatusCode.ToString, ", Message: ", qbResponse.StatusMessage), True)
                                                End If
                                            Else
                                                ' Same no-lines case as inside the loop, worded here
                                                ' as a zero amount.
                                                msg = String.Concat("Vendor '", VendorCredit.VendorRef.FullName, "', Vendor Credit Ref '", VendorCredit.RefNumber, "' is not added in QuickBooks. The adjusted Vendor Credit Amount Is $0.00")
                                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                                CommonMethod.LogEntry(logFile, String.Concat("Vendor ", VendorCredit.VendorRef.FullName, ", Vendor Credit ", VendorCredit.RefNumber, " on ", VendorCreditProcessDate.ToShortDateString, " is not added in QuickBooks. The adjusted Vendor Credit Amount Is $0.00"), False)
                                                CommonMethod.LogEntry(logErrorFile, String.Concat("Vendor ", VendorCredit.VendorRef.FullName, ", Vendor Credit ", VendorCredit.RefNumber, " on ", VendorCreditProcessDate.ToShortDateString, " is not added in QuickBooks. The adjusted Vendor Credit Amount Is $0.00"), True)
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' CurrVendorName is the last group's Treez vendor.
                                        msg = String.Concat("Exception error while processing Vendor Credit for Vendor '", CurrVendorName, "'. See logs for more information.")
                                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                        CommonMethod.LogEntry(logFile, String.Concat("QuickBooks SDK error while processing ", entity.EntityName, " Vendor Credit for Vendor ", CurrVendorName, " on ", VendorCreditProcessDate.ToShortDateString), False)
                                        CommonMethod.LogEntry(logFile, String.Concat("Error message: ", ex.Message), False)
                                        CommonMethod.LogEntry(logErrorFile, String.Concat("QuickBooks SDK error while processing ", entity.EntityName, " Vendor Credit for Vendor ", CurrVendorName, " on ", VendorCreditProcessDate.ToShortDateString), True)
                                        CommonMethod.LogEntry(logErrorFile, String.Concat("Error message: ", ex.Message), True)

                                        ' Flags the run, which keeps this day's date from being
                                        ' saved.
                                        entityOK = False
                                        process = False
                                        If hideGUI = False Then MessageBox.Show(ex.Message)
                                        If Not ex.InnerException Is Nothing Then
                                            If Not String.IsNullOrEmpty(ex.InnerException.Message) Then CommonMethod.LogEntry(logErrorFile, String.Concat(vbTab, "Inner Exception: ", ex.InnerException.Message), True)
                                        End If
                                    End Try
                                End If

                                'check for manual and/or revert credit of last invoice
                                'reset the Manual and Revert Credit Memo for memo of preceding vendorCredit
                                manualMemo = ""
                                manualSummaryMemo = ""
                                ' The last group's manual and revert totals are checked here.
                                ' Unlike at a group change, they are also added to
                                ' summaryErrorList and the error log.
                                If ManualCreditAmount <> 0 Or RevertCreditAmount <> 0 Then
                                    manualCreditsProcessed = True

                                    manualMemo = String.Concat("Manual Credits and/or Revert Credits were processed in Treez.", vbLf, vbLf, "Vendor :   ", vbTab, vendorKey)
                                    manualSummaryMemo = String.Concat("Manual Credits and/or Revert Credits were processed in Treez for Vendor ", vendorKey, " on ", VendorCreditProcessDate.ToShortDateString)
                                    If ManualCreditAmount <> 0 Then
                                        manualMemo = String.Concat(manualMemo, vbLf, "Manual Credit: ", vbTab, ManualCreditAmount.ToString("C2"))
                                        manualSummaryMemo = String.Concat(manualSummaryMemo, "   Manual Credit: ", ManualCreditAmount.ToString("C2"))
                                    End If
                                    If RevertCreditAmount <> 0 Then
                                        manualMemo = String.Concat(manualMemo, vbLf, "Revert Credit: ", vbTab, RevertCreditAmount.ToString("C2"))
                                        manualSummaryMemo = String.Concat(manualSummaryMemo, "   Revert Credit: ", RevertCreditAmount.ToString("C2"))
                                    End If

                                End If

                                ' The short message goes to the summary and the error list. The
                                ' full one-line text goes to both logs.
                                If Not String.IsNullOrEmpty(manualMemo) Then
                                    msg = String.Concat("Manual Credits and/or Revert Credits were processed in Treez for Vendor '", vendorKey, "'. See logs for more information.")
                                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                    summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                    CommonMethod.LogEntry(logFile, manualSummaryMemo, False)
                                    CommonMethod.LogEntry(logErrorFile, manualSummaryMemo, False)
                                End If
                            Else
                                'no vendor credits in Treez - dont create one
                                msg = "No Vendor Credits in Treez. Vendor Credits are not added."
                                ' No rows is not an error. The day simply does not move the saved
                                ' date.
                                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                CommonMethod.LogEntry(logFile, String.Concat("No Vendor Credits in Treez on ", VendorCreditProcessDate.ToShortDateString, ". Vendor Credits are not added."), False)
                            End If

                            'set the last processed bill credit date
                            If vendorCreditCreated And entityOK And Not (cbSelectDates.Checked And dtStartVendorCredits.Checked) Then
                                ' The last processed date moves only when this day produced at
                                ' least one credit, no error has been flagged in this call, and
                                ' no date range was selected. entityOK is never reset
                                ' between days, so one flagged day keeps every later day of the
                                ' run from moving the date. The next automatic run then starts
                                ' again after the last day saved. A day that created nothing also
                                ' leaves the date where it was.
                                Dim useEntity = appSettings.TreezEntitySettings.
                                    Where(Function(t) t.DeactiveDate Is Nothing AndAlso
                                      t.EntityName = entity.EntityName AndAlso
                                      t.TreezAPIStoreID = entity.TreezAPIStoreID AndAlso
                                      Not String.IsNullOrEmpty(t.QBFullFileName))

                                If useEntity.Count = 1 Then
                                    ' The saved date becomes this day, so across several clean
                                    ' days in one run it moves forward one day at a time.
                                    useEntity.Single.BillCreditLastProcessed = VendorCreditProcessDate

                                    'save the xml
                                    strXMLAppSettingsFullFileName = System.IO.Path.Combine(My.Settings.CommonDataFolder, My.Settings.SettingsXMLFileName)
                                    Try
                                        ' The label shows the new date only after the save
                                        ' succeeds.
                                        appSettings.Save(strXMLAppSettingsFullFileName)

                                        'update the UI control
                                        lblVendorCreditsProcessed.Text = VendorCreditProcessDate.ToShortDateString
                                        lblVendorCreditsProcessed.Refresh()
                                    Catch ex As Exception
                                        'Set the Error Message
                                        msg = "Exception while saving Last Process Date. See logs for more information."
                                        ' A failed save is reported only as an error. The
                                        ' in-memory settings already hold the new date.
                                        summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                                        CommonMethod.LogEntry(logErrorFile, String.Concat("Exception while saving Last Process Date: ", ex.Message), True)
                                        If hideGUI = False Then
                                            MessageBox.Show("Error saving the updated Settings data", "Settings File Save Error")
                                        End If

                                        'see if an inner exception
                                        If Not ex.InnerException Is Nothing Then
                                            If Not String.IsNullOrEmpty(ex.InnerException.Message) Then CommonMethod.LogEntry(logErrorFile, String.Concat(vbTab, "Inner Exception: ", ex.InnerException.Message), True)
                                        End If
                                    End Try
                                Else
                                    'should never get here
                                End If
                            End If

                        Catch ex As Exception
                            ' An exception ends this day's work but not the run. The date is not
                            ' saved, entityOK is not changed, and the loop goes on to the next
                            ' day.
                            msg = String.Concat("Exception while processing Vendor Credits on ", VendorCreditProcessDate.ToShortDateString, ". See logs for more information.")
                            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                            CommonMethod.LogEntry(logErrorFile, String.Concat("Exception while processing Vendor Credits on ", VendorCreditProcessDate.ToShortDateString, ": ", ex.Message), True)
                            If Not ex.InnerException Is Nothing Then
                                If Not String.IsNullOrEmpty(ex.InnerException.Message) Then CommonMethod.LogEntry(logErrorFile, String.Concat(vbTab, "Inner Exception: ", ex.InnerException.Message), True)
                            End If
                        End Try

                        ' The completion message is added for every day, including days that ended
                        ' in an exception.
                        msg = String.Concat("Vendor Credits processing completed for", VendorCreditProcessDate.ToShortDateString)
                        summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", VendorCreditProcessDate, msg)
                        CommonMethod.LogEntry(logFile, String.Concat(entity.EntityName, " Vendor Credits processing completed for", VendorCreditProcessDate.ToShortDateString), False)
                        ' Moves to the next day. The loop ends after the inclusive last day.
                        VendorCreditProcessDate = VendorCreditProcessDate.AddDays(1)
                    End While

                    ' Unmapped vendors from all days are shown together, once, and only when the
                    ' GUI is shown.
                    If vendorErrorList.Count > 0 Then
                        msg = "Vendor Mapping is enabled and one or more QB Vendors are not mapped to Treez Vendor or are invalid." & vbLf & vbLf & "Update the mapping settings and reprocess Vendor Credits." & vbLf
                        For Each Value As String In vendorErrorList
                            msg &= vbLf & Value
                        Next

                        If hideGUI = False Then
                            MessageBox.Show(msg, "Unmapped Vendors",
                                    MessageBoxButtons.OK)
                        End If
                    End If
                End If
            End If

            ' The status label is cleared on the normal path only. The catch below leaves it as it
            ' was.
            lblStatus.Text = ""
            lblStatus.Refresh()
            CommonMethod.LogEntry(logFile, "-- Vendor Credits Processing is completed --", False)
        Catch ex As Exception
            'Set the Error Message
            msg = "Exception while processing Vendor Credits. See logs for more information."
            ' The outer catch has no single day to report, so the summary row has no date.
            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Vendor Credits", Nothing, msg)

            CommonMethod.LogEntry(logErrorFile, String.Concat("Exception while processing Vendor Credits: ", ex.Message), True)

            ' The message box appears only when the GUI is shown. The inner exception, if any, is
            ' logged below.
            If hideGUI = False Then MessageBox.Show(String.Concat("Error processing Vendor Credits:", vbLf, vbLf, ex.Message))

            'see if an inner exception
            If Not ex.InnerException Is Nothing Then
                If Not String.IsNullOrEmpty(ex.InnerException.Message) Then CommonMethod.LogEntry(logErrorFile, String.Concat(vbTab, "Inner Exception: ", ex.InnerException.Message), True)
            End If
        End Try

    End Sub

#End Region


#End Region

End Class

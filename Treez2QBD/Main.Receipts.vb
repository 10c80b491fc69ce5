' Posts Treez sales for one store entity to QuickBooks one day at a time. Each day can produce a
' sales receipt built from the day's tickets, taxes and payments, credit memos for payment types
' with a negative total, and a balanced COGS journal entry. ProcessReceipts picks the date range
' and checks the QuickBooks connection. It then reads Treez data through the TreezAPI member and
' queries or adds QuickBooks records through qbconn, reading each status from the shared
' qbResponse. Before anything is added, it is matched against existing records of the same date
' and class. The last processed date is saved only after a fully successful day outside a manual
' range.
Imports System.IO
Imports QBSDKHelperV2
Imports QBSDKHelperV2.QBSDKHelper
Imports Treez_3_API_Helper
Imports Treez_3_API_Helper.TreezAPI
Imports Treez2QBD.TreezToQBClassHelper

Partial Public Class Main
    Inherits Form

    ''' <summary>
    ''' Runs the whole receipt pass for the given entity. The entity supplies the store ID, the
    ''' QuickBooks list IDs for the receipt customer, class, subtotal, discount, return, fee, tip,
    ''' points and offset items, and the product, payment and tax cross-references. Inside the With
    ''' block each leading dot refers to entity. Form state is also read: the date pickers, the
    ''' location combo box, hideGUI, the log files and the summary lists. The summary grid and label
    ''' stay hidden while the pass runs.
    ''' </summary>
    Private Sub ProcessReceipts(entity As TreezEntity)
        With entity
            dgvSummary.Visible = False
            lblProcessSummary.Visible = False
            ' Created fresh only on days that have tickets. Its TxnDate is taken from the first
            ' ticket and is reused by the tax, payment, credit memo and journal entry steps, so
            ' those steps run only after it is set.
            Dim addedSalesReceipt As QBSDKHelper.SalesReceipt = Nothing

            Dim firstProcessDate As DateTime
            Dim lastProcessDate As DateTime
            Dim salesItemsValid As Boolean = True
            ' salesReceiptAdded is reset to True each day and cleared by any failed step: an
            ' unmapped item, a tax line, a payment line, a credit memo or an SDK error.
            ' receiptAdded, creditMemoAdded and journalEntryAdded are reset to False each day. All
            ' three must become True before the date is saved.
            Dim salesReceiptAdded As Boolean = True
            ' Also set True when a matching receipt already exists. The credit memo and COGS steps
            ' therefore still run for a day whose receipt was posted in an earlier run.
            Dim receiptAdded As Boolean = False
            Dim creditMemoAdded As Boolean = False
            Dim journalEntryAdded As Boolean = False
            ' Once a day of the run has failed, no later day of the run saves its date, so the next
            ' run starts again at the failed day.
            Dim isSuccess As Boolean = True
            ' receiptTotal and paymentTotal are Decimal running totals used by the
            ' negative-receipt check just before adding. tipsTotal sums processor tips across all
            ' mapped payment types for the day.
            Dim receiptTotal As Decimal = 0.0
            Dim paymentTotal As Decimal = 0.0
            Dim tipsTotal As Decimal = 0.0
            ' totalTreezSales is a Double that adds every line's rate and subtracts every payment.
            ' After the payment step it holds the gap the offset line must close. Each Decimal
            ' rate is widened to Double when added.
            Dim totalTreezSales As Double = 0.0
            ' cogsTotal feeds only the success message for the journal entry. The entry's own
            ' amounts come from default_CostItems, which is rebuilt each day.
            Dim cogsTotal As Double = 0.0
            Dim totalPayments As Double = 0.0
            ' productGroupby becomes 1 only when the adult/medical breakout is on and a
            ' third-party grouping name is set. productGroupType then decides whether the customer
            ' type is added to class names ("Class") or to item names ("Item").
            Dim productGroupby As Integer
            Dim productGroupType As String
            Dim breakoutMedicalByName As String
            Dim newCustomerType As String
            Dim qbInventoryItemListID As String
            Dim newItemFullName As String
            ' Holds the per-customer-type class for the line being built. It is reset to Nothing
            ' before every discount, return, fee, non-inventory and tip line, so a class found for
            ' a ticket never carries over to those lines.
            Dim thirdPartyQBClassRef As QBSDKHelper.QBRef = Nothing
            Dim classFullName As String
            ' Collects one cost row per ticket with a non-zero cost, tagged with its product type
            ' and customer type. These rows are consolidated by account into the COGS journal
            ' entry.
            Dim default_CostItems As List(Of InvoiceItemTypeSummary)
            Dim treezProductType As String

            ' Number of whole days held back from today when no process-through date is shown.
            Dim processBuffer As Integer

            ' A manual range needs both the Select Dates box and a checked start date. Otherwise
            ' the range starts on the day after ReceiptLastProcessed. In a manual range with no
            ' end date checked, the range is that single day.
            If cbSelectDates.Checked And dtStartReceipts.Checked Then
                firstProcessDate = dtStartReceipts.Value.Date
                If dtEndReceipts.Checked Then
                    lastProcessDate = dtEndReceipts.Value.Date
                Else
                    lastProcessDate = firstProcessDate
                End If
            Else
                'Normal Process. Process data between Process Thru date and last process dates
                firstProcessDate = .ReceiptLastProcessed.AddDays(1)
                ' A visible process-through picker sets the last day directly; otherwise the last
                ' day is computed from the entity's buffer.
                If dtProcessThruDate.Visible Then
                    lastProcessDate = dtProcessThruDate.Value.Date
                Else
                    processBuffer = 0
                    If .ProcessBuffer.HasValue Then processBuffer = .ProcessBuffer.Value
                    ' Today minus (buffer + 1) days: a buffer of 2 on the 10th gives the 7th, and
                    ' no buffer gives yesterday. The time of day left in this value is harmless
                    ' because the loop compares only the .Date parts.
                    lastProcessDate = DateTime.Now.AddDays((processBuffer + 1) * -1)
                End If
            End If

            ' The message wording follows the same branch as the range choice, so the log shows
            ' either the selected dates or the computed catch-up range.
            If cbSelectDates.Checked And dtStartReceipts.Checked Then
                If dtEndReceipts.Checked Then
                    msg = "Processing selected dates " & firstProcessDate.ToShortDateString & " through " &
                        lastProcessDate.ToShortDateString
                Else
                    msg = "Processing selected date " & lastProcessDate.ToShortDateString
                End If
            Else
                ' When first and last share a date, the single-day wording is used. If
                ' ReceiptLastProcessed is already at or past lastProcessDate, first lies after
                ' last and the day loop runs zero times.
                If firstProcessDate.Date = lastProcessDate.Date Then
                    msg = "Processing date " & lastProcessDate.ToShortDateString
                Else
                    msg = "Processing dates " & firstProcessDate.ToShortDateString & " through " &
                        lastProcessDate.ToShortDateString
                End If
            End If

            ' TreezAPIStoreID.Value is read here, before the Try, so the store ID must be set;
            ' reading .Value of an empty Nullable raises InvalidOperationException, which none of
            ' the handlers below would see.
            summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
            CommonMethod.LogEntry(logFile, msg, False)

            Try
                ' With no QuickBooks file name configured, the whole pass is skipped apart from
                ' the completion log line at the end.
                If Not String.IsNullOrEmpty(.QBFullFileName) Then
                    ' A failed connection check only turns the file status label red. No day is
                    ' processed and no date is saved.
                    If Not qbconn.isValidQBConnection(connInfo) Then
                        lblQBFileStatus.ForeColor = Color.Red
                        lblQBFileStatus.Text = "Not connected to QuickBooks"
                        lblQBFileStatus.Refresh()
                    Else
                        ' The check-in call runs once per pass, before any day is processed. It
                        ' only sets checkedIn when it reports success; its result does not affect
                        ' processing.
                        If .TreezAPIStoreID.HasValue Then
                            Dim storeIDDescription As String = "Store ID - " & .TreezAPIStoreID.Value.ToString
                            If APIHelper.CheckinModule.GeneralProductActivity(storeIDDescription, CInt("42"), isTestWebAPI, My.Settings.ZALROVIOUserName, webServiceDomain) Then checkedIn = True
                        End If

                        ' Walks each day from firstProcessDate through lastProcessDate inclusive,
                        ' comparing dates only. firstProcessDate is itself the loop cursor: it
                        ' advances at the bottom of the loop or just before one of the early
                        ' Continue While exits.
                        While Not firstProcessDate.Date > lastProcessDate.Date
                            ' Per-day totals and the cost list are reset so each receipt and
                            ' journal entry sees only its own day's figures.
                            receiptTotal = 0
                            paymentTotal = 0
                            tipsTotal = 0
                            totalTreezSales = 0.0
                            cogsTotal = 0.0
                            default_CostItems = New List(Of InvoiceItemTypeSummary)
                            totalPayments = 0.0

                            msg = "Processing " & .EntityName & " Sales Receipt for " & firstProcessDate.ToShortDateString
                            ' The per-day summary row is attributed to the entity currently
                            ' selected in the location combo box. The cast requires that item to
                            ' be a TreezEntity with a store ID.
                            summaryList.Add(CType(cmbSelectLocation.SelectedItem, TreezEntity).EntityName, CType(cmbSelectLocation.SelectedItem, TreezEntity).TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                            CommonMethod.LogEntry(logFile, msg, False)
                            lblStatus.Text = "Processing " & .EntityName & " Sales Receipt for " & firstProcessDate.ToShortDateString
                            lblStatus.Refresh()
                            ' Each day starts as a success. newCustomerType is cleared so the
                            ' first ticket always counts as a customer type change, which sets up
                            ' its class.
                            salesReceiptAdded = True
                            newCustomerType = ""

                            Try
                                'Check for existing receipt
                                Dim queryReceipt As SalesReceiptQuery

                                ' Duplicate check: receipts for the receipt customer on this exact
                                ' date are fetched. One counts as existing only if its class
                                ' ListID equals the entity's class ID, so a receipt for the same
                                ' customer and date in another class does not block a new one.
                                queryReceipt = New SalesReceiptQuery
                                Dim customerListIDList As New List(Of String)
                                customerListIDList.Add(.QBReceiptCustomerItemID)
                                queryReceipt.EntityFilter.ListIDList = customerListIDList
                                queryReceipt.DateRangeFilter.FromTxnDate = firstProcessDate
                                queryReceipt.DateRangeFilter.ToTxnDate = firstProcessDate

                                Dim existingReceipt As Boolean = False
                                receiptAdded = False
                                creditMemoAdded = False
                                journalEntryAdded = False
                                Dim checkForClassID As String = .QBClassID
                                ' QueryList writes the SDK status into qbResponse, which later
                                ' steps may inspect. The returned list's Count is read directly,
                                ' so the call must return a list even when nothing matches.
                                Dim receiptList As List(Of SalesReceipt) = queryReceipt.QueryList(qbconn, qbResponse)

                                If (receiptList.Count > 0) Then
                                    For Each receipt In receiptList
                                        If receipt.ClassRef.ListID = checkForClassID Then
                                            existingReceipt = True
                                            receiptAdded = True
                                            Exit For
                                        End If
                                    Next
                                End If

                                ' An existing receipt only produces a message here. The day still
                                ' fetches tickets and builds lines, and the add is skipped later.
                                ' The credit memo and COGS steps still run and can create whatever
                                ' is missing for the day.
                                If existingReceipt Then
                                    Dim receiptNumberMsg As String = ""
                                    Dim receiptRecordCount As Integer = 0
                                    ' Joins every matching RefNumber with commas. Two matches 1001
                                    ' and 1002 give "Sales Receipts 1001, 1002"; a single match
                                    ' 1001 gives "Sales Receipt 1001".
                                    For Each receipt In receiptList
                                        If receipt.ClassRef.ListID = checkForClassID Then
                                            If Not String.IsNullOrEmpty(receiptNumberMsg) Then receiptNumberMsg = receiptNumberMsg & ", "
                                            receiptNumberMsg = receiptNumberMsg & receipt.RefNumber
                                            receiptRecordCount = receiptRecordCount + 1
                                        End If
                                    Next
                                    If receiptRecordCount > 1 Then
                                        receiptNumberMsg = "Sales Receipts " & receiptNumberMsg
                                    Else
                                        receiptNumberMsg = "Sales Receipt " & receiptNumberMsg
                                    End If
                                    ' The customer name is read from the first receipt in the
                                    ' query result; every result shares the filtered customer.
                                    msg = receiptList(0).CustomerRef.FullName & " " & receiptNumberMsg & " already exists for " &
                                                firstProcessDate.ToShortDateString & ". New Sales Receipt is not added."
                                    CommonMethod.LogEntry(logFile, msg, False)
                                    summaryList.Add(CType(cmbSelectLocation.SelectedItem, TreezEntity).EntityName, CType(cmbSelectLocation.SelectedItem, TreezEntity).TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                End If

                                ' salesItemsValid is per day; only an unmapped product type clears it.
                                salesItemsValid = True
                                Dim showReturns As Boolean = False
                                ' ShowReturn is nullable; leaving it unset means returns are not
                                ' requested from Treez.
                                If .ShowReturn IsNot Nothing Then showReturns = .ShowReturn.Value

                                ' A fresh TreezAPI instance is created for each day, pointed at
                                ' the sandbox or the live service according to isTreez3Sandbox.
                                TreezAPI = New TreezAPI(isTreez3Sandbox, webServiceDomain)

                                productGroupby = 0
                                productGroupType = .GroupAdultMedicalBy
                                breakoutMedicalByName = ""
                                ' Grouping needs both BreakoutAdultMedical True and a non-empty
                                ' GroupMedicalThirdPartyBy. In that case the name is passed to
                                ' GetTickets and productGroupby becomes 1. Otherwise tickets are
                                ' fetched ungrouped and no class or item name gets a customer type
                                ' added.
                                If .BreakoutAdultMedical = True Then
                                    If Not String.IsNullOrEmpty(.GroupMedicalThirdPartyBy) Then
                                        productGroupby = 1
                                        breakoutMedicalByName = .GroupMedicalThirdPartyBy
                                    End If
                                End If

                                ' Each Ticket row supplies the customer type, product type, and
                                ' the sales, discount, return, excise, cost and non-inventory fee
                                ' amounts used below. Value is read on those nullable fields
                                ' without checks, so each must be filled.
                                Dim receiptData As List(Of Ticket) =
                                    TreezAPI.GetTickets(CInt(.TreezAPIStoreID.Value), firstProcessDate, showReturns, productGroupby, breakoutMedicalByName)

                                ' With no tickets, the day goes straight to the "No Sales" branch:
                                ' no receipt, memo or journal entry is made. Because receiptAdded
                                ' stays False, the saved date does not move.
                                If receiptData.Count > 0 Then
                                    addedSalesReceipt = New QBSDKHelper.SalesReceipt
                                    Dim addedSalesReceiptLineItem As New List(Of QBSDKHelper.SalesReceiptLine)

                                    ' Assign the Customer
                                    Dim customerRef As New QBSDKHelper.QBRef
                                    ' The header carries the receipt customer and, when set, the
                                    ' entity class. classRef is also reused below as the parent
                                    ' for per-type class names.
                                    customerRef.ListID = .QBReceiptCustomerItemID
                                    addedSalesReceipt.CustomerRef = customerRef

                                    Dim classRef As New QBSDKHelper.QBRef
                                    If Not String.IsNullOrEmpty(.QBClassID) Then
                                        ' With no entity class, the receipt header has no class.
                                        ' The later duplicate checks then compare against an empty
                                        ' class ID.
                                        classRef.ListID = .QBClassID
                                        addedSalesReceipt.ClassRef = classRef
                                    End If

                                    ' Only the first ticket sets the receipt date. The counter is
                                    ' incremented on every ticket afterwards, but only its zero
                                    ' value is ever tested.
                                    Dim hasSetTxnDate As Integer = 0

                                    ' exciseTaxALTotal and exciseTaxTotal split each ticket's
                                    ' excise amount into two parts. Together they decide whether
                                    ' the Treez excise record posts as one tax line or as two.
                                    Dim exciseTaxALTotal As Decimal = 0
                                    Dim exciseTaxTotal As Decimal = 0
                                    Dim totalSalesAdultUse As Decimal = 0
                                    Dim totalSalesMedicinal As Decimal = 0
                                    ' Each of these lists is updated through
                                    ' UpdateDiscountsReturnsList, which is passed the current
                                    ' customer type and an amount; the returned list replaces the
                                    ' old one. Their rows are later read by TreezValue and Amount,
                                    ' giving one receipt line per non-zero row.
                                    Dim discountItems As New List(Of TreezXref)
                                    Dim returnItems As New List(Of TreezXref)
                                    Dim nonInventoryItems As New List(Of TreezXref)

                                    ' Tickets should arrive ordered by customer type, because a
                                    ' subtotal line is inserted each time the type changes. Types
                                    ' A, A, B give the A lines, an "A Sales" subtotal, then the B
                                    ' lines. An interleaved A, B, A would give type A two separate
                                    ' subtotal blocks.
                                    For Each receipt In receiptData
                                        ' Set transaction date
                                        If hasSetTxnDate = 0 Then
                                            addedSalesReceipt.TxnDate = receipt.TxnDate.Value.Date
                                            hasSetTxnDate = 1
                                        End If

                                        If newCustomerType = receipt.CustomerType Then
                                            ' Sequence same - keep going
                                        Else
                                            ' No subtotal is added before the first group: a
                                            ' subtotal needs at least one line already added and a
                                            ' previous non-empty customer type.
                                            If addedSalesReceiptLineItem.Count > 0 And Not String.IsNullOrEmpty(newCustomerType) Then
                                                Dim salesReceiptSubtotalLine As New SalesReceiptLine
                                                salesReceiptSubtotalLine.isGroupItem = False
                                                Dim salesReceiptSubtotalLineItemRefInfo As New QBRef
                                                ' A subtotal line references only the subtotal item
                                                ' and a description such as "Adult Use Sales"; it
                                                ' carries no rate.
                                                salesReceiptSubtotalLineItemRefInfo.ListID = .QBSubtotalItemID
                                                salesReceiptSubtotalLine.ItemOrGroupRef = salesReceiptSubtotalLineItemRefInfo
                                                Dim salesReceiptSubtotalLineItem As New QBSDKHelper.SalesReceiptLineItem
                                                salesReceiptSubtotalLineItem.ItemRef = salesReceiptSubtotalLineItemRefInfo
                                                salesReceiptSubtotalLineItem.Desc = newCustomerType & " Sales"
                                                salesReceiptSubtotalLine.SalesReceiptNonGroup = salesReceiptSubtotalLineItem
                                                addedSalesReceiptLineItem.Add(salesReceiptSubtotalLine)
                                            End If

                                            ' classFullName and thirdPartyQBClassRef are recomputed
                                            ' only when the customer type changes. Every later
                                            ' ticket of the same type reuses the class found for
                                            ' the first one.
                                            newCustomerType = receipt.CustomerType
                                            classFullName = ""

                                            thirdPartyQBClassRef = Nothing
                                            ' Class grouping joins the parent class name and the
                                            ' customer type with a colon. Parent class "Store 1"
                                            ' and type "Adult Use" give "Store 1:Adult Use". With
                                            ' no entity class, or when the parent lookup fails,
                                            ' the customer type alone is used as the class name.
                                            If productGroupby = 1 And productGroupType = "Class" Then
                                                If String.IsNullOrEmpty(classRef.ListID) Then
                                                    classFullName = newCustomerType
                                                Else
                                                    ' Look up master Class name
                                                    Dim checkClassQuery As New ClassQuery
                                                    checkClassQuery.ListIDList.Add(classRef.ListID)
                                                    Dim existingClass As QBSDKHelper.Class =
                                                        checkClassQuery.QuerySingle(qbconn, qbResponse)
                                                    If qbResponse.isValidResponse Then
                                                        classFullName = existingClass.FullName & ":" & newCustomerType
                                                    Else
                                                        classFullName = newCustomerType
                                                    End If
                                                End If

                                                ' The combined name is then looked up. Only a valid
                                                ' response gives the following ticket lines a class
                                                ' ref; otherwise those lines carry no line class.
                                                Dim queryClasses As New ClassQuery
                                                queryClasses.FullNameList.Add(classFullName)
                                                Dim oQBClass As QBSDKHelper.Class =
                                                    queryClasses.QuerySingle(qbconn, qbResponse)

                                                If qbResponse.isValidResponse Then
                                                    thirdPartyQBClassRef = New QBSDKHelper.QBRef
                                                    thirdPartyQBClassRef.ListID = oQBClass.ListID
                                                End If
                                            End If

                                        End If

                                        ' treezProductType is used as a scratch string. Here it
                                        ' holds the ticket's product type; the discount, return
                                        ' and fee loops later overwrite it with item names.
                                        treezProductType = receipt.ProductType
                                        newItemFullName = ""

                                        ' Mapping is by exact TreezValue match, and the first
                                        ' match wins. The mapped QuickBooks item is read as a
                                        ' non-inventory item by ListID to get its FullName. Any
                                        ' SDK exception is swallowed and leaves the name empty.
                                        Dim mappedProduct As ProductXref =
                                                            .ProductXref.Find(Function(x) x.TreezValue = treezProductType)

                                        If mappedProduct IsNot Nothing Then
                                            qbInventoryItemListID = mappedProduct.QBItemListID

                                            ' Checking to see if QB Item found and valid before adding to receipt
                                            Dim oQBItem As New QBSDKHelper.ItemNonInventory
                                            Try
                                                Dim queryItem As New QBSDKHelper.ItemNonInventoryQuery
                                                queryItem.ListIDList.Add(qbInventoryItemListID)
                                                oQBItem = queryItem.QuerySingle(qbconn, qbResponse)
                                                If oQBItem IsNot Nothing Then
                                                    newItemFullName = oQBItem.FullName
                                                End If
                                            Catch ex As Exception

                                            End Try
                                        End If

                                        ' Item grouping adds the customer type to the item name:
                                        ' "Flower" becomes "Flower Adult Use". A QuickBooks item
                                        ' must exist under that exact name for the check below to
                                        ' pass.
                                        If productGroupby = 1 And productGroupType = "Item" Then
                                            newItemFullName = newItemFullName & " " & newCustomerType
                                        End If

                                        ' A ticket whose item name is not a valid QuickBooks item
                                        ' marks the whole day invalid, and the receipt is not
                                        ' created. The loop still continues, so every unmapped
                                        ' product type in the day is reported.
                                        If qbconn.isListItemValid(newItemFullName, "Item") = False Then
                                            salesItemsValid = False
                                            salesReceiptAdded = False
                                            CommonMethod.LogEntry(logErrorFile, .EntityName & " Sales Receipt for " &
                                                                  firstProcessDate.ToShortDateString, True)
                                            msg = "Treez Product Type '" & treezProductType &
                                                "' is not mapped to a QuickBooks Item."
                                            summaryErrorList.Add(CType(cmbSelectLocation.SelectedItem, TreezEntity).EntityName,
                                                CType(cmbSelectLocation.SelectedItem, TreezEntity).TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                            CommonMethod.LogEntry(logErrorFile, msg, True)
                                        End If

                                        Dim salesReceiptLineItem As New QBSDKHelper.SalesReceiptLine
                                        Dim salesReceiptCustomer As New QBSDKHelper.QBRatePriceLevel
                                        ' ShowDiscount unset or False puts the net sales amount on
                                        ' the item line. When True, the line gets the gross amount
                                        ' (TxnSales + TxnDiscount) and TxnDiscount goes into
                                        ' discountItems for a separate line. Net 90 with a
                                        ' discount of 10 gives a 100.00 item line and a discount
                                        ' row of 10.
                                        If .ShowDiscount Is Nothing Or .ShowDiscount = False Then
                                            ' Includes Discount
                                            salesReceiptLineItem.isGroupItem = False
                                            Dim salesReceiptLineItemRefInfo As New QBRef
                                            ' The item is referenced by FullName rather than
                                            ' ListID, because the name may have had the customer
                                            ' type added to it as a string.
                                            salesReceiptLineItemRefInfo.FullName = newItemFullName

                                            salesReceiptLineItem.ItemOrGroupRef = salesReceiptLineItemRefInfo

                                            Dim salesReceiptNonGroupLineItem As New SalesReceiptLineItem

                                            ' Assign the Item object to the Line item
                                            salesReceiptNonGroupLineItem.ItemRef = salesReceiptLineItemRefInfo

                                            ' The class found for the current customer type, if
                                            ' any, goes on the line, not on the receipt header.
                                            If Not thirdPartyQBClassRef Is Nothing Then salesReceiptNonGroupLineItem.ClassRef = thirdPartyQBClassRef

                                            salesReceiptCustomer = New QBSDKHelper.QBRatePriceLevel
                                            ' Rates are rounded to cents away from zero, so 12.345
                                            ' becomes 12.35.
                                            salesReceiptCustomer.Rate = Math.Round(receipt.TxnSales.Value, 2, MidpointRounding.AwayFromZero)

                                            salesReceiptNonGroupLineItem.RatePriceLevel = salesReceiptCustomer

                                            salesReceiptLineItem.SalesReceiptNonGroup = salesReceiptNonGroupLineItem
                                        Else
                                            ' Does NOT include Discount
                                            salesReceiptLineItem.isGroupItem = False
                                            Dim salesReceiptLineItemRefInfo As New QBRef
                                            salesReceiptLineItemRefInfo.FullName = newItemFullName

                                            salesReceiptLineItem.ItemOrGroupRef = salesReceiptLineItemRefInfo

                                            Dim salesReceiptNonGroupLineItem As New SalesReceiptLineItem

                                            ' Assign the Item object to the Line item
                                            salesReceiptNonGroupLineItem.ItemRef = salesReceiptLineItemRefInfo

                                            If Not thirdPartyQBClassRef Is Nothing Then salesReceiptNonGroupLineItem.ClassRef = thirdPartyQBClassRef

                                            salesReceiptCustomer = New QBSDKHelper.QBRatePriceLevel
                                            salesReceiptCustomer.Rate = Math.Round(receipt.TxnSales.Value + receipt.TxnDiscount.Value, 2, MidpointRounding.AwayFromZero)

                                            salesReceiptNonGroupLineItem.RatePriceLevel = salesReceiptCustomer

                                            salesReceiptLineItem.SalesReceiptNonGroup = salesReceiptNonGroupLineItem

                                            ' With gross lines, the day's discounts are collected
                                            ' per customer type and posted later as discount
                                            ' lines.
                                            discountItems = UpdateDiscountsReturnsList(discountItems, newCustomerType, receipt.TxnDiscount.Value)
                                        End If

                                        ' Lines whose rounded rate is zero are dropped. Their rate
                                        ' is still added to the totals below, where it adds
                                        ' nothing.
                                        If Math.Round(salesReceiptCustomer.Rate.Value, 2, MidpointRounding.AwayFromZero) <> 0 Then
                                            addedSalesReceiptLineItem.Add(salesReceiptLineItem)
                                        End If

                                        ' Returns are tracked per customer type whatever the
                                        ' discount setting. When ShowDiscount is True,
                                        ' TxnDiscountReturns is added to both the returns list and
                                        ' the discounts list.
                                        returnItems = UpdateDiscountsReturnsList(returnItems, newCustomerType, receipt.TxnReturns.Value)

                                        If .ShowDiscount Is Nothing Or .ShowDiscount = False Then
                                            ' Includes Discount

                                        Else
                                            ' Does NOT include Discount
                                            returnItems = UpdateDiscountsReturnsList(returnItems, newCustomerType, receipt.TxnDiscountReturns.Value)
                                            discountItems = UpdateDiscountsReturnsList(discountItems, newCustomerType, receipt.TxnDiscountReturns.Value)
                                        End If

                                        ' Excise
                                        If receipt.Excise_Tax_Amount.Value <> 0 Then

                                            ' Split example: AL_Cost 50, AL_CostArmsLength 60,
                                            ' Excise_Tax_Amount 15. The first part grows by 60 -
                                            ' 50 = 10 and the second by 50 + 15 - 60 = 5. The two
                                            ' parts always add up to the ticket's excise amount.
                                            exciseTaxALTotal = exciseTaxALTotal + (receipt.AL_CostArmsLength.Value - receipt.AL_Cost.Value)
                                            exciseTaxTotal = exciseTaxTotal + (receipt.AL_Cost.Value + receipt.Excise_Tax_Amount.Value - receipt.AL_CostArmsLength.Value)

                                        End If

                                        ' Incremented on every ticket, but only its zero value is
                                        ' ever tested.
                                        hasSetTxnDate = hasSetTxnDate + 1

                                        ' Both running totals take this ticket's rate, net or
                                        ' gross according to ShowDiscount.
                                        receiptTotal = receiptTotal + salesReceiptCustomer.Rate.Value
                                        totalTreezSales = totalTreezSales + salesReceiptCustomer.Rate.Value

                                        ' COGS
                                        If .ExciseInCOGS = True Then
                                            cogsTotal += receipt.CostArmsLength

                                            If receipt.CostArmsLength Then
                                                Dim ci As New InvoiceItemTypeSummary
                                                ci.ItemType = receipt.ProductType
                                                ci.CustType = newCustomerType
                                                ci.Amount = receipt.CostArmsLength.Value
                                                default_CostItems.Add(ci)
                                            End If
                                        Else
                                            cogsTotal += receipt.Cost

                                            If receipt.Cost Then
                                                Dim ci As New InvoiceItemTypeSummary
                                                ci.ItemType = receipt.ProductType
                                                ci.CustType = newCustomerType
                                                ci.Amount = receipt.Cost.Value
                                                default_CostItems.Add(ci)
                                            End If
                                        End If

                                        ' Non-inventory fee amounts are collected per customer
                                        ' type and posted later as "Card Fees" lines.
                                        nonInventoryItems = UpdateDiscountsReturnsList(nonInventoryItems, newCustomerType, receipt.TxnNonInvFeesAmt.Value)
                                    Next

                                    ' One unmapped product type anywhere in the day stops the
                                    ' receipt. Everything in the other branch (payments, memos and
                                    ' the journal entry) is skipped for the day, and because
                                    ' salesReceiptAdded is False, isSuccess is cleared at the end.
                                    If Not salesItemsValid Then
                                        CommonMethod.LogEntry(logErrorFile, .EntityName & " Sales Receipt for " &
                                                              firstProcessDate.ToShortDateString, True)
                                        msg = "No valid sales items from Treez. Sales Receipt was not created."
                                        summaryErrorList.Add(CType(cmbSelectLocation.SelectedItem, TreezEntity).EntityName,
                                            CType(cmbSelectLocation.SelectedItem, TreezEntity).TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                        CommonMethod.LogEntry(logErrorFile, msg, True)
                                    Else
                                        ' Closes the last customer type group with its own
                                        ' subtotal. A second subtotal labelled "Total Sales"
                                        ' follows at once, before any discount, return, fee or tax
                                        ' lines.
                                        If addedSalesReceiptLineItem.Count > 0 And Not String.IsNullOrEmpty(newCustomerType) Then
                                            Dim salesReceiptSubtotalLine As New SalesReceiptLine
                                            salesReceiptSubtotalLine.isGroupItem = False
                                            Dim salesReceiptSubtotalLineItemRefInfo As New QBRef
                                            salesReceiptSubtotalLineItemRefInfo.ListID = .QBSubtotalItemID
                                            salesReceiptSubtotalLine.ItemOrGroupRef = salesReceiptSubtotalLineItemRefInfo
                                            Dim salesReceiptSubtotalLineItem As New QBSDKHelper.SalesReceiptLineItem
                                            salesReceiptSubtotalLineItem.ItemRef = salesReceiptSubtotalLineItemRefInfo
                                            salesReceiptSubtotalLineItem.Desc = newCustomerType & " Sales"
                                            salesReceiptSubtotalLine.SalesReceiptNonGroup = salesReceiptSubtotalLineItem
                                            addedSalesReceiptLineItem.Add(salesReceiptSubtotalLine)
                                        End If

                                        If addedSalesReceiptLineItem.Count > 0 Then
                                            Dim salesReceiptSubtotalLine As New SalesReceiptLine
                                            salesReceiptSubtotalLine.isGroupItem = False
                                            Dim salesReceiptSubtotalLineItemRefInfo As New QBRef
                                            salesReceiptSubtotalLineItemRefInfo.ListID = .QBSubtotalItemID
                                            salesReceiptSubtotalLine.ItemOrGroupRef = salesReceiptSubtotalLineItemRefInfo
                                            Dim salesReceiptSubtotalLineItem As New QBSDKHelper.SalesReceiptLineItem
                                            salesReceiptSubtotalLineItem.ItemRef = salesReceiptSubtotalLineItemRefInfo
                                            salesReceiptSubtotalLineItem.Desc = "Total Sales"
                                            salesReceiptSubtotalLine.SalesReceiptNonGroup = salesReceiptSubtotalLineItem
                                            addedSalesReceiptLineItem.Add(salesReceiptSubtotalLine)
                                        End If

                                        ' Discount rows are sorted by customer type so the lines
                                        ' come out in a stable order. Rows with a zero amount are
                                        ' skipped.
                                        If discountItems.Count > 0 Then
                                            If discountItems.Count > 1 Then discountItems.Sort(Function(x, y) x.TreezValue.CompareTo(y.TreezValue))

                                            For Each salesReceiptDiscountRecord In discountItems
                                                ' Cleared so that the per-type item name built below
                                                ' starts from the configured discount item's name
                                                ' only.
                                                treezProductType = ""
                                                If salesReceiptDiscountRecord.Amount.Value <> 0 Then
                                                    Dim salesReceiptDiscountLine As New SalesReceiptLine
                                                    salesReceiptDiscountLine.isGroupItem = False
                                                    Dim salesReceiptDiscountLineItemRefInfo As New QBRef
                                                    ' With item grouping, the discount posts to a
                                                    ' per-type discount item. Its name is the configured
                                                    ' discount item's full name plus the customer type.
                                                    ' Any SDK exception during either lookup is
                                                    ' swallowed, and when no per-type item is found the
                                                    ' configured discount item stands in.
                                                    If productGroupby = 1 And productGroupType = "Item" Then
                                                        ' The configured discount item is read by ListID
                                                        ' only to learn its FullName.
                                                        qbInventoryItemListID = .QBDiscountItemID
                                                        Dim salesReceiptInventoryLineItem As New QBSDKHelper.ItemDiscount
                                                        Try
                                                            Dim queryItem As New QBSDKHelper.ItemDiscountQuery
                                                            queryItem.ListIDList.Add(qbInventoryItemListID)
                                                            salesReceiptInventoryLineItem =
                                                                queryItem.QuerySingle(qbconn, qbResponse)
                                                            If salesReceiptDiscountRecord IsNot Nothing Then
                                                                treezProductType = salesReceiptInventoryLineItem.FullName
                                                            End If
                                                        Catch ex As Exception

                                                        End Try

                                                        ' The per-type name is the discount item's name, a
                                                        ' space and the customer type. A name longer than 31
                                                        ' characters is cut to its first 31.
                                                        treezProductType = treezProductType & " " & salesReceiptDiscountRecord.TreezValue
                                                        If treezProductType.Trim.Length > 31 Then treezProductType = treezProductType.Substring(0, 31)

                                                        salesReceiptInventoryLineItem = New QBSDKHelper.ItemDiscount
                                                        Try
                                                            Dim queryDiscountItem As New QBSDKHelper.ItemDiscountQuery
                                                            queryDiscountItem.FullNameList.Add(treezProductType)
                                                            salesReceiptInventoryLineItem =
                                                                queryDiscountItem.QuerySingle(qbconn, qbResponse)
                                                            If salesReceiptDiscountRecord IsNot Nothing Then
                                                                treezProductType = salesReceiptInventoryLineItem.FullName
                                                                salesReceiptDiscountLineItemRefInfo.ListID = salesReceiptInventoryLineItem.ListID
                                                            End If
                                                        Catch ex As Exception

                                                        End Try
                                                        If String.IsNullOrEmpty(salesReceiptDiscountLineItemRefInfo.ListID) Then salesReceiptDiscountLineItemRefInfo.ListID = .QBDiscountItemID

                                                    Else
                                                        salesReceiptDiscountLineItemRefInfo.ListID = .QBDiscountItemID
                                                    End If

                                                    salesReceiptDiscountLine.ItemOrGroupRef = salesReceiptDiscountLineItemRefInfo
                                                    Dim salesReceiptDiscountRecordItem As New QBSDKHelper.SalesReceiptLineItem
                                                    salesReceiptDiscountRecordItem.ItemRef = salesReceiptDiscountLineItemRefInfo
                                                    ' The description is "Discounts" plus the customer
                                                    ' type, trimmed, so a row with an empty type reads
                                                    ' just "Discounts".
                                                    salesReceiptDiscountRecordItem.Desc = ("Discounts " & salesReceiptDiscountRecord.TreezValue).Trim

                                                    Dim salesReceiptDiscountPricing As New QBSDKHelper.QBRatePriceLevel
                                                    salesReceiptDiscountPricing.Rate =
                                                        Math.Round(salesReceiptDiscountRecord.Amount.Value, 2, MidpointRounding.AwayFromZero)

                                                    salesReceiptDiscountRecordItem.RatePriceLevel = salesReceiptDiscountPricing

                                                    ' The discount line's class comes from the row's own
                                                    ' customer type, built the same way as for ticket
                                                    ' lines. Discounts therefore land in the same
                                                    ' per-type class as the sales of that type.
                                                    classFullName = ""
                                                    thirdPartyQBClassRef = Nothing
                                                    If productGroupby = 1 And productGroupType = "Class" Then
                                                        If String.IsNullOrEmpty(classRef.ListID) Then
                                                            classFullName = salesReceiptDiscountRecord.TreezValue
                                                        Else
                                                            ' Look up master Class name
                                                            Dim checkClassQuery As New ClassQuery
                                                            checkClassQuery.ListIDList.Add(classRef.ListID)
                                                            Dim existingClass As QBSDKHelper.Class =
                                                                checkClassQuery.QuerySingle(qbconn, qbResponse)
                                                            If qbResponse.isValidResponse Then
                                                                classFullName = existingClass.FullName & ":" & salesReceiptDiscountRecord.TreezValue
                                                            Else
                                                                classFullName = salesReceiptDiscountRecord.TreezValue
                                                            End If
                                                        End If

                                                        Dim queryClasses As New ClassQuery
                                                        queryClasses.FullNameList.Add(classFullName)
                                                        Dim oQBClass As QBSDKHelper.Class =
                                                            queryClasses.QuerySingle(qbconn, qbResponse)

                                                        If qbResponse.isValidResponse Then
                                                            thirdPartyQBClassRef = New QBSDKHelper.QBRef
                                                            thirdPartyQBClassRef.ListID = oQBClass.ListID
                                                        End If
                                                    End If
                                                    If Not thirdPartyQBClassRef Is Nothing Then salesReceiptDiscountRecordItem.ClassRef = thirdPartyQBClassRef

                                                    salesReceiptDiscountLine.SalesReceiptNonGroup = salesReceiptDiscountRecordItem
                                                    addedSalesReceiptLineItem.Add(salesReceiptDiscountLine)
                                                    ' Discount amounts are subtracted from both running
                                                    ' totals, whereas return and fee amounts below are
                                                    ' added.
                                                    receiptTotal = receiptTotal - salesReceiptDiscountPricing.Rate.Value

                                                    totalTreezSales = totalTreezSales - salesReceiptDiscountPricing.Rate.Value
                                                End If
                                            Next
                                        End If

                                        ' Return rows follow the discount pattern with the
                                        ' configured return item. With item grouping, the per-type
                                        ' return item is an other-charge item and is referenced by
                                        ' FullName rather than ListID.
                                        If returnItems.Count > 0 Then
                                            If returnItems.Count > 1 Then returnItems.Sort(Function(x, y) x.TreezValue.CompareTo(y.TreezValue))

                                            For Each salesReceiptReturnRecord In returnItems
                                                If salesReceiptReturnRecord.Amount.Value <> 0 Then
                                                    Dim salesReceiptReturnLine As New SalesReceiptLine
                                                    salesReceiptReturnLine.isGroupItem = False
                                                    Dim salesReceiptReturnLineItemRefInfo As New QBRef
                                                    If productGroupby = 1 And productGroupType = "Item" Then
                                                        ' The configured return item is read by ListID to
                                                        ' learn its FullName, which starts the per-type
                                                        ' name.
                                                        qbInventoryItemListID = .QBReturnItemID
                                                        Dim salesReceiptInventoryLineItem As New QBSDKHelper.ItemOtherCharge
                                                        Try
                                                            Dim queryItem As New QBSDKHelper.ItemOtherChargeQuery
                                                            queryItem.ListIDList.Add(qbInventoryItemListID)
                                                            salesReceiptInventoryLineItem =
                                                                queryItem.QuerySingle(qbconn, qbResponse)
                                                            If salesReceiptReturnRecord IsNot Nothing Then
                                                                treezProductType = salesReceiptInventoryLineItem.FullName
                                                            End If
                                                        Catch ex As Exception

                                                        End Try

                                                        ' The per-type return name is the item name, a space
                                                        ' and the customer type, such as "Returns Medical
                                                        ' Use". A name longer than 31 characters is cut to
                                                        ' its first 31.
                                                        treezProductType = treezProductType & " " & salesReceiptReturnRecord.TreezValue
                                                        If treezProductType.Trim.Length > 31 Then treezProductType = treezProductType.Substring(0, 31)

                                                        salesReceiptInventoryLineItem = New QBSDKHelper.ItemOtherCharge
                                                        Try
                                                            Dim queryReturnItem As New QBSDKHelper.ItemOtherChargeQuery
                                                            queryReturnItem.FullNameList.Add(treezProductType)
                                                            salesReceiptInventoryLineItem =
                                                                queryReturnItem.QuerySingle(qbconn, qbResponse)
                                                            If salesReceiptReturnRecord IsNot Nothing Then
                                                                treezProductType = salesReceiptInventoryLineItem.FullName
                                                                salesReceiptReturnLineItemRefInfo.FullName = salesReceiptInventoryLineItem.FullName
                                                            End If
                                                        Catch ex As Exception

                                                        End Try

                                                        ' The configured return item stands in only when no
                                                        ' per-type item was found.
                                                        If String.IsNullOrEmpty(salesReceiptReturnLineItemRefInfo.FullName) Then salesReceiptReturnLineItemRefInfo.ListID = .QBReturnItemID
                                                    Else
                                                        ' Without item grouping, every return line uses the
                                                        ' configured return item.
                                                        salesReceiptReturnLineItemRefInfo.ListID = .QBReturnItemID
                                                    End If

                                                    salesReceiptReturnLine.ItemOrGroupRef = salesReceiptReturnLineItemRefInfo

                                                    Dim salesReceiptReturnRecordItem As New QBSDKHelper.SalesReceiptLineItem
                                                    salesReceiptReturnRecordItem.ItemRef = salesReceiptReturnLineItemRefInfo
                                                    ' The description is "Returns" plus the customer
                                                    ' type, trimmed.
                                                    salesReceiptReturnRecordItem.Desc = ("Returns " & salesReceiptReturnRecord.TreezValue).Trim

                                                    Dim salesReceiptReturnPricing As New QBSDKHelper.QBRatePriceLevel
                                                    salesReceiptReturnPricing.Rate =
                                                        Math.Round(salesReceiptReturnRecord.Amount.Value, 2, MidpointRounding.AwayFromZero)
                                                    salesReceiptReturnRecordItem.RatePriceLevel = salesReceiptReturnPricing

                                                    ' The return line's class is built from the row's
                                                    ' customer type, exactly as for discount lines.
                                                    classFullName = ""
                                                    thirdPartyQBClassRef = Nothing
                                                    If productGroupby = 1 And productGroupType = "Class" Then
                                                        If String.IsNullOrEmpty(classRef.ListID) Then
                                                            classFullName = salesReceiptReturnRecord.TreezValue
                                                        Else
                                                            ' Look up master Class name
                                                            Dim checkClassQuery As New ClassQuery
                                                            checkClassQuery.ListIDList.Add(classRef.ListID)
                                                            Dim existingClass As QBSDKHelper.Class =
                                                                checkClassQuery.QuerySingle(qbconn, qbResponse)
                                                            If qbResponse.isValidResponse Then
                                                                classFullName = existingClass.FullName & ":" & salesReceiptReturnRecord.TreezValue
                                                            Else
                                                                classFullName = salesReceiptReturnRecord.TreezValue
                                                            End If
                                                        End If

                                                        Dim queryClasses As New ClassQuery
                                                        queryClasses.FullNameList.Add(classFullName)
                                                        Dim oQBClass As QBSDKHelper.Class =
                                                            queryClasses.QuerySingle(qbconn, qbResponse)

                                                        If qbResponse.isValidResponse Then
                                                            thirdPartyQBClassRef = New QBSDKHelper.QBRef
                                                            thirdPartyQBClassRef.ListID = oQBClass.ListID
                                                        End If
                                                    End If

                                                    If Not thirdPartyQBClassRef Is Nothing Then salesReceiptReturnRecordItem.ClassRef = thirdPartyQBClassRef

                                                    salesReceiptReturnLine.SalesReceiptNonGroup = salesReceiptReturnRecordItem

                                                    addedSalesReceiptLineItem.Add(salesReceiptReturnLine)
                                                    ' Return amounts are added to both running totals.
                                                    receiptTotal = receiptTotal + salesReceiptReturnPricing.Rate.Value

                                                    totalTreezSales = totalTreezSales + salesReceiptReturnPricing.Rate.Value
                                                End If
                                            Next
                                        End If

                                        ' paymenttypeData gathers the day's rows for every mapped
                                        ' payment type; giftcardData holds the separate rewards
                                        ' rows. totalPayoutAmount sums fees that have no fee item
                                        ' mapped.
                                        Dim paymenttypeData As New List(Of TreezAPI.PayTypePayment)
                                        Dim giftcardData As New List(Of TreezAPI.PayTypePayment)
                                        Dim totalPayoutAmount As Decimal = 0

                                        ' One Treez call is made per mapped payment type, each
                                        ' using that type's own deposit cutoff time.
                                        For Each paymentItem In .PaymentItemXref
                                            Dim depositCutoff As DateTime
                                            ' A payment type with no cutoff uses 23:59:59. Only
                                            ' the cutoff's time of day is kept and moved onto the
                                            ' process date. A cutoff of "17:00" on the 5th gives
                                            ' the 5th at 17:00:00. DateTime.Parse reads both
                                            ' strings in the current culture.
                                            If String.IsNullOrEmpty(paymentItem.DepositCutoff) Then
                                                depositCutoff = DateTime.Parse("23:59:59")
                                            Else
                                                depositCutoff = DateTime.Parse(paymentItem.DepositCutoff)
                                            End If
                                            Dim todayDepositCutoff As DateTime =
                                                DateTime.Parse(firstProcessDate.Date.ToShortDateString).Add(New TimeSpan(depositCutoff.Hour, depositCutoff.Minute, depositCutoff.Second))

                                            Dim tempPaymentData As List(Of TreezAPI.PayTypePayment) =
                                                TreezAPI.GetPaymentsByType(CInt(.TreezAPIStoreID.Value), todayDepositCutoff, paymentItem.TreezValue)

                                            ' Only payment types that return rows contribute to
                                            ' the day's payment data.
                                            If tempPaymentData.Count > 0 Then paymenttypeData.AddRange(tempPaymentData)
                                        Next

                                        ' Get Rewards Redemption
                                        giftcardData =
                                            TreezAPI.GetPaymentsByType(CInt(.TreezAPIStoreID.Value), firstProcessDate.Date, "REWARDS")

                                        ' A day with no payment rows is skipped before anything is
                                        ' added to QuickBooks. This path changes neither
                                        ' salesReceiptAdded nor isSuccess. Continue While also
                                        ' skips the date save and the per-day completion log, so a
                                        ' later day in the run may still save its date.
                                        If paymenttypeData.Count = 0 Then
                                            CommonMethod.LogEntry(logFile, .EntityName & " Sales Receipt for " &
                                                                      firstProcessDate.ToShortDateString, False)
                                            msg = "No Payment data is available in the Treez data."
                                            msg &= " Sales Receipt is not created."
                                            summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipt", firstProcessDate, msg)
                                            CommonMethod.LogEntry(logFile, msg, False)
                                            firstProcessDate = firstProcessDate.AddDays(1)
                                            Continue While
                                        End If

                                        ' Rows are sorted by payment type and then by deposit
                                        ' break, so the rows of one type and break are adjacent.
                                        paymenttypeData.Sort(Function(x, y) If(x.PaymentType.CompareTo(y.PaymentType) = 0, x.DepositBreak.Value.CompareTo(y.DepositBreak.Value), x.PaymentType.CompareTo(y.PaymentType)))

                                        ' For each mapped payment type, tips are summed. Fees come
                                        ' from the Treez processor and payment fee amounts, or,
                                        ' when FeeAmount is set, from the payment count times that
                                        ' flat fee: 40 payments at 0.50 give 20.00.
                                        For Each paymentItem In .PaymentItemXref
                                            Dim feeAmount As Decimal = 0

                                            ' Get Tips Associated with payment
                                            tipsTotal = tipsTotal +
                                                paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue).
                                                Sum(Function(x) x.ProcessorTipAmount.Value)

                                            ' Fees from Treez
                                            If paymentItem.FeeAmount Is Nothing Then
                                                feeAmount =
                                                    paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue).
                                                    Sum(Function(x) x.ProcessorFeeAmount.Value + x.PaymentFeeAmount.Value)
                                            Else
                                                feeAmount =
                                                    paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue).
                                                    Sum(Function(x) x.PaymentTypeCount.Value) * paymentItem.FeeAmount.Value
                                            End If

                                            ' A non-zero fee posts to the payment type's mapped
                                            ' processor fee item. Without a mapped item, the fee
                                            ' is logged and routed to the non-inventory fee lines
                                            ' instead.
                                            If feeAmount <> 0 Then
                                                If Not String.IsNullOrEmpty(paymentItem.QBProcessorFeeItemListID) Then
                                                    Dim salesReceiptFeeLine As New SalesReceiptLine
                                                    salesReceiptFeeLine.isGroupItem = False
                                                    Dim salesReceiptFeeLineItemRefInfo As New QBRef
                                                    salesReceiptFeeLineItemRefInfo.ListID = paymentItem.QBProcessorFeeItemListID
                                                    salesReceiptFeeLine.ItemOrGroupRef = salesReceiptFeeLineItemRefInfo
                                                    Dim salesReceiptFeeLineItem As New QBSDKHelper.SalesReceiptLineItem
                                                    salesReceiptFeeLineItem.ItemRef = salesReceiptFeeLineItemRefInfo
                                                    salesReceiptFeeLineItem.Desc = paymentItem.TreezValue & " Fees"

                                                    Dim salesReceiptFeeLineCustomer As New QBSDKHelper.QBRatePriceLevel
                                                    salesReceiptFeeLineCustomer.Rate = Math.Round(feeAmount, 2, MidpointRounding.AwayFromZero)
                                                    salesReceiptFeeLineItem.RatePriceLevel = salesReceiptFeeLineCustomer

                                                    ' Both class values are cleared just before the
                                                    ' check that reads them, so fee lines never get a
                                                    ' class.
                                                    classFullName = ""
                                                    thirdPartyQBClassRef = Nothing

                                                    If Not thirdPartyQBClassRef Is Nothing Then salesReceiptFeeLineItem.ClassRef = thirdPartyQBClassRef

                                                    salesReceiptFeeLine.SalesReceiptNonGroup = salesReceiptFeeLineItem

                                                    ' Fee lines add to both totals. The payment sums
                                                    ' below include the same fees, so the two sides
                                                    ' match.
                                                    addedSalesReceiptLineItem.Add(salesReceiptFeeLine)
                                                    totalTreezSales = totalTreezSales + salesReceiptFeeLineCustomer.Rate.Value
                                                    receiptTotal = receiptTotal + salesReceiptFeeLineCustomer.Rate.Value
                                                Else
                                                    CommonMethod.LogEntry(logFile, .EntityName & " Invoice for " &
                                                                      firstProcessDate.ToShortDateString, False)
                                                    msg = "Payment type " & paymentItem.TreezValue &
                                                      " has a processor fee and a Fees account is not mapped."
                                                    msg &= "The fee amount of " & feeAmount.ToString("N2") &
                                                           " is shown as a NON-INV Fee on the invoice."
                                                    summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Invoice/Payments",
                                                                    firstProcessDate, msg)
                                                    CommonMethod.LogEntry(logFile, msg, False)
                                                    totalPayoutAmount = totalPayoutAmount + feeAmount
                                                End If
                                            End If
                                        Next

                                        ' Unmapped fees go to the non-inventory fees lines.
                                        If totalPayoutAmount <> 0 Then
                                            ' The row is keyed by an empty customer type, so its
                                            ' line description trims to just "Card Fees". The
                                            ' amount is also added to paymentTotal.
                                            nonInventoryItems = UpdateDiscountsReturnsList(nonInventoryItems, "", totalPayoutAmount)
                                            paymentTotal += totalPayoutAmount
                                        End If

                                        ' Non-inventory rows follow the discount pattern: they are
                                        ' sorted by customer type and zero rows are skipped. With
                                        ' item grouping, a per-type other-charge item is looked up
                                        ' by name, falling back to the configured non-inventory
                                        ' fee item by ListID.
                                        If nonInventoryItems.Count > 0 Then
                                            If nonInventoryItems.Count > 1 Then nonInventoryItems.Sort(Function(x, y) x.TreezValue.CompareTo(y.TreezValue))

                                            For Each salesReceiptNonInventoryRecord In nonInventoryItems
                                                If salesReceiptNonInventoryRecord.Amount.Value <> 0 Then
                                                    Dim salesReceiptNonInventoryLine As New SalesReceiptLine
                                                    salesReceiptNonInventoryLine.isGroupItem = False
                                                    Dim salesReceiptNonInventoryLineItemRefInfo As New QBRef
                                                    If productGroupby = 1 And productGroupType = "Item" Then
                                                        qbInventoryItemListID = .QBNonInvFeesItemID
                                                        Dim salesReceiptInventoryLineItem As New QBSDKHelper.ItemOtherCharge
                                                        Try
                                                            Dim queryItem As New QBSDKHelper.ItemOtherChargeQuery
                                                            queryItem.ListIDList.Add(qbInventoryItemListID)
                                                            salesReceiptInventoryLineItem =
                                                                queryItem.QuerySingle(qbconn, qbResponse)
                                                            If salesReceiptNonInventoryRecord IsNot Nothing Then
                                                                treezProductType = salesReceiptInventoryLineItem.FullName
                                                            End If
                                                        Catch ex As Exception

                                                        End Try

                                                        treezProductType = treezProductType & " " & salesReceiptNonInventoryRecord.TreezValue
                                                        ' The per-type fee item name is the configured
                                                        ' item's name, a space and the customer type. A name
                                                        ' longer than 31 characters is cut to its first 31.
                                                        If treezProductType.Trim.Length > 31 Then treezProductType = treezProductType.Substring(0, 31)

                                                        salesReceiptInventoryLineItem = New QBSDKHelper.ItemOtherCharge
                                                        Try
                                                            Dim queryNonInventoryItem As New QBSDKHelper.ItemOtherChargeQuery
                                                            queryNonInventoryItem.FullNameList.Add(treezProductType)
                                                            salesReceiptInventoryLineItem =
                                                                queryNonInventoryItem.QuerySingle(qbconn, qbResponse)
                                                            If salesReceiptNonInventoryRecord IsNot Nothing Then
                                                                treezProductType = salesReceiptInventoryLineItem.FullName
                                                                salesReceiptNonInventoryLineItemRefInfo.ListID = salesReceiptInventoryLineItem.ListID
                                                            End If
                                                        Catch ex As Exception

                                                        End Try
                                                        If String.IsNullOrEmpty(salesReceiptNonInventoryLineItemRefInfo.ListID) Then salesReceiptNonInventoryLineItemRefInfo.ListID = .QBNonInvFeesItemID

                                                    Else
                                                        ' Without item grouping, every fee line uses the
                                                        ' configured non-inventory fee item.
                                                        salesReceiptNonInventoryLineItemRefInfo.ListID = .QBNonInvFeesItemID
                                                    End If

                                                    salesReceiptNonInventoryLine.ItemOrGroupRef = salesReceiptNonInventoryLineItemRefInfo

                                                    Dim salesReceiptNonInventoryRecordItem As New QBSDKHelper.SalesReceiptLineItem
                                                    salesReceiptNonInventoryRecordItem.ItemRef = salesReceiptNonInventoryLineItemRefInfo
                                                    ' The description is "Card Fees" plus the customer
                                                    ' type, trimmed.
                                                    salesReceiptNonInventoryRecordItem.Desc = ("Card Fees " & salesReceiptNonInventoryRecord.TreezValue).Trim

                                                    Dim salesReceiptNonInventoryPricing As New QBSDKHelper.QBRatePriceLevel
                                                    salesReceiptNonInventoryPricing.Rate = Math.Round(salesReceiptNonInventoryRecord.Amount.Value, 2, MidpointRounding.AwayFromZero)
                                                    salesReceiptNonInventoryRecordItem.RatePriceLevel = salesReceiptNonInventoryPricing

                                                    ' The fee line's class is built from the row's
                                                    ' customer type, as for discount and return lines.
                                                    classFullName = ""
                                                    thirdPartyQBClassRef = Nothing
                                                    If productGroupby = 1 And productGroupType = "Class" Then
                                                        If String.IsNullOrEmpty(classRef.ListID) Then
                                                            classFullName = salesReceiptNonInventoryRecord.TreezValue
                                                        Else
                                                            ' Look up master Class name
                                                            Dim checkClassQuery As New ClassQuery
                                                            checkClassQuery.ListIDList.Add(classRef.ListID)
                                                            Dim existingClass As QBSDKHelper.Class =
                                                                checkClassQuery.QuerySingle(qbconn, qbResponse)
                                                            If qbResponse.isValidResponse Then
                                                                classFullName = existingClass.FullName & ":" & salesReceiptNonInventoryRecord.TreezValue
                                                            Else
                                                                classFullName = salesReceiptNonInventoryRecord.TreezValue
                                                            End If
                                                        End If

                                                        Dim queryClasses As New ClassQuery
                                                        queryClasses.FullNameList.Add(classFullName)
                                                        Dim oQBClass As QBSDKHelper.Class =
                                                            queryClasses.QuerySingle(qbconn, qbResponse)

                                                        If qbResponse.isValidResponse Then
                                                            thirdPartyQBClassRef = New QBSDKHelper.QBRef
                                                            thirdPartyQBClassRef.ListID = oQBClass.ListID
                                                        End If
                                                    End If

                                                    If Not thirdPartyQBClassRef Is Nothing Then salesReceiptNonInventoryRecordItem.ClassRef = thirdPartyQBClassRef

                                                    salesReceiptNonInventoryLine.SalesReceiptNonGroup = salesReceiptNonInventoryRecordItem

                                                    addedSalesReceiptLineItem.Add(salesReceiptNonInventoryLine)
                                                    ' Non-inventory fee amounts are added to both
                                                    ' running totals.
                                                    receiptTotal = receiptTotal + salesReceiptNonInventoryPricing.Rate.Value

                                                    totalTreezSales = totalTreezSales + salesReceiptNonInventoryPricing.Rate.Value
                                                End If
                                            Next
                                        End If

                                        ' One tips line carries the day's processor tips across
                                        ' all mapped payment types. It posts to the tip item with
                                        ' no class.
                                        If tipsTotal <> 0 Then
                                            Dim salesReceiptTipsLine As New SalesReceiptLine
                                            salesReceiptTipsLine.isGroupItem = False
                                            Dim salesReceiptTipsLineItemRefInfo As New QBRef
                                            salesReceiptTipsLineItemRefInfo.ListID = .QBTipItemID
                                            salesReceiptTipsLine.ItemOrGroupRef = salesReceiptTipsLineItemRefInfo
                                            Dim salesReceiptTipsLineItem As New QBSDKHelper.SalesReceiptLineItem
                                            salesReceiptTipsLineItem.ItemRef = salesReceiptTipsLineItemRefInfo
                                            salesReceiptTipsLineItem.Desc = "Tips"

                                            Dim salesReceiptTipsLineCustomer As New QBSDKHelper.QBRatePriceLevel
                                            salesReceiptTipsLineCustomer.Rate = Math.Round(tipsTotal, 2, MidpointRounding.AwayFromZero)
                                            salesReceiptTipsLineItem.RatePriceLevel = salesReceiptTipsLineCustomer

                                            classFullName = ""
                                            thirdPartyQBClassRef = Nothing

                                            If Not thirdPartyQBClassRef Is Nothing Then
                                            End If

                                            salesReceiptTipsLine.SalesReceiptNonGroup = salesReceiptTipsLineItem

                                            addedSalesReceiptLineItem.Add(salesReceiptTipsLine)
                                            ' Tips add to both totals. The payment sums below
                                            ' include ProcessorTipAmount, so the tips line is
                                            ' matched on the payment side.
                                            receiptTotal = receiptTotal + salesReceiptTipsLineCustomer.Rate
                                            totalTreezSales = totalTreezSales + salesReceiptTipsLineCustomer.Rate
                                        End If

                                        ' A failed tax line blocks the payment-total and rewards
                                        ' steps. It also clears salesReceiptAdded, so the receipt
                                        ' is not added.
                                        Dim taxLineFailed As Boolean = False

                                        ' Taxes
                                        TreezAPI = New TreezAPI(isTreez3Sandbox, webServiceDomain)
                                        ' Tax records are fetched for the day from a fresh
                                        ' TreezAPI instance. Each record carries an area tax type,
                                        ' an area tax name and the amount charged.
                                        Dim taxData As List(Of TreezAPI.Tax) = TreezAPI.GetTaxes(CInt(.TreezAPIStoreID.Value), firstProcessDate)

                                        If taxData.Count > 0 Then
                                            For Each taxRecord In taxData
                                                ' Records whose charge rounds to zero are ignored.
                                                ' These Math.Round calls use the .NET default
                                                ' to-even rounding, so an exact 2.345 becomes 2.34,
                                                ' while the line rates use away-from-zero rounding.
                                                If Math.Round(taxRecord.Tax_Charged.Value, 2) <> 0 Then
                                                    ' Excise records are handled in this branch and
                                                    ' never fall through to the general tax line below.
                                                    If taxRecord.Area_Tax_Type.ToUpper = "Excise".ToUpper Then
                                                        ' The excise record is posted only when the tickets
                                                        ' carried excise amounts; otherwise it is skipped.
                                                        If Math.Round(exciseTaxALTotal, 2) <> 0 Or Not Math.Round(exciseTaxTotal, 2) = 0 Then
                                                            Dim exciseALTax As Boolean = True
                                                            Dim findExciseALXref As TreezXref =
                                                                .TaxItemXref.Find(Function(x) x.TreezValue = taxRecord.Area_Tax_Name)
                                                            ' Posting the Treez excise amount as a single line
                                                            ' requires the record's tax name to be mapped in
                                                            ' TaxItemXref to the configured AL excise item.
                                                            If findExciseALXref Is Nothing OrElse .QBExciseALTaxItemID Is Nothing _
                                                                OrElse String.IsNullOrEmpty(.QBExciseALTaxItemID) Then
                                                                exciseALTax = False
                                                            End If
                                                            ' Single-line case: the Treez charged amount,
                                                            ' rounded to cents, goes on one tax line.
                                                            If exciseALTax AndAlso findExciseALXref.QBListID = .QBExciseALTaxItemID Then
                                                                Dim exciseTaxLineError As String =
                                                                    AddTaxLine(.TaxItemXref, taxRecord, addedSalesReceipt.TxnDate.Value,
                                                                               Math.Round(taxRecord.Tax_Charged.Value, 2), receiptTotal,
                                                                               totalTreezSales,
                                                                               addedSalesReceiptLineItem, entity, firstProcessDate, False)
                                                                If Not String.IsNullOrEmpty(exciseTaxLineError) Then
                                                                    taxLineFailed = True
                                                                    salesReceiptAdded = False
                                                                End If
                                                            Else
                                                                ' Split case: the first part goes on a line flagged
                                                                ' True for AddTaxLine, and the second part on an
                                                                ' unflagged line. A part that rounds to zero adds no
                                                                ' line. With the split example above, this gives
                                                                ' lines of 10.00 and 5.00.
                                                                If Not Math.Round(exciseTaxALTotal, 2) = 0 Then
                                                                    Dim exciseALTaxLine As Boolean = True
                                                                    Dim exciseTaxLineError As String =
                                                                        AddTaxLine(.TaxItemXref, taxRecord, addedSalesReceipt.TxnDate.Value,
                                                                                   Math.Round(exciseTaxALTotal, 2), receiptTotal,
                                                                                   totalTreezSales,
                                                                                   addedSalesReceiptLineItem, entity, firstProcessDate, exciseALTaxLine)
                                                                    If Not String.IsNullOrEmpty(exciseTaxLineError) Then
                                                                        taxLineFailed = True
                                                                        salesReceiptAdded = False
                                                                    End If
                                                                End If

                                                                If Not Math.Round(exciseTaxTotal, 2) = 0 Then
                                                                    Dim exciseTaxLineError As String =
                                                                        AddTaxLine(.TaxItemXref, taxRecord, addedSalesReceipt.TxnDate.Value,
                                                                                   Math.Round(exciseTaxTotal, 2), receiptTotal,
                                                                                   totalTreezSales,
                                                                                   addedSalesReceiptLineItem, entity, firstProcessDate, False)
                                                                    If Not String.IsNullOrEmpty(exciseTaxLineError) Then
                                                                        taxLineFailed = True
                                                                        salesReceiptAdded = False
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                        Continue For
                                                    End If

                                                    ' Every other tax record becomes one line through
                                                    ' AddTaxLine. It receives the receipt date, the
                                                    ' rounded amount, both running totals and the line
                                                    ' list; a non-empty returned string marks the line
                                                    ' as failed.
                                                    Dim taxLineError As String =
                                                        AddTaxLine(.TaxItemXref, taxRecord, addedSalesReceipt.TxnDate.Value,
                                                                   Math.Round(taxRecord.Tax_Charged.Value, 2), receiptTotal, totalTreezSales,
                                                                   addedSalesReceiptLineItem, entity, firstProcessDate, False)

                                                    If Not String.IsNullOrEmpty(taxLineError) Then
                                                        taxLineFailed = True
                                                        salesReceiptAdded = False
                                                    End If
                                                End If
                                            Next
                                        End If

                                        ' Payments are subtracted, and rewards added, only when
                                        ' every tax line succeeded.
                                        If Not taxLineFailed Then
                                            If paymenttypeData.Count > 0 Then
                                                For Each paymentItem In .PaymentItemXref
                                                    ' Without a flat fee, each row contributes gross
                                                    ' paid plus payment fee, processor fee and tip. With
                                                    ' a flat fee, it is gross plus tip, then the count
                                                    ' times the fee. Each sum is added to paymentTotal
                                                    ' and subtracted from totalTreezSales, leaving
                                                    ' totalTreezSales as the lines minus the payments.
                                                    If paymentItem.FeeAmount Is Nothing Then
                                                        paymentTotal = paymentTotal +
                                                        paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue).
                                                                Sum(Function(x) x.GrossReceiptsPaid.Value + x.PaymentFeeAmount.Value + x.ProcessorFeeAmount.Value + x.ProcessorTipAmount.Value)
                                                        totalTreezSales = totalTreezSales -
                                                    paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue).
                                                            Sum(Function(x) x.GrossReceiptsPaid.Value + x.PaymentFeeAmount.Value + x.ProcessorFeeAmount.Value + x.ProcessorTipAmount.Value)
                                                    Else
                                                        paymentTotal = paymentTotal +
                                                        paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue).
                                                                Sum(Function(x) x.GrossReceiptsPaid.Value + x.ProcessorTipAmount.Value)
                                                        totalTreezSales = totalTreezSales -
                                                    paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue).
                                                            Sum(Function(x) x.GrossReceiptsPaid.Value + x.ProcessorTipAmount.Value)
                                                        Dim paymentCount As Integer =
                                                            paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue).
                                                            Sum(Function(x) x.PaymentTypeCount.Value)
                                                        paymentTotal = paymentTotal + paymentCount * paymentItem.FeeAmount.Value
                                                        totalTreezSales = totalTreezSales - paymentCount * paymentItem.FeeAmount.Value
                                                    End If
                                                Next

                                                ' Rounding the Double to cents away from zero keeps
                                                ' floating-point noise from producing a tiny offset
                                                ' line.
                                                totalTreezSales = Math.Round(totalTreezSales, 2, MidpointRounding.AwayFromZero)

                                                ' Giftcard Redemptions
                                                If giftcardData.Count > 0 Then
                                                    ' Rewards redemptions sum GrossReceiptsPaid across
                                                    ' all rewards rows of the day.
                                                    Dim giftCardTotal As Decimal = giftcardData.Sum(Function(x) x.GrossReceiptsPaid.Value)

                                                    If Math.Round(-giftCardTotal, 2) <> 0 Then
                                                        Dim salesReceiptGiftCardLine As New SalesReceiptLine
                                                        salesReceiptGiftCardLine.isGroupItem = False
                                                        Dim salesReceiptGiftCardLineItemRefInfo As New QBRef
                                                        salesReceiptGiftCardLineItemRefInfo.ListID = .QBPointsItemID

                                                        salesReceiptGiftCardLine.ItemOrGroupRef = salesReceiptGiftCardLineItemRefInfo
                                                        Dim salesReceiptGiftCardLineItem As New QBSDKHelper.SalesReceiptLineItem
                                                        salesReceiptGiftCardLineItem.ItemRef = salesReceiptGiftCardLineItemRefInfo
                                                        salesReceiptGiftCardLineItem.Desc = "Rewards Redeemed"

                                                        Dim salesReceiptGiftCardLineCustomer As New QBSDKHelper.QBRatePriceLevel
                                                        ' The rewards line takes the negated total: a
                                                        ' rewards total of 25.00 gives a -25.00 line, which
                                                        ' also lowers totalTreezSales by 25.00.
                                                        salesReceiptGiftCardLineCustomer.Rate = Math.Round(-giftCardTotal, 2, MidpointRounding.AwayFromZero)
                                                        salesReceiptGiftCardLineItem.RatePriceLevel = salesReceiptGiftCardLineCustomer

                                                        salesReceiptGiftCardLine.SalesReceiptNonGroup = salesReceiptGiftCardLineItem

                                                        addedSalesReceiptLineItem.Add(salesReceiptGiftCardLine)
                                                        ' The rewards line counts toward paymentTotal, not
                                                        ' receiptTotal.
                                                        paymentTotal = paymentTotal + salesReceiptGiftCardLineCustomer.Rate.Value
                                                        totalTreezSales = totalTreezSales + salesReceiptGiftCardLineCustomer.Rate.Value
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' Every tender Treez reports for the day must have a
                                        ' PaymentItemXref entry. Unmapped names are written to
                                        ' both logs and collected into msg, one per line.
                                        Dim tenders As List(Of String) = TreezAPI.GetPaymentTypes(CInt(.TreezAPIStoreID.Value), firstProcessDate, 0)
                                        msg = ""

                                        For Each c In tenders
                                            Dim tender As PaymentXref = .PaymentItemXref.Find(Function(x) x.TreezValue = c)

                                            If (tender Is Nothing) Then
                                                CommonMethod.LogEntry(logFile, .EntityName & " Sales Receipt for " & firstProcessDate.ToShortDateString & " is not created.", False)
                                                CommonMethod.LogEntry(logFile, "Treez Payment Type '" & c & "' is processed and not mapped in the Payment settings.", False)
                                                CommonMethod.LogEntry(logErrorFile, .EntityName & " Sales Receipt for " & firstProcessDate.ToShortDateString & " is not created.", True)
                                                CommonMethod.LogEntry(logErrorFile, "Treez Payment Type '" & c & "' is processed and not mapped in the Payment settings.", True)
                                                msg = msg & vbLf & c
                                            End If
                                        Next

                                        ' Any unmapped tender abandons the day before anything is
                                        ' written to QuickBooks. The cursor moves on, and
                                        ' isSuccess is cleared so no later day of the run saves
                                        ' its date. The message box is shown only when the GUI is
                                        ' visible.
                                        If Not String.IsNullOrEmpty(msg) Then
                                            If hideGUI = False Then
                                                MessageBox.Show("One or more Treez Payment Types are not mapped in the Payment settings" & vbLf & msg, "Payment Type", MessageBoxButtons.OK)
                                            End If

                                            firstProcessDate = firstProcessDate.AddDays(1)
                                            salesReceiptAdded = False
                                            isSuccess = False

                                            Continue While
                                        End If

                                        ' The offset line closes the gap between lines and
                                        ' payments. Lines of 1,000.00 against payments of 999.97
                                        ' leave 0.03, posted as -0.03 on the total sales offset
                                        ' item. That brings receiptTotal to 999.97 and
                                        ' totalTreezSales to zero.
                                        If totalTreezSales <> 0 Then
                                            If addedSalesReceiptLineItem.Count > 0 Then
                                                Dim salesReceiptAdjustmentBalanceLine As New SalesReceiptLine
                                                salesReceiptAdjustmentBalanceLine.isGroupItem = False
                                                Dim salesReceiptAdjustmentBalanceLineItemRefInfo As New QBRef
                                                salesReceiptAdjustmentBalanceLineItemRefInfo.ListID = .QBTotalSalesOffsetItemID
                                                salesReceiptAdjustmentBalanceLine.ItemOrGroupRef = salesReceiptAdjustmentBalanceLineItemRefInfo
                                                Dim salesReceiptAdjustmentBalanceLineItem As New QBSDKHelper.SalesReceiptLineItem
                                                salesReceiptAdjustmentBalanceLineItem.ItemRef = salesReceiptAdjustmentBalanceLineItemRefInfo
                                                salesReceiptAdjustmentBalanceLineItem.Desc = "Total Sales Adjustment"

                                                Dim salesReceiptBalanceLineCustomer As New QBSDKHelper.QBRatePriceLevel
                                                salesReceiptBalanceLineCustomer.Rate = CDec(Math.Round(-totalTreezSales, 2, MidpointRounding.AwayFromZero))
                                                salesReceiptAdjustmentBalanceLineItem.RatePriceLevel = salesReceiptBalanceLineCustomer

                                                salesReceiptAdjustmentBalanceLine.SalesReceiptNonGroup = salesReceiptAdjustmentBalanceLineItem

                                                ' Add the Line to the Collection
                                                addedSalesReceiptLineItem.Add(salesReceiptAdjustmentBalanceLine)
                                                receiptTotal = receiptTotal + salesReceiptBalanceLineCustomer.Rate.Value
                                                totalTreezSales = totalTreezSales + salesReceiptBalanceLineCustomer.Rate.Value
                                            End If
                                        End If

                                        ' Payment lines are added for each mapped payment type and
                                        ' for deposit breaks 1 and 2, matching each row's
                                        ' DepositBreak value.
                                        For Each paymentItem In .PaymentItemXref
                                            For depositBreak As Integer = 1 To 2

                                                ' Stays 0 for payment types without a cutoff and is
                                                ' the break number otherwise. AddPaymentLine
                                                ' receives it.
                                                Dim depositCutOffBreak As Integer = 0

                                                If Not String.IsNullOrEmpty(paymentItem.DepositCutoff) Then
                                                    depositCutOffBreak = depositBreak
                                                End If

                                                Dim separateFeeDeposit As Boolean = False

                                                ' Without separate fee deposits, one line per break
                                                ' carries gross, tips and fees together, where the
                                                ' fees are either the Treez fees or the count times
                                                ' the flat fee.
                                                If paymentItem.SeparateFeesDeposit Is Nothing OrElse Not paymentItem.SeparateFeesDeposit Then
                                                    If paymentItem.FeeAmount Is Nothing Then
                                                        totalPayments =
                                                            paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue AndAlso x.DepositBreak.Value = depositBreak).
                                                            Sum(Function(x) x.GrossReceiptsPaid.Value + x.PaymentFeeAmount.Value + x.ProcessorFeeAmount.Value + x.ProcessorTipAmount.Value)
                                                    Else
                                                        totalPayments =
                                                            paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue AndAlso x.DepositBreak.Value = depositBreak).
                                                            Sum(Function(x) x.GrossReceiptsPaid.Value + x.ProcessorTipAmount.Value)
                                                        Dim paymentCount As Integer =
                                                            paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue AndAlso x.DepositBreak.Value = depositBreak).
                                                            Sum(Function(x) x.PaymentTypeCount.Value)
                                                        totalPayments = totalPayments + paymentCount * paymentItem.FeeAmount.Value
                                                    End If

                                                    If totalPayments <> 0 Then
                                                        ' A non-empty string from AddPaymentLine marks
                                                        ' failure and stops the receipt from being added.
                                                        If Not String.IsNullOrEmpty(AddPaymentLine(paymentItem, addedSalesReceipt.TxnDate.Value, totalPayments,
                                                                addedSalesReceiptLineItem, entity, firstProcessDate, depositCutOffBreak, False)) Then
                                                            salesReceiptAdded = False
                                                        End If
                                                    End If
                                                Else
                                                    ' Get Payments
                                                    totalPayments =
                                                        paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue AndAlso x.DepositBreak.Value = depositBreak).
                                                        Sum(Function(x) x.GrossReceiptsPaid.Value + x.ProcessorTipAmount.Value)

                                                    ' With SeparateFeesDeposit on, gross plus tips goes
                                                    ' on one payment line here, and the fees go on a
                                                    ' second line flagged as a fee deposit.
                                                    If totalPayments <> 0 Then
                                                        If Not String.IsNullOrEmpty(AddPaymentLine(paymentItem, addedSalesReceipt.TxnDate.Value, totalPayments,
                                                                addedSalesReceiptLineItem, entity, firstProcessDate, depositCutOffBreak, False)) Then
                                                            salesReceiptAdded = False
                                                        End If
                                                    End If

                                                    ' Get Fees
                                                    If paymentItem.FeeAmount Is Nothing Then
                                                        totalPayments =
                                                                paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue AndAlso x.DepositBreak.Value = depositBreak).
                                                                Sum(Function(x) x.PaymentFeeAmount.Value + x.ProcessorFeeAmount.Value)
                                                    Else
                                                        Dim feeCount As Integer =
                                                                paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue AndAlso x.DepositBreak.Value = depositBreak).
                                                                Sum(Function(x) x.PaymentTypeCount.Value)
                                                        totalPayments = feeCount * paymentItem.FeeAmount.Value
                                                    End If

                                                    ' The fee line is added only for a positive fee
                                                    ' total; a zero or negative fee total adds no line.
                                                    If totalPayments > 0 Then
                                                        separateFeeDeposit = True
                                                        If Not String.IsNullOrEmpty(AddPaymentLine(paymentItem, addedSalesReceipt.TxnDate.Value, totalPayments,
                                                                addedSalesReceiptLineItem, entity, firstProcessDate, depositCutOffBreak, separateFeeDeposit)) Then
                                                            salesReceiptAdded = False
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        Next

                                        ' The line list is attached only after the payment lines,
                                        ' so every line built for the day is included in build
                                        ' order.
                                        addedSalesReceipt.LineItemList = addedSalesReceiptLineItem

                                        ' A negative receipt total that is below the payment total
                                        ' blocks the add: receiptTotal -50.00 with paymentTotal
                                        ' -20.00 is blocked, while -50.00 with -60.00 proceeds.
                                        ' This branch leaves salesReceiptAdded set, but
                                        ' receiptAdded stays False unless the receipt already
                                        ' existed.
                                        If receiptTotal < 0 And receiptTotal < paymentTotal Then
                                            CommonMethod.LogEntry(logFile, .EntityName & " Sales Receipt For " & firstProcessDate.ToShortDateString, False)
                                            msg = "Sales Receipt is not created. Payment total of " & paymentTotal.ToString("C2") & " exceeds receipt total of " & receiptTotal.ToString("C2") & " and receipt total is negative."
                                            summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                            summaryErrorList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                            CommonMethod.LogEntry(logFile, msg, False)
                                            CommonMethod.LogEntry(logErrorFile, .EntityName & " Sales Receipt for " & firstProcessDate.ToShortDateString, True)
                                            CommonMethod.LogEntry(logErrorFile, "Payment total of " & paymentTotal.ToString("C2") & " exceeds receipt total of " & receiptTotal.ToString("C2") & " and receipt total is negative. Sales Receipt is not created.", True)
                                        Else
                                            ' The receipt is added only when it has lines and no
                                            ' earlier step of the day failed.
                                            If addedSalesReceiptLineItem.Count > 0 And salesReceiptAdded = True Then
                                                If existingReceipt Then
                                                    ' An existing receipt is not added again. Clearing
                                                    ' qbResponse keeps the error report below from
                                                    ' firing on the last query's status.
                                                    qbResponse = Nothing
                                                Else
                                                    Try
                                                        ' Add sends the receipt through the SDK and writes
                                                        ' its status into qbResponse.
                                                        addedSalesReceipt.Add(qbconn, qbResponse)

                                                        If qbResponse.isValidResponse Then
                                                            msg = "Sales Receipt Added. Receipt amount: " & receiptTotal.ToString("C2")
                                                            summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                                            CommonMethod.LogEntry(logFile, msg, False)
                                                            ' Only a valid response marks the receipt as added,
                                                            ' which opens the credit memo and COGS steps.
                                                            receiptAdded = True
                                                        Else
                                                            msg = "QB SDK error adding the Sales Receipt. Code: " & qbResponse.StatusCode.ToString &
                                                                  " Message: " & qbResponse.StatusMessage
                                                            summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                                            CommonMethod.LogEntry(logFile, msg, False)
                                                            summaryErrorList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                                            CommonMethod.LogEntry(logErrorFile, "QB SDK error adding the Sales Receipt. Code: " & qbResponse.StatusCode.ToString &
                                                              " Message: " & qbResponse.StatusMessage, True)
                                                            receiptAdded = False
                                                        End If
                                                    Catch ex As Exception
                                                        ' An exception from Add clears both flags, so no
                                                        ' credit memo, journal entry or date save follows
                                                        ' for this day.
                                                        salesReceiptAdded = False
                                                        receiptAdded = False
                                                        msg = "QuickBooks SDK error while processing " & .EntityName & " Sales Receipt. See logs for more information."
                                                        summaryErrorList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                                        CommonMethod.LogEntry(logErrorFile, "QuickBooks SDK error while processing " & .EntityName &
                                                            " Sales Receipt for " & firstProcessDate.ToShortDateString, True)
                                                        CommonMethod.LogEntry(logErrorFile, "Error message: " & ex.Message, True)
                                                        If hideGUI = False Then MessageBox.Show(ex.Message)
                                                        If Not ex.InnerException Is Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                                            CommonMethod.LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                                                        End If
                                                    End Try
                                                End If
                                            End If
                                        End If

                                        ' Reports any invalid status left in qbResponse. It holds
                                        ' the status of whichever SDK call set it last this day:
                                        ' the add when one was attempted and returned, otherwise
                                        ' an earlier query.
                                        If Not qbResponse Is Nothing AndAlso Not qbResponse.isValidResponse Then
                                            If Not hideGUI Then MessageBox.Show("QB SDK error adding the Sales Receipt." & vbLf & vbLf &
                                                    "   Code: " & qbResponse.StatusCode.ToString & vbLf & vbLf & "   Message: " & qbResponse.StatusMessage,
                                                "QB SDK Error", MessageBoxButtons.OK)
                                            CommonMethod.LogEntry(logFile, "QB SDK error adding the Sales Receipt. Code: " & qbResponse.StatusCode.ToString &
                                                                  " Message: " & qbResponse.StatusMessage, False)
                                            summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, "QB SDK error adding the Sales Receipt. Code: " & qbResponse.StatusCode.ToString & " Message: " & qbResponse.StatusMessage)
                                            CommonMethod.LogEntry(logErrorFile, "QB SDK error adding the Sales Receipt. Code: " & qbResponse.StatusCode.ToString & " Message: " & qbResponse.StatusMessage, True)
                                            summaryErrorList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, "QB SDK error adding the Sales Receipt. Code: " & qbResponse.StatusCode.ToString & " Message: " & qbResponse.StatusMessage)
                                            salesReceiptAdded = False
                                        End If

                                        ' Add Credit Memos for payment types with a negative total
                                        If receiptAdded Then
                                            ' Credit memos are handled only once the receipt
                                            ' exists. The query filters only by date, and any memo
                                            ' of that date carrying the entity's class counts as
                                            ' existing.
                                            Dim paymentTypeCreditMemoRecord As Integer = 0
                                            Dim queryCreditMemo As QBSDKHelper.CreditMemoQuery
                                            queryCreditMemo = New QBSDKHelper.CreditMemoQuery

                                            queryCreditMemo.DateRangeFilter.FromTxnDate = addedSalesReceipt.TxnDate.Value
                                            queryCreditMemo.DateRangeFilter.ToTxnDate = addedSalesReceipt.TxnDate.Value
                                            Dim creditMemoList As List(Of CreditMemo) = queryCreditMemo.QueryList(qbconn, qbResponse)
                                            If creditMemoList.Count > 0 Then
                                                For Each existingCreditMemo In creditMemoList
                                                    If existingCreditMemo.ClassRef.ListID = checkForClassID Then
                                                        creditMemoAdded = True
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                            If creditMemoAdded = True Then
                                                ' The customer name is taken from the first memo
                                                ' returned for the date.
                                                msg = creditMemoList.Item(0).CustomerRef.FullName & " Credit Memo already exists for " & firstProcessDate.ToShortDateString & ". New Credit Memo is not added."
                                                CommonMethod.LogEntry(logFile, msg, False)
                                                summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                            Else
                                                ' Each mapped payment type whose full total (gross,
                                                ' fees and tips) is negative gets its own credit
                                                ' memo. Cash at -30.00 gives one memo for -30.00. An
                                                ' empty string from AddCreditMemo means success.
                                                For Each paymentItem In .PaymentItemXref
                                                    totalPayments =
                                                        paymenttypeData.Where(Function(x) x.PaymentType = paymentItem.TreezValue).
                                                        Sum(Function(x) x.GrossReceiptsPaid.Value + x.PaymentFeeAmount.Value + x.ProcessorFeeAmount.Value + x.ProcessorTipAmount.Value)
                                                    If totalPayments < 0 Then
                                                        If String.IsNullOrEmpty(AddCreditMemo(addedSalesReceipt, paymentItem, totalPayments, entity, firstProcessDate)) Then
                                                            creditMemoAdded = True
                                                            paymentTypeCreditMemoRecord = paymentTypeCreditMemoRecord + 1
                                                        Else
                                                            salesReceiptAdded = False
                                                        End If
                                                    End If
                                                Next
                                                ' With no negative payment types and no failed step,
                                                ' no memo is needed, so the memo step counts as
                                                ' done.
                                                If salesReceiptAdded = True And paymentTypeCreditMemoRecord = 0 Then creditMemoAdded = True
                                            End If
                                        End If

                                        ' The COGS entry is handled only once the receipt exists.
                                        ' An entry of that date counts as existing when its
                                        ' RefNumber is "Sales COGS" and its first line carries the
                                        ' entity's class.
                                        If receiptAdded Then
                                            Dim journalEntryExists As Boolean = False
                                            Dim queryJournalEntry As QBSDKHelper.JournalEntryQuery

                                            queryJournalEntry = New QBSDKHelper.JournalEntryQuery
                                            queryJournalEntry.DateRangeFilter.FromTxnDate = addedSalesReceipt.TxnDate.Value
                                            queryJournalEntry.DateRangeFilter.ToTxnDate = addedSalesReceipt.TxnDate.Value
                                            ' Line items are requested so that the first line's
                                            ' class can be compared.
                                            queryJournalEntry.IncludeLineItems = True
                                            Dim cogsJournalEntryList As List(Of JournalEntry) = queryJournalEntry.QueryList(qbconn, qbResponse)

                                            If cogsJournalEntryList.Count > 0 Then
                                                For Each existingJournalEntry In cogsJournalEntryList
                                                    If existingJournalEntry.RefNumber = "Sales COGS" Then
                                                        If existingJournalEntry.DebitCreditList(0).ClassRef.ListID = checkForClassID Then
                                                            journalEntryExists = True
                                                            journalEntryAdded = True
                                                            Exit For
                                                        End If
                                                    End If
                                                Next
                                            End If
                                            If journalEntryExists Then
                                                CommonMethod.LogEntry(logFile, "COGS Journal Entry already exists for " & firstProcessDate.ToShortDateString & ". New Sales COGS Journal Entry is not added.", False)
                                                summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, "COGS Journal Entry already exists for " & firstProcessDate.ToShortDateString & ". New Sales COGS Journal Entry is not added.")
                                            Else
                                                ' Create COGS Journal Entry
                                                Dim inventoryAssetListID As String
                                                Dim costOfGoodsListID As String

                                                Dim consolidateCOGS As New List(Of InvoiceItemTypeSummary)

                                                ' Consolidates costs by account. Each cost item
                                                ' finds its product by a TreezValue equal to its
                                                ' product type. Its rounded amount is added once to
                                                ' the inventory asset account ("From") and once to
                                                ' the chosen COGS account ("To"), so total debits
                                                ' and credits stay equal.
                                                For Each defaultCostItem In default_CostItems
                                                    ' A cost row is used only when exactly one product
                                                    ' maps to its product type. Zero or duplicate
                                                    ' matches drop the cost without a message, and so
                                                    ' does a zero amount.
                                                    Dim checkProducts = From g In .ProductXref
                                                                        Where g.TreezValue = defaultCostItem.ItemType

                                                    If checkProducts.Count = 1 Then
                                                        If defaultCostItem.Amount = 0 Then Continue For

                                                        inventoryAssetListID = checkProducts.Single.QBInventoryAssetListID

                                                        Dim checkAccount = From g In consolidateCOGS
                                                                            Where g.ItemTypeID = inventoryAssetListID

                                                        ' Amounts for the same account merge into one row,
                                                        ' whose CustType stays that of the first cost row
                                                        ' that created it.
                                                        If checkAccount.Count = 1 Then
                                                            checkAccount.Single.Amount += Math.Round(defaultCostItem.Amount, 2, MidpointRounding.AwayFromZero)
                                                        Else
                                                            Dim newCOGSItem As New InvoiceItemTypeSummary
                                                            newCOGSItem.CustType = defaultCostItem.CustType
                                                            newCOGSItem.Amount = Math.Round(defaultCostItem.Amount, 2, MidpointRounding.AwayFromZero)
                                                            newCOGSItem.ItemTypeID = inventoryAssetListID
                                                            newCOGSItem.ItemDescription = "From"
                                                            consolidateCOGS.Add(newCOGSItem)
                                                        End If

                                                        ' The product's default COGS account is used unless
                                                        ' the breakout picks the adult, medical or
                                                        ' third-party account by customer type. A missing
                                                        ' account is logged and the default is kept.
                                                        costOfGoodsListID = checkProducts.Single.QBCostOfGoodsSoldListID

                                                        If .BreakoutAdultMedical Then
                                                            ' Medical 3rd Party costs follow
                                                            ' GroupMedicalThirdPartyBy: "Adult Use" sends them
                                                            ' to the adult account, "Medical Use" to the medical
                                                            ' account, and "Medical 3rd Party" to the
                                                            ' third-party account.
                                                            If defaultCostItem.CustType = "Adult Use" Or
                                                                (defaultCostItem.CustType = "Medical 3rd Party" And .GroupMedicalThirdPartyBy = "Adult Use") Then
                                                                If String.IsNullOrEmpty(checkProducts.Single.QBCOGSAdultListID) Then
                                                                    msg = "COGS account for Adult Use is not set up. Using Non-Adult/Medical COGS account"
                                                                    CommonMethod.LogEntry(logFile, msg, False)
                                                                    summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                                                Else
                                                                    costOfGoodsListID = checkProducts.Single.QBCOGSAdultListID
                                                                End If

                                                            ElseIf defaultCostItem.CustType = "Medical Use" Or
                                                                   (defaultCostItem.CustType = "Medical 3rd Party" And .GroupMedicalThirdPartyBy = "Medical Use") Then
                                                                If String.IsNullOrEmpty(checkProducts.Single.QBCOGSMedicalListID) Then
                                                                    msg = "COGS account for Medical Use is not set up. Using Non-Adult/Medical COGS account"
                                                                    CommonMethod.LogEntry(logFile, msg, False)
                                                                    summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                                                Else
                                                                    costOfGoodsListID = checkProducts.Single.QBCOGSMedicalListID
                                                                End If

                                                            ElseIf defaultCostItem.CustType = "Medical 3rd Party" And
                                                                   .GroupMedicalThirdPartyBy = "Medical 3rd Party" Then
                                                                If String.IsNullOrEmpty(checkProducts.Single.QBCOGS3rdPartyListID) Then
                                                                    msg = "COGS account for Medical 3rd Party Use is not set up. Using Non-Adult/Medical COGS account"
                                                                    CommonMethod.LogEntry(logFile, msg, False)
                                                                    summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                                                Else
                                                                    costOfGoodsListID = checkProducts.Single.QBCOGS3rdPartyListID
                                                                End If
                                                            End If
                                                        End If

                                                        ' The "To" row merges by account just like the
                                                        ' "From" row. Flower Adult Use 40.00 and Flower
                                                        ' Medical 10.00 sharing one asset account give
                                                        ' "From" 50.00, plus "To" rows of 40.00 on the adult
                                                        ' COGS account and 10.00 on the medical one.
                                                        checkAccount = From g In consolidateCOGS
                                                                        Where g.ItemTypeID = costOfGoodsListID

                                                        If checkAccount.Count = 1 Then
                                                            checkAccount.Single.Amount += Math.Round(defaultCostItem.Amount, 2, MidpointRounding.AwayFromZero)
                                                        Else
                                                            Dim newCOGSItem As New InvoiceItemTypeSummary
                                                            newCOGSItem.CustType = defaultCostItem.CustType
                                                            newCOGSItem.Amount = Math.Round(defaultCostItem.Amount, 2, MidpointRounding.AwayFromZero)
                                                            newCOGSItem.ItemTypeID = costOfGoodsListID
                                                            newCOGSItem.ItemDescription = "To"
                                                            consolidateCOGS.Add(newCOGSItem)
                                                        End If
                                                    End If
                                                Next
                                                If consolidateCOGS.Count > 0 Then
                                                    ' The entry reuses the receipt date and the
                                                    ' RefNumber "Sales COGS", which the duplicate check
                                                    ' looks for.
                                                    Dim addedJournalEntry As New QBSDKHelper.JournalEntry
                                                    addedJournalEntry.TxnDate = addedSalesReceipt.TxnDate
                                                    addedJournalEntry.RefNumber = "Sales COGS"
                                                    addedJournalEntry.IsAdjustment = False
                                                    addedJournalEntry.DebitCreditList = New List(Of QBSDKHelper.QBDebitCredit)
                                                    For Each cogsConsolidatedItem In consolidateCOGS
                                                        ' Accounts that net to zero are left out. With the
                                                        ' example above, the entry credits the asset account
                                                        ' 50.00 and debits the two COGS accounts 40.00 and
                                                        ' 10.00.
                                                        If cogsConsolidatedItem.Amount = 0 Then Continue For

                                                        Dim creditLine As QBSDKHelper.QBDebitCredit
                                                        Dim debitLine As QBSDKHelper.QBDebitCredit

                                                        ' "From" is the inventory asset side and credits on a
                                                        ' positive amount; "To" is the COGS side and debits
                                                        ' on a positive amount. Negative amounts flip the
                                                        ' side and post their absolute value.
                                                        If cogsConsolidatedItem.ItemDescription = "From" Then
                                                            If cogsConsolidatedItem.Amount > 0 Then
                                                                creditLine = New QBSDKHelper.QBDebitCredit()
                                                                creditLine.LineType = QBSDKHelper.DebitCreditType.Credit
                                                                creditLine.AccountRef.ListID = cogsConsolidatedItem.ItemTypeID
                                                                creditLine.Amount = CDec(cogsConsolidatedItem.Amount)
                                                                creditLine.Memo = "Sales Receipts COGS for " & addedSalesReceipt.TxnDate.Value.ToShortDateString
                                                                ' Each line carries the entity class when one is
                                                                ' set, which is what lets the duplicate check match
                                                                ' on the first line's class.
                                                                If Not String.IsNullOrEmpty(.QBClassID) Then creditLine.ClassRef.ListID = .QBClassID
                                                                addedJournalEntry.DebitCreditList.Add(creditLine)
                                                            Else
                                                                debitLine = New QBSDKHelper.QBDebitCredit()
                                                                debitLine.LineType = QBSDKHelper.DebitCreditType.Debit
                                                                debitLine.AccountRef.ListID = cogsConsolidatedItem.ItemTypeID
                                                                debitLine.Amount = CDec(-cogsConsolidatedItem.Amount)
                                                                debitLine.Memo = "Sales Receipts COGS for " & addedSalesReceipt.TxnDate.Value.ToShortDateString
                                                                If Not String.IsNullOrEmpty(.QBClassID) Then debitLine.ClassRef.ListID = .QBClassID
                                                                addedJournalEntry.DebitCreditList.Add(debitLine)
                                                            End If
                                                        Else
                                                            If cogsConsolidatedItem.Amount > 0 Then
                                                                debitLine = New QBSDKHelper.QBDebitCredit()
                                                                debitLine.LineType = QBSDKHelper.DebitCreditType.Debit
                                                                debitLine.AccountRef.ListID = cogsConsolidatedItem.ItemTypeID
                                                                debitLine.Amount = CDec(cogsConsolidatedItem.Amount)
                                                                debitLine.Memo = "Sales Receipts COGS for " & addedSalesReceipt.TxnDate.Value.ToShortDateString
                                                                If Not String.IsNullOrEmpty(.QBClassID) Then debitLine.ClassRef.ListID = .QBClassID
                                                                addedJournalEntry.DebitCreditList.Add(debitLine)
                                                            Else
                                                                creditLine = New QBSDKHelper.QBDebitCredit()
                                                                creditLine.LineType = QBSDKHelper.DebitCreditType.Credit
                                                                creditLine.AccountRef.ListID = cogsConsolidatedItem.ItemTypeID
                                                                creditLine.Amount = CDec(-cogsConsolidatedItem.Amount)
                                                                creditLine.Memo = "Sales Receipts COGS for " & addedSalesReceipt.TxnDate.Value.ToShortDateString
                                                                If Not String.IsNullOrEmpty(.QBClassID) Then creditLine.ClassRef.ListID = .QBClassID
                                                                addedJournalEntry.DebitCreditList.Add(creditLine)
                                                            End If
                                                        End If
                                                    Next

                                                    Try
                                                        ' A valid response completes the journal entry step.
                                                        ' An invalid response or an exception clears
                                                        ' isSuccess, so no later day of the run saves its
                                                        ' date.
                                                        addedJournalEntry.Add(qbconn, qbResponse)
                                                        If qbResponse.isValidResponse Then
                                                            journalEntryAdded = True
                                                            ' The message reports cogsTotal, the sum of the cost
                                                            ' chosen for each ticket before any row is dropped
                                                            ' or rounded.
                                                            msg = "Inventory COGS Journal Entry Ref Number '" & addedJournalEntry.RefNumber &
                                                                  "' is added. Total COGS:" & cogsTotal.ToString("C2")
                                                            summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                                            CommonMethod.LogEntry(logFile, msg, False)
                                                        Else
                                                            journalEntryAdded = False
                                                            isSuccess = False
                                                            msg = "QB SDK error adding the Sales Receipt. Code: " & qbResponse.StatusCode.ToString &
                                                                  " Message: " & qbResponse.StatusMessage
                                                            summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                                            CommonMethod.LogEntry(logFile, msg, False)
                                                            summaryErrorList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                                            CommonMethod.LogEntry(logErrorFile, "QB SDK error adding the Sales Receipt. Code: " & qbResponse.StatusCode.ToString &
                                                          " Message: " & qbResponse.StatusMessage, True)
                                                        End If
                                                    Catch ex As Exception
                                                        journalEntryAdded = False
                                                        isSuccess = False
                                                        msg = "QB SDK error adding the Journal Entry: " & ex.Message
                                                        summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                                        CommonMethod.LogEntry(logFile, msg, False)
                                                        summaryErrorList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                                        CommonMethod.LogEntry(logErrorFile, "QB SDK error adding the Inventory COGS Journal Entry: " & ex.Message, True)
                                                        If Not ex.InnerException Is Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                                            CommonMethod.LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                                                        End If
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    End If

                                Else
                                    ' No tickets: nothing is created and the saved date stays,
                                    ' while isSuccess is left untouched.
                                    msg = "No Sales for customer on " & firstProcessDate.ToShortDateString & ". Sales Receipt is not added."
                                    summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                    CommonMethod.LogEntry(logFile, msg, False)
                                End If

                                ' The saved date moves only when the receipt, its credit memos and
                                ' the COGS journal entry are all in place for the day, and no
                                ' date range was selected. A day with no tickets, with no
                                ' consolidated cost lines, or with any failed step leaves it
                                ' unchanged, and a failed step stops every later day of the run from
                                ' saving. Each qualifying day saves its own date, so after a
                                ' multi-day run the stored value is the last day completed before any failure.
                                If Not salesReceiptAdded Then isSuccess = False
                                If isSuccess And receiptAdded And creditMemoAdded And journalEntryAdded And Not (cbSelectDates.Checked And dtStartReceipts.Checked) Then
                                    ' The date is stored on the entity in appSettings whose
                                    ' EntityName matches. Zero or several matches skip the save.
                                    Dim selectedTreezEntity As IEnumerable(Of TreezEntity) = appSettings.TreezEntitySettings.Where(Function(x) x.EntityName = entity.EntityName)

                                    If selectedTreezEntity.Count = 1 Then
                                        ' The in-memory date is set before the file save, so if
                                        ' saving throws, the new date is still held in memory for
                                        ' the rest of the run while the file keeps the old one.
                                        selectedTreezEntity.Single.ReceiptLastProcessed = firstProcessDate

                                        ' Settings are written to the XML file in the common data
                                        ' folder. The label shows the new last processed date only
                                        ' after a successful save.
                                        strXMLAppSettingsFullFileName = Path.Combine(My.Settings.CommonDataFolder, My.Settings.SettingsXMLFileName)
                                        Try
                                            appSettings.Save(strXMLAppSettingsFullFileName)
                                            lblReceiptsProcessed.Text = firstProcessDate.ToShortDateString
                                            lblReceiptsProcessed.Refresh()
                                        Catch ex As Exception
                                            msg = "Exception while saving Last Process Date. See logs for more information."
                                            summaryErrorList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                            CommonMethod.LogEntry(logErrorFile, "Exception while saving Last Process Date: " & ex.Message, True)
                                            If hideGUI = False Then MessageBox.Show("Error saving the updated Settings data", "Settings File Save Error", MessageBoxButtons.OK)
                                            If Not ex.InnerException Is Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                                CommonMethod.LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                                            End If
                                        End Try
                                    Else
                                        'entityName not found in appsettings-ignore saving last process date
                                    End If
                                End If
                            Catch ex As Exception
                                ' An exception ends only the current day. The loop then goes on to
                                ' the next date, and the saved date no longer moves.
                                isSuccess = False
                                msg = "Exception while processing Sales Receipts on " & firstProcessDate.ToShortDateString & ". See logs for more information."
                                summaryErrorList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                                CommonMethod.LogEntry(logErrorFile, "Exception while processing Sales Receipts on " & firstProcessDate.ToShortDateString & ": " & ex.Message, True)
                                If Not ex.InnerException Is Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                                    CommonMethod.LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                                End If
                            End Try

                            ' Reached after each day that runs to the end of its Try, including
                            ' days that failed or threw. It is not reached on days left through an
                            ' early Continue While.
                            msg = "Sales Receipt processing completed for " & firstProcessDate.ToShortDateString
                            summaryList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", firstProcessDate, msg)
                            CommonMethod.LogEntry(logFile, .EntityName & " Sales Receipt processing completed for " & firstProcessDate.ToShortDateString, False)
                            ' Advances the loop cursor to the next day.
                            firstProcessDate = firstProcessDate.AddDays(1)
                        End While
                    End If
                End If

                ' Clears the status label once all days are done, or straight away when there is
                ' no file name or no connection.
                lblStatus.Text = ""
                lblStatus.Refresh()
                msg = "-- Sales Receipt Processing is completed --"
                CommonMethod.LogEntry(logFile, msg, False)
            Catch ex As Exception
                ' Catches exceptions outside the per-day handler, such as from the connection
                ' check or the check-in call. The summary row is then recorded without a date.
                msg = "Exception while processing Sales Receipts. See logs for more information."
                summaryErrorList.Add(.EntityName, .TreezAPIStoreID.Value.ToString, "Sales Receipts", Nothing, msg)
                CommonMethod.LogEntry(logErrorFile, "Exception while processing Sales Receipts: " & ex.Message, True)
                If Not hideGUI Then MessageBox.Show("Error processing Sales Receipts:" & vbLf & vbLf & ex.Message)
                If Not ex.InnerException Is Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                    CommonMethod.LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                End If
            End Try
        End With
    End Sub

End Class

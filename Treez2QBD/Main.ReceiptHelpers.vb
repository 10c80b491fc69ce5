' Turns Treez tax and payment totals into QuickBooks sales receipt lines or a standalone
' adjustment credit memo, and keeps a small running list of discount amounts by group. The tax and
' payment helpers append lines to a list owned by the caller and passed ByRef, and the tax helper
' also adds to the caller's running receipt totals. Every helper except the discount one resets
' the shared class-level msg field on entry and returns it, so a non-empty result carries error
' text for the caller to show or stop on. Failures go to summaryList, summaryErrorList and the log
' files, and a message box appears only when hideGUI is false. Only AddCreditMemo sends anything
' to QuickBooks itself, through qbconn, and reads the outcome from qbResponse.
Imports System.Security.Principal
Imports ZALROVIOEncryption
Imports ApplicationUpdater
Imports Microsoft.VisualBasic.ApplicationServices
Imports QBSDKHelperV2.QBSDKHelper
Imports Treez_3_API_Helper.TreezAPI
Imports Treez_3_API_Helper.TreezAPI.StoreAPI.Transactions
Imports Treez_3_API_Helper.TreezAPI.StoreAPI.Payments
Imports Treez_3_API_Helper.TreezAPI.StoreAPI

Partial Public Class Main
    Inherits Form

#Region "Sales Receipt Helper Methods"

    ''' <summary>
    ''' Adds amount into the entry whose TreezValue equals currGroup, or appends a new entry, then
    ''' returns the same list it was given. Example: with an entry {"A", 5.00}, calling with "A" and
    ''' 2.50 leaves {"A", 7.50}; calling with "B" and 3.00 appends {"B", 3.00}. Only an exact count
    ''' of one counts as found, so if duplicates already exist a further entry is appended rather
    ''' than merged.
    ''' </summary>
    Private Shared Function UpdateDiscountsReturnsList(itemList As List(Of TreezXref), currGroup As String, amount As Decimal) As List(Of TreezXref)
        ' The query is deferred, so it is evaluated once by Count and again by Single.
        Dim foundItems = (From TreezXref In itemList
                      Where TreezXref.TreezValue = currGroup)

        'If an item has already been added to the list 
        'just update the amount, otherwise add a new item to the list 
        If foundItems.Count = 1 Then
            ' Single cannot throw here because Count was just checked to be 1.
            Dim foundItem = foundItems.Single
            foundItem.Amount = foundItem.Amount + amount
        Else
            Dim newTreezXref As New TreezXref
            newTreezXref.TreezValue = currGroup
            newTreezXref.Amount = amount
            itemList.Add(newTreezXref)
        End If

        Return itemList
    End Function

    ''' <summary>
    ''' Add SalesReceipt LineTax to List of SalesReceiptLines.
    ''' </summary>
    ''' <returns>A salesReceiptLine for to record a tax amount.</returns>
    Private Function AddTaxLine(
                        taxItemXref As List(Of TreezXref),
                        treezTax As Tax,
                        txnDate As DateTime,
                        tax_amount As Decimal,
                        ByRef totalSalesReceiptAmt As Decimal,
                        ByRef netSalesReceiptAmt As Double,
                        ByRef salesReceiptLines As List(Of SalesReceiptLine),
                        entity As TreezEntity,
                        processDate As Date?,
                        Optional isALExcise As Boolean = False
                        ) As String
        ' msg is a class-level field shared with the other helpers, so it is cleared first to keep
        ' an earlier error from leaking into this result.
        msg = ""
        Dim taxItemListID As String = ""

        Dim salesReceiptLine As New SalesReceiptLine
        Dim qbRef As New QBRef
        Dim salesReceiptLineItem As New SalesReceiptLineItem
        Try
            ' The arm's length excise line takes its item ID from the entity settings and skips
            ' the mapping lookup, so treezTax is not used to find the ID on this path.
            If isALExcise Then
                taxItemListID = entity.QBExciseALTaxItemID
            Else
                ' Find returns the first mapping whose TreezValue matches the tax area name
                ' exactly, or Nothing when none does.
                Dim mappedTax = taxItemXref.Find(
                    Function(taxXref As TreezXref)
                        Return taxXref.TreezValue = treezTax.Area_Tax_Name
                    End Function)

                If mappedTax Is Nothing Then
                    msg = "Treez Tax '" & treezTax.Area_Tax_Name & "' is not mapped. " &
                          "Update Settings and reprocess Sales Receipts. " &
                          "Sales Receipt not added for " & txnDate.ToShortDateString & "."
                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg)
                    summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg)
                    LogEntry(logFile, msg, False)
                    ' This suffix goes only into the returned msg; the summary lists above already
                    ' received the text without it.
                    msg += " See logs for more information."
                    If Not hideGUI Then MessageBox.Show("Treez Tax '" & treezTax.Area_Tax_Name & "' is not mapped." & vbLf &
                                                        "Update Settings and reprocess Sales Receipts." & vbLf &
                                                        "Sales Receipt not added for " & txnDate.ToShortDateString & ".")
                Else
                    taxItemListID = mappedTax.QBListID
                End If
            End If
            ' These steps run whether or not a mapping was found. The caller learns which case
            ' occurred from the returned msg.
            salesReceiptLine.isGroupItem = False
            ' The same QBRef instance serves as both the line's item-or-group reference and the
            ' item reference.
            qbRef.ListID = taxItemListID
            salesReceiptLine.ItemOrGroupRef = qbRef
            salesReceiptLineItem.ItemRef = qbRef
            If isALExcise Then
                salesReceiptLineItem.Desc = "Arms Length Excise Tax"
            Else
                salesReceiptLineItem.Desc = treezTax.Area_Tax_Name
            End If

            Dim qbRatePriceLevel As New QBRatePriceLevel
            ' Rounding uses AwayFromZero rather than the default to-even mode, so 1.005 becomes
            ' 1.01 instead of 1.00.
            qbRatePriceLevel.Rate = Math.Round(tax_amount, 2, MidpointRounding.AwayFromZero)
            salesReceiptLineItem.RatePriceLevel = qbRatePriceLevel
            salesReceiptLine.SalesReceiptNonGroup = salesReceiptLineItem
            salesReceiptLines.Add(salesReceiptLine)
            ' Both totals receive the rounded rate, so they equal the sum of the lines actually
            ' added. The Decimal rate is widened to Double for netSalesReceiptAmt.
            totalSalesReceiptAmt += qbRatePriceLevel.Rate.Value
            netSalesReceiptAmt += qbRatePriceLevel.Rate.Value
        Catch ex As Exception
            ' The returned msg and the summary text differ. The summary gets the logs hint, and
            ' the returned msg also names the transaction date that was skipped.
            msg = "Exception processing Treez Tax '" & treezTax.Area_Tax_Name & "'."
            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg & " See logs for more information.")
            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg & " See logs for more information.")
            LogEntry(logFile, msg & " Error: " & ex.Message, False)
            LogEntry(logErrorFile, msg, True)
            LogEntry(logErrorFile, vbTab & " Error: " & ex.Message, True)
            LogEntry(logErrorFile, vbTab & " Trace: " & ex.StackTrace, True)
            msg += " See logs for more information. " & "Sales Receipt not added for " & txnDate.ToShortDateString & "."
        End Try
        Return msg
    End Function
    ''' <summary>
    ''' Add Payment as a sales receipt Payment.
    ''' </summary>
    Private Function AddPaymentLineOld(
        paymentItemXref As List(Of PaymentXref),
        treezPaymentType As String,
        txnDate As DateTime,
        netPayTypeAmount As Double,
        ByRef salesReceiptLines As List(Of SalesReceiptLine),
        entity As TreezEntity, processDate As Date?
        ) As String
        ' Clears the shared msg so a successful call returns an empty string.
        msg = ""
        ' A net amount of exactly zero adds no line and returns an empty msg.
        If netPayTypeAmount <> 0 Then
            Try
                ' The payment type is resolved against the mapping list here. AddPaymentLine
                ' instead expects the caller to pass an already resolved mapping.
                Dim mappedPayment = paymentItemXref.Find(
                    Function(paymentXref As PaymentXref)
                        Return paymentXref.TreezValue = treezPaymentType
                    End Function)

                If mappedPayment Is Nothing Then
                    msg = "Treez Payment Type '" & treezPaymentType & "' is not mapped. " &
                          "Update Settings and reprocess Sales Receipts. " &
                          "Sales Receipt not added for " & txnDate.ToShortDateString & "."
                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg)
                    summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg)
                    LogEntry(logFile, msg, False)
                    ' Unlike AddTaxLine, an unmapped payment type is also written to the error log
                    ' file.
                    LogEntry(logErrorFile, msg, True)
                    If Not hideGUI Then MessageBox.Show("Treez Payment Type '" & treezPaymentType & "' is not mapped." & vbLf &
                                                        "Update Settings and reprocess Sales Receipts." & vbLf &
                                                        "Sales Receipt not added for " & txnDate.ToShortDateString & ".")
                Else
                    ' The sign of the net amount picks the QuickBooks item. Positive amounts post
                    ' to the payment item, and negative amounts post to the offset item with the
                    ' sign flipped, so the rate is always positive. Example: -40.5 gives an offset
                    ' line with rate 40.50.
                    If netPayTypeAmount > 0 Then
                        Dim salesReceiptLine As New SalesReceiptLine
                        salesReceiptLine.isGroupItem = False

                        Dim qbRef As New QBRef
                        qbRef.ListID = mappedPayment.QBPaymentItemListID
                        salesReceiptLine.ItemOrGroupRef = qbRef

                        Dim salesReceiptLineItem As New SalesReceiptLineItem
                        salesReceiptLineItem.ItemRef = qbRef
                        salesReceiptLineItem.Desc = "Treez " & treezPaymentType

                        Dim qbRatePriceLevel As New QBRatePriceLevel
                        qbRatePriceLevel.Rate = Math.Round(netPayTypeAmount, 2, MidpointRounding.AwayFromZero)
                        salesReceiptLineItem.RatePriceLevel = qbRatePriceLevel
                        salesReceiptLine.SalesReceiptNonGroup = salesReceiptLineItem
                        salesReceiptLines.Add(salesReceiptLine)

                    ElseIf netPayTypeAmount < 0 Then
                        Dim salesReceiptLine As New SalesReceiptLine
                        salesReceiptLine.isGroupItem = False

                        Dim qbRef As New QBRef
                        qbRef.ListID = mappedPayment.QBPaymentOffsetListID
                        salesReceiptLine.ItemOrGroupRef = qbRef

                        Dim salesReceiptLineItem As New SalesReceiptLineItem
                        salesReceiptLineItem.ItemRef = qbRef
                        salesReceiptLineItem.Desc = treezPaymentType & " adjust For " &
                                                     txnDate.ToShortDateString & " Sales Receipt"
                        Dim qbRatePriceLevel As New QBRatePriceLevel
                        ' Negating before rounding keeps the rate positive while AwayFromZero
                        ' still rounds the magnitude upward at the midpoint.
                        qbRatePriceLevel.Rate = Math.Round(-netPayTypeAmount, 2, MidpointRounding.AwayFromZero)
                        salesReceiptLineItem.RatePriceLevel = qbRatePriceLevel
                        salesReceiptLine.SalesReceiptNonGroup = salesReceiptLineItem
                        salesReceiptLines.Add(salesReceiptLine)
                    End If
                End If
            Catch ex As Exception
                msg = "Exception processing Treez Payment Type '" & treezPaymentType & "'. Error: " & ex.Message
                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg & " See logs for more information.")
                summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg & " See logs for more information.")
                LogEntry(logFile, msg & " Error: " & ex.Message, False)
                LogEntry(logErrorFile, msg, True)
                LogEntry(logErrorFile, vbTab & " Error: " & ex.Message, True)
                LogEntry(logErrorFile, vbTab & " Trace: " & ex.StackTrace, True)
            End Try
        End If
        Return msg
    End Function
    ''' <summary>
    ''' Add Payment as a Sales Receipt Line Payment.
    ''' </summary>
    Private Function AddPaymentLine(
                paymentXref As PaymentXref,
                txnDate As DateTime,
                netPayTypeAmount As Double,
                ByRef salesReceiptLines As List(Of SalesReceiptLine),
                entity As TreezEntity,
                processDate As Date?,
                depositNumber As Integer,
                Optional altReference As Boolean = False
                ) As String


        ' Clears the shared msg so a successful call returns an empty string.
        msg = ""
        ' A net amount of exactly zero adds no line and returns an empty msg.
        If netPayTypeAmount <> 0 Then
            Try

                ' A positive amount posts to the payment item of the mapping that was passed in.
                ' No lookup happens here, so the caller must supply a non-null paymentXref.
                If netPayTypeAmount > 0 Then
                    Dim salesReceiptLine As New SalesReceiptLine
                    salesReceiptLine.isGroupItem = False
                    Dim qbRef As New QBRef
                    qbRef.ListID = paymentXref.QBPaymentItemListID
                    salesReceiptLine.ItemOrGroupRef = qbRef
                    Dim salesReceiptLineItem As New SalesReceiptLineItem
                    salesReceiptLineItem.ItemRef = qbRef
                    ' altReference swaps the type-based description for the fixed text "Treez
                    ' Fees", while the item ID still comes from paymentXref.
                    If altReference Then
                        salesReceiptLineItem.Desc = "Treez Fees"
                    Else
                        salesReceiptLineItem.Desc = "Treez " & paymentXref.TreezValue
                    End If
                    ' need to add the deposit number for api 3.x
                    If depositNumber > 0 Then
                        salesReceiptLineItem.Desc += " (" & depositNumber.ToString & ")"
                    End If
                    Dim qbRatePriceLevel As New QBRatePriceLevel
                    qbRatePriceLevel.Rate = Math.Round(netPayTypeAmount, 2, MidpointRounding.AwayFromZero)
                    salesReceiptLineItem.RatePriceLevel = qbRatePriceLevel
                    salesReceiptLine.SalesReceiptNonGroup = salesReceiptLineItem
                    salesReceiptLines.Add(salesReceiptLine)

                ElseIf netPayTypeAmount < 0 Then
                    Dim salesReceiptLine As New SalesReceiptLine
                    salesReceiptLine.isGroupItem = False
                    Dim qbRef As New QBRef
                    qbRef.ListID = paymentXref.QBPaymentOffsetListID
                    salesReceiptLine.ItemOrGroupRef = qbRef
                    Dim salesReceiptLineItem As New SalesReceiptLineItem
                    salesReceiptLineItem.ItemRef = qbRef
                    salesReceiptLineItem.Desc = paymentXref.TreezValue & " adjust For " &
                                                 txnDate.ToShortDateString & " Sales Receipt"
                    Dim qbRatePriceLevel As New QBRatePriceLevel
                    qbRatePriceLevel.Rate = Math.Round(-netPayTypeAmount, 2, MidpointRounding.AwayFromZero)
                    salesReceiptLineItem.RatePriceLevel = qbRatePriceLevel
                    salesReceiptLine.SalesReceiptNonGroup = salesReceiptLineItem
                    salesReceiptLines.Add(salesReceiptLine)
                End If


            Catch ex As Exception
                msg = "Exception processing Treez Payment Type '" & paymentXref.TreezValue & "'. Error: " & ex.Message
                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg & " See logs for more information.")
                summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg & " See logs for more information.")
                LogEntry(logFile, msg & " Error: " & ex.Message, False)
                LogEntry(logErrorFile, msg, True)
                LogEntry(logErrorFile, vbTab & " Error: " & ex.Message, True)
                LogEntry(logErrorFile, vbTab & " Trace: " & ex.StackTrace, True)
            End Try
        End If
        Return msg
    End Function

    ''' <summary>
    ''' Builds and immediately adds a two-line QuickBooks credit memo for the receipt's customer and
    ''' date. One line puts -netPayTypeAmount on the offset item and the other puts
    ''' +netPayTypeAmount on the payment item, so the two lines cancel. Example: -25 gives an offset
    ''' line of 25.00 and a payment line of -25.00. Returns an empty string on success and an error
    ''' text otherwise.
    ''' </summary>
    Private Function AddCreditMemo(
                       salesReceipt As SalesReceipt,
                       paymentXref As PaymentXref,
                       netPayTypeAmount As Double,
                       entity As TreezEntity,
                       processDate As Date?
                       ) As String
        msg = ""
        Dim creditMemo As New CreditMemo
        Dim creditMemoLines As New List(Of CreditMemoLine)

        Try
            creditMemo.CustomerRef = salesReceipt.CustomerRef
            ' The class is copied only when the receipt has one with a non-empty ListID, so an
            ' empty class reference is never passed to the memo.
            If (salesReceipt.ClassRef IsNot Nothing) AndAlso
                (Not String.IsNullOrEmpty(salesReceipt.ClassRef.ListID)) Then
                creditMemo.ClassRef = salesReceipt.ClassRef
            End If
            ' TxnDate is used through .Value in the descriptions below, so a receipt without a
            ' date ends in the outer Catch before anything is sent to QuickBooks.
            creditMemo.TxnDate = salesReceipt.TxnDate

            Dim creditMemoLine As New CreditMemoLine
            creditMemoLine.isGroupItem = False
            Dim qbRef As New QBRef
            qbRef.ListID = paymentXref.QBPaymentOffsetListID
            creditMemoLine.ItemOrGroupRef = qbRef

            Dim creditMemoLineItem As New CreditMemoLineItem
            creditMemoLineItem.ItemRef = qbRef
            creditMemoLineItem.Desc = paymentXref.TreezValue & " adjust for " &
                salesReceipt.TxnDate.Value.ToShortDateString & " Sales Receipt"
            Dim qbRate As New QBRate
            ' The first line is the offset item with the amount negated, mirroring the negative
            ' branch of AddPaymentLine.
            qbRate.Rate = Math.Round(-netPayTypeAmount, 2, MidpointRounding.AwayFromZero)
            creditMemoLineItem.Rate = qbRate
            creditMemoLine.CreditMemoNonGroup = creditMemoLineItem
            creditMemoLines.Add(creditMemoLine)


            ' The line, reference and rate variables are reassigned to new instances so the second
            ' line shares no objects with the first.
            creditMemoLine = New CreditMemoLine
            creditMemoLine.isGroupItem = False
            qbRef = New QBRef
            qbRef.ListID = paymentXref.QBPaymentItemListID
            creditMemoLine.ItemOrGroupRef = qbRef

            creditMemoLineItem = New CreditMemoLineItem
            creditMemoLineItem.ItemRef = qbRef
            creditMemoLineItem.Desc = paymentXref.TreezValue & " adjust for " &
                salesReceipt.TxnDate.Value.ToShortDateString & " Sales Receipt"
            qbRate = New QBRate
            ' The second line posts the unnegated amount to the payment item, which balances the
            ' offset line.
            qbRate.Rate = Math.Round(netPayTypeAmount, 2, MidpointRounding.AwayFromZero)
            creditMemoLineItem.Rate = qbRate
            creditMemoLine.CreditMemoNonGroup = creditMemoLineItem
            creditMemoLines.Add(creditMemoLine)

            creditMemo.LineItemList = creditMemoLines

            ' The inner Try covers only the QuickBooks call. A failure while building the memo is
            ' handled by the outer Catch instead.
            Try
                ' The SDK result is read from the shared qbResponse after the call rather than
                ' from a return value.
                creditMemo.Add(qbconn, qbResponse)
                If qbResponse.isValidResponse Then
                    ' Math.Abs makes the logged amount positive whatever the sign of the input,
                    ' formatted as currency with two decimals.
                    msg = paymentXref.TreezValue & " Offset Credit Memo Added for " & Math.Abs(netPayTypeAmount).ToString("C2")
                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg)
                    LogEntry(logFile, paymentXref.TreezValue & " Offset Credit Memo Added for " & Math.Abs(netPayTypeAmount).ToString("C2"), False)
                    ' msg is cleared after the success entry is recorded, so the caller receives
                    ' an empty string meaning success.
                    msg = ""
                Else
                    ' An invalid response is not an exception. The SDK status message is returned
                    ' so the caller can act on the failed adjustment.
                    msg = "QB SDK error adding adjustment Credit Memo: " & qbResponse.StatusMessage
                    summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg)
                    summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg)
                    LogEntry(logFile, msg, False)
                    LogEntry(logErrorFile, msg, True)
                End If
            Catch ex As Exception
                msg = "Exception error adding a " & paymentXref.TreezValue & " adjustment Credit Memo: " & ex.Message
                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg & " See logs for more information.")
                summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg & " See logs for more information.")
                LogEntry(logFile, msg, False)
                LogEntry(logErrorFile, msg & ex.StackTrace, True)
                ' The inner exception message is logged only when one exists and has text.
                If (ex.InnerException IsNot Nothing) AndAlso
                            (Not String.IsNullOrEmpty(ex.InnerException.Message)) Then
                    LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                End If
            End Try
        Catch ex As Exception
            ' Construction failures also put the stack trace into summaryErrorList as a separate
            ' entry, unlike the other error paths.
            msg = "Exception error creating a " & paymentXref.TreezValue & " adjustment Credit Memo: " & ex.Message
            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg)
            LogEntry(logFile, msg, False)
            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Sales Receipts", processDate, msg)
            summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "   Stack Trace: ", processDate, ex.StackTrace)
            LogEntry(logErrorFile, msg & ex.StackTrace, True)
        End Try
        Return msg
    End Function

#End Region


End Class

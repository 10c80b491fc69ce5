Option Explicit On
Option Infer On

Partial Public Class QBSDKHelper

#Region "Transaction query contract"
    ''' <summary>TxnDateRangeFilter; the date part only is sent. Both unset leaves the filter out.</summary>
    Public Class TxnDateRangeFilter
        Public Property FromTxnDate As Date?
        Public Property ToTxnDate As Date?
    End Class

    ''' <summary>EntityFilter: ListIDList when it has entries, else FullNameList.</summary>
    Public Class EntityFilter
        Public Property ListIDList As New List(Of String)
        Public Property FullNameList As New List(Of String)
    End Class

    ''' <summary>RefNumberRangeFilter (From = To for an exact match). Both empty leaves it out.</summary>
    Public Class RefNumberRangeFilter
        Public Property FromRefNumber As String
        Public Property ToRefNumber As String
    End Class

    ''' <summary>
    ''' What every transaction query shares. The request carries, in qbXML order,
    ''' TxnDateRangeFilter, EntityFilter, RefNumberRangeFilter, then IncludeLineItems. An
    ''' EntityFilter list whose entries are all empty answers "not found" without asking QuickBooks.
    ''' Every reference on the results is non-Nothing, and TxnID/EditSequence are kept for Delete.
    ''' </summary>
    Public MustInherit Class QBTxnQuery(Of T)
        ''' <summary>
        ''' The three filter objects are created with the query and exposed read-only, so callers
        ''' fill them in place (for example query.EntityFilter.ListIDList.Add(id)) rather than
        ''' replacing them. QueryList reads their current contents on every call, so one query
        ''' object can be reused after changing its filters.
        ''' </summary>
        Public ReadOnly Property DateRangeFilter As New TxnDateRangeFilter
        Public ReadOnly Property EntityFilter As New EntityFilter
        Public ReadOnly Property RefNumberFilter As New RefNumberRangeFilter
        ''' <summary>
        ''' Sent as the literal "true" only when set; False adds no element at all rather than
        ''' sending "false".
        ''' </summary>
        Public Property IncludeLineItems As Boolean

        ''' <summary>
        ''' Serves as the prefix of both the request name and the result element name, so it must
        ''' match the qbXML spelling exactly. If it is misspelled, Elements(_txnType &amp; "Ret")
        ''' finds nothing, and even a valid response yields an empty list.
        ''' </summary>
        Private ReadOnly _txnType As String
        ''' <summary>
        ''' Turns one &lt;type&gt;Ret element into a T. Each subclass below passes its type's shared
        ''' FromRet here.
        ''' </summary>
        Private ReadOnly _read As Func(Of XElement, T)

        ''' <param name="txnType">qbXML transaction name: "Bill" gives BillQueryRq / BillRet.</param>
        Protected Sub New(txnType As String, read As Func(Of XElement, T))
            _txnType = txnType
            _read = read
        End Sub

        ''' <summary>Every match; an empty list (never Nothing) when nothing matches or on error.</summary>
        Public Function QueryList(conn As QBConnection, ByRef response As QBResponse) As List(Of T)
            ' Created first so every exit path, including the local NotFound returns and invalid
            ' responses, hands back the same empty, non-Nothing list.
            Dim result As New List(Of T)
            ' For "Bill" this builds <BillQueryRq>. Children are appended below in the fixed
            ' filter order, so a new filter has to be inserted at its qbXML position, not just
            ' appended.
            Dim request As New XElement(_txnType & "QueryRq")

            ' Either bound alone is enough to send the filter. Both bounds are passed to
            ' DateElement whether or not they are set.
            If DateRangeFilter.FromTxnDate.HasValue OrElse DateRangeFilter.ToTxnDate.HasValue Then
                request.Add(New XElement("TxnDateRangeFilter",
                                         DateElement("FromTxnDate", DateRangeFilter.FromTxnDate),
                                         DateElement("ToTxnDate", DateRangeFilter.ToTxnDate)))
            End If

            ' ListIDList wins whenever it has any entries, even if they are all blank, and
            ' FullNameList is then ignored. For example, ListIDList = {""} and FullNameList =
            ' {"Acme"} leave zero IDs after NonEmpty, so the query answers NotFound and the names
            ' are never tried.
            If EntityFilter.ListIDList IsNot Nothing AndAlso EntityFilter.ListIDList.Count > 0 Then
                Dim ids As List(Of String) = NonEmpty(EntityFilter.ListIDList)
                ' Returns before Send, so no request reaches QuickBooks. An all-blank list cannot
                ' match anything, so the empty result and a NotFound response are produced
                ' locally.
                If ids.Count = 0 Then
                    response = QBResponse.NotFound()
                    Return result
                End If
                ' Gives one ListID child per remaining ID, in the order the caller listed them.
                request.Add(New XElement("EntityFilter", ids.Select(Function(id) New XElement("ListID", id))))
            ElseIf EntityFilter.FullNameList IsNot Nothing AndAlso EntityFilter.FullNameList.Count > 0 Then
                Dim names As List(Of String) = NonEmpty(EntityFilter.FullNameList)
                ' Follows the same local NotFound rule as the ID branch: a FullNameList of only
                ' blank names never sends a request.
                If names.Count = 0 Then
                    response = QBResponse.NotFound()
                    Return result
                End If
                request.Add(New XElement("EntityFilter", names.Select(Function(n) New XElement("FullName", n))))
            End If

            ' The filter is sent when at least one bound is non-empty. For example, From = "100"
            ' with To = Nothing still sends the filter, and both values go to TextElement.
            If Not (String.IsNullOrEmpty(RefNumberFilter.FromRefNumber) AndAlso String.IsNullOrEmpty(RefNumberFilter.ToRefNumber)) Then
                request.Add(New XElement("RefNumberRangeFilter",
                                         TextElement("FromRefNumber", RefNumberFilter.FromRefNumber),
                                         TextElement("ToRefNumber", RefNumberFilter.ToRefNumber)))
            End If

            If IncludeLineItems Then request.Add(New XElement("IncludeLineItems", "true"))

            ' Send fills response by reference. rs is only read after response reports valid, so
            ' on an error the result stays empty, as promised above.
            Dim rs As XElement = Send(conn, request, response)
            ' Each matching Ret child is mapped through _read in document order. Other children of
            ' the response element are ignored.
            If response.isValidResponse Then result.AddRange(rs.Elements(_txnType & "Ret").Select(_read))
            Return result
        End Function
    End Class
#End Region

#Region "Line types shared by bills and vendor credits"
    ''' <summary>ExpenseLineAdd / ExpenseLineRet. New() makes every reference.</summary>
    Public MustInherit Class QBExpenseLine
        ''' <summary>
        ''' The references start as new QBRef instances, so ToAddElement never receives Nothing from
        ''' a freshly constructed line.
        ''' </summary>
        Public Property AccountRef As New QBRef
        Public Property Amount As Decimal?
        Public Property ClassRef As New QBRef
        Public Property CustomerRef As New QBRef
        ''' <summary>qbXML Billable, NotBillable or HasBeenBilled; empty leaves it out.</summary>
        Public Property BillableStatus As String

        ''' <summary>
        ''' The child order is AccountRef, Amount, CustomerRef, ClassRef, BillableStatus.
        ''' CustomerRef comes before ClassRef here, unlike the property order, and qbXML is
        ''' order-sensitive, so keep this sequence when adding fields.
        ''' </summary>
        Friend Function ToAddElement() As XElement
            Return New XElement("ExpenseLineAdd",
                                RefElement("AccountRef", AccountRef),
                                AmountElement("Amount", Amount),
                                RefElement("CustomerRef", CustomerRef),
                                RefElement("ClassRef", ClassRef),
                                TextElement("BillableStatus", BillableStatus))
        End Function

        ''' <summary>
        ''' Generic over the concrete line type, with a New constraint, so bills and vendor credits
        ''' each get their own subclass from one reader. For example, FromRet(Of
        ''' BillExpenseLine)(ret) returns a BillExpenseLine.
        ''' </summary>
        Friend Shared Function FromRet(Of TLine As {QBExpenseLine, New})(ret As XElement) As TLine
            Return New TLine With {.AccountRef = ReadRef(ret, "AccountRef"), .Amount = ReadDecimal(ret, "Amount"),
                                   .ClassRef = ReadRef(ret, "ClassRef"), .CustomerRef = ReadRef(ret, "CustomerRef"),
                                   .BillableStatus = ReadText(ret, "BillableStatus")}
        End Function
    End Class

    ''' <summary>
    ''' Empty subclasses give bill and vendor-credit expense lists distinct element types while
    ''' sharing every member and the serialization code.
    ''' </summary>
    Public Class BillExpenseLine
        Inherits QBExpenseLine
    End Class

    Public Class VendorCreditExpenseLine
        Inherits QBExpenseLine
    End Class

    ''' <summary>ItemLineAdd / ItemLineRet of a bill or vendor credit.</summary>
    Public Class QBItemLine
        Public Property ItemRef As New QBRef
        Public Property Desc As String
        Public Property Amount As Decimal?
        Public Property ClassRef As New QBRef

        ''' <summary>
        ''' The child order is ItemRef, Desc, Amount, ClassRef. There is no Quantity or Cost, so the
        ''' line's value comes from Amount alone.
        ''' </summary>
        Friend Function ToAddElement() As XElement
            Return New XElement("ItemLineAdd",
                                RefElement("ItemRef", ItemRef),
                                TextElement("Desc", Desc),
                                AmountElement("Amount", Amount),
                                RefElement("ClassRef", ClassRef))
        End Function

        ''' <summary>
        ''' Reads only the four fields that ToAddElement writes, so a queried line can be sent back
        ''' unchanged. Other children of ItemLineRet are ignored.
        ''' </summary>
        Friend Shared Function FromRet(ret As XElement) As QBItemLine
            Return New QBItemLine With {.ItemRef = ReadRef(ret, "ItemRef"), .Desc = ReadText(ret, "Desc"),
                                        .Amount = ReadDecimal(ret, "Amount"), .ClassRef = ReadRef(ret, "ClassRef")}
        End Function
    End Class

    ''' <summary>Item line of a vendor credit: one item (VendorCreditNonGroup) or a group's lines.</summary>
    Public Class VendorCreditLine
        ''' <summary>
        ''' Selects which payload property is meaningful. False uses VendorCreditNonGroup; True uses
        ''' VendorCreditGroup, which is filled only on query results. When a group line is added,
        ''' only ItemOrGroupRef is sent.
        ''' </summary>
        Public Property isGroupItem As Boolean
        ''' <summary>
        ''' On a non-group line read from QuickBooks, this is the same QBRef instance as
        ''' VendorCreditNonGroup.ItemRef.
        ''' </summary>
        Public Property ItemOrGroupRef As New QBRef
        Public Property VendorCreditNonGroup As QBItemLine
        Public Property VendorCreditGroup As VendorCreditLineGroup
    End Class

    Public Class VendorCreditLineGroup
        ''' <summary>
        ''' Holds a group's component lines as read from ItemGroupLineRet; these lines count toward
        ''' VendorCredit.CreditAmount's fallback sum.
        ''' </summary>
        Public Property GroupItemList As New List(Of QBItemLine)
    End Class
#End Region

#Region "Sales receipts"
    Public Class SalesReceipt
        Public Property TxnID As String
        Public Property EditSequence As String
        Public Property CustomerRef As New QBRef
        Public Property ClassRef As New QBRef
        Public Property TxnDate As Date?
        ''' <summary>Numbered by QuickBooks on add.</summary>
        Public Property RefNumber As String
        ''' <summary>
        ''' Read from the response only; Add never sends it.
        ''' </summary>
        Public Property Subtotal As Decimal?
        ''' <summary>
        ''' Keeps single and group lines in one list, in document order.
        ''' </summary>
        Public Property LineItemList As New List(Of SalesReceiptLine)

        ''' <summary>SalesReceiptAddRq; on success TxnID, EditSequence, RefNumber and Subtotal come back.</summary>
        Public Sub Add(conn As QBConnection, ByRef response As QBResponse)
            ' The child order is CustomerRef, ClassRef, TxnDate, RefNumber, then one line element
            ' per LineItemList entry. A Nothing list is replaced by an empty one, so no lines are
            ' sent instead of throwing.
            Dim rs As XElement = Send(conn, New XElement("SalesReceiptAddRq",
                                                         New XElement("SalesReceiptAdd",
                                                                      RefElement("CustomerRef", CustomerRef),
                                                                      RefElement("ClassRef", ClassRef),
                                                                      DateElement("TxnDate", TxnDate),
                                                                      TextElement("RefNumber", RefNumber),
                                                                      If(LineItemList, New List(Of SalesReceiptLine)).Select(Function(l) l.ToAddElement()))), response)
            Dim ret As XElement = rs.Element("SalesReceiptRet")
            ' The fields are overwritten only when the response is valid and carries
            ' SalesReceiptRet. Otherwise the object keeps its local values and the caller inspects
            ' response.
            If response.isValidResponse AndAlso ret IsNot Nothing Then
                TxnID = ReadText(ret, "TxnID")
                EditSequence = ReadText(ret, "EditSequence")
                RefNumber = ReadText(ret, "RefNumber")
                Subtotal = ReadDecimal(ret, "Subtotal")
            End If
        End Sub

        ''' <summary>TxnDelRq for this receipt (TxnID from a query or an add).</summary>
        Public Sub Delete(conn As QBConnection, ByRef response As QBResponse)
            ' TxnID is set by Add or FromRet. EditSequence is not passed here.
            DeleteTxn(conn, "SalesReceipt", TxnID, response)
        End Sub

        ''' <summary>
        ''' Scalar fields are read first. The children are then scanned once in document order, so
        ''' single and group lines keep their interleaved order in LineItemList.
        ''' </summary>
        Friend Shared Function FromRet(ret As XElement) As SalesReceipt
            Dim receipt As New SalesReceipt With {
                .TxnID = ReadText(ret, "TxnID"), .EditSequence = ReadText(ret, "EditSequence"),
                .CustomerRef = ReadRef(ret, "CustomerRef"), .ClassRef = ReadRef(ret, "ClassRef"),
                .TxnDate = ReadDate(ret, "TxnDate"), .RefNumber = ReadText(ret, "RefNumber"),
                .Subtotal = ReadDecimal(ret, "Subtotal")}
            For Each line As XElement In ret.Elements()
                Select Case line.Name.LocalName
                    Case "SalesReceiptLineRet"
                        ' Only Rate is read into RatePriceLevel. The line's class comes from its
                        ' own ClassRef, not the header's.
                        Dim item As New SalesReceiptLineItem With {
                            .ItemRef = ReadRef(line, "ItemRef"), .Desc = ReadText(line, "Desc"), .ClassRef = ReadRef(line, "ClassRef"),
                            .RatePriceLevel = New QBRatePriceLevel With {.Rate = ReadDecimal(line, "Rate")}}
                        ' ItemOrGroupRef shares the ItemRef instance, so ToAddElement sends the
                        ' same item whichever property it falls back to.
                        receipt.LineItemList.Add(New SalesReceiptLine With {.isGroupItem = False, .ItemOrGroupRef = item.ItemRef, .SalesReceiptNonGroup = item})
                    Case "SalesReceiptLineGroupRet"
                        ' A group line keeps only ItemGroupRef. SalesReceiptNonGroup stays
                        ' Nothing, and the group's component lines are not read.
                        receipt.LineItemList.Add(New SalesReceiptLine With {.isGroupItem = True, .ItemOrGroupRef = ReadRef(line, "ItemGroupRef")})
                End Select
            Next
            Return receipt
        End Function
    End Class

    Public Class SalesReceiptLine
        ''' <summary>False sends SalesReceiptLineAdd, True SalesReceiptLineGroupAdd with ItemGroupRef.</summary>
        Public Property isGroupItem As Boolean
        ''' <summary>
        ''' Starts as Nothing, unlike the header references. On single lines it is the fallback
        ''' ItemRef when the item's own ref is Nothing.
        ''' </summary>
        Public Property ItemOrGroupRef As QBRef
        Public Property SalesReceiptNonGroup As SalesReceiptLineItem

        Friend Function ToAddElement() As XElement
            ' A group line sends nothing but its ItemGroupRef, so any SalesReceiptNonGroup data is
            ' ignored.
            If isGroupItem Then Return New XElement("SalesReceiptLineGroupAdd", RefElement("ItemGroupRef", ItemOrGroupRef))
            ' A Nothing payload becomes an empty item so the following lines never dereference
            ' Nothing. In that case ItemRef comes wholly from ItemOrGroupRef.
            Dim item As SalesReceiptLineItem = If(SalesReceiptNonGroup, New SalesReceiptLineItem)
            ' No Quantity is sent, so the line posts Amount = Rate. A line without a rate (a
            ' subtotal) sends only its item and description.
            Dim rate As Decimal? = If(item.RatePriceLevel Is Nothing, Nothing, item.RatePriceLevel.Rate)
            ' ItemRef prefers the item's own ref. For example, with SalesReceiptNonGroup = Nothing
            ' and ItemOrGroupRef set, that group-or-item ref is sent as ItemRef.
            Return New XElement("SalesReceiptLineAdd",
                                RefElement("ItemRef", If(item.ItemRef, ItemOrGroupRef)),
                                TextElement("Desc", item.Desc),
                                AmountElement("Rate", rate),
                                RefElement("ClassRef", item.ClassRef),
                                AmountElement("Amount", rate))
        End Function
    End Class

    Public Class SalesReceiptLineItem
        Public Property ItemRef As QBRef
        Public Property Desc As String
        ''' <summary>Left unset on subtotal lines.</summary>
        Public Property RatePriceLevel As QBRatePriceLevel
        ''' <summary>Nothing or empty leaves the line without a class.</summary>
        Public Property ClassRef As QBRef
    End Class

    ''' <summary>The qbXML choice Rate | RatePercent | PriceLevelRef; only Rate is used.</summary>
    Public Class QBRatePriceLevel
        Public Property Rate As Decimal?
    End Class

    ''' <summary>
    ''' The query subclasses only bind the qbXML name to the reader; all filtering and sending live
    ''' in QBTxnQuery.
    ''' </summary>
    Public Class SalesReceiptQuery
        Inherits QBTxnQuery(Of SalesReceipt)

        Public Sub New()
            MyBase.New("SalesReceipt", AddressOf SalesReceipt.FromRet)
        End Sub
    End Class
#End Region

#Region "Credit memos"
    Public Class CreditMemo
        Public Property TxnID As String
        Public Property EditSequence As String
        Public Property CustomerRef As New QBRef
        Public Property ClassRef As New QBRef
        Public Property TxnDate As Date?
        Public Property RefNumber As String
        Public Property LineItemList As New List(Of CreditMemoLine)

        ''' <summary>CreditMemoAddRq; on success TxnID, EditSequence and RefNumber come back.</summary>
        Public Sub Add(conn As QBConnection, ByRef response As QBResponse)
            ' Same layout as the sales receipt add: header references, date and number, then one
            ' line element per entry. A Nothing line list sends no lines.
            Dim rs As XElement = Send(conn, New XElement("CreditMemoAddRq",
                                                         New XElement("CreditMemoAdd",
                                                                      RefElement("CustomerRef", CustomerRef),
                                                                      RefElement("ClassRef", ClassRef),
                                                                      DateElement("TxnDate", TxnDate),
                                                                      TextElement("RefNumber", RefNumber),
                                                                      If(LineItemList, New List(Of CreditMemoLine)).Select(Function(l) l.ToAddElement()))), response)
            Dim ret As XElement = rs.Element("CreditMemoRet")
            ' Only TxnID, EditSequence and RefNumber are refreshed; the other fields keep their
            ' local values.
            If response.isValidResponse AndAlso ret IsNot Nothing Then
                TxnID = ReadText(ret, "TxnID")
                EditSequence = ReadText(ret, "EditSequence")
                RefNumber = ReadText(ret, "RefNumber")
            End If
        End Sub

        Friend Shared Function FromRet(ret As XElement) As CreditMemo
            Dim memo As New CreditMemo With {
                .TxnID = ReadText(ret, "TxnID"), .EditSequence = ReadText(ret, "EditSequence"),
                .CustomerRef = ReadRef(ret, "CustomerRef"), .ClassRef = ReadRef(ret, "ClassRef"),
                .TxnDate = ReadDate(ret, "TxnDate"), .RefNumber = ReadText(ret, "RefNumber")}
            For Each line As XElement In ret.Elements()
                Select Case line.Name.LocalName
                    Case "CreditMemoLineRet"
                        ' Uses the QBRate wrapper rather than QBRatePriceLevel. A line's ClassRef
                        ' is not read here.
                        Dim item As New CreditMemoLineItem With {
                            .ItemRef = ReadRef(line, "ItemRef"), .Desc = ReadText(line, "Desc"),
                            .Rate = New QBRate With {.Rate = ReadDecimal(line, "Rate")}}
                        memo.LineItemList.Add(New CreditMemoLine With {.isGroupItem = False, .ItemOrGroupRef = item.ItemRef, .CreditMemoNonGroup = item})
                    Case "CreditMemoLineGroupRet"
                        ' As with sales receipts, a group line keeps only its ItemGroupRef, and
                        ' its component lines are not read.
                        memo.LineItemList.Add(New CreditMemoLine With {.isGroupItem = True, .ItemOrGroupRef = ReadRef(line, "ItemGroupRef")})
                End Select
            Next
            Return memo
        End Function
    End Class

    Public Class CreditMemoLine
        Public Property isGroupItem As Boolean
        Public Property ItemOrGroupRef As QBRef
        Public Property CreditMemoNonGroup As CreditMemoLineItem

        ''' <summary>
        ''' Mirrors SalesReceiptLine.ToAddElement. A group line sends only ItemGroupRef. A single
        ''' line sends Rate as both Rate and Amount and carries no ClassRef element.
        ''' </summary>
        Friend Function ToAddElement() As XElement
            If isGroupItem Then Return New XElement("CreditMemoLineGroupAdd", RefElement("ItemGroupRef", ItemOrGroupRef))
            Dim item As CreditMemoLineItem = If(CreditMemoNonGroup, New CreditMemoLineItem)
            ' A line whose Rate wrapper is Nothing passes Nothing for both Rate and Amount.
            Dim rate As Decimal? = If(item.Rate Is Nothing, Nothing, item.Rate.Rate)
            Return New XElement("CreditMemoLineAdd",
                                RefElement("ItemRef", If(item.ItemRef, ItemOrGroupRef)),
                                TextElement("Desc", item.Desc),
                                AmountElement("Rate", rate),
                                AmountElement("Amount", rate))
        End Function
    End Class

    Public Class CreditMemoLineItem
        Public Property ItemRef As QBRef
        Public Property Desc As String
        Public Property Rate As QBRate
    End Class

    Public Class QBRate
        Public Property Rate As Decimal?
    End Class

    Public Class CreditMemoQuery
        Inherits QBTxnQuery(Of CreditMemo)

        Public Sub New()
            MyBase.New("CreditMemo", AddressOf CreditMemo.FromRet)
        End Sub
    End Class
#End Region

#Region "Bills"
    Public Class Bill
        Public Property TxnID As String
        Public Property EditSequence As String
        Public Property VendorRef As New QBRef
        Public Property APAccountRef As New QBRef
        Public Property TxnDate As Date?
        Public Property RefNumber As String
        ''' <summary>"" (not Nothing) on query results without a memo.</summary>
        Public Property Memo As String
        ''' <summary>From BillRet after Add and on query results.</summary>
        Public Property AmountDue As Decimal?
        ''' <summary>
        ''' Expense lines and item lines are kept in separate lists, and Add sends them in that
        ''' fixed order.
        ''' </summary>
        Public Property LineExpenseList As New List(Of BillExpenseLine)
        Public Property LineItemList As New List(Of QBItemLine)

        ''' <summary>BillAddRq; on success TxnID, EditSequence and AmountDue come back.</summary>
        Public Sub Add(conn As QBConnection, ByRef response As QBResponse)
            ' The order is VendorRef, APAccountRef, TxnDate, RefNumber, Memo, every expense line,
            ' then every item line. The two line kinds are never interleaved, whatever order they
            ' were read in.
            Dim rs As XElement = Send(conn, New XElement("BillAddRq",
                                                         New XElement("BillAdd",
                                                                      RefElement("VendorRef", VendorRef),
                                                                      RefElement("APAccountRef", APAccountRef),
                                                                      DateElement("TxnDate", TxnDate),
                                                                      TextElement("RefNumber", RefNumber),
                                                                      TextElement("Memo", Memo),
                                                                      If(LineExpenseList, New List(Of BillExpenseLine)).Select(Function(l) l.ToAddElement()),
                                                                      If(LineItemList, New List(Of QBItemLine)).Select(Function(l) l.ToAddElement()))), response)
            Dim ret As XElement = rs.Element("BillRet")
            ' AmountDue is overwritten with whatever ReadDecimal returns, so a response without it
            ' sets AmountDue to Nothing.
            If response.isValidResponse AndAlso ret IsNot Nothing Then
                TxnID = ReadText(ret, "TxnID")
                EditSequence = ReadText(ret, "EditSequence")
                AmountDue = ReadDecimal(ret, "AmountDue")
            End If
        End Sub

        Public Sub Delete(conn As QBConnection, ByRef response As QBResponse)
            ' Needs a TxnID from Add or FromRet. A Bill built locally and never added has none.
            DeleteTxn(conn, "Bill", TxnID, response)
        End Sub

        Friend Shared Function FromRet(ret As XElement) As Bill
            Dim bill As New Bill With {
                .TxnID = ReadText(ret, "TxnID"), .EditSequence = ReadText(ret, "EditSequence"),
                .VendorRef = ReadRef(ret, "VendorRef"), .APAccountRef = ReadRef(ret, "APAccountRef"),
                .TxnDate = ReadDate(ret, "TxnDate"), .RefNumber = ReadText(ret, "RefNumber"),
                .Memo = ReadText(ret, "Memo"), .AmountDue = ReadDecimal(ret, "AmountDue")}
            ' Expense lines are gathered in one pass by element name. Item lines are gathered
            ' separately in the loop below, so their relative order to expense lines is not kept.
            bill.LineExpenseList.AddRange(ret.Elements("ExpenseLineRet").Select(Function(l) QBExpenseLine.FromRet(Of BillExpenseLine)(l)))
            For Each line As XElement In ret.Elements()
                Select Case line.Name.LocalName
                    Case "ItemLineRet"
                        bill.LineItemList.Add(QBItemLine.FromRet(line))
                    ' Group lines are flattened: each component ItemLineRet becomes its own entry,
                    ' and the group's ItemGroupRef is dropped. Adding a queried bill back
                    ' therefore sends the components as plain item lines.
                    Case "ItemGroupLineRet"
                        bill.LineItemList.AddRange(line.Elements("ItemLineRet").Select(AddressOf QBItemLine.FromRet))
                End Select
            Next
            Return bill
        End Function
    End Class

    Public Class BillQuery
        Inherits QBTxnQuery(Of Bill)

        Public Sub New()
            MyBase.New("Bill", AddressOf Bill.FromRet)
        End Sub
    End Class
#End Region

#Region "Vendor credits"
    Public Class VendorCredit
        Public Property TxnID As String
        Public Property EditSequence As String
        Public Property VendorRef As New QBRef
        Public Property APAccountRef As New QBRef
        Public Property TxnDate As Date?
        Public Property RefNumber As String
        ''' <summary>"" (not Nothing) on query results without a memo.</summary>
        Public Property Memo As String
        Public Property LineExpenseList As New List(Of VendorCreditExpenseLine)
        ''' <summary>
        ''' Unlike Bill, item lines keep their group structure through VendorCreditLine.
        ''' </summary>
        Public Property LineItemList As New List(Of VendorCreditLine)

        ''' <summary>
        ''' Nothing means QuickBooks has not supplied a total, and the getter then sums the lines.
        ''' </summary>
        Private _creditAmount As Decimal?

        ''' <summary>
        ''' CreditAmount from QuickBooks (after Add, on query results); until QuickBooks has given
        ''' one, the sum of the line amounts.
        ''' </summary>
        Public Property CreditAmount As Decimal?
            Get
                If _creditAmount.HasValue Then Return _creditAmount
                Dim total As Decimal = If(LineExpenseList, New List(Of VendorCreditExpenseLine)).Sum(Function(l) l.Amount.GetValueOrDefault())
                For Each line As VendorCreditLine In If(LineItemList, New List(Of VendorCreditLine))
                    If line.isGroupItem Then
                        ' A group line without VendorCreditGroup, as built for Add with only
                        ' ItemOrGroupRef, adds nothing to the total.
                        If line.VendorCreditGroup IsNot Nothing Then total += line.VendorCreditGroup.GroupItemList.Sum(Function(i) i.Amount.GetValueOrDefault())
                    ElseIf line.VendorCreditNonGroup IsNot Nothing Then
                        total += line.VendorCreditNonGroup.Amount.GetValueOrDefault()
                    End If
                Next
                Return total
            End Get
            Set(value As Decimal?)
                ' Setting Nothing restores the computed sum. Setting a value fixes the total
                ' regardless of later line edits.
                _creditAmount = value
            End Set
        End Property

        ''' <summary>VendorCreditAddRq; on success TxnID, EditSequence and CreditAmount come back.</summary>
        Public Sub Add(conn As QBConnection, ByRef response As QBResponse)
            ' Item lines go through ItemLineAddElement instead of a per-line ToAddElement, because
            ' VendorCreditLine wraps a QBItemLine or a group.
            Dim rs As XElement = Send(conn, New XElement("VendorCreditAddRq",
                                                         New XElement("VendorCreditAdd",
                                                                      RefElement("VendorRef", VendorRef),
                                                                      RefElement("APAccountRef", APAccountRef),
                                                                      DateElement("TxnDate", TxnDate),
                                                                      TextElement("RefNumber", RefNumber),
                                                                      TextElement("Memo", Memo),
                                                                      If(LineExpenseList, New List(Of VendorCreditExpenseLine)).Select(Function(l) l.ToAddElement()),
                                                                      If(LineItemList, New List(Of VendorCreditLine)).Select(AddressOf ItemLineAddElement))), response)
            Dim ret As XElement = rs.Element("VendorCreditRet")
            If response.isValidResponse AndAlso ret IsNot Nothing Then
                TxnID = ReadText(ret, "TxnID")
                EditSequence = ReadText(ret, "EditSequence")
                ' Only a present CreditAmount overwrites the stored value. If it is absent, any
                ' earlier value or the computed sum stays in effect.
                Dim amount As Decimal? = ReadDecimal(ret, "CreditAmount")
                If amount.HasValue Then _creditAmount = amount
            End If
        End Sub

        Public Sub Delete(conn As QBConnection, ByRef response As QBResponse)
            DeleteTxn(conn, "VendorCredit", TxnID, response)
        End Sub

        ''' <summary>
        ''' A group becomes ItemGroupLineAdd with its ref only. A single line uses its wrapped
        ''' QBItemLine, or, when that is Nothing, a new line whose only content is ItemOrGroupRef as
        ''' the ItemRef.
        ''' </summary>
        Private Shared Function ItemLineAddElement(line As VendorCreditLine) As XElement
            If line.isGroupItem Then Return New XElement("ItemGroupLineAdd", RefElement("ItemGroupRef", line.ItemOrGroupRef))
            Return If(line.VendorCreditNonGroup, New QBItemLine With {.ItemRef = line.ItemOrGroupRef}).ToAddElement()
        End Function

        Friend Shared Function FromRet(ret As XElement) As VendorCredit
            Dim credit As New VendorCredit With {
                .TxnID = ReadText(ret, "TxnID"), .EditSequence = ReadText(ret, "EditSequence"),
                .VendorRef = ReadRef(ret, "VendorRef"), .APAccountRef = ReadRef(ret, "APAccountRef"),
                .TxnDate = ReadDate(ret, "TxnDate"), .RefNumber = ReadText(ret, "RefNumber"),
                .Memo = ReadText(ret, "Memo"), .CreditAmount = ReadDecimal(ret, "CreditAmount")}
            ' Expense lines are collected by name first, as in Bill.FromRet.
            credit.LineExpenseList.AddRange(ret.Elements("ExpenseLineRet").Select(Function(l) QBExpenseLine.FromRet(Of VendorCreditExpenseLine)(l)))
            For Each line As XElement In ret.Elements()
                Select Case line.Name.LocalName
                    Case "ItemLineRet"
                        Dim item As QBItemLine = QBItemLine.FromRet(line)
                        credit.LineItemList.Add(New VendorCreditLine With {.isGroupItem = False, .ItemOrGroupRef = item.ItemRef, .VendorCreditNonGroup = item})
                    Case "ItemGroupLineRet"
                        Dim group As New VendorCreditLineGroup
                        ' Component lines stay inside the group instead of being flattened as
                        ' Bill.FromRet does, so CreditAmount's fallback can still sum them.
                        group.GroupItemList.AddRange(line.Elements("ItemLineRet").Select(AddressOf QBItemLine.FromRet))
                        credit.LineItemList.Add(New VendorCreditLine With {.isGroupItem = True, .ItemOrGroupRef = ReadRef(line, "ItemGroupRef"), .VendorCreditGroup = group})
                End Select
            Next
            Return credit
        End Function
    End Class

    Public Class VendorCreditQuery
        Inherits QBTxnQuery(Of VendorCredit)

        Public Sub New()
            MyBase.New("VendorCredit", AddressOf VendorCredit.FromRet)
        End Sub
    End Class
#End Region

#Region "Journal entries"
    Public Class JournalEntry
        Public Property TxnID As String
        Public Property EditSequence As String
        Public Property TxnDate As Date?
        Public Property RefNumber As String
        ''' <summary>
        ''' Nullable, so Nothing is passed to BoolElement when the flag was never set.
        ''' </summary>
        Public Property IsAdjustment As Boolean?
        ''' <summary>Debit and credit lines in document order.</summary>
        Public Property DebitCreditList As New List(Of QBDebitCredit)

        ''' <summary>JournalEntryAddRq with one JournalDebitLine/JournalCreditLine per entry of DebitCreditList.</summary>
        Public Sub Add(conn As QBConnection, ByRef response As QBResponse)
            ' The header carries no account. Each DebitCreditList entry becomes one debit or
            ' credit line in list order, so debits and credits go out interleaved exactly as
            ' stored.
            Dim rs As XElement = Send(conn, New XElement("JournalEntryAddRq",
                                                         New XElement("JournalEntryAdd",
                                                                      DateElement("TxnDate", TxnDate),
                                                                      TextElement("RefNumber", RefNumber),
                                                                      BoolElement("IsAdjustment", IsAdjustment),
                                                                      If(DebitCreditList, New List(Of QBDebitCredit)).Select(Function(l) l.ToAddElement()))), response)
            Dim ret As XElement = rs.Element("JournalEntryRet")
            If response.isValidResponse AndAlso ret IsNot Nothing Then
                TxnID = ReadText(ret, "TxnID")
                EditSequence = ReadText(ret, "EditSequence")
            End If
        End Sub

        Public Sub Delete(conn As QBConnection, ByRef response As QBResponse)
            DeleteTxn(conn, "JournalEntry", TxnID, response)
        End Sub

        Friend Shared Function FromRet(ret As XElement) As JournalEntry
            Dim entry As New JournalEntry With {
                .TxnID = ReadText(ret, "TxnID"), .EditSequence = ReadText(ret, "EditSequence"),
                .TxnDate = ReadDate(ret, "TxnDate"), .RefNumber = ReadText(ret, "RefNumber"),
                .IsAdjustment = ReadBool(ret, "IsAdjustment")}
            For Each line As XElement In ret.Elements()
                ' Declared inside the loop, but every path either assigns it or skips the
                ' iteration, so no earlier line's type carries over.
                Dim lineType As DebitCreditType
                Select Case line.Name.LocalName
                    Case "JournalDebitLine" : lineType = DebitCreditType.Debit
                    Case "JournalCreditLine" : lineType = DebitCreditType.Credit
                    ' Any other child, such as TxnID or TxnDate, is skipped before a line object
                    ' is built.
                    Case Else : Continue For
                End Select
                entry.DebitCreditList.Add(New QBDebitCredit With {
                    .LineType = lineType, .AccountRef = ReadRef(line, "AccountRef"), .Amount = ReadDecimal(line, "Amount"),
                    .Memo = ReadText(line, "Memo"), .ClassRef = ReadRef(line, "ClassRef")})
            Next
            Return entry
        End Function
    End Class

    ''' <summary>One journal line. New() makes AccountRef and ClassRef.</summary>
    Public Class QBDebitCredit
        ''' <summary>
        ''' Picks the element name; any value other than Debit is written as a credit line.
        ''' </summary>
        Public Property LineType As DebitCreditType
        Public Property AccountRef As New QBRef
        Public Property Amount As Decimal?
        Public Property Memo As String
        Public Property ClassRef As New QBRef

        Friend Function ToAddElement() As XElement
            ' The child order is AccountRef, Amount, Memo, ClassRef, the same fields FromRet reads
            ' back, so a queried line round-trips through Add.
            Return New XElement(If(LineType = DebitCreditType.Debit, "JournalDebitLine", "JournalCreditLine"),
                                RefElement("AccountRef", AccountRef),
                                AmountElement("Amount", Amount),
                                TextElement("Memo", Memo),
                                RefElement("ClassRef", ClassRef))
        End Function
    End Class

    Public Class JournalEntryQuery
        Inherits QBTxnQuery(Of JournalEntry)

        Public Sub New()
            MyBase.New("JournalEntry", AddressOf JournalEntry.FromRet)
        End Sub
    End Class
#End Region

End Class

' STAND-IN, not QuickBooks: transaction queries, adds (sales receipts, credit memos, bills, vendor credits, journal
' entries) and TxnDelRq. Transactions are kept in the company file in their qbXML Ret form.

Partial Public Class RequestProcessor

    Private Shared ReadOnly BillableStatuses As String() = {"Billable", "NotBillable", "HasBeenBilled"}
    Private Shared ReadOnly MatchCriteria As String() = {"StartsWith", "Contains", "EndsWith"}

#Region " Transaction queries "

    ''' <summary>
    ''' Answers a transaction query: TxnID* (each must exist, else status 500), RefNumber* / RefNumberCaseSensitive*,
    ''' else the filters TxnDateRangeFilter, ModifiedDateRangeFilter, EntityFilter (ListID*, FullName*,
    ''' ListIDWithChildren, FullNameWithChildren), RefNumberFilter, RefNumberRangeFilter, MaxReturned. Lines are
    ''' returned only with IncludeLineItems true. Other filters are ignored.
    ''' </summary>
    Private Sub QueryTxns(file As CompanyFile, rq As XElement, rs As XElement, txnType As String)
        Dim txns = file.Transactions.Elements(txnType & "Ret").ToList()
        Dim found As IEnumerable(Of XElement)
        Dim ids = rq.Elements("TxnID").Select(Function(e) e.Value.Trim()).ToList()
        Dim refs = rq.Elements("RefNumber").Select(Function(e) e.Value.Trim()).ToList()
        Dim exactRefs = rq.Elements("RefNumberCaseSensitive").Select(Function(e) e.Value.Trim()).ToList()
        If ids.Count > 0 Then
            Dim list As New List(Of XElement)
            For Each id In ids
                Dim txn = txns.FirstOrDefault(Function(t) Text(t, "TxnID") = id)
                If txn Is Nothing Then
                    SetStatus(rs, 500, "Warn", "The query request has not been fully completed. There was a required element (""" &
                              id & """) that could not be found in QuickBooks.")
                Else
                    list.Add(txn)
                End If
            Next
            found = list
        ElseIf refs.Count > 0 OrElse exactRefs.Count > 0 Then
            found = txns.Where(Function(t) refs.Contains(If(Text(t, "RefNumber"), ""), StringComparer.OrdinalIgnoreCase) OrElse
                                           exactRefs.Contains(If(Text(t, "RefNumber"), "")))
        Else
            found = txns.Where(Function(t) MatchesFilters(file, t, rq))
            Dim maxReturned = Number(rq, "MaxReturned")
            If maxReturned.HasValue Then found = found.Take(CInt(maxReturned.Value))
        End If

        Dim includeLines = Text(rq, "IncludeLineItems") = "true"
        For Each txn In found.ToList()
            Dim copy As New XElement(txn)
            If Not includeLines Then copy.Elements().Where(AddressOf IsLine).Remove()
            rs.Add(copy)
        Next
    End Sub

    ''' <summary>True when the transaction passes every filter of the query that is given.</summary>
    Private Shared Function MatchesFilters(file As CompanyFile, txn As XElement, rq As XElement) As Boolean
        ' A DateMacro in TxnDateRangeFilter or ModifiedDateRangeFilter is not read in this stub:
        ' it leaves both dates empty, so every transaction passes, unlike QuickBooks, which turns
        ' the macro into a date range.
        Dim dates = rq.Element("TxnDateRangeFilter")
        If dates IsNot Nothing Then
            Dim txnDate = DateOf(txn, "TxnDate").Value
            Dim fromDate = DateOf(dates, "FromTxnDate"), toDate = DateOf(dates, "ToTxnDate")
            If fromDate.HasValue AndAlso txnDate < fromDate.Value Then Return False
            If toDate.HasValue AndAlso txnDate > toDate.Value Then Return False
        End If

        Dim modifiedFilter = rq.Element("ModifiedDateRangeFilter")
        If modifiedFilter IsNot Nothing Then
            Dim modified = DateTimeOf(txn, "TimeModified").Value
            Dim fromModified = DateTimeOf(modifiedFilter, "FromModifiedDate"), toModified = DateTimeOf(modifiedFilter, "ToModifiedDate")
            If fromModified.HasValue AndAlso modified < fromModified.Value Then Return False
            If toModified.HasValue AndAlso modified > toModified.Value Then Return False
        End If

        Dim entity = rq.Element("EntityFilter")
        If entity IsNot Nothing AndAlso Not MatchesEntity(file, txn, entity) Then Return False

        Dim refNumber = If(Text(txn, "RefNumber"), "")
        Dim refFilter = rq.Element("RefNumberFilter")
        If refFilter IsNot Nothing Then
            Dim criterion = OneOf(refFilter, "MatchCriterion", MatchCriteria, "StartsWith")
            Dim wanted = If(Text(refFilter, "RefNumber"), "")
            Dim ok = If(criterion = "StartsWith", refNumber.StartsWith(wanted, StringComparison.OrdinalIgnoreCase),
                     If(criterion = "EndsWith", refNumber.EndsWith(wanted, StringComparison.OrdinalIgnoreCase),
                        refNumber.IndexOf(wanted, StringComparison.OrdinalIgnoreCase) >= 0))
            If Not ok Then Return False
        End If

        Dim refRange = rq.Element("RefNumberRangeFilter")
        If refRange IsNot Nothing Then
            Dim fromRef = Text(refRange, "FromRefNumber"), toRef = Text(refRange, "ToRefNumber")
            If fromRef IsNot Nothing AndAlso CompareRefNumbers(refNumber, fromRef) < 0 Then Return False
            If toRef IsNot Nothing AndAlso CompareRefNumbers(refNumber, toRef) > 0 Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' EntityFilter: the transaction's customer or vendor (for journal entries, any line's EntityRef) is one of
    ''' ListID*/FullName*, or, WithChildren, that element or one below it.
    ''' </summary>
    Private Shared Function MatchesEntity(file As CompanyFile, txn As XElement, filter As XElement) As Boolean
        Dim txnRefs = txn.Elements("CustomerRef").Concat(txn.Elements("VendorRef")).
            Concat(txn.Elements().Where(AddressOf IsLine).Elements("EntityRef")).ToList()
        Dim ids = filter.Elements("ListID").Select(Function(e) e.Value.Trim()).ToList()
        Dim names = filter.Elements("FullName").Select(Function(e) e.Value.Trim()).ToList()
        Dim parents As New List(Of String)
        Dim parentID = Text(filter, "ListIDWithChildren")
        If parentID IsNot Nothing Then
            Dim parent = file.FindByListID({"Customer", "Vendor"}, parentID)
            parents.Add(If(parent Is Nothing, parentID, CompanyFile.FullName(parent)))
        End If
        If Text(filter, "FullNameWithChildren") IsNot Nothing Then parents.Add(Text(filter, "FullNameWithChildren"))

        Return txnRefs.Any(Function(r)
                               Dim id = If(Text(r, "ListID"), ""), name = If(Text(r, "FullName"), "")
                               Return ids.Contains(id) OrElse names.Contains(name, StringComparer.OrdinalIgnoreCase) OrElse
                                   parents.Any(Function(p) String.Equals(name, p, StringComparison.OrdinalIgnoreCase) OrElse
                                                           name.StartsWith(p & ":", StringComparison.OrdinalIgnoreCase))
                           End Function)
    End Function

    ''' <summary>Reference numbers compare as numbers when both are whole numbers, else as text ignoring case.</summary>
    Private Shared Function CompareRefNumbers(a As String, b As String) As Integer
        Dim x, y As Long
        If Long.TryParse(a, x) AndAlso Long.TryParse(b, y) Then Return x.CompareTo(y)
        Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The line elements of a transaction's Ret form.</summary>
    Private Shared Function IsLine(el As XElement) As Boolean
        Dim name = el.Name.LocalName
        Return name.EndsWith("LineRet") OrElse name.EndsWith("LineGroupRet") OrElse name = "JournalDebitLine" OrElse name = "JournalCreditLine"
    End Function

#End Region

#Region " Adding transactions: shared parts "

    ''' <summary>
    ''' The list element a reference of the request names (ListID wins over FullName), or Nothing when the request
    ''' has no such reference. A reference that names nothing gives status 3140, as QuickBooks answers.
    ''' </summary>
    Private Shared Function Resolve(file As CompanyFile, source As XElement, refName As String, txnType As String) As XElement
        Dim ref = source.Element(refName)
        If ref Is Nothing Then Return Nothing
        Dim id = Text(ref, "ListID"), name = Text(ref, "FullName")
        If String.IsNullOrEmpty(id) AndAlso String.IsNullOrEmpty(name) Then Throw Malformed(refName & " has neither ListID nor FullName")

        Dim kinds As String(), label As String
        Select Case refName
            Case "ClassRef" : kinds = {"Class"} : label = "Class"
            Case "CustomerRef" : kinds = {"Customer"} : label = "Customer"
            Case "VendorRef" : kinds = {"Vendor"} : label = "Vendor"
            Case "EntityRef" : kinds = {"Customer", "Vendor"} : label = "Entity"
            Case "ItemRef" : kinds = CompanyFile.ItemKinds : label = "Item"
            Case "ItemGroupRef" : kinds = {"ItemGroup"} : label = "Item Group"
            Case Else : kinds = {"Account"} : label = "Account"
        End Select
        Dim el = If(Not String.IsNullOrEmpty(id), file.FindByListID(kinds, id), file.FindByFullName(kinds, name))
        If el Is Nothing Then
            Throw New QBStatusException(3140, "There is an invalid reference to QuickBooks " & label & " """ &
                                        If(String.IsNullOrEmpty(id), name, id) & """ in the " & txnType &
                                        ". QuickBooks error message: Invalid argument. The specified record does not exist in the list.")
        End If
        Return el
    End Function

    ''' <summary>Adds the resolved reference (ListID and FullName) to the target when the request has it.</summary>
    Private Shared Function AddRef(file As CompanyFile, source As XElement, target As XElement, refName As String, txnType As String) As XElement
        Dim el = Resolve(file, source, refName, txnType)
        If el IsNot Nothing Then target.Add(RefTo(refName, el))
        Return el
    End Function

    ''' <summary>A new transaction's Ret element with TxnID, time stamps and EditSequence.</summary>
    Private Shared Function NewTxn(file As CompanyFile, txnType As String) As XElement
        Dim stamp = CompanyFile.TimeStamp()
        Return New XElement(txnType & "Ret",
                            New XElement("TxnID", file.NewID(False)),
                            New XElement("TimeCreated", stamp),
                            New XElement("TimeModified", stamp),
                            New XElement("EditSequence", CompanyFile.EditSequenceOf(stamp)))
    End Function

    ''' <summary>The request's TxnDate, or today as QuickBooks takes it.</summary>
    Private Shared Function TxnDateElement(add As XElement) As XElement
        Return New XElement("TxnDate", If(DateOf(add, "TxnDate"), Today).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
    End Function

    ''' <summary>The request's RefNumber (checked against QuickBooks' length limit) or Nothing.</summary>
    Private Shared Function ReadRefNumber(add As XElement, maxLength As Integer) As String
        Dim value = Text(add, "RefNumber")
        If value IsNot Nothing AndAlso value.Length > maxLength Then
            Throw New QBStatusException(3070, "The string """ & value & """ in the field ""RefNumber"" is too long.")
        End If
        Return value
    End Function

    ''' <summary>The number after the highest whole-number RefNumber of that transaction type, as QuickBooks numbers.</summary>
    Private Shared Function NextRefNumber(file As CompanyFile, txnType As String) As String
        Dim highest = 0L
        For Each txn In file.Transactions.Elements(txnType & "Ret")
            Dim n As Long
            If Long.TryParse(Text(txn, "RefNumber"), n) AndAlso n > highest Then highest = n
        Next
        Return (highest + 1).ToString()
    End Function

    Private Shared Sub Store(file As CompanyFile, txn As XElement, rs As XElement)
        file.Transactions.Add(txn)
        file.Save()
        rs.Add(New XElement(txn))
    End Sub

#End Region

#Region " SalesReceiptAddRq and CreditMemoAddRq "

    ''' <summary>
    ''' Adds a sales receipt or credit memo: CustomerRef, ClassRef, (credit memo) ARAccountRef, TxnDate, RefNumber
    ''' (numbered when absent), Memo, (receipt) DepositToAccountRef, and its lines (ItemRef, Desc, Quantity, Rate,
    ''' ClassRef, Amount). A line's Amount is its Amount, else Rate x Quantity (1 when absent), else 0; a line of a
    ''' subtotal item shows the sum of the lines above it since the last subtotal and does not count. Subtotal and
    ''' TotalAmount are the sum of the line amounts.
    ''' </summary>
    Private Sub AddSale(file As CompanyFile, rq As XElement, rs As XElement, txnType As String)
        Dim add = Required(rq, txnType & "Add")
        Dim txn = NewTxn(file, txnType)
        AddRef(file, add, txn, "CustomerRef", txnType)
        AddRef(file, add, txn, "ClassRef", txnType)
        If txnType = "CreditMemo" Then AddRef(file, add, txn, "ARAccountRef", txnType)
        txn.Add(TxnDateElement(add))
        txn.Add(New XElement("RefNumber", If(ReadRefNumber(add, 11), NextRefNumber(file, txnType))))

        Dim lines As New List(Of XElement)
        Dim total = 0D, sinceSubtotal = 0D
        For Each lineAdd In add.Elements()
            ' A line group is only checked to exist in this stub and adds no lines, unlike
            ' QuickBooks, which expands the item group into a LineGroupRet holding the group's
            ' item lines.
            If lineAdd.Name.LocalName = txnType & "LineGroupAdd" Then Resolve(file, lineAdd, "ItemGroupRef", txnType)
            If lineAdd.Name.LocalName <> txnType & "LineAdd" Then Continue For
            Dim line As New XElement(txnType & "LineRet", New XElement("TxnLineID", file.NewID(False)))
            Dim item = AddRef(file, lineAdd, line, "ItemRef", txnType)
            If Text(lineAdd, "Desc") IsNot Nothing Then line.Add(New XElement("Desc", Text(lineAdd, "Desc")))
            Dim quantity = Number(lineAdd, "Quantity"), rate = Number(lineAdd, "Rate"), lineAmount = Number(lineAdd, "Amount")
            If quantity.HasValue Then line.Add(New XElement("Quantity", quantity.Value.ToString(CultureInfo.InvariantCulture)))
            If rate.HasValue Then line.Add(New XElement("Rate", rate.Value.ToString("0.00###", CultureInfo.InvariantCulture)))
            AddRef(file, lineAdd, line, "ClassRef", txnType)
            If item IsNot Nothing AndAlso item.Name.LocalName = "ItemSubtotal" Then
                line.Add(New XElement("Amount", Amount(sinceSubtotal)))
                sinceSubtotal = 0D
            Else
                Dim value = If(lineAmount, If(rate.HasValue, Math.Round(rate.Value * If(quantity, 1D), 2), 0D))
                line.Add(New XElement("Amount", Amount(value)))
                total += value
                sinceSubtotal += value
            End If
            lines.Add(line)
        Next

        ' Sales tax is always 0.00 in this stub, so TotalAmount equals Subtotal, unlike
        ' QuickBooks, which computes sales tax from the transaction's tax settings.
        txn.Add(New XElement("Subtotal", Amount(total)),
                New XElement("SalesTaxTotal", "0.00"),
                New XElement("TotalAmount", Amount(total)))
        If txnType = "CreditMemo" Then txn.Add(New XElement("CreditRemaining", Amount(total)))
        If Text(add, "Memo") IsNot Nothing Then txn.Add(New XElement("Memo", Text(add, "Memo")))
        If txnType = "SalesReceipt" Then AddRef(file, add, txn, "DepositToAccountRef", txnType)
        txn.Add(lines)
        Store(file, txn, rs)
    End Sub

#End Region

#Region " BillAddRq and VendorCreditAddRq "

    ''' <summary>
    ''' Adds a bill or vendor credit: VendorRef (required), APAccountRef (default: the Accounts Payable account),
    ''' TxnDate, (bill) DueDate, RefNumber, Memo, ExpenseLineAdd* (AccountRef, Amount, Memo, CustomerRef, ClassRef,
    ''' BillableStatus) and ItemLineAdd* (ItemRef, Desc, Quantity, Cost, Amount, CustomerRef, ClassRef,
    ''' BillableStatus). AmountDue / CreditAmount is the sum of all line amounts.
    ''' </summary>
    Private Sub AddPurchase(file As CompanyFile, rq As XElement, rs As XElement, txnType As String)
        Dim add = Required(rq, txnType & "Add")
        Required(add, "VendorRef")
        Dim txn = NewTxn(file, txnType)
        AddRef(file, add, txn, "VendorRef", txnType)
        If AddRef(file, add, txn, "APAccountRef", txnType) Is Nothing Then
            Dim payables = file.ListOf({"Account"}).FirstOrDefault(Function(a) CStr(a.Attribute("AccountType")) = "AccountsPayable")
            If payables IsNot Nothing Then txn.Add(RefTo("APAccountRef", payables))
        End If
        Dim dateElement = TxnDateElement(add)
        txn.Add(dateElement)
        Dim refNumber = ReadRefNumber(add, 20)

        Dim lines As New List(Of XElement)
        Dim total = 0D
        For Each lineAdd In add.Elements("ExpenseLineAdd")
            Dim line As New XElement("ExpenseLineRet", New XElement("TxnLineID", file.NewID(False)))
            AddRef(file, lineAdd, line, "AccountRef", txnType)
            Dim value = If(Number(lineAdd, "Amount"), 0D)
            line.Add(New XElement("Amount", Amount(value)))
            If Text(lineAdd, "Memo") IsNot Nothing Then line.Add(New XElement("Memo", Text(lineAdd, "Memo")))
            AddPurchaseLineEnd(file, lineAdd, line, txnType)
            total += value
            lines.Add(line)
        Next
        For Each lineAdd In add.Elements()
            ' As with sales, an item group line is only checked to exist and adds no lines or
            ' amount, unlike QuickBooks, which expands the group into its item lines.
            If lineAdd.Name.LocalName = "ItemGroupLineAdd" Then Resolve(file, lineAdd, "ItemGroupRef", txnType)
            If lineAdd.Name.LocalName <> "ItemLineAdd" Then Continue For
            Dim line As New XElement("ItemLineRet", New XElement("TxnLineID", file.NewID(False)))
            AddRef(file, lineAdd, line, "ItemRef", txnType)
            If Text(lineAdd, "Desc") IsNot Nothing Then line.Add(New XElement("Desc", Text(lineAdd, "Desc")))
            Dim quantity = Number(lineAdd, "Quantity"), cost = Number(lineAdd, "Cost")
            If quantity.HasValue Then line.Add(New XElement("Quantity", quantity.Value.ToString(CultureInfo.InvariantCulture)))
            If cost.HasValue Then line.Add(New XElement("Cost", cost.Value.ToString("0.00###", CultureInfo.InvariantCulture)))
            Dim value = If(Number(lineAdd, "Amount"), If(cost.HasValue, Math.Round(cost.Value * If(quantity, 1D), 2), 0D))
            line.Add(New XElement("Amount", Amount(value)))
            AddPurchaseLineEnd(file, lineAdd, line, txnType)
            total += value
            lines.Add(line)
        Next

        If txnType = "Bill" Then
            txn.Add(New XElement("DueDate", If(Text(add, "DueDate") IsNot Nothing, DateOf(add, "DueDate").Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), dateElement.Value)))
            txn.Add(New XElement("AmountDue", Amount(total)))
        Else
            txn.Add(New XElement("CreditAmount", Amount(total)))
        End If
        If refNumber IsNot Nothing Then txn.Add(New XElement("RefNumber", refNumber))
        If Text(add, "Memo") IsNot Nothing Then txn.Add(New XElement("Memo", Text(add, "Memo")))
        If txnType = "Bill" Then txn.Add(New XElement("IsPaid", "false"))
        txn.Add(lines)
        txn.Add(New XElement("OpenAmount", Amount(total)))
        Store(file, txn, rs)
    End Sub

    ''' <summary>The common tail of expense and item lines: CustomerRef, ClassRef, BillableStatus.</summary>
    Private Shared Sub AddPurchaseLineEnd(file As CompanyFile, lineAdd As XElement, line As XElement, txnType As String)
        AddRef(file, lineAdd, line, "CustomerRef", txnType)
        AddRef(file, lineAdd, line, "ClassRef", txnType)
        Dim billable = OneOf(lineAdd, "BillableStatus", BillableStatuses, Nothing)
        If billable IsNot Nothing Then line.Add(New XElement("BillableStatus", billable))
    End Sub

#End Region

#Region " JournalEntryAddRq "

    ''' <summary>
    ''' Adds a journal entry: TxnDate, RefNumber, IsAdjustment and its JournalDebitLine / JournalCreditLine in order
    ''' (AccountRef required, Amount, Memo, EntityRef, ClassRef, BillableStatus). Debits must equal credits, as
    ''' QuickBooks demands (status 3180 otherwise).
    ''' </summary>
    Private Sub AddJournalEntry(file As CompanyFile, rq As XElement, rs As XElement)
        Const txnType = "JournalEntry"
        Dim add = Required(rq, "JournalEntryAdd")
        Dim txn = NewTxn(file, txnType)
        txn.Add(TxnDateElement(add))
        Dim refNumber = ReadRefNumber(add, 11)
        If refNumber IsNot Nothing Then txn.Add(New XElement("RefNumber", refNumber))
        txn.Add(New XElement("IsAdjustment", If(Text(add, "IsAdjustment"), "false")))

        Dim debits = 0D, credits = 0D
        For Each lineAdd In add.Elements().Where(Function(e) e.Name.LocalName = "JournalDebitLine" OrElse e.Name.LocalName = "JournalCreditLine")
            Required(lineAdd, "AccountRef")
            Dim line As New XElement(lineAdd.Name.LocalName, New XElement("TxnLineID", file.NewID(False)))
            AddRef(file, lineAdd, line, "AccountRef", txnType)
            Dim value = If(Number(lineAdd, "Amount"), 0D)
            line.Add(New XElement("Amount", Amount(value)))
            If Text(lineAdd, "Memo") IsNot Nothing Then line.Add(New XElement("Memo", Text(lineAdd, "Memo")))
            AddRef(file, lineAdd, line, "EntityRef", txnType)
            AddRef(file, lineAdd, line, "ClassRef", txnType)
            Dim billable = OneOf(lineAdd, "BillableStatus", BillableStatuses, Nothing)
            If billable IsNot Nothing Then line.Add(New XElement("BillableStatus", billable))
            If line.Name.LocalName = "JournalDebitLine" Then debits += value Else credits += value
            txn.Add(line)
        Next
        If debits <> credits Then
            Throw New QBStatusException(3180, "There was an error when saving a JournalEntry. QuickBooks error message: The transaction is not in balance. " &
                                        "Debits (" & Amount(debits) & ") must equal credits (" & Amount(credits) & ").")
        End If
        Store(file, txn, rs)
    End Sub

#End Region

#Region " TxnDelRq "

    ''' <summary>Deletes the transaction of that TxnDelType and TxnID (status 3120 when there is none).</summary>
    Private Sub DeleteTxn(file As CompanyFile, rq As XElement, rs As XElement)
        Dim txnType = Required(rq, "TxnDelType").Value.Trim()
        Dim id = Required(rq, "TxnID").Value.Trim()
        Dim txn = file.Transactions.Elements(txnType & "Ret").FirstOrDefault(Function(t) Text(t, "TxnID") = id)
        If txn Is Nothing Then Throw New QBStatusException(3120, "Object """ & id & """ specified in the request cannot be found.")
        txn.Remove()
        file.Save()
        rs.Add(New XElement("TxnDelType", txnType), New XElement("TxnID", id), New XElement("TimeDeleted", CompanyFile.TimeStamp()))
    End Sub

#End Region

End Class

Imports System.IO
Imports QBSDKHelperV2

''' <summary>
''' QBSDKHelper as the program calls it, against the QuickBooks stand-in (QBXMLRP2.dll beside the
''' tests) on a temporary copy of the sample company file.
''' </summary>
Public Class QBSDKHelperTests
    Implements IDisposable

    Private ReadOnly _folder As String
    Private ReadOnly _info As QBSDKHelper.QBConnectionInfo
    ''' <summary>
    ''' The one connection every test uses. The constructor opens it and Dispose closes it, so each
    ''' test starts with a live session on its own copy of the company file.
    ''' </summary>
    Private ReadOnly _conn As New QBSDKHelper.QBConnection
    ''' <summary>
    ''' Passed by reference to each helper call and overwritten every time, so an assertion on it
    ''' only reflects the most recent call.
    ''' </summary>
    Private _response As QBSDKHelper.QBResponse

    ''' <summary>
    ''' xUnit builds a fresh instance for every test, so each test gets its own folder, its own
    ''' company copy and its own session.
    ''' </summary>
    Public Sub New()
        ' The "N" format gives the GUID as 32 digits without hyphens, which keeps the folder name
        ' short and unique.
        _folder = Path.Combine(Path.GetTempPath(), "qbsdk-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(_folder)
        ' The stand-in's sample company file comes into the test output with its project reference.
        Dim sample As String = Path.Combine(AppContext.BaseDirectory, "Sample", "SampleCompany.QBW")
        Dim companyFile As String = Path.Combine(_folder, "SampleCompany.QBW")
        ' The tests add and delete transactions on this copy, never on the shipped sample.
        ' File.Copy would throw if the target existed, and the new folder rules that out.
        File.Copy(sample, companyFile)
        ' With UseCurrentOpenQBFile off, Open goes to the named file rather than to whatever
        ' company is currently open.
        _info = New QBSDKHelper.QBConnectionInfo With {.QbApp = "TreezToQuickBooks", .QbFileAndPath = companyFile, .UseCurrentOpenQBFile = False}
        ' A failure to open here fails the test before its body runs.
        _conn.Open(_info)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The session is closed before the folder is deleted. The refusals test has already closed
        ' it twice, so Close must tolerate being called again.
        _conn.Close()
        ' The recursive delete removes the company copy together with anything else written into
        ' the folder.
        Directory.Delete(_folder, True)
    End Sub

    <Fact>
    Public Sub ListQueries_FilterByFullNameListIDAndStatus()
        Dim byName As New QBSDKHelper.AccountQuery
        byName.FullNameList.Add("Checking")
        byName.ActiveStatus = QBSDKHelper.ActiveStatus.InactiveOnly       ' the name filter wins
        Dim checking As QBSDKHelper.Account = byName.QuerySingle(_conn, _response)
        Assert.True(_response.isValidResponse)
        ' AccountNumberName puts the account number, a separator character and the full name
        ' together. The assertion at the end of this test shows that without a number it is just
        ' the full name.
        Assert.Equal("1000 " & ChrW(&HB7) & " Checking", checking.AccountNumberName)
        Assert.False(String.IsNullOrEmpty(checking.ListID))

        ' To test the ListID filter, the class is first found by name to get its ID. It is then
        ' queried by that ID alone, and the query must come back with the same full name.
        Dim byID As New QBSDKHelper.ClassQuery
        Dim downtown As New QBSDKHelper.ClassQuery
        downtown.FullNameList.Add("Downtown:Adult Use")
        byID.ListIDList.Add(downtown.QuerySingle(_conn, _response).ListID)
        Assert.Equal("Downtown:Adult Use", byID.QuerySingle(_conn, _response).FullName)

        ' Two account types: one request per type, merged.
        Dim byType As New QBSDKHelper.AccountQuery With {.ActiveStatus = QBSDKHelper.ActiveStatus.All}
        ' Bank and Income are requested together. The result must hold accounts of both types and
        ' none of the payable type.
        byType.AccountTypeList = New List(Of QBSDKHelper.AccountType) From {QBSDKHelper.AccountType.Bank, QBSDKHelper.AccountType.Income}
        Dim names As List(Of String) = byType.QueryList(_conn, _response).Select(Function(a) a.FullName).ToList()
        Assert.True(_response.isValidResponse)
        Assert.Contains("Petty Cash", names)
        Assert.Contains("Returns", names)
        Assert.DoesNotContain("Accounts Payable", names)
        Assert.Equal("Petty Cash", New QBSDKHelper.Account With {.FullName = "Petty Cash"}.AccountNumberName)
    End Sub

    <Fact>
    Public Sub NotFound_InvalidResponseEmptyInstanceAndNoWildcard()
        ' An unknown name comes back as an empty instance rather than Nothing. The invalid
        ' response is what tells the caller that nothing was found.
        Dim missing As New QBSDKHelper.VendorQuery
        missing.FullNameList.Add("Coastal Growers")
        Dim vendor As QBSDKHelper.Vendor = missing.QuerySingle(_conn, _response)
        Assert.NotNull(vendor)
        Assert.True(String.IsNullOrEmpty(vendor.Name))
        Assert.False(_response.isValidResponse)

        ' An unset ID must not become "no filter" and return an arbitrary first item.
        Dim unset As New QBSDKHelper.ItemDiscountQuery
        unset.ListIDList.Add("")
        ' Clearing the response first proves that QueryList set a new one.
        _response = Nothing
        Assert.Empty(unset.QueryList(_conn, _response))
        ' An empty list with a nonzero status shows the blank ID was sent as a filter that matched
        ' nothing.
        Assert.Equal(1, _response.StatusCode)

        ' isListItemValid checks a name against a list type. An unknown name or a blank name both
        ' give False.
        Assert.True(_conn.isListItemValid("Flower Adult Use", "Item"))
        Assert.False(_conn.isListItemValid("Flower Recreational", "Item"))
        Assert.False(_conn.isListItemValid("", "Item"))
    End Sub

    <Fact>
    Public Sub Bill_AddedAndReadBackByVendorRefNumberAndDate()
        ' Every reference on the bill is given by full name only. The read-back below checks that
        ' the ListIDs were filled in.
        Dim bill As New QBSDKHelper.Bill
        bill.VendorRef.FullName = "Emerald Farms"
        bill.APAccountRef.FullName = "Accounts Payable"
        bill.TxnDate = New Date(2026, 11, 3)
        bill.RefNumber = "INV-7731"
        bill.Memo = "(TreezVendorInvoice) Vendor Invoice: INV-7731"
        ' The two lines, 100.5 + 15.08, make the 115.58 that AmountDue must show.
        Dim flower As New QBSDKHelper.BillExpenseLine With {.Amount = 100.5D}
        flower.AccountRef.FullName = "Inventory Asset:FLOWER"
        flower.ClassRef.FullName = "Downtown"
        Dim excise As New QBSDKHelper.BillExpenseLine With {.Amount = 15.08D}
        excise.AccountRef.FullName = "Excise Tax COGS"
        bill.LineExpenseList.AddRange({flower, excise})
        ' Add fills AmountDue on this same instance, which is why the assertion reads it from
        ' bill.
        bill.Add(_conn, _response)
        Assert.True(_response.isValidResponse, _response.StatusMessage)
        Assert.Equal(115.58D, bill.AmountDue.Value)

        Dim query As New QBSDKHelper.BillQuery
        query.EntityFilter.FullNameList.Add("Emerald Farms")
        query.DateRangeFilter.FromTxnDate = New Date(2026, 11, 3, 17, 45, 0)      ' only the date counts
        query.DateRangeFilter.ToTxnDate = New Date(2026, 11, 3, 17, 45, 0)
        query.RefNumberFilter.FromRefNumber = "INV-7731"
        query.RefNumberFilter.ToRefNumber = "INV-7731"
        query.IncludeLineItems = True
        ' Assert.Single checks there is exactly one match and returns it for the field checks.
        Dim found As QBSDKHelper.Bill = Assert.Single(query.QueryList(_conn, _response))
        Assert.Equal(bill.Memo, found.Memo)
        Assert.Equal(115.58D, found.AmountDue.Value)
        Assert.Equal("Emerald Farms", found.VendorRef.FullName)
        Assert.False(String.IsNullOrEmpty(found.VendorRef.ListID))
        Assert.Equal(2, found.LineExpenseList.Count)
        Assert.Equal("Inventory Asset:FLOWER", found.LineExpenseList(0).AccountRef.FullName)
        Assert.Equal(100.5D, found.LineExpenseList(0).Amount.Value)
        Assert.Equal("Downtown", found.LineExpenseList(0).ClassRef.FullName)
        Assert.False(String.IsNullOrEmpty(found.LineExpenseList(0).ClassRef.ListID))
        ' The excise line was posted without a class, so its class ListID reads back as an empty
        ' string, not Nothing.
        Assert.Equal("", found.LineExpenseList(1).ClassRef.ListID)

        ' The same query with a reference range that matches nothing must give an empty list.
        query.RefNumberFilter.FromRefNumber = "INV-0000"
        query.RefNumberFilter.ToRefNumber = "INV-0000"
        Assert.Empty(query.QueryList(_conn, _response))
    End Sub

    <Fact>
    Public Sub JournalEntry_AddedFoundDeletedAndGone()
        Dim entry As New QBSDKHelper.JournalEntry With {.TxnDate = New Date(2026, 11, 5), .RefNumber = "TreezInvAdj", .IsAdjustment = False}
        ' The debit and credit are for the same amount, so the entry balances. Only the debit
        ' carries a class.
        Dim debit As New QBSDKHelper.QBDebitCredit With {.LineType = QBSDKHelper.DebitCreditType.Debit, .Amount = 25D, .Memo = "FLOWER (DAMAGED)"}
        debit.AccountRef.FullName = "Inventory Shrinkage"
        debit.ClassRef.FullName = "Uptown"
        Dim credit As New QBSDKHelper.QBDebitCredit With {.LineType = QBSDKHelper.DebitCreditType.Credit, .Amount = 25D, .Memo = "FLOWER (DAMAGED)"}
        credit.AccountRef.FullName = "Inventory Asset:FLOWER"
        entry.DebitCreditList.AddRange({debit, credit})
        entry.Add(_conn, _response)
        Assert.True(_response.isValidResponse, _response.StatusMessage)

        Dim query As New QBSDKHelper.JournalEntryQuery
        query.DateRangeFilter.FromTxnDate = New Date(2026, 11, 5)
        query.DateRangeFilter.ToTxnDate = New Date(2026, 11, 5)
        query.RefNumberFilter.FromRefNumber = "TreezInvAdj"
        query.RefNumberFilter.ToRefNumber = "TreezInvAdj"
        query.IncludeLineItems = True
        Dim found As QBSDKHelper.JournalEntry = Assert.Single(query.QueryList(_conn, _response))
        ' Lines come back in the order they were added, debit before credit.
        Assert.Equal({QBSDKHelper.DebitCreditType.Debit, QBSDKHelper.DebitCreditType.Credit}, found.DebitCreditList.Select(Function(l) l.LineType).ToArray())
        Assert.Equal("Uptown", found.DebitCreditList(0).ClassRef.FullName)
        Assert.Equal("", found.DebitCreditList(1).ClassRef.ListID)

        ' The delete is done through the instance read back by the query, not through the one that
        ' was added.
        found.Delete(_conn, _response)
        Assert.True(_response.isValidResponse, _response.StatusMessage)
        Assert.Empty(query.QueryList(_conn, _response))
        ' After the delete, the query is both empty and marked invalid.
        Assert.False(_response.isValidResponse)
    End Sub

    <Fact>
    Public Sub Refusals_BadAccountReferenceAndUnreachableFile()
        Dim entry As New QBSDKHelper.JournalEntry With {.TxnDate = New Date(2026, 11, 5), .RefNumber = "Treez EOD"}
        Dim debit As New QBSDKHelper.QBDebitCredit With {.LineType = QBSDKHelper.DebitCreditType.Debit, .Amount = 10D}
        ' This ListID is not in the company file. The refusal must carry status 3140 and name that
        ' ID in its message.
        debit.AccountRef.ListID = "80000999-1234567890"
        Dim credit As New QBSDKHelper.QBDebitCredit With {.LineType = QBSDKHelper.DebitCreditType.Credit, .Amount = 10D}
        credit.AccountRef.FullName = "Safe"
        entry.DebitCreditList.AddRange({debit, credit})
        entry.Add(_conn, _response)
        Assert.False(_response.isValidResponse)
        Assert.Equal(3140, _response.StatusCode)
        Assert.Contains("80000999-1234567890", _response.StatusMessage)

        ' A file that cannot be opened throws with the processor's text and leaves no session.
        Dim other As New QBSDKHelper.QBConnection
        Dim info As New QBSDKHelper.QBConnectionInfo With {.QbApp = "TreezToQuickBooks", .QbFileAndPath = Path.Combine(_folder, "Missing.QBW")}
        ' ThrowsAny accepts any exception type. The test only pins down the message text.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() other.Open(info))
        Assert.Equal("Could not open the specified QuickBooks company data file.", ex.Message)
        ' A failed Open leaves no session behind and no current file name.
        Assert.False(other.isValidQBConnection(info))
        Assert.Null(other.CurrentQBCompanyFileName)
        ' Close on a connection that never opened must not throw.
        other.Close()

        ' While open, the connection reports the path it was opened with.
        Assert.Equal(_info.QbFileAndPath, _conn.CurrentQBCompanyFileName)
        _conn.Close()
        ' The repeated Close is deliberate. It proves a second close is harmless before the state
        ' is checked.
        _conn.Close()
        Assert.False(_conn.isValidQBConnection(_info))
        Assert.Null(_conn.CurrentQBCompanyFileName)
    End Sub

End Class

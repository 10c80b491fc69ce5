Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq
Imports ClosedXML.Excel
Imports Newtonsoft.Json.Linq
Imports Treez2QBD.TreezToQBClassHelper

''' <summary>
''' The Sales Receipts job (btnProcessReceipts → ProcessReceipts) behind the licence check, on the stand-ins. Each
''' posted receipt is compared line by line with <see cref="ExpectedReceipt"/>, which works it out from the Treez
''' sample data file of the web-service stand-in.
''' </summary>
Public Class ReceiptsTests

    ''' <summary>
    ''' This is the location name picked in the main window. The class written on the transactions
    ''' is the shorter "Downtown".
    ''' </summary>
    Private Const Downtown As String = "Green Leaf Downtown"

#Region "Job"
    <Fact>
    Public Sub ProcessReceipts_PostsEachDayThenSavesTheDate()
        ' Records every text the processed-date label shows during the click, so the dates it
        ' passed through can be checked afterwards.
        Dim labels As New List(Of String)
        ' The handler is attached in the beforeClick hook, so it is in place before the button
        ' runs the job.
        Using run = Process(#11/2/2026#, #11/5/2026#, Nothing,
                            Sub(r) AddHandler r.Form.lblReceiptsProcessed.TextChanged, Sub() labels.Add(r.Form.lblReceiptsProcessed.Text))
            ' The first store's settings, which the expected-line helpers use to work out each
            ' day.
            Dim store = run.Settings.TreezEntitySettings(0)
            Dim receipts = run.Transactions("SalesReceipt")
            ' The range spans four days. The day with no sales gets no receipt, so three remain.
            Assert.Equal({"2026-11-02", "2026-11-03", "2026-11-05"}, receipts.Select(Function(x) x.<TxnDate>.Value))
            For Each receipt In receipts
                Assert.Equal("Treez Sales|Downtown", receipt.<CustomerRef>.<FullName>.Value & "|" & receipt.<ClassRef>.<FullName>.Value)
                ' Each posted receipt is compared line by line with the one worked out from the
                ' same Treez data for its date.
                Assert.Equal(ExpectedReceipt(store, "Downtown", Date.Parse(receipt.<TxnDate>.Value, CultureInfo.InvariantCulture)), Lines(receipt))
            Next
            Assert.Equal("2026-11-03", run.Transactions("CreditMemo").Single().<TxnDate>.Value)

            Dim entries = run.Transactions("JournalEntry")
            Assert.Equal(3, entries.Count)
            For Each entry In entries
                ' The debit and credit lines are the child elements whose names begin with
                ' "Journal".
                Dim jeLines = entry.Elements().Where(Function(x) x.Name.LocalName.StartsWith("Journal")).ToList
                Assert.Equal("Sales COGS", entry.<RefNumber>.Value)
                ' Each COGS entry must balance: its debit total equals its credit total.
                Assert.Equal(jeLines.Where(Function(x) x.Name.LocalName = "JournalDebitLine").Sum(Function(x) CDec(x.<Amount>.Value)),
                             jeLines.Where(Function(x) x.Name.LocalName = "JournalCreditLine").Sum(Function(x) CDec(x.<Amount>.Value)))
                Assert.All(jeLines, Sub(x) Assert.Equal("Downtown", x.<ClassRef>.<FullName>.Value))
                ' ExpectedCogs returns its lines sorted, so the posted lines are sorted the same
                ' way before comparing.
                Assert.Equal(ExpectedCogs(store, Date.Parse(entry.<TxnDate>.Value, CultureInfo.InvariantCulture)),
                             jeLines.Select(Function(x) x.Name.LocalName & "|" & x.<AccountRef>.<FullName>.Value & "|" & x.<Amount>.Value).OrderBy(Function(s) s))
            Next

            ' After a clean run the saved last-processed date moves to the end of the range.
            Assert.Equal(#11/5/2026#, run.SavedStore(Downtown).ReceiptLastProcessed)
            Assert.Contains(#11/5/2026#.ToShortDateString, labels)

            ' The summary grid, its spreadsheet and the day's log hold the run's rows.
            Dim grid = Messages(run.Form.dgvSummary)
            Assert.Equal(3, grid.Where(Function(m) m.StartsWith("Sales Receipt Added. Receipt amount: ")).Count)
            Assert.Equal(3, grid.Where(Function(m) m.StartsWith("Inventory COGS Journal Entry Ref Number 'Sales COGS' is added.")).Count)
            Assert.Contains("No Sales for customer on " & #11/4/2026#.ToShortDateString & ". Sales Receipt is not added.", grid)
            ' The spreadsheet is named after today's date, not after the days processed.
            Using book As New XLWorkbook(Path.Combine(TreezToQBMethodHelper.logFolder, "Processing " & Date.Now.ToString("yyyyMMdd") & ".xlsx"))
                Dim sheet = book.Worksheets.First()
                ' Range(3, n) gives rows 3 to n+2, and column 5 (counted from 1) matches grid cell
                ' 4 (counted from 0). So the sheet must hold the grid messages in the same order.
                Assert.Equal(grid, Enumerable.Range(3, grid.Count).Select(Function(r) sheet.Cell(r, 5).GetString()))
            End Using
            Dim log = run.LogText()
            ' Every grid message must also appear in the day's log text.
            Assert.All(grid, Sub(m) Assert.Contains(m, log))
            Assert.Contains("-- Sales Receipt Processing is completed --", log)
        End Using
    End Sub
#End Region

#Region "Rules"
    <Fact>
    Public Sub RunAgain_PostsNothingTwiceAndCompletesAPartlyPostedDay()
        Using run = Process(#11/2/2026#, #11/3/2026#)
            ' The 11/3 COGS entry goes, as if that day had stopped after its receipt and memo.
            Dim doc = XDocument.Load(run.CompanyFile)
            ' Single throws unless exactly one entry has that date, so the removal cannot hit the
            ' wrong entry.
            doc.Root.Element("Transactions").Elements("JournalEntryRet").Single(Function(x) x.<TxnDate>.Value = "2026-11-03").Remove()
            doc.Save(run.CompanyFile)

            ' The rerun is driven through the window itself, with the start and end dates set
            ' explicitly.
            run.SelectLocation(Downtown)
            run.Form.cbSelectDates.Checked = True
            run.Form.dtStartReceipts.Checked = True
            run.Form.dtStartReceipts.Value = #11/2/2026#
            run.Form.dtEndReceipts.Checked = True
            run.Form.dtEndReceipts.Value = #11/3/2026#
            run.Form.btnProcessReceipts.PerformClick()

            ' The counts stay the same, so neither the receipt nor the credit memo was posted a
            ' second time.
            Assert.Equal(2, run.Transactions("SalesReceipt").Count)
            Assert.Single(run.Transactions("CreditMemo"))
            ' The removed COGS entry is posted again, and the first day's entry is not duplicated.
            Assert.Equal({"2026-11-02", "2026-11-03"}, run.Transactions("JournalEntry").Select(Function(x) x.<TxnDate>.Value).OrderBy(Function(s) s))
            Dim grid = Messages(run.Form.dgvSummary)
            Dim secondRef = run.Transactions("SalesReceipt").Single(Function(x) x.<TxnDate>.Value = "2026-11-03").<RefNumber>.Value
            Assert.Contains("Treez Sales Sales Receipt " & secondRef & " already exists for " & #11/3/2026#.ToShortDateString & ". New Sales Receipt is not added.", grid)
            Assert.Contains("Treez Sales Credit Memo already exists for " & #11/3/2026#.ToShortDateString & ". New Credit Memo is not added.", grid)
            Assert.Contains("COGS Journal Entry already exists for " & #11/2/2026#.ToShortDateString & ". New Sales COGS Journal Entry is not added.", grid)
            ' Only one "added" COGS message appears, for the day whose entry was missing.
            Assert.Single(grid, Function(m) m.StartsWith("Inventory COGS Journal Entry"))
        End Using
    End Sub

    <Fact>
    Public Sub UnmappedPaymentType_StopsTheDay_LaterDaysKeepTheDateBeforeIt_TheNextRunPostsIt()
        ' 11/03 has ACH payments, 11/05 none.
        Using run = Process(#11/3/2026#, #11/5/2026#, Sub(s) s.PaymentItemXref.RemoveAll(Function(p) p.TreezValue = "ACH"))
            ' Only the last day, which has no ACH payments, gets a receipt.
            Assert.Equal({"2026-11-05"}, run.Transactions("SalesReceipt").Select(Function(x) x.<TxnDate>.Value))
            ' A later day was posted, yet the saved date stays on the day before the failed one,
            ' so the next run starts from that day again.
            Assert.Equal(#11/2/2026#, run.SavedStore(Downtown).ReceiptLastProcessed)
            Dim log = run.LogText()
            Assert.Contains("Green Leaf Downtown Sales Receipt for " & #11/3/2026#.ToShortDateString & " is not created.", log)
            Assert.Contains("Treez Payment Type 'ACH' is processed and not mapped in the Payment settings.", log)
            Dim grid = Messages(run.Form.dgvSummary)
            Assert.Contains("Processing Green Leaf Downtown Sales Receipt for " & #11/3/2026#.ToShortDateString, grid)
            Assert.DoesNotContain("Sales Receipt processing completed for " & #11/3/2026#.ToShortDateString, grid)

            ' Puts the ACH mapping back into the settings the program reads, taken from a fresh
            ' copy of the sample settings.
            TreezToQBMethodHelper.appSettings.TreezEntitySettings(0).PaymentItemXref.Add(Run.SampleSettings("").TreezEntitySettings(0).PaymentItemXref.Find(Function(p) p.TreezValue = "ACH"))
            run.SelectLocation(Downtown)
            ' The same range is run again. The day that failed is posted now, the day already
            ' posted is not repeated, and the date advances to the end of the range.
            run.ProcessThrough(#11/5/2026#)
            run.Form.btnProcessReceipts.PerformClick()
            Assert.Equal({"2026-11-03", "2026-11-05"}, run.Transactions("SalesReceipt").Select(Function(x) x.<TxnDate>.Value).OrderBy(Function(d) d))
            Assert.Equal(#11/5/2026#, run.SavedStore(Downtown).ReceiptLastProcessed)
        End Using
    End Sub

    <Fact>
    Public Sub UnmappedExciseTax_PostsNoReceiptAndKeepsTheDate()
        Using run = Process(#11/3/2026#, #11/3/2026#, Sub(s) s.TaxItemXref.RemoveAll(Function(t) t.TreezValue = "Excise Tax"))
            ' An unmapped tax stops the whole day, so no receipt is posted and the date stays
            ' where it was.
            Assert.Empty(run.Transactions("SalesReceipt"))
            Assert.Equal(#11/2/2026#, run.SavedStore(Downtown).ReceiptLastProcessed)
            Assert.Contains("Treez Tax 'Excise Tax' is not mapped.", run.LogText())
        End Using
    End Sub

    <Fact>
    Public Sub NegativePaymentDay_AddsAnOffsetCreditMemo()
        ' Without a deposit cutoff the whole ACH day is one break, and its total is negative.
        Using run = Process(#11/3/2026#, #11/3/2026#, Sub(s) s.PaymentItemXref.Find(Function(p) p.TreezValue = "ACH").DepositCutoff = "")
            Dim day = #11/3/2026#.ToShortDateString
            ' The day's ACH total includes fees and tips. The test only makes sense if that total
            ' is negative.
            Dim achDay = Payments(101, #11/3/2026#).Where(Function(p) p.Value(Of String)("type") = "ACH").Sum(Function(p) PaidWithFees(p))
            ' The refund is the total's magnitude, e.g. a total of -12.34 gives "12.34".
            Dim refund = (-achDay).ToString("0.00", CultureInfo.InvariantCulture)
            Assert.True(achDay < 0)
            Dim receipt = run.Transactions("SalesReceipt").Single()
            Assert.Equal(ExpectedReceipt(run.Settings.TreezEntitySettings(0), "Downtown", #11/3/2026#), Lines(receipt))
            ' On the receipt the adjustment text uses "For". The memo lines below use "for",
            ' exactly as each is posted.
            Assert.Contains("Over Short|ACH adjust For " & day & " Sales Receipt|" & refund & "|", Lines(receipt))

            Dim memo = run.Transactions("CreditMemo").Single()
            Assert.Equal("2026-11-03|Treez Sales|Downtown", memo.<TxnDate>.Value & "|" & memo.<CustomerRef>.<FullName>.Value & "|" & memo.<ClassRef>.<FullName>.Value)
            ' The memo puts the refund on Over Short and its negative on the ACH item, so the two
            ' lines cancel out.
            Assert.Equal({"Over Short|ACH adjust for " & day & " Sales Receipt|" & refund & "|",
                          "ACH Payment|ACH adjust for " & day & " Sales Receipt|-" & refund & "|"}, Lines(memo))
            Assert.Contains(Messages(run.Form.dgvSummary), Function(m) m.StartsWith("ACH Offset Credit Memo Added for "))
        End Using
    End Sub

    <Theory>
    <InlineData(False, False)>
    <InlineData(True, False)>
    <InlineData(False, True)>
    Public Sub DiscountsAndReturns_ShownOrNetted(showDiscount As Boolean, showReturn As Boolean)
        ' Only three of the four flag combinations are run. Both flags on is not tested.
        Using run = Process(#11/3/2026#, #11/3/2026#, Sub(s)
                                                            s.ShowDiscount = showDiscount
                                                            s.ShowReturn = showReturn
                                                        End Sub)
            Dim posted = Lines(run.Transactions("SalesReceipt").Single())
            Assert.Equal(ExpectedReceipt(run.Settings.TreezEntitySettings(0), "Downtown", #11/3/2026#), posted)
            ' A discount line exists exactly when discounts are shown, and a returns line exactly
            ' when returns are shown.
            Assert.Equal(showDiscount, posted.Any(Function(l) l.StartsWith("Discount|")))
            Assert.Equal(showReturn, posted.Any(Function(l) l.StartsWith("Returns|")))
            Assert.DoesNotContain(posted, Function(l) l.Contains("Total Sales Adjustment"))
        End Using
    End Sub

    <Fact>
    Public Sub ItemGrouping_ReturnsPostToTheCustomerTypesReturnItem()
        Using run = Process(#11/3/2026#, #11/3/2026#, Sub(s) s.GroupAdultMedicalBy = "Item",
                            Sub(r)
                                ' The per-type items that grouping by item looks up by name.
                                Dim doc = XDocument.Load(r.CompanyFile)
                                ' Three customer types times three items make nine entries. The
                                ' counter gives each one a distinct ListID.
                                Dim id = 1
                                For Each c In {"Adult Use", "Medical Use", "Medical 3rd Party"}
                                    For Each item In {("ItemOtherCharge", "Returns "), ("ItemDiscount", "Discount "), ("ItemOtherCharge", "Card Fees ")}
                                        ' Each item is named by its prefix plus the customer type,
                                        ' such as "Returns Adult Use", which is the name grouping
                                        ' by item looks up.
                                        doc.Root.Element("Lists").Add(New XElement(item.Item1, New XAttribute("ListID", "9000000" & id & "-1767276000"), New XAttribute("Name", item.Item2 & c)))
                                        id += 1
                                    Next
                                Next
                                doc.Save(r.CompanyFile)
                            End Sub)
            ' Each line is split into item, description, rate and class. Only lines whose
            ' description starts with "Returns " are kept.
            Dim returns = Lines(run.Transactions("SalesReceipt").Single()).Select(Function(l) l.Split("|"c)).Where(Function(l) l(1).StartsWith("Returns ")).ToList
            Assert.NotEmpty(returns)
            ' On every returns line the item name must equal the description, so each customer
            ' type's return goes to its own item.
            Assert.All(returns, Sub(l) Assert.Equal(l(1), l(0)))
        End Using
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>Opens the main window, picks Downtown (last processed the day before first, settings changed by
    ''' configure), runs the receipts through last with the Process Receipts button and returns the run.</summary>
    Private Shared Function Process(first As Date, last As Date, Optional configure As Action(Of TreezEntity) = Nothing,
                                    Optional beforeClick As Action(Of Run) = Nothing) As Run
        ' Setting last-processed to the day before first makes first the first day the job
        ' handles. configure then edits the store's settings before the window opens.
        Dim run As New Run(Sub(s)
                               s.TreezEntitySettings(0).ReceiptLastProcessed = first.AddDays(-1)
                               If configure IsNot Nothing Then configure(s.TreezEntitySettings(0))
                           End Sub)
        ' The order matters: open the window, pick the store, set the end date, run the optional
        ' hook, then click.
        run.OpenMain()
        run.SelectLocation(Downtown)
        run.ProcessThrough(last)
        If beforeClick IsNot Nothing Then beforeClick(run)
        run.Form.btnProcessReceipts.PerformClick()
        Return run
    End Function

    ''' <summary>A receipt's or memo's lines as "item|description|rate|line class" (a subtotal has no rate).</summary>
    Private Shared Function Lines(txn As XElement) As List(Of String)
        ' Elements whose names end in "LineRet" pick out the lines of both receipts and memos. A
        ' missing child gives Nothing, which String.Join writes as empty, so a subtotal ends in
        ' "||".
        Return txn.Elements().Where(Function(x) x.Name.LocalName.EndsWith("LineRet")).
            Select(Function(x) String.Join("|", x.<ItemRef>.<FullName>.Value, x.<Desc>.Value, x.<Rate>.Value, x.<ClassRef>.<FullName>.Value)).ToList
    End Function

    Private Shared Function Messages(grid As DataGridView) As List(Of String)
        ' Cell 4 is the fifth column, the one that holds the message text.
        Return grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(4).Value)).ToList
    End Function

    Private Shared Function TreezData(storeId As Long) As JObject
        Return JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Treez", "store" & storeId & ".json")))
    End Function

    Private Shared Function Payments(storeId As Long, day As Date) As List(Of JToken)
        ' Payments are matched to the day by the date part of their time field, ignoring the time
        ' of day.
        Return TreezData(storeId)("payments").Where(Function(p) p.Value(Of Date)("time").Date = day).ToList
    End Function

    ''' <summary>What a payment brings in: the amount paid with its payment and processor fees and tip.</summary>
    Private Shared Function PaidWithFees(p As JToken) As Decimal
        ' For example, an amount of 50 with a payment fee of 1, a processor fee of 0.5 and a tip
        ' of 2 brings in 53.5.
        Return p.Value(Of Decimal)("amount") + p.Value(Of Decimal)("paymentFee") + p.Value(Of Decimal)("processorFee") + p.Value(Of Decimal)("tip")
    End Function

    ''' <summary>The day's ticket lines of a store with the sign of their ticket (a return counts negative).</summary>
    Private Shared Function TicketLines(storeId As Long, day As Date) As List(Of (Cust As String, Type As String, Ret As Boolean, Fee As Boolean, Sign As Decimal, Net As Decimal, Disc As Decimal, Cost As Decimal))
        ' Net is price minus discount. A line priced 20 with a discount of 5 gives Net 15 and Disc
        ' 5, and its Sign is -1 on a return ticket.
        Return TreezData(storeId)("tickets").Where(Function(t) t.Value(Of Date)("time").Date = day).
            SelectMany(Function(t) t("lines").Select(Function(l) (t.Value(Of String)("customerType"), l.Value(Of String)("productType"), t.Value(Of Boolean)("isReturn"),
                l.Value(Of Boolean)("nonInventory"), If(t.Value(Of Boolean)("isReturn"), -1D, 1D),
                l.Value(Of Decimal)("price") - l.Value(Of Decimal)("discount"), l.Value(Of Decimal)("discount"), l.Value(Of Decimal)("cost")))).ToList
    End Function

    Private Shared Function Money(value As Decimal) As String
        ' Rounding is half away from zero, so 2.345 becomes "2.35". The invariant culture keeps
        ' the decimal point a period.
        Return Math.Round(value, 2, MidpointRounding.AwayFromZero).ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The receipt of a day as the job must post it for the store's settings (adult/medical breakout by class,
    ''' processor-fee item on every payment type, the excise tax mapped to the arms-length excise item): per
    ''' customer type its product lines (gross when discounts are shown, returns netted in unless shown) and a
    ''' subtotal; "Total Sales"; discounts, returns and non-inventory fees per customer type; fees per payment type;
    ''' tips; one line per tax; rewards; then each payment type by deposit break, a negative break on the offset item.
    ''' </summary>
    Private Shared Function ExpectedReceipt(store As TreezEntity, className As String, day As Date) As List(Of String)
        Dim items As New Dictionary(Of String, String) From {{"FLOWER", "Flower"}, {"PREROLL", "Pre-Roll"}, {"CARTRIDGE", "Cartridge"},
            {"EDIBLE", "Edible"}, {"MERCH", "Merch"}, {"CASH", "Cash Payment"}, {"DEBIT", "Debit Payment"}, {"CREDIT", "Credit Payment"}, {"ACH", "ACH Payment"}}
        ' An unset flag counts as False.
        Dim showDiscount = store.ShowDiscount.GetValueOrDefault, showReturn = store.ShowReturn.GetValueOrDefault
        Dim all = TicketLines(store.TreezAPIStoreID.Value, day)
        Dim goods = all.Where(Function(l) Not l.Fee).ToList
        ' Ordinal ordering fixes the sequence of customer types, and every per-type section below
        ' follows it.
        Dim custTypes = all.Select(Function(l) l.Cust).Distinct.OrderBy(Function(s) s, StringComparer.Ordinal).ToList
        Dim expected As New List(Of String)
        ' perType adds one line per customer type whose amount rounds to nonzero. The line's class
        ' is the location class followed by the customer type.
        Dim perType = Sub(item As String, label As String, amount As Func(Of String, Decimal))
                          For Each c In custTypes
                              If Math.Round(amount(c), 2) <> 0 Then expected.Add(item & "|" & label & " " & c & "|" & Money(amount(c)) & "|" & className & ":" & c)
                          Next
                      End Sub

        For Each c In custTypes
            For Each t In all.Where(Function(l) l.Cust = c).Select(Function(l) l.Type).Distinct.OrderBy(Function(s) s, StringComparer.Ordinal)
                ' With discounts hidden, a sale priced 20 with a discount of 5 adds 15 and a
                ' returned one takes off 15. With returns shown, the returned line is left out
                ' here and appears under Returns instead.
                Dim rate = goods.Where(Function(l) l.Cust = c AndAlso l.Type = t AndAlso Not (showReturn AndAlso l.Ret)).
                    Sum(Function(l) l.Sign * (l.Net + If(showDiscount, l.Disc, 0D)))
                ' A product type whose rate rounds to zero gets no line, but its customer type
                ' still gets a subtotal.
                If Math.Round(rate, 2) <> 0 Then expected.Add(items(t) & "||" & Money(rate) & "|" & className & ":" & c)
            Next
            expected.Add("Subtotal|" & c & " Sales||")
        Next
        expected.Add("Subtotal|Total Sales||")
        If showDiscount Then perType("Discount", "Discounts", Function(c) goods.Where(Function(l) l.Cust = c).Sum(Function(l) l.Sign * l.Disc))
        ' Using the example above, a shown return gives -15, or -20 when discounts are also shown,
        ' since the discount then appears on its own line.
        If showReturn Then perType("Returns", "Returns", Function(c) goods.Where(Function(l) l.Cust = c AndAlso l.Ret).Sum(Function(l) -l.Net - If(showDiscount, l.Disc, 0D)))

        Dim paid = Payments(store.TreezAPIStoreID.Value, day)
        For Each x In store.PaymentItemXref
            ' Fee lines follow the order of the payment mappings. A payment type whose fees sum to
            ' zero gets no line.
            Dim fee = paid.Where(Function(p) p.Value(Of String)("type") = x.TreezValue).Sum(Function(p) p.Value(Of Decimal)("paymentFee") + p.Value(Of Decimal)("processorFee"))
            If fee <> 0 Then expected.Add("Processor Fees|" & x.TreezValue & " Fees|" & Money(fee) & "|")
        Next
        ' Non-inventory lines are left out of the product totals and come back here as card fees
        ' per customer type.
        perType("Card Fees", "Card Fees", Function(c) all.Where(Function(l) l.Fee AndAlso l.Cust = c).Sum(Function(l) l.Sign * l.Net))
        Dim tips = paid.Sum(Function(p) p.Value(Of Decimal)("tip"))
        If tips <> 0 Then expected.Add("Tips|Tips|" & Money(tips) & "|")
        ' Taxes are grouped by name, and each group gives one line even when it nets to zero.
        ' Taxes on return tickets count negative.
        For Each tax In TreezData(store.TreezAPIStoreID.Value)("tickets").Where(Function(t) t.Value(Of Date)("time").Date = day).
                SelectMany(Function(t) t("taxes").Select(Function(x) (Name:=x.Value(Of String)("name"), Amount:=If(t.Value(Of Boolean)("isReturn"), -1D, 1D) * x.Value(Of Decimal)("amount")))).
                GroupBy(Function(x) x.Name).OrderBy(Function(g) g.Key, StringComparer.Ordinal)
            expected.Add(tax.Key & "|" & tax.Key & "|" & Money(tax.Sum(Function(x) x.Amount)) & "|")
        Next
        Dim rewards = TreezData(store.TreezAPIStoreID.Value)("rewardRedemptions").Where(Function(p) p.Value(Of Date)("time").Date = day).Sum(Function(p) p.Value(Of Decimal)("amount"))
        ' Redeemed rewards post as a negative amount.
        If rewards <> 0 Then expected.Add("Rewards|Rewards Redeemed|" & Money(-rewards) & "|")

        For Each x In store.PaymentItemXref
            ' With no cutoff, every payment falls in break 1. Break 2 then sums to zero and gets
            ' no line, and the description has no break number.
            Dim cutoff = If(String.IsNullOrEmpty(x.DepositCutoff), TimeSpan.MaxValue, TimeSpan.Parse(x.DepositCutoff, CultureInfo.InvariantCulture))
            For Each break In {1, 2}
                ' The loop value is copied into a local so the lambda below uses this pass's
                ' break.
                Dim b = break
                Dim total = paid.Where(Function(p) p.Value(Of String)("type") = x.TreezValue AndAlso If(p.Value(Of Date)("time").TimeOfDay <= cutoff, 1, 2) = b).Sum(Function(p) PaidWithFees(p))
                Dim suffix = If(String.IsNullOrEmpty(x.DepositCutoff), "", " (" & b & ")")
                ' With a 14:00 cutoff, 50 paid at 10:00 and 30 at 16:00 give "(1)" 50.00 and "(2)"
                ' 30.00. A break that sums to exactly zero gets no line.
                If total > 0 Then expected.Add(items(x.TreezValue) & "|Treez " & x.TreezValue & suffix & "|" & Money(total) & "|")
                If total < 0 Then expected.Add("Over Short|" & x.TreezValue & " adjust For " & day.ToShortDateString & " Sales Receipt|" & Money(-total) & "|")
            Next
        Next
        Return expected
    End Function

    ''' <summary>The "Sales COGS" lines of a day, sorted: per product type its cost debited to its COGS account and
    ''' credited to its inventory asset account (the other way round when returns outweigh sales).</summary>
    Private Shared Function ExpectedCogs(store As TreezEntity, day As Date) As IEnumerable(Of String)
        Dim expected As New List(Of String)
        ' Lines are grouped by product type across all customer types, non-inventory lines
        ' included. Returns count negative.
        For Each t In TicketLines(store.TreezAPIStoreID.Value, day).GroupBy(Function(l) l.Type)
            Dim cost = t.Sum(Function(l) l.Sign * l.Cost)
            If cost = 0 Then Continue For
            ' A sales cost of 40 with a return cost of 10 gives 30: debit COGS and credit
            ' inventory. Returns costing 50 against 40 gives -10, so both sides reverse for 10.
            expected.Add(If(cost > 0, "JournalDebitLine", "JournalCreditLine") & "|Cost of Goods Sold:" & t.Key & "|" & Money(Math.Abs(cost)))
            expected.Add(If(cost > 0, "JournalCreditLine", "JournalDebitLine") & "|Inventory Asset:" & t.Key & "|" & Money(Math.Abs(cost)))
        Next
        ' The strings are sorted with the same comparer the test uses on the posted lines, so
        ' equal sets compare equal.
        Return expected.OrderBy(Function(s) s)
    End Function
#End Region

End Class

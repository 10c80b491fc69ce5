Imports System.Globalization
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Treez_3_API_Helper

''' <summary>Starts the web-service stand-in in-process on a free 127.0.0.1 port, once for the Treez tests.</summary>
Public Class TreezServiceFixture
    Implements IDisposable

    ''' <summary>
    ''' Listener returned by WebService.Program.Start; it stays open for every test in TreezAPITests
    ''' and is closed only by Dispose.
    ''' </summary>
    Public ReadOnly Listener As HttpListener
    ''' <summary>
    ''' Base URL with a trailing slash, handed to each TreezAPI the tests build so their calls reach
    ''' this listener.
    ''' </summary>
    Public ReadOnly Domain As String
    Public ReadOnly DataFolder As String

    Public Sub New()
        DataFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")
        Dim port = Run.FreePort()
        ' The port is picked before the service starts and is reused in Domain, so both must stay
        ' in this order.
        Listener = WebService.Program.Start(port, DataFolder)
        Domain = "http://127.0.0.1:" & port & "/"
    End Sub

    ''' <summary>
    ''' Closing the listener ends the in-process service once the tests that share this fixture are
    ''' done.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class

''' <summary>TreezAPI as the program calls it, against the stand-in; every expectation is computed from the raw
''' records of Data/Treez/store{id}.json.</summary>
Public Class TreezAPITests
    Implements IClassFixture(Of TreezServiceFixture)

    Private ReadOnly fx As TreezServiceFixture
    Private ReadOnly api As TreezAPI
    ''' <summary>
    ''' Midnight dates. They are compared against the date part of record timestamps, and some are
    ''' given extra hours to act as a time cutoff.
    ''' </summary>
    Private Shared ReadOnly Nov2 As New Date(2026, 11, 2), Nov3 As New Date(2026, 11, 3), Nov4 As New Date(2026, 11, 4), Nov5 As New Date(2026, 11, 5)

    ''' <summary>
    ''' Each test gets its own TreezAPI, but all of them point at the one shared fixture's Domain.
    ''' </summary>
    Public Sub New(fixture As TreezServiceFixture)
        fx = fixture
        api = New TreezAPI(True, fx.Domain)
    End Sub

#Region "Helpers"
    ''' <summary>
    ''' Re-reads and parses the store file on every call, so each test works from an unmodified copy
    ''' of the raw records.
    ''' </summary>
    Private Function StoreData(store As Integer) As JObject
        Return JObject.Parse(File.ReadAllText(Path.Combine(fx.DataFolder, "Treez", "store" & store & ".json")))
    End Function

    ''' <summary>
    ''' Keeps the records whose timestamp field falls on the given calendar day, whatever its time
    ''' of day.
    ''' </summary>
    Private Shared Function OnDay(records As JToken, field As String, day As Date) As IEnumerable(Of JToken)
        Return records.Where(Function(r) r.Value(Of Date)(field).Date = day)
    End Function

    ''' <summary>
    ''' Formats to two decimals in the invariant culture, so string comparisons don't depend on
    ''' machine culture or decimal noise. A null becomes "0.00" and 5 becomes "5.00".
    ''' </summary>
    Private Shared Function M(d As Decimal?) As String
        Return d.GetValueOrDefault.ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A missing or null field counts as 0, so optional amounts such as discount or tip can be
    ''' summed without checks.
    ''' </summary>
    Private Shared Function Dec(t As JToken, field As String) As Decimal
        Return If(t(field) Is Nothing OrElse t(field).Type = JTokenType.Null, 0D, t.Value(Of Decimal)(field))
    End Function
#End Region

    <Fact>
    Public Sub GetTickets_SumsTheDaysLinesPerCustomerAndProductType()
        Dim raw = StoreData(101)
        Dim expected As New SortedDictionary(Of String, Decimal())(StringComparer.Ordinal)
        For Each t In OnDay(raw("tickets"), "time", Nov3)
            Dim isReturn = t.Value(Of Boolean?)("isReturn").GetValueOrDefault
            For Each l In t("lines")
                Dim key = t.Value(Of String)("customerType") & "|" & l.Value(Of String)("productType")
                If Not expected.ContainsKey(key) Then expected(key) = New Decimal(3) {}
                Dim net = Dec(l, "price") - Dec(l, "discount"), sign = If(isReturn, -1D, 1D)
                Dim slot = If(l.Value(Of Boolean?)("nonInventory").GetValueOrDefault, 2, If(isReturn, 1, 0))
                expected(key)(slot) += sign * net
                expected(key)(3) += sign * Dec(l, "cost")
            Next
        Next
        ' The SortedDictionary uses ordinal order, so this assertion also requires GetTickets to
        ' return rows in ordinal key order, not just the same totals.
        Dim rows = api.GetTickets(101, Nov3, True, 1, "")
        Assert.Equal(expected.Select(Function(e) e.Key & " " & String.Join(" ", e.Value.Select(Function(v) M(v)))),
                     rows.Select(Function(r) r.CustomerType & "|" & r.ProductType & " " & M(r.TxnSales) & " " & M(r.TxnReturns) & " " &
                                             M(r.TxnNonInvFeesAmt) & " " & M(r.Cost)))
        Assert.All(rows, Sub(r) Assert.Equal(Nov3, r.TxnDate.Value))
        ' The sample data has no tickets on Nov 4, so the result must be an empty list, not an
        ' error.
        Assert.Empty(api.GetTickets(101, Nov4, True, 1, ""))
    End Sub

    <Fact>
    Public Sub GetTickets_NetsReturnsGroupsAndFoldsThirdParty()
        Dim shown = api.GetTickets(202, Nov3, True, 1, "")
        ' Same store and day fetched twice, differing only in the third argument. The assertions
        ' below require False to fold returns into sales and discounts, leaving TxnReturns at zero
        ' while the net totals stay unchanged.
        Dim netted = api.GetTickets(202, Nov3, False, 1, "")
        ' Relies on store 202 having at least one discounted return on Nov 3; otherwise the
        ' netting checks below would pass without testing anything.
        Assert.Contains(shown, Function(r) r.TxnReturns.Value < 0 AndAlso r.TxnDiscountReturns.Value < 0)
        Assert.All(netted, Sub(r) Assert.Equal(0D, r.TxnReturns.Value))
        Assert.Equal(M(shown.Sum(Function(r) r.TxnSales.Value + r.TxnReturns.Value)), M(netted.Sum(Function(r) r.TxnSales.Value)))
        Assert.Equal(M(shown.Sum(Function(r) r.TxnDiscount.Value + r.TxnDiscountReturns.Value)), M(netted.Sum(Function(r) r.TxnDiscount.Value)))

        ' With 0 in the fourth argument, CustomerType is left empty and there is one row per
        ' distinct product type, in ordinal order.
        Dim ungrouped = api.GetTickets(202, Nov3, True, 0, "")
        Assert.All(ungrouped, Sub(r) Assert.Equal("", r.CustomerType))
        Assert.Equal(shown.Select(Function(r) r.ProductType).Distinct.OrderBy(Function(p) p, StringComparer.Ordinal), ungrouped.Select(Function(r) r.ProductType))

        ' Passing "Adult Use" must remove the "Medical 3rd Party" rows. Because total cost stays
        ' equal, those rows are merged into others rather than dropped.
        Dim folded = api.GetTickets(202, Nov3, True, 1, "Adult Use")
        Assert.Contains(shown, Function(r) r.CustomerType = "Medical 3rd Party")
        Assert.DoesNotContain(folded, Function(r) r.CustomerType = "Medical 3rd Party")
        Assert.Equal(M(shown.Sum(Function(r) r.Cost.Value)), M(folded.Sum(Function(r) r.Cost.Value)))
        ' Rows of one customer type arrive together.
        Assert.Equal(folded.Select(Function(r) r.CustomerType).Distinct.Count,
                     folded.Where(Function(r, i) i = 0 OrElse r.CustomerType <> folded(i - 1).CustomerType).Count)
    End Sub

    <Fact>
    Public Sub GetPayments_SplitsTheDayAtTheDepositCutoff()
        Dim raw = StoreData(101)
        Dim cutoff = Nov2.Add(New TimeSpan(15, 30, 0)) ' a CREDIT payment falls exactly on it
        For Each type In {"CASH", "DEBIT", "CREDIT", "ACH"}
            Dim expected = OnDay(raw("payments"), "time", Nov2).Where(Function(p) p.Value(Of String)("type") = type).
                GroupBy(Function(p) If(p.Value(Of Date)("time") <= cutoff, 1, 2)).OrderBy(Function(g) g.Key).
                Select(Function(g) g.Key & " " & M(g.Sum(Function(p) Dec(p, "amount"))) & " " & M(g.Sum(Function(p) Dec(p, "paymentFee"))) & " " &
                                   M(g.Sum(Function(p) Dec(p, "processorFee"))) & " " & M(g.Sum(Function(p) Dec(p, "tip"))) & " " & g.Count)
            ' The date argument carries the cutoff time; its date part picks the day.
            Dim rows = api.GetPaymentsByType(101, cutoff, type)
            Assert.Equal(expected, rows.Select(Function(r) r.DepositBreak & " " & M(r.GrossReceiptsPaid) & " " & M(r.PaymentFeeAmount) & " " &
                                                           M(r.ProcessorFeeAmount) & " " & M(r.ProcessorTipAmount) & " " & r.PaymentTypeCount))
            Assert.All(rows, Sub(r) Assert.Equal(type, r.PaymentType))
        Next
        ' At least one ACH record on Nov 3 must outweigh the rest, so the day's total is negative.
        Assert.True(api.GetPaymentsByType(101, Nov3.AddHours(17), "ACH").Sum(Function(r) r.GrossReceiptsPaid.Value) < 0)
        ' REWARDS totals come from rewardRedemptions, not payments. Although Nov3 has a midnight
        ' cutoff, every row must still fall in break 1.
        Dim rewards = api.GetPaymentsByType(101, Nov3, "REWARDS")
        Assert.Equal(M(OnDay(raw("rewardRedemptions"), "time", Nov3).Sum(Function(r) Dec(r, "amount"))), M(rewards.Sum(Function(r) r.GrossReceiptsPaid.Value)))
        Assert.All(rewards, Sub(r) Assert.Equal(1, r.DepositBreak.Value))
        Assert.Empty(api.GetPaymentsByType(101, Nov4.AddHours(17), "CASH"))

        ' Distinct payment types found on any of the given days, in ordinal order.
        Dim typesOf = Function(days As Date()) raw("payments").Where(Function(p) days.Contains(p.Value(Of Date)("time").Date)).
            Select(Function(p) p.Value(Of String)("type")).Distinct.OrderBy(Function(s) s, StringComparer.Ordinal)
        Assert.Equal(typesOf({Nov2}), api.GetPaymentTypes(101, Nov2, 0))
        ' Expectations for the third argument: 0 from Nov 2 gives exactly Nov 2's types, 1 from
        ' Nov 4 gives none, and 2 from Nov 4 gives exactly Nov 5's types.
        Assert.Equal(typesOf({Nov5}), api.GetPaymentTypes(101, Nov4, 2))
        Assert.Empty(api.GetPaymentTypes(101, Nov4, 1))
    End Sub

    <Fact>
    Public Sub GetTaxes_TotalsTheDaysTaxLinesWithRateAndType()
        Dim raw = StoreData(101)
        ' Tax definitions keyed by name supply the rate and type that each GetTaxes row must
        ' carry.
        Dim table = raw("taxes").ToDictionary(Function(t) t.Value(Of String)("name"))
        Dim describe = Function(name As String) name & " " & M(Dec(table(name), "rate")) & " " & table(name).Value(Of String)("type")
        ' Sums each tax name's amounts across the day's tickets, subtracting those on return
        ' tickets, then orders the names by ordinal.
        Dim expected = OnDay(raw("tickets"), "time", Nov3).
            SelectMany(Function(t) t("taxes").Select(Function(x) New With {.Name = x.Value(Of String)("name"),
                .Amount = If(t.Value(Of Boolean?)("isReturn").GetValueOrDefault, -1D, 1D) * Dec(x, "amount")})).
            GroupBy(Function(x) x.Name).OrderBy(Function(g) g.Key, StringComparer.Ordinal).
            Select(Function(g) describe(g.Key) & " " & M(g.Sum(Function(x) x.Amount)))
        Dim taxes = api.GetTaxes(101, Nov3)
        Assert.Equal(expected, taxes.Select(Function(t) t.Area_Tax_Name & " " & M(t.Area_Tax_Rate) & " " & t.Area_Tax_Type & " " & M(t.Tax_Charged)))
        ' Cross-checks two methods: the single Excise row from GetTaxes must equal the
        ' Excise_Tax_Amount summed over the day's GetTickets rows.
        Assert.Equal(M(taxes.Single(Function(t) t.Area_Tax_Type = "Excise").Tax_Charged),
                     M(api.GetTickets(101, Nov3, True, 1, "").Sum(Function(r) r.Excise_Tax_Amount.Value)))
        Assert.Empty(api.GetTaxes(101, Nov4))

        ' The tax names used on Nov 5 tickets; GetTaxTypes from Nov 4 with 1 must return exactly
        ' these, with rate and type.
        Dim since = OnDay(raw("tickets"), "time", Nov5).SelectMany(Function(t) t("taxes")).Select(Function(x) x.Value(Of String)("name")).
            Distinct.OrderBy(Function(s) s, StringComparer.Ordinal).Select(Function(n) describe(n))
        Assert.Equal(since, api.GetTaxTypes(101, Nov4, 1).Select(Function(t) t.Area_Tax_Name & " " & M(t.Area_Tax_Rate) & " " & t.Area_Tax_Type))
    End Sub

    <Fact>
    Public Sub GetInvoicesAndVendorCredits_GiveOneRowPerLineByVendorPOAndItem()
        Dim raw = StoreData(101)
        ' One expected row per order line, ordered by vendor, PO and product type. OrderBy is
        ' stable, so lines that tie keep their file order. Amounts are quantity times unit cost or
        ' excise; for example, 3 at 2.50 gives "7.50". A null unitCost is expected to show as
        ' -1.00.
        Dim expect = Function(orders As JToken, field As String, day As Date) OnDay(orders, field, day).
            SelectMany(Function(o) o("lines").Select(Function(l) New String() {o.Value(Of String)("vendor"), o.Value(Of String)("poNumber"),
                l.Value(Of String)("productType"), o.Value(Of String)("externalId") & " " & l.Value(Of String)("itemId") & " " &
                If(l("unitCost").Type = JTokenType.Null, "-1.00", M(Dec(l, "quantity") * Dec(l, "unitCost"))) & " " &
                M(Dec(l, "quantity") * Dec(l, "unitExcise")) & " " & M(Dec(l, "manualCredit"))})).
            OrderBy(Function(r) r(0), StringComparer.Ordinal).ThenBy(Function(r) r(1), StringComparer.Ordinal).ThenBy(Function(r) r(2), StringComparer.Ordinal).
            Select(Function(r) String.Join(" ", r))
        Dim shown = Function(rows As List(Of TreezAPI.Invoice)) rows.Select(Function(r) r.Vendor & " " & r.TreezPO & " " & r.ItemName & " " &
            r.VendorInvoice & " " & r.TreezItemID & " " & M(r.LineAmount) & " " & M(r.LineExciseTaxAmount) & " " & M(r.ManualCredit))

        For Each d In {Nov2, Nov5}
            Assert.Equal(expect(raw("purchaseOrders"), "receivedAt", d), shown(api.GetInvoices(101, d)))
        Next
        ' Nov 5 holds a line with no unit cost, so the -1 marker must appear.
        Assert.Contains(api.GetInvoices(101, Nov5), Function(r) r.LineAmount = -1D)
        ' Vendor returns use the same row shape, dated by returnedAt instead of receivedAt.
        Assert.Equal(expect(raw("vendorReturns"), "returnedAt", Nov3), shown(api.GetVendorCredits(101, Nov3)))
        Assert.Contains(api.GetVendorCredits(101, Nov3), Function(r) r.ManualCredit <> 0D)
        Assert.Empty(api.GetInvoices(101, Nov4))
        Assert.Empty(api.GetVendorCredits(101, Nov4))
    End Sub

    <Fact>
    Public Sub InventoryAndCash_AdjustmentsReasonsAndCashMovementsOfTheStore()
        Dim raw = StoreData(202)
        ' TotalCost includes excise and PreExciseCost does not: quantity 4 at cost 2.00 and excise
        ' 0.50 gives 10.00 and 8.00. Rows must keep the file's order.
        Assert.Equal(OnDay(raw("inventoryAdjustments"), "time", Nov5).
                         Select(Function(a) a.Value(Of String)("reason") & "|" & a.Value(Of String)("productType") & " " &
                                            M(Dec(a, "quantity") * (Dec(a, "unitCost") + Dec(a, "unitExcise"))) & " " & M(Dec(a, "quantity") * Dec(a, "unitCost"))),
                     api.GetInventoryAdjustments(202, Nov5).Select(Function(a) a.Type & "|" & a.Product_Type & " " & M(a.TotalCost) & " " & M(a.PreExciseCost)))
        ' An adjustment without a product type must come back with an empty string.
        Assert.Contains(api.GetInventoryAdjustments(202, Nov5), Function(a) a.Product_Type = "")
        Assert.Empty(api.GetInventoryAdjustments(202, Nov4))

        ' Reasons are expected upper-cased with the invariant culture, in file order.
        Assert.Equal(raw("adjustmentReasons").Select(Function(r) r.ToString.ToUpperInvariant), api.GetInventoryAdjustmentReasonList(202))
        Assert.Equal(raw("cashDrawers").Select(Function(r) r.ToString), api.GetCashMovementFromToListPt1(202))
        ' Every name used as a source or target of a cash movement, each listed once, in ordinal
        ' order.
        Assert.Equal(raw("cashMovements").SelectMany(Function(c) {c.Value(Of String)("from"), c.Value(Of String)("to")}).Distinct.
                         OrderBy(Function(s) s, StringComparer.Ordinal), api.GetCashMovementFromToListPt2(202))

        ' Movements are expected in time order, whatever their order in the file.
        Assert.Equal(OnDay(raw("cashMovements"), "time", Nov3).OrderBy(Function(c) c.Value(Of Date)("time")).
                         Select(Function(c) c.Value(Of String)("from") & ">" & c.Value(Of String)("to") & " " & M(Dec(c, "amount"))),
                     api.GetCashMovements(202, Nov3).Select(Function(c) c.FromAccount & ">" & c.ToAccount & " " & M(c.Amount)))
        Assert.Empty(api.GetCashMovements(202, Nov4))
    End Sub

    <Fact>
    Public Sub UnknownStore_IsRefused()
        Assert.True(api.isValidTreezAPIConnection(101))
        Assert.False(api.isValidTreezAPIConnection(999))
        ' A call for an unknown store must throw, and the message must name the store number.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() api.GetInvoices(999, Nov2))
        Assert.Contains("999", ex.Message)
    End Sub

End Class

' STAND-IN: part of the web-service stand-in (see Program.vb), not the maker's service nor Treez. It answers the
' Treez calls of the Treez_3_API_Helper library (GET /treez/{resource}?store=..&...) from the raw Treez-like records
' of the sample stores in Data/Treez/store{id}.json (tickets with lines and tax lines, payments, reward redemptions,
' purchase orders, returns to vendors, inventory adjustments, cash movements), aggregated per request.
' Rules the callers cannot pin down, chosen here:
'  - tickets: rows per customer type × product type, ordered by customer type then product type. groupBy 0 leaves
'    CustomerType "". With groupBy 1, medicalBy names the group "Medical 3rd Party" sales are reported under ("" or
'    "Medical 3rd Party" keeps them apart, "Adult Use"/"Medical Use" folds them in). showReturns=false nets return
'    tickets into TxnSales/TxnDiscount; true reports them in TxnReturns/TxnDiscountReturns (negative). Lines marked
'    nonInventory go to TxnNonInvFeesAmt.
'  - payments: the business day is cutoff's date; paid at or before cutoff's time → DepositBreak 1, after → 2; a
'    cutoff of 00:00:00 (a date only) puts the whole day in break 1. type REWARDS reads the reward redemptions.
'  - taxtypes: the taxes charged on any ticket since the date; n is not used.
'  - cashmovementnames: part 1 = the store's cash drawers and safes, part 2 = every name its movements use.
' An unknown store answers 404 {"error": ...}; other failures reach Program's 500 {"error": ...}.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json

Public Module TreezService

    Private Const ThirdParty As String = "Medical 3rd Party"

#Region "Dispatch"
    Public Sub Handle(ctx As HttpListenerContext)
        Dim q = ctx.Request.QueryString
        Dim resource = ctx.Request.Url.AbsolutePath.Substring("/treez/".Length).Trim("/"c).ToLowerInvariant
        Dim store = LoadStore(q("store"))
        If store Is Nothing Then
            Program.WriteJson(ctx, 404, New With {.error = "Treez store '" & q("store") & "' is not known."})
            Return
        End If

        Dim result As Object
        Select Case resource
            Case "store" : result = New With {store.StoreId, store.Name}
            Case "tickets" : result = Tickets(store, ParseDay(q("date")), q("showReturns") = "true", CInt(q("groupBy")), q("medicalBy"))
            Case "payments" : result = Payments(store, Date.ParseExact(q("cutoff"), "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture), q("type"))
            Case "paymenttypes" : result = PaymentTypes(store, ParseDay(q("startDate")), CInt(q("days")))
            Case "taxes" : result = Taxes(store, ParseDay(q("date")))
            Case "taxtypes" : result = TaxTypes(store, ParseDay(q("since")))
            Case "invoices" : result = OrderLines(store.PurchaseOrders, ParseDay(q("date")))
            Case "vendorcredits" : result = OrderLines(store.VendorReturns, ParseDay(q("date")))
            Case "inventoryadjustments" : result = Adjustments(store, ParseDay(q("date")))
            Case "adjustmentreasons" : result = store.AdjustmentReasons.Select(Function(r) r.Trim.ToUpperInvariant).Distinct.ToList
            Case "cashmovementnames" : result = CashMovementNames(store, CInt(q("part")))
            Case "cashmovements" : result = CashMovements(store, ParseDay(q("date")))
            Case Else
                Program.WriteJson(ctx, 404, New With {.error = "Unknown Treez resource '" & resource & "'."})
                Return
        End Select
        Program.WriteJson(ctx, 200, result)
    End Sub

    ''' <summary>The store's data file, or Nothing when there is none.</summary>
    Private Function LoadStore(storeText As String) As RawStore
        Dim id As Long
        If Not Long.TryParse(storeText, id) Then Return Nothing
        Dim file = Path.Combine(Program.DataFolder, "Treez", "store" & id & ".json")
        If Not IO.File.Exists(file) Then Return Nothing
        Return JsonConvert.DeserializeObject(Of RawStore)(IO.File.ReadAllText(file))
    End Function

    Private Function ParseDay(text As String) As Date
        Return Date.ParseExact(text, "yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function
#End Region

#Region "Sales"
    Private Function Tickets(store As RawStore, day As Date, showReturns As Boolean, groupBy As Integer, medicalBy As String) As List(Of TicketRow)
        Dim rows As New Dictionary(Of String, TicketRow)
        For Each t In store.Tickets.Where(Function(x) x.Time.Date = day).OrderBy(Function(x) x.Time)
            Dim group = If(groupBy = 0, "", t.CustomerType)
            If group = ThirdParty AndAlso Not String.IsNullOrEmpty(medicalBy) Then group = medicalBy
            Dim sign = If(t.IsReturn, -1D, 1D)
            For Each l In t.Lines
                Dim row As TicketRow = Nothing
                If Not rows.TryGetValue(group & "|" & l.ProductType, row) Then
                    row = New TicketRow With {.TxnDate = day, .CustomerType = group, .ProductType = l.ProductType}
                    rows.Add(group & "|" & l.ProductType, row)
                End If
                Dim net = l.Price - l.Discount
                If l.NonInventory Then
                    row.TxnNonInvFeesAmt += sign * net
                ElseIf t.IsReturn AndAlso showReturns Then
                    row.TxnReturns -= net
                    row.TxnDiscountReturns -= l.Discount
                Else
                    row.TxnSales += sign * net
                    row.TxnDiscount += sign * l.Discount
                End If
                row.Excise_Tax_Amount += sign * l.Excise
                row.AL_Cost += sign * l.AlCost
                row.AL_CostArmsLength += sign * l.AlCostArmsLength
                row.Cost += sign * l.Cost
                row.CostArmsLength += sign * l.CostArmsLength
            Next
        Next
        Return rows.Values.OrderBy(Function(r) r.CustomerType, StringComparer.Ordinal).
            ThenBy(Function(r) r.ProductType, StringComparer.Ordinal).ToList
    End Function

    Private Function Payments(store As RawStore, cutoff As Date, paymentType As String) As List(Of Object)
        Dim source = If(String.Equals(paymentType, "REWARDS", StringComparison.OrdinalIgnoreCase), store.RewardRedemptions,
                        store.Payments.Where(Function(p) String.Equals(p.Type, paymentType, StringComparison.OrdinalIgnoreCase)).ToList)
        Dim limit = If(cutoff.TimeOfDay = TimeSpan.Zero, cutoff.Date.AddDays(1), cutoff)
        Return source.Where(Function(p) p.Time.Date = cutoff.Date).
            GroupBy(Function(p) If(p.Time <= limit, 1, 2)).OrderBy(Function(g) g.Key).
            Select(Function(g) CObj(New With {.PaymentType = paymentType, .DepositBreak = g.Key,
                                               .GrossReceiptsPaid = g.Sum(Function(p) p.Amount),
                                               .PaymentFeeAmount = g.Sum(Function(p) p.PaymentFee),
                                               .ProcessorFeeAmount = g.Sum(Function(p) p.ProcessorFee),
                                               .ProcessorTipAmount = g.Sum(Function(p) p.Tip),
                                               .PaymentTypeCount = g.Count})).ToList
    End Function

    Private Function PaymentTypes(store As RawStore, startDate As Date, days As Integer) As List(Of String)
        Dim endDate = startDate.AddDays(Math.Max(days, 1))
        Return store.Payments.Where(Function(p) p.Time.Date >= startDate AndAlso p.Time.Date < endDate).
            Select(Function(p) p.Type).Distinct.OrderBy(Function(s) s, StringComparer.Ordinal).ToList
    End Function

    Private Function Taxes(store As RawStore, day As Date) As List(Of Object)
        Return store.Tickets.Where(Function(t) t.Time.Date = day).
            SelectMany(Function(t) t.Taxes.Select(Function(x) New With {x.Name, .Amount = If(t.IsReturn, -x.Amount, x.Amount)})).
            GroupBy(Function(x) x.Name).OrderBy(Function(g) g.Key, StringComparer.Ordinal).
            Select(Function(g) TaxRecord(store, g.Key, g.Sum(Function(x) x.Amount))).ToList
    End Function

    Private Function TaxTypes(store As RawStore, since As Date) As List(Of Object)
        Return store.Tickets.Where(Function(t) t.Time.Date >= since).SelectMany(Function(t) t.Taxes).
            Select(Function(x) x.Name).Distinct.OrderBy(Function(s) s, StringComparer.Ordinal).
            Select(Function(name) TaxRecord(store, name, 0D)).ToList
    End Function

    ''' <summary>A tax record with the rate and type from the store's tax table.</summary>
    Private Function TaxRecord(store As RawStore, name As String, charged As Decimal) As Object
        Dim def = store.Taxes.Find(Function(x) x.Name = name)
        Return New With {.Area_Tax_Name = name, .Area_Tax_Type = If(def Is Nothing, "", def.Type),
                         .Area_Tax_Rate = If(def Is Nothing, 0D, def.Rate), .Tax_Charged = charged}
    End Function
#End Region

#Region "Purchasing, Inventory and Cash"
    ''' <summary>One row per item line of the orders dated on the day, ordered by vendor, PO, then product type.
    ''' A line whose unit cost Treez does not have gets LineAmount -1.</summary>
    Private Function OrderLines(orders As List(Of RawOrder), day As Date) As List(Of Object)
        Return orders.Where(Function(o) If(o.ReceivedAt, o.ReturnedAt).GetValueOrDefault.Date = day).
            SelectMany(Function(o) o.Lines.Select(Function(l) New With {
                .Vendor = o.Vendor, .TreezPO = o.PoNumber, .VendorInvoice = If(o.ExternalId, ""), .ItemName = l.ProductType,
                .TreezItemID = l.ItemId,
                .LineAmount = If(l.UnitCost.HasValue, Math.Round(l.Quantity * l.UnitCost.Value, 2), -1D),
                .LineExciseTaxAmount = Math.Round(l.Quantity * l.UnitExcise, 2),
                l.ManualCredit, l.RevertCredit})).
            OrderBy(Function(r) r.Vendor, StringComparer.Ordinal).ThenBy(Function(r) r.TreezPO, StringComparer.Ordinal).
            ThenBy(Function(r) r.ItemName, StringComparer.Ordinal).Select(Function(r) CObj(r)).ToList
    End Function

    Private Function Adjustments(store As RawStore, day As Date) As List(Of Object)
        Return store.InventoryAdjustments.Where(Function(a) a.Time.Date = day).OrderBy(Function(a) a.Time).
            Select(Function(a) CObj(New With {.Date = a.Time, .Type = a.Reason, .Product_Type = If(a.ProductType, ""),
                                              .TotalCost = Math.Round(a.Quantity * (a.UnitCost + a.UnitExcise), 2),
                                              .PreExciseCost = Math.Round(a.Quantity * a.UnitCost, 2)})).ToList
    End Function

    Private Function CashMovements(store As RawStore, day As Date) As List(Of Object)
        Return store.CashMovements.Where(Function(m) m.Time.Date = day).OrderBy(Function(m) m.Time).
            Select(Function(m) CObj(New With {.FromAccount = m.FromName, .ToAccount = m.ToName, m.Amount})).ToList
    End Function

    Private Function CashMovementNames(store As RawStore, part As Integer) As List(Of String)
        If part = 1 Then Return store.CashDrawers
        Return store.CashMovements.SelectMany(Function(m) {m.FromName, m.ToName}).Distinct.
            OrderBy(Function(s) s, StringComparer.Ordinal).ToList
    End Function
#End Region

#Region "Raw records and answer rows"
    Private Class RawStore
        Public Property StoreId As Long
        Public Property Name As String
        Public Property Taxes As New List(Of RawTax)
        Public Property AdjustmentReasons As New List(Of String)
        Public Property CashDrawers As New List(Of String)
        Public Property Tickets As New List(Of RawTicket)
        Public Property Payments As New List(Of RawPayment)
        Public Property RewardRedemptions As New List(Of RawPayment)
        Public Property PurchaseOrders As New List(Of RawOrder)
        Public Property VendorReturns As New List(Of RawOrder)
        Public Property InventoryAdjustments As New List(Of RawAdjustment)
        Public Property CashMovements As New List(Of RawMovement)
    End Class

    Private Class RawTax
        Public Property Name As String
        Public Property Rate As Decimal
        Public Property Type As String
    End Class

    Private Class RawTicket
        Public Property Id As String
        Public Property Time As Date
        Public Property CustomerType As String
        ''' <summary>A return: its lines and taxes (recorded positive) count negative.</summary>
        Public Property IsReturn As Boolean
        Public Property Lines As New List(Of RawTicketLine)
        Public Property Taxes As New List(Of RawTaxLine)
    End Class

    Private Class RawTicketLine
        Public Property ProductType As String
        Public Property Price As Decimal
        Public Property Discount As Decimal
        Public Property NonInventory As Boolean
        Public Property Excise As Decimal
        Public Property Cost As Decimal
        Public Property CostArmsLength As Decimal
        Public Property AlCost As Decimal
        Public Property AlCostArmsLength As Decimal
    End Class

    Private Class RawTaxLine
        Public Property Name As String
        Public Property Amount As Decimal
    End Class

    ''' <summary>A payment (a refund is negative) or a reward redemption.</summary>
    Private Class RawPayment
        Public Property Time As Date
        Public Property Type As String
        Public Property Amount As Decimal
        Public Property PaymentFee As Decimal
        Public Property ProcessorFee As Decimal
        Public Property Tip As Decimal
    End Class

    Private Class RawOrder
        Public Property PoNumber As String
        Public Property Vendor As String
        Public Property ExternalId As String
        Public Property ReceivedAt As Date?
        Public Property ReturnedAt As Date?
        Public Property Lines As New List(Of RawOrderLine)
    End Class

    Private Class RawOrderLine
        Public Property ItemId As String
        Public Property ProductType As String
        Public Property Quantity As Decimal
        Public Property UnitCost As Decimal?
        Public Property UnitExcise As Decimal
        Public Property ManualCredit As Decimal
        Public Property RevertCredit As Decimal
    End Class

    Private Class RawAdjustment
        Public Property Time As Date
        Public Property Reason As String
        Public Property ProductType As String
        Public Property Quantity As Decimal
        Public Property UnitCost As Decimal
        Public Property UnitExcise As Decimal
    End Class

    Private Class RawMovement
        Public Property Time As Date
        <JsonProperty("from")> Public Property FromName As String
        <JsonProperty("to")> Public Property ToName As String
        Public Property Amount As Decimal
    End Class

    ''' <summary>A summary row of GetTickets, accumulated line by line.</summary>
    Private Class TicketRow
        Public Property TxnDate As Date
        Public Property CustomerType As String
        Public Property ProductType As String
        Public Property TxnSales As Decimal
        Public Property TxnDiscount As Decimal
        Public Property TxnReturns As Decimal
        Public Property TxnDiscountReturns As Decimal
        Public Property TxnNonInvFeesAmt As Decimal
        Public Property Excise_Tax_Amount As Decimal
        Public Property AL_Cost As Decimal
        Public Property AL_CostArmsLength As Decimal
        Public Property Cost As Decimal
        Public Property CostArmsLength As Decimal
    End Class
#End Region

End Module

Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq
Imports Treez2QBD.TreezToQBClassHelper

''' <summary>
''' Process Bills and Process Vendor Credits (Main.Bills.vb, Main.VendorCredits.vb) behind the licence check: bills and vendor credits
''' in the sample company file, checked against the purchase orders and returns of the Treez sample data.
''' </summary>
Public Class BillsTests

    ''' <summary>
    ''' Store names as they appear in the settings' EntityName; Process picks the store by this
    ''' name.
    ''' </summary>
    Private Const Downtown As String = "Green Leaf Downtown"
    Private Const Uptown As String = "Green Leaf Uptown"

#Region "Jobs"
    ''' <summary>
    ''' Bills through one day for Downtown. Each purchase order received that day is expected as one
    ''' bill, matched against Expected. The saved settings then record that day as
    ''' BillLastProcessed.
    ''' </summary>
    <Fact>
    Public Sub ProcessBills_PostsOneBillPerVendorAndPOOfTheDay()
        Using run As New Run()
            run.OpenMain()
            Process(run, Downtown, False, #11/2/2026#)

            Assert.Equal(Expected(101, False, {#11/2/2026#}), run.Transactions("Bill").Select(AddressOf Describe))
            Assert.Equal(#11/2/2026#, run.SavedStore(Downtown).BillLastProcessed)
        End Using
    End Sub

    ''' <summary>
    ''' Only the later day is passed, yet returns of both days are expected, so the run posts the
    ''' earlier day too. The saved BillCreditLastProcessed ends on the day passed.
    ''' </summary>
    <Fact>
    Public Sub ProcessVendorCredits_PostsOneCreditPerVendorAndReturnOfTheDay()
        Using run As New Run()
            run.OpenMain()
            Process(run, Uptown, True, #11/3/2026#)

            Assert.Equal(Expected(202, True, {#11/2/2026#, #11/3/2026#}), run.Transactions("VendorCredit").Select(AddressOf Describe))
            Assert.Equal(#11/3/2026#, run.SavedStore(Uptown).BillCreditLastProcessed)
        End Using
    End Sub
#End Region

#Region "Rules"
    <Fact>
    Public Sub RunAgain_PostsNothingTwice_ADuplicateIsTheSameVendorRefAndClass()
        Using run As New Run()
            run.OpenMain()
            ' The first run, by day: Downtown's bills and then its credits are posted once.
            Process(run, Downtown, False, #11/2/2026#)
            Process(run, Downtown, True, #11/2/2026#)

            ' The same day again, picked by date: every bill and credit is found in QuickBooks and reported.
            Process(run, Downtown, False, #11/2/2026#, #11/2/2026#)
            ' Duplicates go to the error summary. The message text is matched exactly as the job
            ' writes it, including its capitals.
            Assert.Contains("Bill exists For Vendor 'Emerald Farms', bill Ref 'PO-101-1001'", Messages(run, "summaryErrorList"))
            Process(run, Downtown, True, #11/2/2026#, #11/2/2026#)
            Assert.Contains("Vendor Credit exists for Vendor 'Emerald Farms', Ref Number 'RT-101-2001'", Messages(run))
            ' The counts are those of the first posting, so the run over the picked date added
            ' nothing.
            Assert.Equal(2, run.Transactions("Bill").Count)
            Assert.Single(run.Transactions("VendorCredit"))

            ' Under another class the same vendor and ref are no duplicate.
            Dim store = TreezToQBMethodHelper.appSettings.TreezEntitySettings.Find(Function(x) x.EntityName = Downtown)
            ' The store's class is changed on the shared in-memory settings object, which the next
            ' click reads. With the class no longer matching, both bills are posted again.
            store.QBClassID = Run.ListID("Class", "Uptown")
            Process(run, Downtown, False, #11/2/2026#, #11/2/2026#)
            ' Each bill's class is read from its first expense line, in posting order: the two
            ' originals, then the two copies.
            Assert.Equal({"Downtown", "Downtown", "Uptown", "Uptown"}, run.Transactions("Bill").Select(Function(b) b.<ExpenseLineRet>.First.<ClassRef>.<FullName>.Value))

            ' Nor under another vendor: the vendor map sends Treez vendor Emerald Farms to QB vendor Sunrise Distribution.
            store.QBClassID = Run.ListID("Class", "Downtown")
            ' With the vendor map on, the job posts to the mapped QuickBooks vendor, so the map
            ' entry decides which vendor counts in the duplicate check.
            store.BillUseVendorMap = True
            store.VendorXref.Find(Function(x) x.TreezValue = "Emerald Farms").QBListID = Run.ListID("Vendor", "Sunrise Distribution")
            Process(run, Downtown, False, #11/2/2026#, #11/2/2026#)
            Process(run, Downtown, True, #11/2/2026#, #11/2/2026#)
            ' Only the order now sent to another vendor gets a new bill. The other order still
            ' matches an existing bill by vendor, ref and class.
            Assert.Equal("Sunrise Distribution PO-101-1001", VendorAndRef(run.Transactions("Bill").Last))
            ' The credit is posted again under the mapped vendor, beside the first one.
            Assert.Equal({"Emerald Farms RT-101-2001", "Sunrise Distribution RT-101-2001"}, run.Transactions("VendorCredit").Select(AddressOf VendorAndRef))
        End Using
    End Sub

    <Fact>
    Public Sub VendorMissingFromQuickBooks_IsAddedAndItsNewMapEntrySaved()
        ' Coastal Growers, in Treez only, brings Downtown a purchase order on 11/03 and Uptown a return on 11/05.
        For Each job In {(Downtown, False, #11/3/2026#, "Bill"), (Uptown, True, #11/5/2026#, "VendorCredit")}
            ' Each job gets its own Run, so the vendor added by the first job is not already
            ' present for the second.
            Using run As New Run()
                run.OpenMain()
                Process(run, job.Item1, job.Item2, job.Item3)

                Assert.Contains("Vendor 'Coastal Growers' successfully added in QuickBooks.", Messages(run))
                ' The vendor is added to the company file exactly once.
                Assert.Single(XDocument.Load(run.CompanyFile).Root.Element("Lists").Elements("Vendor").Where(Function(v) v.@Name = "Coastal Growers"))
                Assert.Contains(run.Transactions(job.Item4), Function(t) t.<VendorRef>.<FullName>.Value = "Coastal Growers")
                ' The saved map gains an entry for the added vendor that has the Treez name but no
                ' QuickBooks list ID.
                Dim entry = run.SavedStore(job.Item1).VendorXref.Single(Function(x) x.TreezValue = "Coastal Growers")
                Assert.True(String.IsNullOrEmpty(entry.QBListID))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub VendorThatCannotBeAdded_KeepsOutItsOwnBillOnly()
        ' On 11/02 Downtown's second vendor has the name of the QuickBooks customer Treez Sales, so it cannot be added.
        Using run As New Run()
            ' The served store data is changed before Main opens: the second order's vendor takes
            ' a name that QuickBooks already uses for a customer.
            run.ServeChangedData(101, Sub(d) d("purchaseOrders").Single(Function(o) o.Value(Of String)("poNumber") = "PO-101-1002")("vendor") = "Treez Sales")
            run.OpenMain()
            Process(run, Downtown, False, #11/2/2026#)

            ' Only the order whose vendor exists is posted. The failure of one vendor does not
            ' stop the others.
            Assert.Equal("Emerald Farms PO-101-1001", VendorAndRef(run.Transactions("Bill").Single()))
            Assert.Contains("Vendor 'Treez Sales' is not in QuickBooks And could not be added.", Messages(run, "summaryErrorList"))
        End Using
    End Sub

    <Fact>
    Public Sub NextDayOpeningWithTheLastVendorAndRef_GetsItsOwnBillOrCredit()
        ' Sunrise Distribution's last order (or return) of 11/03 comes again, alone, on 11/04.
        For Each job In {("purchaseOrders", "receivedAt", "PO-101-1004", False, "Bill"), ("vendorReturns", "returnedAt", "RT-101-2002", True, "VendorCredit")}
            Using run As New Run()
                ' Clones the earlier day's order or return, dates the copy on the next day and
                ' appends it to the same array. Returns are also keyed by "poNumber".
                run.ServeChangedData(101, Sub(d)
                                              Dim again = d(job.Item1).Single(Function(o) o.Value(Of String)("poNumber") = job.Item3).DeepClone()
                                              again(job.Item2) = "2026-11-04T10:00:00"
                                              CType(d(job.Item1), JArray).Add(again)
                                          End Sub)
                run.OpenMain()
                Process(run, Downtown, job.Item4, #11/4/2026#)

                ' Both are posted: one per day with the same vendor and ref, in date order.
                Assert.Equal({"2026-11-03", "2026-11-04"}, run.Transactions(job.Item5).Where(Function(t) t.<RefNumber>.Value = job.Item3).Select(Function(t) t.<TxnDate>.Value))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub MissingAmount_MarksTheBillInvalidAndReportsIt()
        ' On 11/05 one line of Downtown's only purchase order has no unit cost: Treez sends -1.
        Using run As New Run(Sub(s) s.TreezEntitySettings(0).BillLastProcessed = #11/4/2026#)
            run.OpenMain()
            Process(run, Downtown, False, #11/5/2026#)

            ' The bill is marked invalid, so nothing posts. BillLastProcessed stays put, so that
            ' day is tried again on the next run.
            Assert.Empty(run.Transactions("Bill"))
            Assert.Contains("Treez amount is missing, open a ticket with Treez about the missing data.", Messages(run, "summaryErrorList"))
            Assert.Equal(#11/4/2026#, run.SavedStore(Downtown).BillLastProcessed)
        End Using
    End Sub

    <Fact>
    Public Sub ManualCreditGroup_IsReportedNotPosted_AndTheOtherCreditsArePosted()
        ' On 11/03 Downtown's return to Coastal Growers carries a manual credit.
        Using run As New Run()
            run.OpenMain()
            ' Processing runs through a later day, so the returns of all three days are
            ' considered.
            Process(run, Downtown, True, #11/5/2026#)

            ' Expected leaves out any return with a manual or revert credit line, so the affected
            ' return is missing while the other days' credits are posted.
            Assert.Equal(Expected(101, True, {#11/2/2026#, #11/3/2026#, #11/5/2026#}), run.Transactions("VendorCredit").Select(AddressOf Describe))
            Assert.Contains("Manual Credits and/or Revert Credits were processed in Treez for Vendor Coastal Growers on " & #11/3/2026#.ToShortDateString, Messages(run))
            ' The form's private flag is read through reflection.
            Assert.True(CBool(Run.GetField(run.Form, "manualCreditsProcessed")))
            ' Unlike a missing amount, a manual credit does not hold back the saved date.
            Assert.Equal(#11/5/2026#, run.SavedStore(Downtown).BillCreditLastProcessed)
        End Using
    End Sub

    <Fact>
    Public Sub ExciseInCOGS_JoinsTheProductLines_AndVendorInvoiceRefSwapsRefAndMemo()
        ' ExciseInCOGS folds each type's excise into its product line. BillTreezPORefNum off makes
        ' the vendor invoice the ref and moves the PO number into the memo.
        Using run As New Run(Sub(s)
                                 s.TreezEntitySettings(0).ExciseInCOGS = True
                                 s.TreezEntitySettings(0).BillTreezPORefNum = False
                             End Sub)
            run.OpenMain()
            Process(run, Downtown, False, #11/2/2026#)
            Process(run, Downtown, True, #11/2/2026#)

            ' Expected is built with the same two options: excise in COGS, and no PO ref.
            Assert.Equal(Expected(101, False, {#11/2/2026#}, True, False), run.Transactions("Bill").Select(AddressOf Describe))
            Assert.Equal(Expected(101, True, {#11/2/2026#}, True, False), run.Transactions("VendorCredit").Select(AddressOf Describe))
        End Using
    End Sub

    <Fact>
    Public Sub VendorInvoiceRefOfMoreThan20_IsPostedAsItsLast20WithTheWholeInTheMemo_AndFoundByThemOnRunAgain()
        Using run As New Run(Sub(s) s.TreezEntitySettings(0).BillTreezPORefNum = False)
            run.ServeChangedData(101, Sub(d)
                                          ' Both external IDs are longer than 20 characters, so
                                          ' only their ends fit in a ref.
                                          d("purchaseOrders").Single(Function(o) o.Value(Of String)("poNumber") = "PO-101-1001")("externalId") = "EMERALD-FARMS-INV-2026-005521"
                                          d("vendorReturns").Single(Function(o) o.Value(Of String)("poNumber") = "RT-101-2001")("externalId") = "EMERALD-FARMS-RETURN-2026-0014"
                                      End Sub)
            run.OpenMain()
            ' Bills, credits, then both again over the same picked day. The second pass must find
            ' each transaction by its shortened ref and post nothing.
            For Each credits In {False, True, False, True}
                Process(run, Downtown, credits, #11/2/2026#, #11/2/2026#)
            Next

            Dim withMemo = Function(t As XElement) VendorAndRef(t) & " | " & t.<Memo>.Value
            ' "EMERALD-FARMS-INV-2026-005521" has 29 characters, and its last 20 are
            ' "ARMS-INV-2026-005521". The memo keeps the whole invoice and the PO number. The
            ' other order has no invoice, so its memo is empty.
            Assert.Equal({"Emerald Farms ARMS-INV-2026-005521 | (TreezVendorInvoice) Full Vendor Invoice EMERALD-FARMS-INV-2026-005521, Internal ID: PO-101-1001",
                          "Sunrise Distribution PO-101-1002 | "}, run.Transactions("Bill").Select(withMemo).OrderBy(Function(x) x))
            ' "EMERALD-FARMS-RETURN-2026-0014" has 30 characters, leaving "RMS-RETURN-2026-0014"
            ' as the ref.
            Assert.Equal("Emerald Farms RMS-RETURN-2026-0014 | (TreezVendorCredit) Full Vendor Invoice EMERALD-FARMS-RETURN-2026-0014, Internal ID: RT-101-2001",
                         withMemo(run.Transactions("VendorCredit").Single()))
        End Using
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>Clicks Bills (or Vendor Credits) for one store: through a day, or over the picked dates from..through.</summary>
    Private Shared Sub Process(run As Run, store As String, credits As Boolean, through As Date, Optional from As Date? = Nothing)
        run.SelectLocation(store)
        ' Picking dates needs cbSelectDates and both pickers checked. Bills and credits each have
        ' their own pair of pickers.
        If from.HasValue Then
            Dim startPicker = If(credits, run.Form.dtStartVendorCredits, run.Form.dtStartBills)
            Dim endPicker = If(credits, run.Form.dtEndVendorCredits, run.Form.dtEndBills)
            run.Form.cbSelectDates.Checked = True
            startPicker.Checked = True
            startPicker.Value = from.Value
            endPicker.Checked = True
            endPicker.Value = through
        Else
            run.ProcessThrough(through)
        End If
        Dim button = If(credits, run.Form.btnProcessVendorCredits, run.Form.btnProcessBills)
        ' Assertions read the company file and the summaries after this click returns.
        button.PerformClick()
    End Sub

    ''' <summary>The messages of the last run's summary (or error summary), one a line.</summary>
    Private Shared Function Messages(run As Run, Optional list As String = "summaryList") As String
        ' Run.GetField reads the form's private summary list. Joining the messages by line feeds
        ' lets Assert.Contains match any one of them.
        Return String.Join(vbLf, CType(Run.GetField(run.Form, list), CommonClass.SummaryList).ItemList.Select(Function(i) i.Message))
    End Function

    Private Shared Function VendorAndRef(txn As XElement) As String
        ' A missing element gives Nothing, which joins as an empty string.
        Return txn.<VendorRef>.<FullName>.Value & " " & txn.<RefNumber>.Value
    End Function

    ''' <summary>A bill or vendor credit of the company file: vendor, ref, memo, AP account, date, total, then each
    ''' expense line's account, amount and class.</summary>
    Private Shared Function Describe(txn As XElement) As String
        ' Bills carry AmountDue and vendor credits carry CreditAmount, so If takes whichever one
        ' is present. Expense lines follow in file order.
        Return String.Join(" | ", {VendorAndRef(txn), txn.<Memo>.Value, txn.<APAccountRef>.<FullName>.Value, txn.<TxnDate>.Value,
                                   If(txn.<AmountDue>.Value, txn.<CreditAmount>.Value)}.Concat(
                           txn.<ExpenseLineRet>.Select(Function(l) l.<AccountRef>.<FullName>.Value & " " & l.<Amount>.Value & " " & l.<ClassRef>.<FullName>.Value)))
    End Function

    ''' <summary>
    ''' What <see cref="Describe"/> should give for the bills (or vendor credits) of a sample store's purchase orders
    ''' (or returns) on the days, from the web-service stand-in's data: per order, one line per product type on its
    ''' inventory-asset account ("Non-Product" rows on the non-product offset account), the excise in it or on one
    ''' excise line. Orders with a missing cost, a manual or a revert credit are left out.
    ''' </summary>
    Private Shared Function Expected(storeId As Integer, credits As Boolean, days As Date(), Optional exciseInCOGS As Boolean = False, Optional poRef As Boolean = True) As List(Of String)
        ' Reads the same store JSON that the run serves, from the test output folder.
        Dim data = JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Treez", "store" & storeId & ".json")))
        Dim className = If(storeId = 101, "Downtown", "Uptown")
        ' Invariant two decimals, so 12.5 gives "12.50" whatever the machine's culture.
        Dim money = Function(d As Decimal) d.ToString("0.00", CultureInfo.InvariantCulture)
        Dim result As New List(Of String)
        For Each day In days
            ' The day's orders are sorted ordinally by vendor and then by PO number, which is the
            ' order in which the job posts them.
            Dim orders = data(If(credits, "vendorReturns", "purchaseOrders")).
                Where(Function(o) o.Value(Of Date)(If(credits, "returnedAt", "receivedAt")).Date = day).
                OrderBy(Function(o) o.Value(Of String)("vendor"), StringComparer.Ordinal).ThenBy(Function(o) o.Value(Of String)("poNumber"), StringComparer.Ordinal)
            For Each order In orders
                ' Any line with no unit cost, or with a nonzero manual or revert credit, drops the
                ' whole order.
                If order("lines").Any(Function(l) l.Value(Of Decimal?)("unitCost") Is Nothing OrElse
                                          If(l.Value(Of Decimal?)("manualCredit"), 0D) <> 0 OrElse If(l.Value(Of Decimal?)("revertCredit"), 0D) <> 0) Then Continue For
                Dim po = order.Value(Of String)("poNumber"), invoice = order.Value(Of String)("externalId")
                Dim prefix = If(credits, "(TreezVendorCredit) ", "(TreezVendorInvoice) ")
                ' The PO number is the ref unless poRef is off and the order has an invoice.
                Dim ref = If(poRef OrElse invoice = "", po, invoice)
                ' With invoice "X": a poRef bill gives "(TreezVendorInvoice) Vendor Invoice: X".
                ' With poRef off, a bill gives "(TreezVendorInvoice) Internal ID: PO-…" and a
                ' credit drops the prefix. With no invoice, the memo is Nothing.
                Dim memo = If(invoice = "", Nothing, If(poRef, prefix & "Vendor Invoice: " & invoice, If(credits, "", prefix) & "Internal ID: " & po))

                Dim lines As New List(Of String)
                Dim total = 0D, excise = 0D
                ' One line per product type, in ordinal order of the type name.
                For Each type In order("lines").GroupBy(Function(l) l.Value(Of String)("productType")).OrderBy(Function(g) g.Key, StringComparer.Ordinal)
                    ' Each order line is rounded to cents before summing. For example, 3 × 1.333 =
                    ' 3.999 becomes 4.00.
                    Dim cost = type.Sum(Function(l) Math.Round(l.Value(Of Decimal)("quantity") * l.Value(Of Decimal)("unitCost"), 2))
                    Dim tax = type.Sum(Function(l) Math.Round(l.Value(Of Decimal)("quantity") * l.Value(Of Decimal)("unitExcise"), 2))
                    ' Excise either joins the type's line or adds up toward a single excise line.
                    If exciseInCOGS Then cost += tax Else excise += tax
                    lines.Add(If(type.Key = "Non-Product", "Non-Product Offset", "Inventory Asset:" & type.Key) & " " & money(cost) & " " & className)
                    total += cost
                Next
                ' The excise line appears only when it is nonzero. It is always zero when excise
                ' is in COGS, so adding it to the total is harmless.
                If excise <> 0 Then lines.Add("Excise Tax COGS " & money(excise) & " " & className)
                total += excise
                ' The fields follow Describe's order. A Nothing memo joins as an empty field.
                result.Add(String.Join(" | ", {order.Value(Of String)("vendor") & " " & ref, memo, "Accounts Payable", day.ToString("yyyy-MM-dd"), money(total)}.Concat(lines)))
            Next
        Next
        Return result
    End Function
#End Region

End Class

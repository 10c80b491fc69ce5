Imports System.IO
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq
Imports Treez2QBD.TreezToQBClassHelper

''' <summary>
''' The journal entry jobs behind the licence check: Process Cash Movements ("Treez EOD" entries, btnCashDrop) and
''' Process Inventory Adjustments ("TreezInvAdj" entries, btnInvAdjustment), each for one store. Expected lines are
''' computed from the Treez sample data of the web-service stand-in and the store's sample settings.
''' </summary>
Public Class JournalEntryJobsTests

    ''' <summary>
    ''' Tests treat TreezEntitySettings(0) as Downtown's settings, and Downtown's store ID is 101.
    ''' </summary>
    Private Const Downtown As String = "Green Leaf Downtown"
    Private Const Uptown As String = "Green Leaf Uptown"

#Region "Jobs"
    <Fact>
    Public Sub CashMovements_PostOneEntryPerDayOfMovements()
        ' Each test works in its own Run; the assertions read back its settings, saved stores, log
        ' and company-file transactions.
        Using run As New Run()
            ' The main window must be open before any button can be clicked.
            run.OpenMain()
            Click(run, Downtown, #11/5/2026#, run.Form.btnCashDrop)

            Dim store = run.Settings.TreezEntitySettings(0)
            ' This maps a movement's "from" or "to" name to its account ListID through
            ' CashDropXref; Single fails the test if a name is unmapped or mapped twice.
            Dim account = Function(name As String) store.CashDropXref.Single(Function(x) x.TreezValue = name).QBListID
            ' Expected lines are rebuilt from the same JSON file the service serves, so the test
            ' follows changes to the sample data.
            Dim movements = TreezRows(store, "cashMovements")
            ' Entries are taken by their RefNumber and sorted by date.
            Dim entries = JournalEntries(run, "Treez EOD")
            ' 2026-11-04 has no movements: no entry.
            Assert.Equal({#11/2/2026#, #11/3/2026#, #11/5/2026#}, entries.Select(Function(je) CDate(je.<TxnDate>.Value)))
            For Each je In entries
                Dim expected As New List(Of String)
                ' Each movement on the entry's day adds a debit to its "to" account and a credit
                ' to its "from" account for the whole amount, both on the store's class; e.g.
                ' Register 1 to Safe 420 gives Debit Safe 420 and Credit Register 1 420.
                For Each m In movements.Where(Function(x) x.Value(Of Date)("time").Date = CDate(je.<TxnDate>.Value))
                    expected.Add(Line("Debit", account(m.Value(Of String)("to")), m.Value(Of Decimal)("amount"), store.QBClassID))
                    expected.Add(Line("Credit", account(m.Value(Of String)("from")), m.Value(Of Decimal)("amount"), store.QBClassID))
                Next
                ' Both sides are sorted strings, so line order inside the entry is free, but the
                ' count, accounts and amounts must match exactly.
                Assert.Equal(expected.OrderBy(Function(s) s), BalancedLines(je))
            Next

            ' The saved date reaches the through date even though the day before it had no
            ' movements, and the label shows that date once the store is picked again.
            Assert.Equal(#11/5/2026#, run.SavedStore(Downtown).DropLastProcessed)
            run.SelectLocation(Downtown)
            Assert.Equal(#11/5/2026#.ToShortDateString, run.Form.lblDropProcessed.Text)
        End Using
    End Sub

    <Fact>
    Public Sub InventoryAdjustments_PostOneEntryPerDayOfAdjustments()
        Using run As New Run()
            run.OpenMain()
            Click(run, Downtown, #11/5/2026#, run.Form.btnInvAdjustment)

            Dim store = run.Settings.TreezEntitySettings(0)
            Dim adjustments = TreezRows(store, "inventoryAdjustments")
            ' One entry is expected per day that has adjustments, on the same three days as the
            ' cash movements.
            Dim entries = JournalEntries(run, "TreezInvAdj")
            Assert.Equal({#11/2/2026#, #11/3/2026#, #11/5/2026#}, entries.Select(Function(je) CDate(je.<TxnDate>.Value)))
            For Each je In entries
                ' The reason's account carries the whole cost; the product type's inventory asset account the cost
                ' before excise, the excise adjustment account the excise. A raised stock debits the inventory.
                Dim expected As New List(Of String)
                For Each a In adjustments.Where(Function(x) x.Value(Of Date)("time").Date = CDate(je.<TxnDate>.Value))
                    Dim quantity = a.Value(Of Decimal)("quantity")
                    ' Cost and cost-with-excise are each rounded to cents before subtracting, so
                    ' excise is the difference of two rounded totals. E.g. quantity -1, unit cost
                    ' 15.00 and excise 2.25 give a cost of 15.00 and an excise of 17.25 - 15.00 =
                    ' 2.25.
                    Dim cost = Math.Abs(Math.Round(quantity * a.Value(Of Decimal)("unitCost"), 2))
                    Dim excise = Math.Abs(Math.Round(quantity * (a.Value(Of Decimal)("unitCost") + a.Value(Of Decimal)("unitExcise")), 2)) - cost
                    ' ProductXref maps the product type to its inventory asset account; Single
                    ' fails on an unmapped or doubly mapped type.
                    Dim inventory = store.ProductXref.Single(Function(x) x.TreezValue = a.Value(Of String)("productType")).QBInventoryAssetListID
                    ' The reason is upper-cased before it is matched against InvAdjustXref.
                    Dim reason = store.InvAdjustXref.Single(Function(x) x.TreezValue = a.Value(Of String)("reason").ToUpper).QBListID
                    ' A positive quantity debits inventory and excise and credits the reason; a
                    ' negative one swaps the sides. The example above gives Credit inventory
                    ' 15.00, Credit excise 2.25 and Debit reason 17.25.
                    Dim raised = quantity > 0
                    expected.Add(Line(If(raised, "Debit", "Credit"), inventory, cost, store.QBClassID))
                    ' A zero excise adds no line.
                    If excise <> 0 Then expected.Add(Line(If(raised, "Debit", "Credit"), store.QBInvAdjustExciseTaxAdjustAccountID, excise, store.QBClassID))
                    expected.Add(Line(If(raised, "Credit", "Debit"), reason, cost + excise, store.QBClassID))
                Next
                Assert.Equal(expected.OrderBy(Function(s) s), BalancedLines(je))
            Next

            ' The saved inventory-adjustment date reaches the through date.
            Assert.Equal(#11/5/2026#, run.SavedStore(Downtown).InvAdjustLastProcessed)
        End Using
    End Sub
#End Region

#Region "Rules"
    <Fact>
    Public Sub RunAgain_PostsNothingTwice_ButTheOtherStoreInTheFilePostsItsOwn()
        Using run As New Run()
            run.OpenMain()
            ' Each store has entries on two days, and Downtown's repeat run adds none, so each
            ' kind totals 2 + 0 + 2 = 4.
            For Each store In {Downtown, Downtown, Uptown}
                ' The second Downtown run starts again at the first day: only the check in QuickBooks stops it.
                Dim entity = TreezToQBMethodHelper.appSettings.TreezEntitySettings.Find(Function(x) x.EntityName = store)
                ' The dates are reset in the live settings, so every run starts from the first day
                ' again.
                entity.DropLastProcessed = #11/1/2026#
                entity.InvAdjustLastProcessed = #11/1/2026#
                Click(run, store, #11/3/2026#, run.Form.btnCashDrop)
                Click(run, store, #11/3/2026#, run.Form.btnInvAdjustment)
            Next

            Assert.Equal(4, JournalEntries(run, "Treez EOD").Count)
            Assert.Equal(4, JournalEntries(run, "TreezInvAdj").Count)
            ' The repeat run logs a warning for each kind when it finds the day already posted.
            Assert.Contains("WARNING - Cash movement Journal Entry is already in QuickBooks for " & #11/3/2026#.ToShortDateString, run.LogText())
            Assert.Contains("WARNING - Inventory adjustment Journal Entry is already in QuickBooks for " & #11/3/2026#.ToShortDateString, run.LogText())
        End Using
    End Sub

    <Fact>
    Public Sub InventoryAdjustments_ADayTreezFails_LaterDaysKeepTheDateBeforeIt_TheNextRunPostsIt()
        Using run As New Run()
            ' An adjustment too large for the Treez service's sums makes it fail on 11/03.
            Dim data = run.ServeChangedData(101, Sub(d) CType(d("inventoryAdjustments"), JArray).Add(JObject.FromObject(New With {
                .time = "2026-11-03T21:00:00", .reason = "Audit", .productType = "FLOWER", .quantity = 1.0E+20, .unitCost = 1.0E+20, .unitExcise = 0})))
            run.OpenMain()
            Click(run, Downtown, #11/5/2026#, run.Form.btnInvAdjustment)
            ' The day that fails is skipped, and the later day still posts.
            Assert.Equal({"2026-11-02", "2026-11-05"}, JournalEntries(run, "TreezInvAdj").Select(Function(je) je.<TxnDate>.Value))
            ' The saved date stops at the last day before the failure, so the next run starts from
            ' there.
            Assert.Equal(#11/2/2026#, run.SavedStore(Downtown).InvAdjustLastProcessed)

            ' The unchanged sample file lets the failed day succeed.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Treez", "store101.json"), data, True)
            Click(run, Downtown, #11/5/2026#, run.Form.btnInvAdjustment)
            ' The rerun adds only the missing day; the days already posted are not duplicated.
            Assert.Equal({"2026-11-02", "2026-11-03", "2026-11-05"}, JournalEntries(run, "TreezInvAdj").Select(Function(je) je.<TxnDate>.Value))
            Assert.Equal(#11/5/2026#, run.SavedStore(Downtown).InvAdjustLastProcessed)
        End Using
    End Sub

    <Fact>
    Public Sub CashMovements_ExcludedNamesLeftOutAgainstClearing_UnmappedNamesReported()
        ' The callback changes the settings before the window opens. QBListID "1" marks a name as
        ' excluded, and an empty one leaves it unmapped, as the expected lines show.
        Using run As New Run(Sub(s)
                                 Dim xref = s.TreezEntitySettings(0).CashDropXref
                                 xref.Find(Function(x) x.TreezValue = "Petty Cash").QBListID = "1"
                                 xref.Find(Function(x) x.TreezValue = "Register 1").QBListID = "1"
                                 xref.Find(Function(x) x.TreezValue = "Register 2").QBListID = "1"
                                 xref.Find(Function(x) x.TreezValue = "Armored Car").QBListID = ""
                             End Sub)
            run.OpenMain()
            Click(run, Downtown, #11/3/2026#, run.Form.btnCashDrop)

            ' 11-03: Petty Cash -> Register 2 15 (both excluded: left out), Register 1 -> Safe 310 (the excluded side on the
            ' clearing account), Safe -> Armored Car 600 (unmapped: left out and reported).
            Dim classID = Run.ListID("Class", "Downtown")
            Dim je = JournalEntries(run, "Treez EOD").Single(Function(x) x.<TxnDate>.Value = "2026-11-03")
            ' The entry still balances at 310, because the excluded side is replaced by the
            ' clearing account rather than dropped.
            Assert.Equal({Line("Credit", Run.ListID("Account", "Cash Drop Clearing"), 310D, classID), Line("Debit", Run.ListID("Account", "Safe"), 310D, classID)},
                         BalancedLines(je))
            ' The unmapped name is reported in summaryErrorList against its day instead of
            ' appearing in the entry.
            Dim errors = CType(Run.GetField(run.Form, "summaryErrorList"), CommonClass.SummaryList).ItemList
            Assert.Contains(errors, Function(x) x.ProcessDate = #11/3/2026# AndAlso x.Message.Contains("'Armored Car' is not mapped"))
        End Using
    End Sub

    <Fact>
    Public Sub CashMovements_Summary_ConsolidatesLinesPerAccount()
        ' CashDropSummary gives one line per account and side instead of a pair per movement.
        Using run As New Run(Sub(s) s.TreezEntitySettings(0).CashDropSummary = True)
            run.OpenMain()
            Click(run, Downtown, #11/2/2026#, run.Form.btnCashDrop)

            ' 11-02: Safe -> Petty Cash 40, Register 1 -> Safe 420, Register 2 -> Safe 180, Safe -> Bank Deposit 500.
            Dim classID = Run.ListID("Class", "Downtown")
            Dim account = Function(name As String) Run.ListID("Account", name)
            ' Safe is debited 420 + 180 = 600 and credited 40 + 500 = 540, not netted. The two
            ' registers credit Cash on Hand 420 + 180 = 600. Debits total 40 + 600 + 500 = 1140,
            ' and so do credits, 540 + 600.
            Assert.Equal({Line("Debit", account("Petty Cash"), 40D, classID), Line("Debit", account("Safe"), 600D, classID),
                          Line("Debit", account("Checking"), 500D, classID), Line("Credit", account("Safe"), 540D, classID),
                          Line("Credit", account("Cash on Hand"), 600D, classID)}.OrderBy(Function(s) s),
                         BalancedLines(JournalEntries(run, "Treez EOD").Single()))
        End Using
    End Sub

    <Fact>
    Public Sub InventoryAdjustments_NoExciseSplit_WhenExciseIsInCogsOrNoAccountIsSet_IncreaseDebitsInventory()
        ' Each configuration runs in a fresh Run, and both must produce the same unsplit lines.
        For Each configure As Action(Of AppSettings) In {Sub(s) s.TreezEntitySettings(0).ExciseInCOGS = True,
                                                        Sub(s) s.TreezEntitySettings(0).QBInvAdjustExciseTaxAdjustAccountID = Nothing}
            Using run As New Run(configure)
                run.OpenMain()
                Click(run, Downtown, #11/2/2026#, run.Form.btnInvAdjustment)

                ' 11-02: DAMAGED FLOWER -1 x (15.00 + 2.25 excise), RECOUNT PREROLL +3 x (4.00 + 0.60 excise).
                Dim classID = Run.ListID("Class", "Downtown")
                Dim account = Function(name As String) Run.ListID("Account", name)
                ' Unsplit, the inventory side carries cost plus excise: 1 × (15.00 + 2.25) = 17.25
                ' and 3 × (4.00 + 0.60) = 13.80. The raised PREROLL stock debits its inventory
                ' account.
                Assert.Equal({Line("Debit", account("Inventory Shrinkage"), 17.25D, classID), Line("Credit", account("Inventory Asset:FLOWER"), 17.25D, classID),
                              Line("Debit", account("Inventory Asset:PREROLL"), 13.8D, classID), Line("Credit", account("Inventory Adjustments"), 13.8D, classID)}.OrderBy(Function(s) s),
                             BalancedLines(JournalEntries(run, "TreezInvAdj").Single()))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub InventoryAdjustments_DayWithAnAdjustmentLackingItsProductType_IsNotPostedAndIsReported()
        Using run As New Run()
            run.OpenMain()
            ' Uptown's 11-05 holds a FLOWER adjustment and one without a product type.
            Click(run, Uptown, #11/5/2026#, run.Form.btnInvAdjustment)

            ' The day with the incomplete adjustment is left out, while Uptown's earlier days
            ' still post.
            Assert.Equal({"2026-11-02", "2026-11-03"}, JournalEntries(run, "TreezInvAdj").Select(Function(je) je.<TxnDate>.Value))
            Dim rows = CType(Run.GetField(run.Form, "summaryList"), CommonClass.SummaryList).ItemList
            ' The missing product type is reported in summaryList against that day.
            Assert.Contains(rows, Function(x) x.ProcessDate = #11/5/2026# AndAlso x.Message.StartsWith("Treez Product Type is missing"))
        End Using
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>Picks the store, limits the run to the days through the date and clicks the job's button.</summary>
    Private Shared Sub Click(run As Run, store As String, through As Date, button As Button)
        run.SelectLocation(store)
        ' ProcessThrough sets how far the run goes, from the store's saved last-processed date.
        run.ProcessThrough(through)
        button.PerformClick()
    End Sub

    ''' <summary>The store's records of one kind in the Treez sample data of the web-service stand-in.</summary>
    Private Shared Function TreezRows(store As TreezEntity, kind As String) As IEnumerable(Of JToken)
        ' The file is "store" plus the store's TreezAPIStoreID, e.g. store101.json for ID 101,
        ' under Data\Treez beside the test binaries.
        Dim file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Treez", "store" & store.TreezAPIStoreID & ".json")
        Return JObject.Parse(IO.File.ReadAllText(file))(kind)
    End Function

    ''' <summary>The company file's journal entries of one RefNumber, by date.</summary>
    Private Shared Function JournalEntries(run As Run, refNumber As String) As List(Of XElement)
        ' Sorting compares TxnDate as text; its yyyy-MM-dd form keeps text order the same as date
        ' order.
        Return run.Transactions("JournalEntry").Where(Function(je) je.<RefNumber>.Value = refNumber).OrderBy(Function(je) je.<TxnDate>.Value).ToList
    End Function

    Private Shared Function Line(side As String, accountID As String, amount As Decimal, classID As String) As String
        ' Invariant culture and two decimals keep the strings comparable on any machine, e.g.
        ' "Credit <account> 17.25 <class>".
        Return side & " " & accountID & " " & amount.ToString("0.00", Globalization.CultureInfo.InvariantCulture) & " " & classID
    End Function

    ''' <summary>The entry's lines, sorted, after checking that its debits equal its credits.</summary>
    Private Shared Function BalancedLines(je As XElement) As IEnumerable(Of String)
        Dim total = Function(name As String) je.Elements(name).Sum(Function(l) CDec(l.<Amount>.Value))
        ' The test fails here first if the entry's debit and credit totals differ.
        Assert.Equal(total("JournalDebitLine"), total("JournalCreditLine"))
        ' Line elements are JournalDebitLine and JournalCreditLine: Substring(7, length - 11)
        ' drops "Journal" (7 characters) and "Line" (4), so 16 - 11 = 5 gives "Debit" and 17 - 11
        ' = 6 gives "Credit", matching Line's side.
        Return je.Elements().Where(Function(l) l.Name.LocalName.StartsWith("Journal")).
            Select(Function(l) Line(l.Name.LocalName.Substring(7, l.Name.LocalName.Length - 11), l.<AccountRef>.<ListID>.Value,
                                    CDec(l.<Amount>.Value), l.<ClassRef>.<ListID>.Value)).OrderBy(Function(s) s).ToList
    End Function
#End Region

End Class

Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Treez2QBD.TreezToQBClassHelper

''' <summary>
''' File &gt; Delete Transactions behind the licence check, after the processing jobs have posted both sample stores into
''' the run's copy of the company file; and the GenerateProductMap dialog, which nothing opens, called as a caller would.
''' The window opens a store's file through Main.OpenQBFile on the default instance (My.Forms.Main). In the program that
''' is the main window; here it is a plain Main that the call creates and never shows, so its Load (the licence login)
''' never runs: OpenQBFile only sets that form's status label and the shared connection, which the window then uses.
''' </summary>
Public Class DeleteTransactionsTests

    Private Const Downtown As String = "Green Leaf Downtown"
    Private Const Uptown As String = "Green Leaf Uptown"
    Private Shared ReadOnly FirstDay As Date = #11/3/2026#
    Private Shared ReadOnly LastDay As Date = #11/5/2026#

#Region "Delete Transactions"
    ''' <summary>
    ''' Every kind ticked, Downtown, 11/03 through 11/05: what the program posted for the Downtown class in that range
    ''' goes (receipts, "Sales COGS", marked bills and vendor credits, "Treez EOD", "TreezInvAdj"), each deletion logged;
    ''' Uptown's (also a marked bill and credit with only item lines), 11/02's and a manual "Treez EOD" without a class
    ''' stay. Then the receipts job posts 11/03 again.
    ''' </summary>
    <Fact>
    Public Sub DeleteRemovesWhatTheStorePostedInTheRangeAndNothingElse()
        Using run As New Run()
            PostEveryJob(run)
            Dim manualID = PostManualEntry(run, "Treez EOD", FirstDay)
            ExpenseLinesToItemLines(run, "Uptown")
            Dim before = AllTransactions(run)
            Dim logStart = run.LogText().Length
            Dim fileShown As String = Nothing

            Dim shown = UseDeleteWindow(run, Sub(w)
                                                 SelectStore(w, Downtown)
                                                 fileShown = w.lblQBFileStatus.Text
                                                 w.dtStartDelete.Value = FirstDay
                                                 w.dtEndDelete.Checked = True
                                                 w.dtEndDelete.Value = LastDay
                                                 For Each kind In {w.cbSales, w.cbBills, w.cbVendorCredits, w.cbCashMovement, w.cbInvAdjust}
                                                     kind.Checked = True
                                                 Next
                                                 w.btnProcess.PerformClick()
                                             End Sub)

            Assert.Equal("SampleCompany.QBW", fileShown)
            Assert.Equal({"Processing is completed."}, shown)
            Dim after = AllTransactions(run).Select(Function(t) t.Element("TxnID").Value).ToList()
            Dim removed = before.Where(Function(t) Not after.Contains(t.Element("TxnID").Value)).ToList()
            Dim expected = before.Where(Function(t) PostedFor(t, "Downtown") AndAlso InRange(t)).ToList()
            Assert.Equal(expected.Select(AddressOf Describe), removed.Select(AddressOf Describe))
            Assert.Equal({"Bill", "JournalEntry Sales COGS", "JournalEntry Treez EOD", "JournalEntry TreezInvAdj", "SalesReceipt", "VendorCredit"},
                         removed.Select(AddressOf KindOf).Distinct().OrderBy(Function(k) k))
            Assert.Contains(manualID, after)
            Assert.Equal(removed.Count, Regex.Matches(run.LogText().Substring(logStart), " is deleted\.").Count)

            ' The day posts again: the receipts job with the day picked.
            run.SelectLocation(Downtown)
            run.Form.cbSelectDates.Checked = True
            run.Form.dtStartReceipts.Checked = True
            run.Form.dtStartReceipts.Value = FirstDay
            run.Form.dtEndReceipts.Checked = False
            run.Form.btnProcessReceipts.PerformClick()
            Dim reposted = run.Transactions("SalesReceipt").Where(Function(t) PostedFor(t, "Downtown") AndAlso CDate(t.Element("TxnDate").Value) = FirstDay)
            Assert.Single(reposted)
        End Using
    End Sub

    ''' <summary>A query that fails (the company file is gone) is shown and logged; nothing is said to be deleted.</summary>
    <Fact>
    Public Sub AFailedQueryIsShownAndLogged()
        Using run As New Run()
            run.OpenMain()
            Dim shown = UseDeleteWindow(run, Sub(w)
                                                 SelectStore(w, Downtown)
                                                 IO.File.Delete(run.CompanyFile)
                                                 w.cbBills.Checked = True
                                                 w.btnProcess.PerformClick()
                                             End Sub)

            Dim failure = "Exception error finding the Bills to delete, none is deleted." & vbLf & vbLf & "Could not open the specified QuickBooks company data file."
            Assert.Equal({failure, "Processing is completed."}, shown)
            Assert.Contains(failure, IO.File.ReadAllText(TreezToQBMethodHelper.logErrorFile))
        End Using
    End Sub

    ''' <summary>
    ''' With the company's books closed through 11/03 a start date on or before it moves to 11/04 with a warning; a later
    ''' one stands. Exit closes the connection the store's selection opened.
    ''' </summary>
    <Fact>
    Public Sub StartDateCannotGoBeforeTheClosingDateAndExitClosesTheFile()
        Using run As New Run()
            Dim company = XDocument.Load(run.CompanyFile)
            company.Root.Element("Company").Add(New XElement("ClosingDate", FirstDay.ToString("yyyy-MM-dd")))
            company.Save(run.CompanyFile)
            run.OpenMain()
            Dim starts As New List(Of Date)
            Dim connected As Boolean

            Dim shown = UseDeleteWindow(run, Sub(w)
                                                 SelectStore(w, Downtown)
                                                 connected = TreezToQBMethodHelper.qbconn.isValidQBConnection(TreezToQBMethodHelper.connInfo)
                                                 For Each day In {FirstDay, LastDay}
                                                     w.dtStartDelete.Value = day
                                                     starts.Add(w.dtStartDelete.Value.Date)
                                                 Next
                                                 w.btnExit.PerformClick()
                                             End Sub)

            Assert.Equal({FirstDay.AddDays(1), LastDay}, starts)
            Assert.Equal({"Start Date is in a closed period. Setting the date outside of the closed period date."}, shown)
            Assert.True(connected)
            Assert.False(TreezToQBMethodHelper.qbconn.isValidQBConnection(TreezToQBMethodHelper.connInfo))
        End Using
    End Sub
#End Region

#Region "GenerateProductMap"
    ''' <summary>
    ''' Uptown without a product map: every default category gets the store's inventory-asset and COGS accounts, or their
    ''' "Parent:CATEGORY" sub-account where the company file has one; the settings file holds the map; Downtown keeps its own.
    ''' </summary>
    <Fact>
    Public Sub GenerateProductMapBuildsTheMapOfAStoreWithNone()
        Using run As New Run(Sub(s) s.TreezEntitySettings(1).ProductXref = New List(Of ProductXref))
            run.OpenMain()
            Dim downtownMap = run.SavedStore(Downtown).ProductXref.Select(Function(p) p.TreezValue & p.QBInventoryAssetListID).ToList()

            Dim dialog As New GenerateProductMap
            dialog.LoadSettings()

            Dim map = run.SavedStore(Uptown).ProductXref
            Assert.Equal({"BEVERAGE", "CARTRIDGE", "CBD", "EDIBLE", "EXTRACT", "FLOWER", "MERCH", "MISC", "NON-INV", "PILL", "PLANT",
                          "PREPACK", "PREROLL", "TINCTURE", "TOPICAL"}, map.Select(Function(p) p.TreezValue))
            Dim subAccounts = {"FLOWER", "PREROLL", "CARTRIDGE", "EDIBLE", "MERCH"}
            For Each p In map
                Dim suffix = If(subAccounts.Contains(p.TreezValue), ":" & p.TreezValue, "")
                Assert.Equal(Run.ListID("Account", "Inventory Asset" & suffix), p.QBInventoryAssetListID)
                Assert.Equal(Run.ListID("Account", "Cost of Goods Sold" & suffix), p.QBCostOfGoodsSoldListID)
            Next
            Assert.Equal(downtownMap, run.SavedStore(Downtown).ProductXref.Select(Function(p) p.TreezValue & p.QBInventoryAssetListID))
            Assert.Equal(15, TreezToQBMethodHelper.appSettings.TreezEntitySettings.Single(Function(s) s.EntityName = Uptown).ProductXref.Count)
        End Using
    End Sub
#End Region

#Region "FileSelect"
    ''' <summary>
    ''' The file selection, which nothing opens, as a caller would open it: the folder picked in the browser lists its
    ''' company files; closing the window with its close box before Continue cancels the selection.
    ''' </summary>
    <Fact>
    Public Sub FileSelectClosedWithItsCloseBoxIsCancelled()
        Using run As New Run(), dialog As New FileSelect
            Global.Treez2QBD.My.MySettings.Default.LastBrowsedFolder = run.Folder
            Dim listed As New List(Of String)
            Run.AnswerDialogs(Sub()
                                  dialog.LoadSettings("Green Leaf Downtown")
                                  dialog.ShowDialog()
                              End Sub,
                              Sub(f)
                                  If f Is dialog Then
                                      listed.AddRange(dialog.lstFileList.Items.Cast(Of String))
                                      f.Close()
                                  Else
                                      f.DialogResult = DialogResult.OK
                                  End If
                              End Sub)

            Assert.Equal({run.CompanyFile}, listed)
            Assert.True(dialog.isCancelled)
            Assert.Equal("", dialog.SelectedFile)
        End Using
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>Both stores through 11/05, each job's button in turn, as a user runs them.</summary>
    Private Shared Sub PostEveryJob(run As Run)
        run.OpenMain()
        For Each store In {Downtown, Uptown}
            For Each job In {run.Form.btnProcessReceipts, run.Form.btnProcessBills, run.Form.btnProcessVendorCredits, run.Form.btnCashDrop, run.Form.btnInvAdjustment}
                run.SelectLocation(store)
                run.ProcessThrough(LastDay)
                job.PerformClick()
            Next
        Next
    End Sub

    ''' <summary>A journal entry someone keyed in QuickBooks: the ref number given, no class. Returns its TxnID.</summary>
    Private Shared Function PostManualEntry(run As Run, refNumber As String, day As Date) As String
        Dim conn As New QBSDKHelperV2.QBSDKHelper.QBConnection
        conn.Open(New QBSDKHelperV2.QBSDKHelper.QBConnectionInfo With {.QbApp = TreezToQBMethodHelper.QBApp, .QbFileAndPath = run.CompanyFile})
        Dim entry As New QBSDKHelperV2.QBSDKHelper.JournalEntry With {.TxnDate = day, .RefNumber = refNumber}
        For Each line In {({"Petty Cash", QBSDKHelperV2.QBSDKHelper.DebitCreditType.Debit}), ({"Checking", QBSDKHelperV2.QBSDKHelper.DebitCreditType.Credit})}
            Dim l As New QBSDKHelperV2.QBSDKHelper.QBDebitCredit With {.LineType = line(1), .Amount = 25D}
            l.AccountRef.ListID = Run.ListID("Account", line(0))
            entry.DebitCreditList.Add(l)
        Next
        Dim response As QBSDKHelperV2.QBSDKHelper.QBResponse = Nothing
        entry.Add(conn, response)
        conn.Close()
        Assert.True(response.isValidResponse)
        Return entry.TxnID
    End Function

    ''' <summary>Turns the expense lines of the class's first bill and vendor credit in the range into item lines.</summary>
    Private Shared Sub ExpenseLinesToItemLines(run As Run, className As String)
        Dim company = XDocument.Load(run.CompanyFile)
        For Each kind In {"BillRet", "VendorCreditRet"}
            Dim txn = company.Root.Element("Transactions").Elements(kind).First(Function(t) InRange(t) AndAlso PostedFor(t, className))
            For Each line In txn.Elements("ExpenseLineRet").ToList()
                line.Name = "ItemLineRet"
            Next
        Next
        company.Save(run.CompanyFile)
    End Sub

    ''' <summary>Every transaction in the run's company file, as its qbXML Ret element.</summary>
    Private Shared Function AllTransactions(run As Run) As List(Of XElement)
        Return XDocument.Load(run.CompanyFile).Root.Element("Transactions").Elements().ToList()
    End Function

    Private Shared Sub SelectStore(window As DeleteTransactions, name As String)
        For i = 0 To window.cmbSelectLocation.Items.Count - 1
            If CType(window.cmbSelectLocation.Items(i), TreezEntity).EntityName = name Then window.cmbSelectLocation.SelectedIndex = i
        Next
    End Sub

    ''' <summary>
    ''' What the window is to delete for a class: the store's receipts, its "Sales COGS", "Treez EOD" and "TreezInvAdj"
    ''' entries, and its bills and vendor credits marked by the processing jobs.
    ''' </summary>
    Private Shared Function PostedFor(txn As XElement, className As String) As Boolean
        Dim classes = txn.Descendants("ClassRef").Select(Function(c) c.Element("FullName").Value).ToList()
        Dim memo = If(txn.Element("Memo")?.Value, "")
        Select Case txn.Name.LocalName
            Case "SalesReceiptRet" : Return txn.Element("ClassRef")?.Element("FullName").Value = className
            Case "JournalEntryRet" : Return {"Sales COGS", "Treez EOD", "TreezInvAdj"}.Contains(txn.Element("RefNumber").Value) AndAlso classes.Contains(className)
            Case "BillRet" : Return memo.Contains("TreezVendorInvoice") AndAlso classes.Count > 0 AndAlso classes.All(Function(c) c = className)
            Case "VendorCreditRet" : Return memo.Contains("TreezVendorCredit") AndAlso classes.Count > 0 AndAlso classes.All(Function(c) c = className)
        End Select
        Return False
    End Function

    Private Shared Function InRange(txn As XElement) As Boolean
        Dim day = CDate(txn.Element("TxnDate").Value)
        Return day >= FirstDay AndAlso day <= LastDay
    End Function

    Private Shared Function KindOf(txn As XElement) As String
        Dim kind = txn.Name.LocalName.Replace("Ret", "")
        Return If(kind = "JournalEntry", kind & " " & txn.Element("RefNumber").Value, kind)
    End Function

    Private Shared Function Describe(txn As XElement) As String
        Return KindOf(txn) & " " & txn.Element("TxnDate").Value & " " & txn.Element("RefNumber")?.Value & " " & txn.Element("TxnID").Value
    End Function

    ''' <summary>
    ''' Clicks File &gt; Delete Transactions on the main window; once the (modal) window shows, runs use on it and clicks
    ''' Exit if it is still open. Each message box meanwhile is answered OK; their texts are returned.
    ''' </summary>
    Private Shared Function UseDeleteWindow(run As Run, use As Action(Of DeleteTransactions)) As List(Of String)
        Dim texts As New List(Of String)
        Dim window As DeleteTransactions = Nothing
        Dim failure As Exception = Nothing
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal AndAlso x.Visible).ToList()
                                           ' Mono's message box keeps its text in this field.
                                           Dim text = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                                           If text IsNot Nothing Then
                                               texts.Add(CStr(text.GetValue(f)))
                                               f.DialogResult = DialogResult.OK
                                           ElseIf window Is Nothing AndAlso TypeOf f Is DeleteTransactions Then
                                               window = CType(f, DeleteTransactions)
                                               window.BeginInvoke(Sub()
                                                                      Try
                                                                          use(window)
                                                                      Catch ex As Exception
                                                                          failure = ex
                                                                      End Try
                                                                      If window.Visible Then window.btnExit.PerformClick()
                                                                  End Sub)
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            Try
                run.Form.menuFileDeleteTransactions.PerformClick()
            Finally
                ' The plain Main the window opened files through (see the class summary).
                Global.Treez2QBD.My.MyProject.Forms.Main = Nothing
            End Try
        End Using
        If failure IsNot Nothing Then Throw New Exception("The Delete Transactions window failed: " & failure.Message, failure)
        Return texts
    End Function
#End Region

End Class

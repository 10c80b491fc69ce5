Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel
Imports Microsoft.VisualBasic.ApplicationServices
Imports Treez2QBD.TreezToQBClassHelper

''' <summary>
''' The program's start (refused at the licence check) and the main window as a user drives it behind the licence
''' check: the location list, Process Selected for a store and for "&lt;Process All&gt;", the dates, the summaries,
''' the menus.
''' </summary>
Public Class MainWindowTests

    Private Shared ReadOnly Day2 As Date = #11/2/2026#
    Private Shared ReadOnly Day3 As Date = #11/3/2026#
    ''' <summary>The categories of Process Selected in the order it runs them, as its log lines name them.</summary>
    Private Shared ReadOnly Kinds As String() = {"Sales Receipt", "Bills", "Vendor Credits", "Cash Movements", "Inventory Adjustments"}
    Private Shared ReadOnly Refusal As String = "Error Code: " & WebService.LicenceService.RefusalCode & "  Error Message: " & WebService.LicenceService.RefusalMessage

#Region "Start"
    ''' <summary>
    ''' Main_Load with stored credentials: the stand-in refuses the login, the refusal is logged with its code and
    ''' message and the form closes; the refusal's dialog shows, but not with the HIDE switch.
    ''' </summary>
    <Fact>
    Public Sub StartWithStoredCredentialsIsRefusedLoggedAndClosed()
        Using run As New Run()
            Dim settings = Global.Treez2QBD.My.MySettings.Default
            settings.SettingsVersion = GetType(Main).Assembly.GetName().Version.ToString
            settings.ZALROVIOUserName = "green.leaf"
            settings.ZALROVIOEncryptedPassword = ZALROVIOEncryption.Encryption.Encrypt("sample", TreezToQBMethodHelper.ApplicationEncryptKey)
            Try
                For Each args In New String()() {New String() {}, New String() {"HIDE"}}
                    CommandLine(args)
                    Dim form As New Main
                    Dim shown = Dialogs(Sub() form.Show())
                    Assert.True(form.IsDisposed OrElse Not form.Visible)
                    Assert.Equal(If(args.Length = 0, New String() {"Verification Error"}, New String() {}), shown)
                    Assert.Contains(Refusal, run.LogText())
                    form.Dispose()
                Next
            Finally
                CommandLine({})
                settings.ZALROVIOUserName = ""
                settings.ZALROVIOEncryptedPassword = ""
            End Try
        End Using
    End Sub
#End Region

#Region "Location list and menus"
    ''' <summary>
    ''' The list holds the stores the licence assigns (all of them with ALLENTITY), "&lt;Process All&gt;" only with two
    ''' or more; a store shows its last-processed dates and enables the buttons that have days to do; an incomplete
    ''' store is listed as such under "&lt;Process All&gt;".
    ''' </summary>
    <Fact>
    Public Sub LocationListFollowsTheLicenceAndTheStores()
        Using run As New Run(Sub(s)
                                 s.TreezEntitySettings(0).ReceiptLastProcessed = Date.Today.AddDays(-1)
                                 s.TreezEntitySettings(1).PartialEntityData = True
                             End Sub)
            TreezToQBMethodHelper.assignedEntityList.RemoveAt(1)
            Dim form = run.OpenMain()
            Assert.Equal({"<Select Entity>", "Green Leaf Downtown"}, Locations(form))
            run.SelectLocation("Green Leaf Downtown")
            Assert.Equal({Date.Today.AddDays(-1).ToShortDateString, #11/1/2026#.ToShortDateString}, {form.lblReceiptsProcessed.Text, form.lblBillsProcessed.Text})
            Assert.Equal({False, True}, {form.btnProcessReceipts.Enabled, form.btnProcessBills.Enabled})

            TreezToQBMethodHelper.allowAllEntity = True
            Run.CallPrivate(form, "ResetForm")
            Assert.Equal({"<Select Entity>", "<Process All>", "Green Leaf Downtown", "Green Leaf Uptown"}, Locations(form))
            run.SelectLocation("<Process All>")
            Assert.Equal({"Green Leaf Uptown"}, CType(Run.GetField(form, "incompleteSettings"), List(Of String)))
        End Using
    End Sub

    ''' <summary>
    ''' About shows the program's assembly details; Change User asks for the login again, the licence check refuses
    ''' it and the window closes.
    ''' </summary>
    <Fact>
    Public Sub AboutAndChangeUser()
        Using run As New Run()
            Dim form = run.OpenMain()
            Dim details As String() = Nothing
            Assert.Equal({"About Treez2QBD"}, Dialogs(Sub() form.HelpAboutMenuItem.PerformClick(),
                                                      Sub(d)
                                                          With CType(d, AboutBox1)
                                                              details = { .lblProductName.Text, .lblVersion.Text, .lblCompanyName.Text, .lblCopyright.Text}
                                                          End With
                                                      End Sub))
            Assert.Equal({"Treez2QBD", "Version " & GetType(Main).Assembly.GetName().Version.ToString, "QUARIDEX", "Copyright © QUARIDEX 2026"}, details)

            Try
                Assert.Equal({"Product Login"}, Dialogs(Sub() form.menuFileChangeUser.PerformClick(),
                                                        Sub(d)
                                                            With CType(d, ProductLogin)
                                                                .txtUserName.Text = "green.leaf"
                                                                .txtPassword.Text = "sample"
                                                                .btnOK.PerformClick()
                                                            End With
                                                        End Sub))
                Assert.True(form.IsDisposed OrElse Not form.Visible)
                Assert.Contains(Refusal, run.LogText())
            Finally
                Global.Treez2QBD.My.MySettings.Default.ZALROVIOUserName = ""
                Global.Treez2QBD.My.MySettings.Default.ZALROVIOEncryptedPassword = ""
                Global.Treez2QBD.My.MySettings.Default.Save()
            End Try
        End Using
    End Sub
#End Region

#Region "Process Selected"
    ''' <summary>
    ''' After Delete Transactions was opened and closed (the location list rebuilt), "&lt;Process All&gt;" runs the
    ''' ticked categories in order for each store through the process-through date; a category that throws is
    ''' reported by ProcessingError and the rest still run; the grids show the run's rows, the day's spreadsheets
    ''' get a sheet, and the completion message says there were issues.
    ''' </summary>
    <Fact>
    Public Sub ProcessAllAfterTheListIsRebuiltRunsEveryStore()
        Using run As New Run(Sub(s) s.TreezEntitySettings(1).BillLastProcessed = Date.MaxValue)
            Dim form = run.OpenMain()
            Assert.Equal({"Delete Transactions"}, Dialogs(Sub() form.menuFileDeleteTransactions.PerformClick()))
            Assert.Equal({"<Select Entity>", "<Process All>", "Green Leaf Downtown", "Green Leaf Uptown"}, Locations(form))

            run.SelectLocation("<Process All>")
            run.ProcessThrough(Day2)
            form.cbProcessSelected.Checked = True
            Run.SetField(form, "hideGUI", False)
            Assert.Equal({"Processing Error", "Processing Complete"}, Dialogs(Sub() form.btnProcessSelected.PerformClick()))

            Assert.Equal(Kinds.Select(Function(k) "101 " & k).Concat(Kinds.Select(Function(k) "202 " & k)), Started(run))
            Assert.Contains("Error processing Bills Message: ", run.LogText())
            For Each store In {"Green Leaf Downtown", "Green Leaf Uptown"}
                Dim saved = run.SavedStore(store)
                Assert.Equal({Day2, Day2, Day2}, {saved.ReceiptLastProcessed, saved.DropLastProcessed, saved.InvAdjustLastProcessed})
            Next
            Assert.Equal({"Downtown 2026-11-02", "Uptown 2026-11-02"}, run.Transactions("SalesReceipt").Select(Function(x) x.Element("ClassRef").Element("FullName").Value & " " & x.Element("TxnDate").Value).OrderBy(Function(x) x))

            Dim summary = CType(Run.GetField(form, "summaryList"), CommonClass.SummaryList)
            Assert.Equal(1, CType(Run.GetField(form, "summaryErrorList"), CommonClass.SummaryList).ItemList.Count)
            Assert.True(form.dgvSummary.Visible And form.dgvSummaryError.Visible)
            Assert.Equal({summary.ItemList.Count, 1}, {form.dgvSummary.Rows.Count, form.dgvSummaryError.Rows.Count})
            Assert.Equal(summary.ItemList.Count, SheetRows("Processing").Count)
            Assert.Equal("Error processing Bills. See logs for more information.", SheetRows("Processing Error").Single().Last())
        End Using
    End Sub

    ''' <summary>
    ''' "Select dates" runs the picked days only (start and end, or the start alone) and leaves the last-processed
    ''' dates as they were. Choosing another store unticks "Select dates": its run saves each category's date.
    ''' </summary>
    <Fact>
    Public Sub SelectedDatesLimitTheRunAndKeepTheLastProcessedDates()
        Using run As New Run()
            Dim form = run.OpenMain()
            run.SelectLocation("Green Leaf Downtown")
            form.cbSelectDates.Checked = True
            form.dtStartReceipts.Checked = True
            form.dtStartReceipts.Value = Day3
            form.dtEndReceipts.Checked = True
            form.dtEndReceipts.Value = #11/5/2026#
            form.dtStartCashDrop.Checked = True
            form.dtStartCashDrop.Value = Day3
            form.cbProcessReceipts.Checked = True
            form.cbCashDrop.Checked = True
            form.btnProcessSelected.PerformClick()

            Assert.Equal({"2026-11-03", "2026-11-05"}, run.Transactions("SalesReceipt").Select(Function(x) x.Element("TxnDate").Value).OrderBy(Function(x) x))
            Assert.Equal({"2026-11-03"}, run.Transactions("JournalEntry").Where(Function(x) x.Element("RefNumber")?.Value = "Treez EOD").Select(Function(x) x.Element("TxnDate").Value))
            Dim saved = run.SavedStore("Green Leaf Downtown")
            Assert.Equal({#11/1/2026#, #11/1/2026#}, {saved.ReceiptLastProcessed, saved.DropLastProcessed})

            For Each picker In {form.dtStartBills, form.dtStartVendorCredits, form.dtStartInvAdjustment}
                picker.Checked = True
            Next
            run.SelectLocation("Green Leaf Uptown")
            run.ProcessThrough(Day2)
            For Each box In {form.cbProcessReceipts, form.cbProcessBills, form.cbProcessVendorCredits, form.cbCashDrop, form.cbInvAdjustment}
                box.Checked = True
            Next
            form.btnProcessSelected.PerformClick()
            saved = run.SavedStore("Green Leaf Uptown")
            Assert.Equal({Day2, Day2, Day2, Day2, Day2}, {saved.ReceiptLastProcessed, saved.BillLastProcessed, saved.BillCreditLastProcessed, saved.DropLastProcessed, saved.InvAdjustLastProcessed})
        End Using
    End Sub

    ''' <summary>
    ''' A store's Exclude* flags hide its categories when it is picked, and skip them under "&lt;Process All&gt;"
    ''' though their boxes are ticked.
    ''' </summary>
    <Fact>
    Public Sub ExclusionFlagsSkipTheirCategories()
        Using run As New Run(Sub(s)
                                 With s.TreezEntitySettings(1)
                                     .ExcludeBillProcessing = True
                                     .ExcludeCashMovementProcessing = True
                                     .ExcludeInvAdjustProcessing = True
                                 End With
                             End Sub)
            Dim form = run.OpenMain()
            run.SelectLocation("Green Leaf Uptown")
            Assert.Equal({True, False, False, False, False}, {form.cbProcessReceipts, form.cbProcessBills, form.cbProcessVendorCredits, form.cbCashDrop, form.cbInvAdjustment}.Select(Function(c) c.Visible))
            Assert.Equal({True, False, False, False, False}, {form.btnProcessReceipts, form.btnProcessBills, form.btnProcessVendorCredits, form.btnCashDrop, form.btnInvAdjustment}.Select(Function(b) b.Enabled))

            run.SelectLocation("<Process All>")
            run.ProcessThrough(Day2)
            form.cbProcessSelected.Checked = True
            form.btnProcessSelected.PerformClick()
            Assert.Equal(Kinds.Select(Function(k) "101 " & k).Concat({"202 Sales Receipt"}), Started(run))
        End Using
    End Sub

    ''' <summary>
    ''' A store whose company file does not open is reported, from a category's own button and from Process Selected,
    ''' and "&lt;Process All&gt;" goes on with the next store; the summaries show and the cursor comes back.
    ''' </summary>
    <Fact>
    Public Sub ACompanyFileThatDoesNotOpenIsReportedAndTheNextStoreRuns()
        Using run As New Run(Sub(s) s.TreezEntitySettings(0).QBFullFileName = Path.Combine(Path.GetTempPath(), "Missing.QBW"))
            Dim form = run.OpenMain()
            For Each click In {(form.btnProcessReceipts, Day2), (form.btnProcessSelected, Day3)}
                run.SelectLocation("<Process All>")
                run.ProcessThrough(click.Item2)
                form.cbProcessReceipts.Checked = True
                click.Item1.PerformClick()
                Assert.Equal(click.Item2, run.SavedStore("Green Leaf Uptown").ReceiptLastProcessed)
                Assert.Equal({"Green Leaf Downtown"}, form.dgvSummaryError.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)))
                Assert.False(form.UseWaitCursor)
            Next
        End Using
    End Sub
#End Region

#Region "Common methods"
    <Fact>
    Public Sub ParseCSVRecDropsTheQuotesAroundAField()
        Assert.Equal({"Green Leaf, Downtown", "101", "Downtown"}, ParseCSVRec("""Green Leaf, Downtown"",101,""Downtown"""))
    End Sub
#End Region

#Region "Helpers"
    Private Shared Function Locations(form As Main) As IEnumerable(Of String)
        Return form.cmbSelectLocation.Items.Cast(Of TreezEntity).Select(Function(x) x.EntityName).ToList()
    End Function

    ''' <summary>"storeId category" of each "-- ... Processing is started for Treez Store ... --" log line, in order.</summary>
    Private Shared Function Started(run As Run) As IEnumerable(Of String)
        Return Regex.Matches(run.LogText(), "-- (.+) Processing is started for Treez Store (\d+) --").Cast(Of Match).
            Select(Function(m) m.Groups(2).Value & " " & m.Groups(1).Value).ToList()
    End Function

    ''' <summary>The grid rows (row 3 on) of the single sheet of today's "&lt;kind&gt; yyyyMMdd.xlsx", as cell texts.</summary>
    Private Shared Function SheetRows(kind As String) As List(Of List(Of String))
        Using book As New XLWorkbook(Path.Combine(TreezToQBMethodHelper.logFolder, kind & " " & Date.Now.ToString("yyyyMMdd") & ".xlsx"))
            Return book.Worksheets.Single().RowsUsed().Where(Function(r) r.RowNumber > 2 AndAlso r.Cell(1).GetString() <> "End of processing").
                Select(Function(r) r.CellsUsed().Select(Function(c) c.GetString()).ToList()).ToList()
        End Using
    End Function

    ''' <summary>Sets the application's command line, which Main_Load reads as My.Application.CommandLineArgs.</summary>
    Private Shared Sub CommandLine(args As String())
        GetType(ConsoleApplicationBase).GetProperty("InternalCommandLine", BindingFlags.Instance Or BindingFlags.NonPublic).
            SetValue(Global.Treez2QBD.My.MyProject.Application, New ReadOnlyCollection(Of String)(args))
    End Sub

    ''' <summary>
    ''' Runs an action while a timer answers each modal dialog it opens: answer (if given) acts on it, then a dialog
    ''' still open is closed. Returns the dialogs' titles in the order they showed.
    ''' </summary>
    Private Shared Function Dialogs(action As Action, Optional answer As Action(Of Form) = Nothing) As List(Of String)
        Dim titles As New List(Of String)
        Dim seen As New HashSet(Of Form)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each dialog In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal AndAlso f.Visible AndAlso Not seen.Contains(f)).ToList()
                                           seen.Add(dialog)
                                           titles.Add(dialog.Text)
                                           If answer IsNot Nothing Then answer(dialog)
                                           If dialog.Visible AndAlso dialog.DialogResult = DialogResult.None Then dialog.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return titles
    End Function
#End Region

End Class

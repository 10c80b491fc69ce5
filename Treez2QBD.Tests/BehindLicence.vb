Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Principal
Imports System.Threading
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq
Imports Treez2QBD.TreezToQBClassHelper

' The program keeps its state in module globals and forms: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The main window as the tests open it: behind the licence check. The stand-in licence service always refuses,
''' so the Load event (Main_Load and its login) is not raised; <see cref="Run.OpenMain"/> does what Main_Load does
''' after a successful login.
''' </summary>
Friend Class MainBehindLicence
    Inherits Main

    ''' <summary>
    ''' Main_Load is wired to the Load event. Form.OnLoad is what raises Load, and this override
    ''' never calls MyBase.OnLoad, so Show runs no Load handler at all. Whatever Main_Load would set
    ''' has to be set by Run.OpenMain instead, or it stays unset.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
    End Sub
End Class

''' <summary>
''' One test's world: the web-service stand-in on 127.0.0.1, a data folder holding the settings file of the two
''' sample stores, and a copy of the sample company file that the QuickBooks stand-in posts into.
''' </summary>
Friend Class Run
    Implements IDisposable

    ''' <summary>
    ''' Every Run shares this listener. Only the first constructor starts it, later runs reuse it,
    ''' and Dispose leaves it open.
    ''' </summary>
    Private Shared service As HttpListener
    ''' <summary>
    ''' This is the shared listener's base address. Each constructor copies it back into
    ''' webServiceDomain, which undoes an earlier run's ServeChangedData redirect.
    ''' </summary>
    Public Shared ServiceUrl As String
    ''' <summary>
    ''' Only ServeChangedData sets this, and Dispose closes it.
    ''' </summary>
    Private ownService As HttpListener

    ''' <summary>
    ''' Each run gets its own temp folder, and Dispose does not delete it. The program's
    ''' CommonDataFolder is also pointed here, so its settings, logs and files of one run never meet
    ''' another's.
    ''' </summary>
    Public ReadOnly Folder As String
    Public ReadOnly CompanyFile As String
    Public ReadOnly Settings As AppSettings
    ''' <summary>
    ''' OpenMain sets this, and Dispose disposes it when it was set.
    ''' </summary>
    Public Form As MainBehindLicence

    ''' <summary>Sets up the run; configure may change the sample settings before they are saved.</summary>
    Public Sub New(Optional configure As Action(Of AppSettings) = Nothing)
        ' Only the first Run finds the shared listener missing; every later one skips the start.
        If service Is Nothing Then
            Dim port = FreePort()
            ' This listener serves the sample data shipped under Data beside the test assembly,
            ' the same for all runs.
            service = WebService.Program.Start(port, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data"))
            ServiceUrl = "http://127.0.0.1:" & port
        End If

        ' A "N" GUID is 32 hex digits with no hyphens, so each run's folder is new and empty.
        Folder = Path.Combine(Path.GetTempPath(), "Treez2QBD.Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        CompanyFile = Path.Combine(Folder, "SampleCompany.QBW")
        ' File.Copy throws when the target exists, which the fresh folder rules out. Postings go
        ' into this copy, so the shipped sample that ListID reads stays unchanged.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample", "SampleCompany.QBW"), CompanyFile)

        ' What the application's start-up and a successful login set.
        Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity(Environment.UserDomainName & "\" & Environment.UserName), Nothing)
        ' This resets to the shared address, even when the previous run redirected it to its own
        ' service.
        TreezToQBMethodHelper.webServiceDomain = ServiceUrl
        ' Only the fields set here carry values: code 0, customer 1 and a five-file licence,
        ' matching maxDatabaseLicense below.
        TreezToQBMethodHelper.zalrovioLogin = New APIHelper.CheckinClass.ZALROVIOLoginResponse With {.Code = 0, .CustomerId = 1, .MaxDatabaseLicense = 5}
        TreezToQBMethodHelper.maxDatabaseLicense = 5
        TreezToQBMethodHelper.allowAllEntity = False
        ' Both entity IDs (101, 202) and names match the stores SampleSettings builds, so both
        ' stores count as assigned.
        TreezToQBMethodHelper.assignedEntityList = New List(Of APIHelper.CheckinClass.AssignedEntity) From {
            New APIHelper.CheckinClass.AssignedEntity With {.EntityName = "Green Leaf Downtown", .Entity = "101", .StoreID = 101},
            New APIHelper.CheckinClass.AssignedEntity With {.EntityName = "Green Leaf Uptown", .Entity = "202", .StoreID = 202}}
        ' This is set before EstablishFoldersAndFiles is called.
        Global.Treez2QBD.My.MySettings.Default.CommonDataFolder = Folder
        TreezToQBMethodHelper.EstablishFoldersAndFiles()

        Settings = SampleSettings(CompanyFile)
        ' configure runs after the sample is built and before the save, so its changes are what
        ' the program reads back from the file.
        If configure IsNot Nothing Then configure(Settings)
        ' The file name is the program's QBApp plus ".XML" inside Folder. OpenMain and SavedStore
        ' both read it back through New AppSettings(Folder).
        Settings.Save(Path.Combine(Folder, TreezToQBMethodHelper.QBApp & ".XML"))
    End Sub

    ''' <summary>A 127.0.0.1 port free at the moment, for a web-service stand-in.</summary>
    Public Shared Function FreePort() As Integer
        ' Port 0 lets the operating system pick an unused loopback port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        ' The probe is stopped so the web service can bind the same port. Another process could
        ' still take it in between.
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Serves this run a copy of the Treez sample data of the store, changed by change, through a web-service stand-in
    ''' of its own; returns the copy's file.
    ''' </summary>
    Public Function ServeChangedData(storeId As Integer, change As Action(Of JObject)) As String
        ' The copy keeps the layout Data\Treez\store<id>.json. That way the new service, rooted at
        ' Folder\Data, finds it at the same relative path the shared one uses. Store 101, for
        ' example, becomes Folder\Data\Treez\store101.json.
        Dim file = Path.Combine(Folder, "Data", "Treez", "store" & storeId & ".json")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        ' The shipped file is read on each call, and change edits the parsed JObject in place
        ' before it is written out.
        Dim data = JObject.Parse(IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Treez", "store" & storeId & ".json")))
        change(data)
        IO.File.WriteAllText(file, data.ToString())
        Dim port = FreePort()
        ownService = WebService.Program.Start(port, Path.Combine(Folder, "Data"))
        ' From here on the program talks to this run's own service, until the next Run constructor
        ' resets the address.
        TreezToQBMethodHelper.webServiceDomain = "http://127.0.0.1:" & port
        Return file
    End Function

    ''' <summary>Opens the main window and does what Main_Load does after the login, with HIDE on.</summary>
    Public Function OpenMain() As MainBehindLicence
        Form = New MainBehindLicence
        ' Main_Load would set these private fields; they are set by name through reflection
        ' because they are not public.
        SetField(Form, "hideGUI", True)
        SetField(Form, "errorList", New List(Of CommonClass.ErrorItem))
        SetField(Form, "SelectedTreezLocation", "")
        ' An empty path means no company file counts as active when the form opens.
        TreezToQBMethodHelper.ActiveQBFileAndPath = ""
        ' This loads the settings file the constructor saved, including any configure changes.
        TreezToQBMethodHelper.appSettings = New AppSettings(Folder)
        TreezToQBMethodHelper.connInfo = New QBSDKHelperV2.QBSDKHelper.QBConnectionInfo With {
            .QbApp = TreezToQBMethodHelper.QBApp, .UseCurrentOpenQBFile = TreezToQBMethodHelper.useCurrentOpenQBFile}
        TreezToQBMethodHelper.TreezAdultMedicalGroupByList = New List(Of String) From {"Class", "Item"}
        TreezToQBMethodHelper.TreezAdultMedicalTypesList = New List(Of String) From {"Adult Use", "Medical 3rd Party", "Medical Use"}
        ' Show raises OnLoad, which does nothing here, so the form is shown without the login.
        ' ResetForm is then called directly.
        Form.Show()
        CallPrivate(Form, "ResetForm")
        Return Form
    End Function

    ''' <summary>Picks a store (or "&lt;Process All&gt;") in the location list.</summary>
    Public Sub SelectLocation(name As String)
        For i = 0 To Form.cmbSelectLocation.Items.Count - 1
            ' Each list item is cast to TreezEntity, so an item of any other type makes this
            ' throw. Setting SelectedIndex raises the combo box's SelectedIndexChanged handlers.
            If CType(Form.cmbSelectLocation.Items(i), TreezEntity).EntityName = name Then
                Form.cmbSelectLocation.SelectedIndex = i
                Return
            End If
        Next
        ' A name not in the list fails the test outright instead of leaving the previous selection
        ' in place.
        Throw New ArgumentException("Not in the location list: " & name)
    End Sub

    ''' <summary>Limits the automatic run to the days through the date (the process-through picker).</summary>
    Public Sub ProcessThrough(day As Date)
        ' The picker is made visible before its value is set.
        Form.dtProcessThruDate.Visible = True
        Form.dtProcessThruDate.Value = day
    End Sub

    ''' <summary>The settings file as the program saved it.</summary>
    Public Function SavedStore(name As String) As TreezEntity
        ' This rereads the file from disk, so it shows what the program saved, not the Settings
        ' object. Find returns Nothing when no store has that name.
        Return New AppSettings(Folder).TreezEntitySettings.Find(Function(x) x.EntityName = name)
    End Function

    ''' <summary>The company file's transactions of one kind (SalesReceipt, Bill, JournalEntry, ...) as their qbXML Ret elements.</summary>
    Public Function Transactions(kind As String) As List(Of XElement)
        ' The company file is read as XML. For kind "Bill" the result is every BillRet element
        ' under Transactions.
        Return XDocument.Load(CompanyFile).Root.Element("Transactions").Elements(kind & "Ret").ToList()
    End Function

    Public Function LogText() As String
        Return File.ReadAllText(TreezToQBMethodHelper.logFile)
    End Function

    ''' <summary>
    ''' Order: the form goes first, then the program's QuickBooks connection, then this run's own
    ''' service. The shared service stays up for the next run.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then Form.Dispose()
        If TreezToQBMethodHelper.qbconn IsNot Nothing Then TreezToQBMethodHelper.qbconn.Close()
        If ownService IsNot Nothing Then ownService.Close()
        ' Clearing the active file keeps the next run from starting with this run's company file
        ' marked active.
        TreezToQBMethodHelper.ActiveQBFileAndPath = ""
    End Sub

#Region "Sample settings"
    ''' <summary>The ListID of a list element of the sample company file, by kind and full name.</summary>
    Public Shared Function ListID(kind As String, fullName As String) As String
        ' A Static local in a Shared function is loaded once and then kept for all later calls. It
        ' reads the shipped sample, so its IDs are the same ones every run's copy starts with.
        Static lists As XElement = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample", "SampleCompany.QBW")).Root.Element("Lists")
        ' The full name is Parent, a colon, then Name when a Parent attribute exists, and Name
        ' alone otherwise. Name "FLOWER" under Parent "Cost of Goods Sold" gives "Cost of Goods
        ' Sold:FLOWER". Single throws when no element, or more than one, matches.
        Return lists.Elements(kind).Single(Function(x) If(x.@Parent Is Nothing, "", x.@Parent & ":") & x.@Name = fullName).@ListID
    End Function

    ''' <summary>The settings of the two sample stores, mapped onto the sample company file.</summary>
    Public Shared Function SampleSettings(companyFile As String) As AppSettings
        Dim settings As New AppSettings With {.LogFileRetention = 30}
        ' One active company file; both stores point at it.
        settings.QBFileInfoList.Add(New QBFileInfo With {.Id = Guid.NewGuid(), .QBCompanyname = "Green Leaf Cannabis Co.", .QBPathOrRealm = companyFile, .Active = True})
        settings.TreezEntitySettings.Add(SampleStore("Green Leaf Downtown", 101, "Downtown", companyFile))
        settings.TreezEntitySettings.Add(SampleStore("Green Leaf Uptown", 202, "Uptown", companyFile))
        Return settings
    End Function

    Private Shared Function SampleStore(name As String, storeId As Long, className As String, companyFile As String) As TreezEntity
        ' Every last-processed date uses this one value, so all processing kinds start from the
        ' same day.
        Dim lastProcessed As Date = #11/1/2026#
        ' These are shorthand lookups for the Account and ItemOtherCharge lists.
        Dim account = Function(fullName As String) ListID("Account", fullName)
        Dim otherCharge = Function(fullName As String) ListID("ItemOtherCharge", fullName)
        ' Both excise items map to the same "Excise Tax" charge. An empty QBBillOverrideAccountID
        ' sets no override account.
        Dim store As New TreezEntity With {
            .Id = Guid.NewGuid(), .EntityName = name, .EntityType = "Retail", .PartialEntityData = False, .ProcessBuffer = 0, .TreezAPIStoreID = storeId,
            .QBFullFileName = companyFile, .QBClassID = ListID("Class", className), .ExciseInCOGS = False,
            .QBReceiptCustomerItemID = ListID("Customer", "Treez Sales"), .QBDepositToAccountID = account("Undeposited Funds"),
            .QBSubtotalItemID = ListID("ItemSubtotal", "Subtotal"), .QBPointsItemID = otherCharge("Rewards"),
            .QBNonInvFeesItemID = otherCharge("Card Fees"), .QBExciseALTaxItemID = otherCharge("Excise Tax"),
            .QBExciseNotALTaxItemID = otherCharge("Excise Tax"), .QBSalesTaxItemID = otherCharge("State Sales Tax"),
            .QBTotalSalesOffsetItemID = otherCharge("Over Short"), .ShowDiscount = True, .QBDiscountItemID = ListID("ItemDiscount", "Discount"),
            .ShowReturn = True, .QBReturnItemID = otherCharge("Returns"), .QBTipItemID = otherCharge("Tips"),
            .BreakoutAdultMedical = True, .GroupAdultMedicalBy = "Class", .GroupMedicalThirdPartyBy = "Medical 3rd Party",
            .ReceiptLastProcessed = lastProcessed,
            .QBBillAPAccountID = account("Accounts Payable"), .QBBillExciseCOGSAccountID = account("Excise Tax COGS"),
            .QBBillOverrideAccountID = "", .QBBillNonProductOffsetAccountID = account("Non-Product Offset"),
            .BillTreezPORefNum = True, .BillReducedFilter = False, .BillUseVendorMap = False, .VendorCreditReducedFilter = False,
            .BillLastProcessed = lastProcessed, .BillCreditLastProcessed = lastProcessed,
            .QBDropClearingAccountID = account("Cash Drop Clearing"), .CashDropSummary = False, .DropLastProcessed = lastProcessed,
            .AllowAutomatedProcess = True,
            .QBInvAdjustInvAssetAccountID = account("Inventory Asset"), .QBInvAdjustCOGSAccountID = account("Cost of Goods Sold"),
            .QBInvAdjustExciseTaxAdjustAccountID = account("Excise Adjustment"), .InvAdjustLastProcessed = lastProcessed,
            .ExcludeBillProcessing = False, .ExcludeCashMovementProcessing = False, .ExcludeInvAdjustProcessing = False}

        store.ProductXref = New List(Of ProductXref)
        ' Each pair is a Treez category and the name of its non-inventory item.
        For Each pair In {({"FLOWER", "Flower"}), ({"PREROLL", "Pre-Roll"}), ({"CARTRIDGE", "Cartridge"}), ({"EDIBLE", "Edible"}), ({"MERCH", "Merch"})}
            ' One COGS sub-account fills all four COGS fields, so adult, medical and third-party
            ' sales of a category post to the same account.
            Dim cogs = account("Cost of Goods Sold:" & pair(0))
            store.ProductXref.Add(New ProductXref With {.TreezValue = pair(0), .QBItemListID = ListID("ItemNonInventory", pair(1)),
                .QBInventoryAssetListID = account("Inventory Asset:" & pair(0)), .QBCostOfGoodsSoldListID = cogs,
                .QBCOGSAdultListID = cogs, .QBCOGSMedicalListID = cogs, .QBCOGS3rdPartyListID = cogs})
        Next

        store.PaymentItemXref = New List(Of PaymentXref)
        ' All four payment types share one offset item and one processor-fee item. FeeAmount is
        ' left unset and the deposit cutoff is "17:00".
        For Each pair In {({"CASH", "Cash Payment"}), ({"DEBIT", "Debit Payment"}), ({"CREDIT", "Credit Payment"}), ({"ACH", "ACH Payment"})}
            store.PaymentItemXref.Add(New PaymentXref With {.TreezValue = pair(0), .QBPaymentItemListID = ListID("ItemPayment", pair(1)),
                .QBPaymentOffsetListID = otherCharge("Over Short"), .FeeAmount = Nothing, .QBProcessorFeeItemListID = otherCharge("Processor Fees"),
                .DepositCutoff = "17:00", .SeparateFeesDeposit = False})
        Next

        ' The rates are 6.25, 1.5 and 15; only the excise entry is flagged IsALExciseTax.
        store.TaxItemXref = New List(Of TreezXref) From {
            New TreezXref With {.TreezValue = "State Sales Tax", .TreezRate = 6.25D, .QBListID = otherCharge("State Sales Tax"), .IsALExciseTax = False},
            New TreezXref With {.TreezValue = "City Tax", .TreezRate = 1.5D, .QBListID = otherCharge("City Tax"), .IsALExciseTax = False},
            New TreezXref With {.TreezValue = "Excise Tax", .TreezRate = 15D, .QBListID = otherCharge("Excise Tax"), .IsALExciseTax = True}}

        ' Register 1 and Register 2 deliberately share Cash on Hand.
        store.CashDropXref = New List(Of TreezXref) From {
            New TreezXref With {.TreezValue = "Register 1", .QBListID = account("Cash on Hand")},
            New TreezXref With {.TreezValue = "Register 2", .QBListID = account("Cash on Hand")},
            New TreezXref With {.TreezValue = "Safe", .QBListID = account("Safe")},
            New TreezXref With {.TreezValue = "Bank Deposit", .QBListID = account("Checking")},
            New TreezXref With {.TreezValue = "Petty Cash", .QBListID = account("Petty Cash")},
            New TreezXref With {.TreezValue = "Armored Car", .QBListID = account("Armored Car Clearing")}}

        ' AUDIT and RECOUNT post to the same adjustments account.
        store.InvAdjustXref = New List(Of TreezXref) From {
            New TreezXref With {.TreezValue = "DAMAGED", .QBListID = account("Inventory Shrinkage")},
            New TreezXref With {.TreezValue = "AUDIT", .QBListID = account("Inventory Adjustments")},
            New TreezXref With {.TreezValue = "SAMPLE", .QBListID = account("Samples Expense")},
            New TreezXref With {.TreezValue = "RECOUNT", .QBListID = account("Inventory Adjustments")}}

        store.VendorXref = New List(Of TreezXref) From {
            New TreezXref With {.TreezValue = "Emerald Farms", .QBListID = ListID("Vendor", "Emerald Farms")},
            New TreezXref With {.TreezValue = "Sunrise Distribution", .QBListID = ListID("Vendor", "Sunrise Distribution")}}
        Return store
    End Function
#End Region

    ''' <summary>Runs show; each modal window that opens meanwhile is handed to answer once.</summary>
    Public Shared Sub AnswerDialogs(show As Action, answer As Action(Of Form))
        ' Each form is recorded before answer runs, so a dialog that stays open across ticks, or
        ' that answer keeps open, is answered only once.
        Dim answered As New List(Of Form)
        ' A Windows Forms timer ticks on the UI thread through the message loop. The loop that
        ' ShowDialog runs inside show keeps it ticking while show blocks.
        Using timer As New System.Windows.Forms.Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       ' ToList takes a snapshot first, because answer may close
                                       ' forms or open new ones and so change OpenForms.
                                       For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal AndAlso x.Visible AndAlso Not answered.Contains(x)).ToList()
                                           answered.Add(f)
                                           answer(f)
                                       Next
                                   End Sub
            timer.Start()
            ' When show returns, Using disposes the timer and the ticks stop. If no modal window
            ' appeared, answer is never called.
            show()
        End Using
    End Sub

#Region "Private members of the forms"
    Public Shared Sub SetField(target As Object, name As String, value As Object)
        ' FindField looks through the base types, which reaches Main's private fields from a
        ' MainBehindLicence.
        FindField(target.GetType(), name).SetValue(target, value)
    End Sub

    Public Shared Function GetField(target As Object, name As String) As Object
        Return FindField(target.GetType(), name).GetValue(target)
    End Function

    Public Shared Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Dim t = target.GetType()
        While t IsNot Nothing
            ' With DeclaredOnly, each level is searched on its own. A private member of a base
            ' class is invisible from a derived Type, so the loop climbs BaseType until it finds
            ' the name. Overloads of the name at one level make GetMethod throw
            ' AmbiguousMatchException.
            Dim m = t.GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
            ' The nearest declaration wins. Any exception inside the method reaches the caller
            ' wrapped in TargetInvocationException.
            If m IsNot Nothing Then Return m.Invoke(target, args)
            t = t.BaseType
        End While
        Throw New MissingMethodException(name)
    End Function

    Private Shared Function FindField(t As Type, name As String) As FieldInfo
        While t IsNot Nothing
            ' Fields are found the same way as methods: the first match climbing from the runtime
            ' type, with MissingFieldException when no level declares the name.
            Dim f = t.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
            If f IsNot Nothing Then Return f
            t = t.BaseType
        End While
        Throw New MissingFieldException(name)
    End Function
#End Region

End Class

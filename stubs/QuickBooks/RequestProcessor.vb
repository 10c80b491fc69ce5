' STAND-IN, not QuickBooks: this is not QuickBooks Desktop nor Intuit's qbXML request processor. It is a plain
' stand-in with the same ProgId that answers standard qbXML (13.0 style) against a company file that is an XML
' file of its own (CompanyFile.vb describes it; Sample/SampleCompany.QBW is the sample, copied to the build
' output's Sample folder).
'
' Usage
' - CreateObject("QBXMLRP2.RequestProcessor") finds this class under Mono when QBXMLRP2.dll lies in the program's
'   folder; nothing needs to reference it. Then, as with QuickBooks: OpenConnection2(appID, appName, connType),
'   BeginSession(file, openMode) -> ticket, ProcessRequest(ticket, qbXML) -> qbXML, GetCurrentCompanyFileName(ticket),
'   EndSession(ticket), CloseConnection().
' - BeginSession(path) opens the company file at that path. A path with backslashes that does not exist as given
'   is also tried with '\' read as '/'.
' - BeginSession("") opens "the file QuickBooks has open": the file named by the environment variable
'   QBXMLRP2_OPEN_FILE (read at each BeginSession; give a full path). Unset or empty means QuickBooks is not running.
' - Failures to reach QuickBooks or the file throw a COMException (the texts the program looks for are the SDK's;
'   the last two are this stand-in's own wording):
'     BeginSession("") and QBXMLRP2_OPEN_FILE unset   -> "Could not start QuickBooks."
'     BeginSession("") and that file missing         -> "If the QuickBooks company data file is not open, a call to
'                                                        the "BeginSession" method must include the name of the data file."
'     BeginSession(path) and no such company file    -> "Could not open the specified QuickBooks company data file."
'     ProcessRequest with text that is not qbXML     -> "QuickBooks found an error when parsing the provided XML text stream."
'     BeginSession before OpenConnection2            -> "Could not access QuickBooks. OpenConnection has not been called."
'     ProcessRequest etc. without a session (ticket) -> "The ticket parameter is invalid. No session has been begun."
'   Everything else comes back in each *Rs as statusCode/statusSeverity/statusMessage, as QuickBooks answers.
' - The file is read at each ProcessRequest and written after each add or delete.
'
' Requests answered (RequestProcessor.2.vb to .4.vb): AccountQueryRq, ClassQueryRq, CustomerQueryRq, VendorQueryRq,
' ItemQueryRq, ItemNonInventoryQueryRq, ItemOtherChargeQueryRq, ItemPaymentQueryRq, ItemSubtotalQueryRq,
' ItemDiscountQueryRq, VendorAddRq; SalesReceipt, CreditMemo, Bill, VendorCredit and JournalEntry QueryRq/AddRq;
' TxnDelRq; CompanyQueryRq, HostQueryRq, PreferencesQueryRq.

''' <summary>
''' QuickBooks Desktop's qbXML request processor, as the QBXMLRP2 COM object presents it, answering from an XML
''' company file.
''' </summary>
<ProgId("QBXMLRP2.RequestProcessor")>
<ComVisible(True)>
Public Class RequestProcessor

    ''' <summary>The environment variable naming "the file QuickBooks has open".</summary>
    Public Const OpenFileVariable As String = "QBXMLRP2_OPEN_FILE"

    Private _connected As Boolean
    Private _ticket As String
    ''' <summary>The company file as found on disk.</summary>
    Private _filePath As String
    ''' <summary>The company file's name as QuickBooks reports it (as it was given).</summary>
    Private _fileName As String

#Region " Connection and session "

    Public Sub OpenConnection2(appID As String, appName As String, connType As Integer)
        _connected = True
    End Sub

    ''' <summary>Opens the company file and returns the session ticket. qbFile "" = the file QuickBooks has open.</summary>
    Public Function BeginSession(qbFile As String, openMode As Integer) As String
        If Not _connected Then Throw New COMException("Could not access QuickBooks. OpenConnection has not been called.", &H80040401)
        Dim name = qbFile
        If String.IsNullOrEmpty(name) Then
            name = Environment.GetEnvironmentVariable(OpenFileVariable)
            If String.IsNullOrEmpty(name) Then Throw New COMException("Could not start QuickBooks.", &H80040408)
            If Locate(name) Is Nothing Then
                Throw New COMException("If the QuickBooks company data file is not open, a call to the ""BeginSession"" method must include the name of the data file.", &H80040417)
            End If
        ElseIf Locate(name) Is Nothing Then
            Throw New COMException("Could not open the specified QuickBooks company data file.", &H80040403)
        End If
        _filePath = Locate(name)
        _fileName = name
        _ticket = "{" & Guid.NewGuid().ToString().ToUpperInvariant() & "}"
        Return _ticket
    End Function

    Public Function GetCurrentCompanyFileName(ticket As String) As String
        CheckTicket(ticket)
        Return _fileName
    End Function

    Public Sub EndSession(ticket As String)
        CheckTicket(ticket)
        _ticket = Nothing
        _filePath = Nothing
        _fileName = Nothing
    End Sub

    Public Sub CloseConnection()
        _connected = False
        _ticket = Nothing
    End Sub

    ''' <summary>The path of a readable company file for the name, with '\' read as '/' if need be; else Nothing.</summary>
    Private Shared Function Locate(name As String) As String
        For Each candidate In {name, name.Replace("\"c, "/"c)}
            If File.Exists(candidate) AndAlso CompanyFile.Load(candidate) IsNot Nothing Then Return candidate
        Next
        Return Nothing
    End Function

    Private Sub CheckTicket(ticket As String)
        If _ticket Is Nothing OrElse ticket <> _ticket Then
            Throw New COMException("The ticket parameter is invalid. No session has been begun.", &H80040402)
        End If
    End Sub

#End Region

#Region " Requests "

    ''' <summary>Answers a qbXML request message set with the matching response message set.</summary>
    Public Function ProcessRequest(ticket As String, request As String) As String
        CheckTicket(ticket)
        Dim msgs As XElement = Nothing
        Try
            Dim doc = XDocument.Parse(request)
            If doc.Root.Name.LocalName = "QBXML" Then msgs = doc.Root.Element("QBXMLMsgsRq")
        Catch ex As Xml.XmlException
        End Try
        If msgs Is Nothing Then Throw New COMException("QuickBooks found an error when parsing the provided XML text stream.", &H80040400)

        Dim file = CompanyFile.Load(_filePath)
        If file Is Nothing Then Throw New COMException("Could not open the specified QuickBooks company data file.", &H80040403)
        Dim continueOnError = CStr(msgs.Attribute("onError")) = "continueOnError"
        Dim responses As New XElement("QBXMLMsgsRs")
        For Each rq In msgs.Elements()
            Dim rs = Answer(file, rq)
            responses.Add(rs)
            If Not continueOnError AndAlso CStr(rs.Attribute("statusSeverity")) = "Error" Then Exit For
        Next
        Return "<?xml version=""1.0"" ?>" & vbLf & New XElement("QBXML", responses).ToString()
    End Function

    ''' <summary>One *Rs for one *Rq: requestID echoed, status attributes, then the Ret elements.</summary>
    Private Function Answer(file As CompanyFile, rq As XElement) As XElement
        Dim rqName = rq.Name.LocalName
        Dim rs As New XElement(If(rqName.EndsWith("Rq"), rqName.Substring(0, rqName.Length - 2), rqName) & "Rs")
        If rq.Attribute("requestID") IsNot Nothing Then rs.SetAttributeValue("requestID", rq.Attribute("requestID").Value)
        SetStatus(rs, 0, "Info", "Status OK")
        Try
            Select Case rqName
                Case "AccountQueryRq" : QueryList(file, rq, rs, {"Account"})
                Case "ClassQueryRq" : QueryList(file, rq, rs, {"Class"})
                Case "CustomerQueryRq" : QueryList(file, rq, rs, {"Customer"})
                Case "VendorQueryRq" : QueryList(file, rq, rs, {"Vendor"})
                Case "ItemQueryRq" : QueryList(file, rq, rs, CompanyFile.ItemKinds)
                Case "ItemNonInventoryQueryRq" : QueryList(file, rq, rs, {"ItemNonInventory"})
                Case "ItemOtherChargeQueryRq" : QueryList(file, rq, rs, {"ItemOtherCharge"})
                Case "ItemPaymentQueryRq" : QueryList(file, rq, rs, {"ItemPayment"})
                Case "ItemSubtotalQueryRq" : QueryList(file, rq, rs, {"ItemSubtotal"})
                Case "ItemDiscountQueryRq" : QueryList(file, rq, rs, {"ItemDiscount"})
                Case "VendorAddRq" : AddVendor(file, rq, rs)
                Case "SalesReceiptQueryRq", "CreditMemoQueryRq", "BillQueryRq", "VendorCreditQueryRq", "JournalEntryQueryRq"
                    QueryTxns(file, rq, rs, rqName.Replace("QueryRq", ""))
                Case "SalesReceiptAddRq", "CreditMemoAddRq" : AddSale(file, rq, rs, rqName.Replace("AddRq", ""))
                Case "BillAddRq", "VendorCreditAddRq" : AddPurchase(file, rq, rs, rqName.Replace("AddRq", ""))
                Case "JournalEntryAddRq" : AddJournalEntry(file, rq, rs)
                Case "TxnDelRq" : DeleteTxn(file, rq, rs)
                Case "CompanyQueryRq" : QueryCompany(file, rq, rs)
                Case "HostQueryRq" : QueryHost(rs)
                Case "PreferencesQueryRq" : QueryPreferences(file, rs)
                Case Else : Throw Malformed("the request " & rqName & " is not supported")
            End Select
            If rqName.EndsWith("QueryRq") AndAlso Not rs.HasElements AndAlso CStr(rs.Attribute("statusCode")) = "0" Then
                SetStatus(rs, 1, "Info", "A query request did not find a matching object in QuickBooks")
            End If
        Catch ex As QBStatusException
            rs.RemoveNodes()
            SetStatus(rs, ex.Code, "Error", ex.Message)
        End Try
        Return rs
    End Function

    Private Shared Sub SetStatus(rs As XElement, code As Integer, severity As String, message As String)
        rs.SetAttributeValue("statusCode", code)
        rs.SetAttributeValue("statusSeverity", severity)
        rs.SetAttributeValue("statusMessage", message)
    End Sub

#End Region

#Region " Request reading helpers "

    ''' <summary>An error status for one request: QuickBooks saves nothing of it.</summary>
    Private Class QBStatusException
        Inherits Exception

        Public ReadOnly Code As Integer

        Public Sub New(code As Integer, message As String)
            MyBase.New(message)
            Me.Code = code
        End Sub
    End Class

    ''' <summary>statusCode -1: a request QuickBooks cannot read (missing or invalid element, unknown request).</summary>
    Private Shared Function Malformed(detail As String) As QBStatusException
        Return New QBStatusException(-1, "QuickBooks found an error when parsing the provided XML text stream: " & detail & ".")
    End Function

    ''' <summary>The trimmed text of a child element, or Nothing when it is absent.</summary>
    Private Shared Function Text(el As XElement, name As String) As String
        Dim child = el.Element(name)
        Return If(child Is Nothing, Nothing, child.Value.Trim())
    End Function

    Private Shared Function Required(el As XElement, name As String) As XElement
        Dim child = el.Element(name)
        If child Is Nothing Then Throw Malformed("the element " & name & " is missing in " & el.Name.LocalName)
        Return child
    End Function

    Private Shared Function Number(el As XElement, name As String) As Decimal?
        Dim value = Text(el, name)
        If value Is Nothing Then Return Nothing
        Dim result As Decimal
        If Not Decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, result) Then
            Throw Malformed("""" & value & """ in " & name & " is not a number")
        End If
        Return result
    End Function

    ''' <summary>A qbXML DATETYPE (yyyy-MM-dd) child as a date.</summary>
    Private Shared Function DateOf(el As XElement, name As String) As Date?
        Dim value = Text(el, name)
        If value Is Nothing Then Return Nothing
        Dim result As Date
        If Not Date.TryParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then
            Throw Malformed("""" & value & """ in " & name & " is not a date (yyyy-MM-dd)")
        End If
        Return result
    End Function

    ''' <summary>A qbXML DATETIMETYPE child (a date, or a date and time with or without offset).</summary>
    Private Shared Function DateTimeOf(el As XElement, name As String) As DateTimeOffset?
        Dim value = Text(el, name)
        If value Is Nothing Then Return Nothing
        Dim result As DateTimeOffset
        If Not DateTimeOffset.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, result) Then
            Throw Malformed("""" & value & """ in " & name & " is not a date and time")
        End If
        Return result
    End Function

    Private Shared Function Amount(value As Decimal) As String
        Return value.ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function OneOf(el As XElement, name As String, allowed As String(), defaultValue As String) As String
        Dim value = If(Text(el, name), defaultValue)
        If value IsNot Nothing AndAlso Not allowed.Contains(value) Then Throw Malformed("""" & value & """ is not a valid " & name)
        Return value
    End Function

#End Region

End Class

Option Explicit On
Option Infer On

''' <summary>
''' QuickBooks Desktop through qbXML. Every type the program uses is nested here. A session is
''' held by <see cref="QBConnection"/>, which talks to QuickBooks' request processor
''' (ProgId "QBXMLRP2.RequestProcessor") late bound; each query or add builds its qbXML request
''' with System.Xml.Linq and reads the response back into these classes.
''' Every call that reaches QuickBooks takes <c>ByRef response As QBResponse</c> and always
''' assigns a new one to it: the qbXML status of the answer, or the exception text when none came.
''' </summary>
Partial Public Class QBSDKHelper

#Region "Enums"
    ''' <summary>qbXML ActiveStatus of a list filter.</summary>
    Public Enum ActiveStatus
        ActiveOnly
        InactiveOnly
        All
    End Enum

    ''' <summary>Side of a journal entry line: JournalDebitLine or JournalCreditLine.</summary>
    Public Enum DebitCreditType
        Debit
        Credit
    End Enum

    ''' <summary>qbXML AccountType values; the names are sent as they are.</summary>
    Public Enum AccountType
        AccountsPayable
        AccountsReceivable
        Bank
        CostOfGoodsSold
        CreditCard
        Equity
        Expense
        FixedAsset
        Income
        LongTermLiability
        NonPosting
        OtherAsset
        OtherCurrentAsset
        OtherCurrentLiability
        OtherExpense
        OtherIncome
    End Enum
#End Region

#Region "Session"
    ''' <summary>
    ''' Error mode of the library's message sets. SetError is called once at start-up, before any
    ''' connection exists; it only chooses the onError attribute every request set carries.
    ''' </summary>
    Public Class CCRErrorMode
        Friend Shared ErrorMode As String = "stopOnError"

        ''' <summary>QuickBooks stops a message set at its first failing request and reports it.</summary>
        Public Shared Sub SetError()
            ErrorMode = "stopOnError"
        End Sub
    End Class

    Public Class QBConnectionInfo
        ''' <summary>Application name given to OpenConnection2.</summary>
        Public Property QbApp As String
        ''' <summary>Company file for BeginSession; ignored when UseCurrentOpenQBFile is True.</summary>
        Public Property QbFileAndPath As String
        ''' <summary>True begins the session on whatever file QuickBooks has open ("").</summary>
        Public Property UseCurrentOpenQBFile As Boolean
    End Class

    ''' <summary>
    ''' One connection and session with QuickBooks. A fresh instance is made for each open; Close
    ''' may be called any number of times, also when Open never ran or failed.
    ''' </summary>
    Public Class QBConnection
        Private Const LocalQBD As Integer = 1       ' QBXMLRPConnectionType.localQBD
        Private Const DontCare As Integer = 2       ' QBFileMode.qbFileOpenDoNotCare
        Private Const NoSessionMessage As String = "No QuickBooks session is open."

        Private _processor As Object
        Private _connectionOpen As Boolean
        Private _ticket As String

        ''' <summary>
        ''' OpenConnection2 then BeginSession on the chosen file (or the open one). When QuickBooks or
        ''' the file cannot be reached it throws with the request processor's own text, and leaves
        ''' the connection closed (isValidQBConnection False).
        ''' </summary>
        Public Sub Open(info As QBConnectionInfo)
            Close()
            Try
                _processor = CreateObject("QBXMLRP2.RequestProcessor")
                _processor.OpenConnection2("", info.QbApp, LocalQBD)
                _connectionOpen = True
                Dim companyFile As String = If(info.UseCurrentOpenQBFile, "", If(info.QbFileAndPath, ""))
                _ticket = CStr(_processor.BeginSession(companyFile, DontCare))
            Catch ex As Exception
                Dim sdkError As Exception = InnerSdkError(ex)
                Close()
                Throw New Exception(sdkError.Message, sdkError)
            End Try
        End Sub

        ''' <summary>EndSession and CloseConnection; errors on the way out are of no use to anyone.</summary>
        Public Sub Close()
            If _processor IsNot Nothing Then
                Try
                    If _ticket IsNot Nothing Then _processor.EndSession(_ticket)
                Catch ex As Exception
                End Try
                Try
                    If _connectionOpen Then _processor.CloseConnection()
                Catch ex As Exception
                End Try
            End If
            _ticket = Nothing
            _connectionOpen = False
            _processor = Nothing
        End Sub

        ''' <summary>True while a session is open.</summary>
        Public Function isValidQBConnection(info As QBConnectionInfo) As Boolean
            Return _ticket IsNot Nothing
        End Function

        ''' <summary>Full path of the session's company file; Nothing when there is no session.</summary>
        Public ReadOnly Property CurrentQBCompanyFileName As String
            Get
                If _ticket Is Nothing Then Return Nothing
                Try
                    Return CStr(_processor.GetCurrentCompanyFileName(_ticket))
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        ''' <summary>
        ''' True only when a list element of listType (qbXML list name, e.g. "Item") with exactly
        ''' this FullName exists. An empty name is never valid and is not sent.
        ''' </summary>
        Public Function isListItemValid(fullName As String, listType As String) As Boolean
            If String.IsNullOrEmpty(fullName) Then Return False
            Dim response As QBResponse = Nothing
            Dim rs As XElement = Send(Me, New XElement(listType & "QueryRq", New XElement("FullName", fullName)), response)
            Return response.isValidResponse AndAlso rs.HasElements
        End Function

        ''' <summary>Sends one request in its own message set and returns its *Rs element.</summary>
        Friend Function ProcessRequest(request As XElement) As XElement
            If _ticket Is Nothing Then Throw New InvalidOperationException(NoSessionMessage)
            Dim body As New XElement("QBXML",
                                     New XElement("QBXMLMsgsRq", New XAttribute("onError", CCRErrorMode.ErrorMode), request))
            Dim requestXml As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
                                       "<?qbxml version=""13.0""?>" & vbCrLf &
                                       body.ToString(SaveOptions.DisableFormatting)
            Dim responseXml As String
            Try
                responseXml = CStr(_processor.ProcessRequest(_ticket, requestXml))
            Catch ex As Exception
                Dim sdkError As Exception = InnerSdkError(ex)
                Throw New Exception(sdkError.Message, sdkError)
            End Try
            Dim msgsRs As XElement = XDocument.Parse(responseXml).Root.Element("QBXMLMsgsRs")
            Dim rs As XElement = If(msgsRs Is Nothing, Nothing, msgsRs.Elements().FirstOrDefault())
            If rs Is Nothing Then Throw New InvalidOperationException("QuickBooks gave no answer to " & request.Name.LocalName & ".")
            Return rs
        End Function

        ''' <summary>The late-bound call wraps the request processor's exception; keep its own text.</summary>
        Private Shared Function InnerSdkError(ex As Exception) As Exception
            While TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing
                ex = ex.InnerException
            End While
            Return ex
        End Function
    End Class

    ''' <summary>Status of the last answer: qbXML statusCode and statusMessage.</summary>
    Public Class QBResponse
        Public Property StatusCode As Integer
        Public Property StatusMessage As String

        ''' <summary>True only for statusCode 0; "nothing found" (1) and every error are False.</summary>
        Public ReadOnly Property isValidResponse As Boolean
            Get
                Return StatusCode = 0
            End Get
        End Property

        Friend Sub New(statusCode As Integer, statusMessage As String)
            Me.StatusCode = statusCode
            Me.StatusMessage = statusMessage
        End Sub

        ''' <summary>Reads the status attributes of a *Rs element.</summary>
        Friend Sub New(rs As XElement)
            Dim code As Integer = -1
            Integer.TryParse(CStr(rs.Attribute("statusCode")), NumberStyles.Integer, CultureInfo.InvariantCulture, code)
            StatusCode = code
            StatusMessage = If(CStr(rs.Attribute("statusMessage")), "")
        End Sub

        ''' <summary>The answer QuickBooks gives to a query that matches nothing.</summary>
        Friend Shared Function NotFound() As QBResponse
            Return New QBResponse(1, "A query request did not find a matching object in QuickBooks")
        End Function
    End Class

    ''' <summary>
    ''' Reference to a list element. A request sends every non-empty part (QuickBooks gives ListID
    ''' precedence); a reference with both parts empty is left out. References read back from
    ''' QuickBooks always carry both parts ("" when absent).
    ''' </summary>
    Public Class QBRef
        Public Property ListID As String
        Public Property FullName As String
    End Class
#End Region

#Region "Request and response helpers"
    ''' <summary>
    ''' Sends request on conn and assigns response in every case: the *Rs status, or the exception
    ''' text (code -1) before the exception goes on to the caller.
    ''' </summary>
    Friend Shared Function Send(conn As QBConnection, request As XElement, ByRef response As QBResponse) As XElement
        Try
            If conn Is Nothing Then Throw New InvalidOperationException("No QuickBooks connection.")
            Dim rs As XElement = conn.ProcessRequest(request)
            response = New QBResponse(rs)
            Return rs
        Catch ex As Exception
            response = New QBResponse(-1, ex.Message)
            Throw
        End Try
    End Function

    ''' <summary>TxnDelRq for one transaction.</summary>
    Friend Shared Sub DeleteTxn(conn As QBConnection, txnDelType As String, txnID As String, ByRef response As QBResponse)
        Send(conn, New XElement("TxnDelRq",
                                New XElement("TxnDelType", txnDelType),
                                New XElement("TxnID", If(txnID, ""))), response)
    End Sub

    ''' <summary>The non-empty entries of a filter list.</summary>
    Friend Shared Function NonEmpty(values As List(Of String)) As List(Of String)
        If values Is Nothing Then Return New List(Of String)
        Return values.Where(Function(v) Not String.IsNullOrEmpty(v)).ToList()
    End Function

    Friend Shared Function RefElement(name As String, ref As QBRef) As XElement
        If ref Is Nothing OrElse (String.IsNullOrEmpty(ref.ListID) AndAlso String.IsNullOrEmpty(ref.FullName)) Then Return Nothing
        Return New XElement(name,
                            If(String.IsNullOrEmpty(ref.ListID), Nothing, New XElement("ListID", ref.ListID)),
                            If(String.IsNullOrEmpty(ref.FullName), Nothing, New XElement("FullName", ref.FullName)))
    End Function

    Friend Shared Function TextElement(name As String, value As String) As XElement
        If String.IsNullOrEmpty(value) Then Return Nothing
        Return New XElement(name, value)
    End Function

    ''' <summary>qbXML DATETYPE: the date part only.</summary>
    Friend Shared Function DateElement(name As String, value As Date?) As XElement
        If Not value.HasValue Then Return Nothing
        Return New XElement(name, value.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
    End Function

    ''' <summary>qbXML AMTTYPE / PRICETYPE with two decimals.</summary>
    Friend Shared Function AmountElement(name As String, value As Decimal?) As XElement
        If Not value.HasValue Then Return Nothing
        Return New XElement(name, value.Value.ToString("0.00", CultureInfo.InvariantCulture))
    End Function

    Friend Shared Function BoolElement(name As String, value As Boolean?) As XElement
        If Not value.HasValue Then Return Nothing
        Return New XElement(name, If(value.Value, "true", "false"))
    End Function

    ''' <summary>Text of a child element; "" when it is absent.</summary>
    Friend Shared Function ReadText(parent As XElement, name As String) As String
        Dim child As XElement = parent.Element(name)
        Return If(child Is Nothing, "", child.Value)
    End Function

    ''' <summary>A reference child as a QBRef that is never Nothing.</summary>
    Friend Shared Function ReadRef(parent As XElement, name As String) As QBRef
        Dim child As XElement = parent.Element(name)
        If child Is Nothing Then Return New QBRef With {.ListID = "", .FullName = ""}
        Return New QBRef With {.ListID = ReadText(child, "ListID"), .FullName = ReadText(child, "FullName")}
    End Function

    Friend Shared Function ReadDecimal(parent As XElement, name As String) As Decimal?
        Dim text As String = ReadText(parent, name)
        If text = "" Then Return Nothing
        Return Decimal.Parse(text, NumberStyles.Number, CultureInfo.InvariantCulture)
    End Function

    Friend Shared Function ReadDate(parent As XElement, name As String) As Date?
        Dim text As String = ReadText(parent, name)
        If text = "" Then Return Nothing
        Return Date.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.None).Date
    End Function

    Friend Shared Function ReadBool(parent As XElement, name As String) As Boolean?
        Dim text As String = ReadText(parent, name)
        If text = "" Then Return Nothing
        Return String.Equals(text, "true", StringComparison.OrdinalIgnoreCase)
    End Function
#End Region

End Class

''' <summary>
''' The Treez data of one store, read day by day through the maker's web service at webServiceDomain. Every call is
''' an HTTP GET of {domain}/treez/{resource}?store={id}&amp;... answered with JSON; the sandbox flag travels as
''' sandbox=true. No Treez credentials are passed: the web service holds them per store. A non-success answer throws
''' with the service's message (callers catch per day); only isValidTreezAPIConnection turns an unknown store (404)
''' into False. The data classes are in TreezAPI.Data.vb.
''' </summary>
Public Class TreezAPI

#Region "Fields"
    Private Const DayFormat As String = "yyyy-MM-dd"
    Private Const TimeFormat As String = "yyyy-MM-ddTHH:mm:ss"
    Private Const TimeoutMilliseconds As Integer = 60000
    Private ReadOnly _isSandbox As Boolean
    Private ReadOnly _webServiceDomain As String
#End Region

#Region "Constructor"
    ''' <param name="isSandbox">True for the Treez 3 sandbox (TREEZ3SANDBOX switch).</param>
    ''' <param name="webServiceDomain">Base address of the maker's web service, e.g. http://127.0.0.1:8765.</param>
    Public Sub New(isSandbox As Boolean, webServiceDomain As String)
        _isSandbox = isSandbox
        _webServiceDomain = If(webServiceDomain, "").TrimEnd("/"c)
    End Sub
#End Region

#Region "Store"
    ''' <summary>True when the web service knows the store; False for an unknown store. Throws when the service
    ''' cannot be reached or answers with another error.</summary>
    Public Function isValidTreezAPIConnection(storeId As Integer) As Boolean
        Dim status As HttpStatusCode
        Dim body = Fetch(StoreAPI.StorePath, "store=" & storeId, status)
        If status = HttpStatusCode.NotFound Then Return False
        If CInt(status) >= 300 Then Throw New Exception(ErrorText(body, status))
        Return True
    End Function
#End Region

#Region "Sales"
    ''' <summary>
    ''' The day's sales summarised per customer type × product type, rows of one customer type contiguous.
    ''' showReturns False nets returns into TxnSales; productGroupBy 0 leaves CustomerType empty;
    ''' breakoutMedicalByName names the group that "Medical 3rd Party" sales are reported under.
    ''' </summary>
    Public Function GetTickets(storeId As Integer, day As Date, showReturns As Boolean, productGroupBy As Integer, breakoutMedicalByName As String) As List(Of Ticket)
        Return GetList(Of Ticket)(StoreAPI.Transactions.TicketsPath, "store=" & storeId & "&date=" & FormatDay(day) &
                                  "&showReturns=" & showReturns.ToString.ToLower & "&groupBy=" & productGroupBy &
                                  "&medicalBy=" & Uri.EscapeDataString(If(breakoutMedicalByName, "")))
    End Function

    ''' <summary>
    ''' Rows (one per deposit break) of one payment type for the business day cutoff.Date: DepositBreak 1 = paid at
    ''' or before the cutoff's time of day, 2 = after. "REWARDS" gives the day's reward redemptions.
    ''' </summary>
    Public Function GetPaymentsByType(storeId As Integer, cutoff As Date, paymentType As String) As List(Of PayTypePayment)
        Return GetList(Of PayTypePayment)(StoreAPI.Payments.PaymentsPath, "store=" & storeId & "&cutoff=" &
                                          cutoff.ToString(TimeFormat, CultureInfo.InvariantCulture) &
                                          "&type=" & Uri.EscapeDataString(If(paymentType, "")))
    End Function

    ''' <summary>Distinct payment types paid from startDate through startDate+days-1 (days &lt;= 1: that day only).</summary>
    Public Function GetPaymentTypes(storeId As Integer, startDate As Date, days As Integer) As List(Of String)
        Return GetList(Of String)(StoreAPI.Payments.PaymentTypesPath, "store=" & storeId & "&startDate=" & FormatDay(startDate) & "&days=" & days)
    End Function

    ''' <summary>One record per tax charged on the day, with the day's total Tax_Charged.</summary>
    Public Function GetTaxes(storeId As Integer, day As Date) As List(Of Tax)
        Return GetList(Of Tax)(StoreAPI.Transactions.TaxesPath, "store=" & storeId & "&date=" & FormatDay(day))
    End Function

    ''' <summary>Distinct taxes (name, rate, type) charged since the date; n is passed on as it is.</summary>
    Public Function GetTaxTypes(storeId As Integer, since As Date, n As Integer) As List(Of Tax)
        Return GetList(Of Tax)(StoreAPI.Transactions.TaxTypesPath, "store=" & storeId & "&since=" & FormatDay(since) & "&n=" & n)
    End Function
#End Region

#Region "Purchasing"
    ''' <summary>The day's received purchase orders, one row per item line, ordered by vendor, PO, item name.</summary>
    Public Function GetInvoices(storeId As Long, day As Date) As List(Of Invoice)
        Return GetList(Of Invoice)(StoreAPI.Transactions.InvoicesPath, "store=" & storeId & "&date=" & FormatDay(day))
    End Function

    ''' <summary>The day's returns to vendors, in the same row shape and order as GetInvoices.</summary>
    Public Function GetVendorCredits(storeId As Long, day As Date) As List(Of Invoice)
        Return GetList(Of Invoice)(StoreAPI.Transactions.VendorCreditsPath, "store=" & storeId & "&date=" & FormatDay(day))
    End Function
#End Region

#Region "Inventory and Cash"
    ''' <summary>The day's inventory adjustments (TotalCost positive = stock raised).</summary>
    Public Function GetInventoryAdjustments(storeId As Integer, day As Date) As List(Of InventoryAdjustment)
        Return GetList(Of InventoryAdjustment)(StoreAPI.InventoryAdjustmentsPath, "store=" & storeId & "&date=" & FormatDay(day))
    End Function

    ''' <summary>The store's adjustment reasons, upper case.</summary>
    Public Function GetInventoryAdjustmentReasonList(storeId As Integer) As List(Of String)
        Return GetList(Of String)(StoreAPI.AdjustmentReasonsPath, "store=" & storeId)
    End Function

    ''' <summary>Cash-movement from/to names, part 1: the store's cash drawers and safes.</summary>
    Public Function GetCashMovementFromToListPt1(storeId As Long) As List(Of String)
        Return GetList(Of String)(StoreAPI.CashMovementNamesPath, "store=" & storeId & "&part=1")
    End Function

    ''' <summary>Cash-movement from/to names, part 2: every name the store's cash movements use.</summary>
    Public Function GetCashMovementFromToListPt2(storeId As Long) As List(Of String)
        Return GetList(Of String)(StoreAPI.CashMovementNamesPath, "store=" & storeId & "&part=2")
    End Function

    ''' <summary>The day's cash movements (from, to, amount) in time order.</summary>
    Public Function GetCashMovements(storeId As Long, day As Date) As List(Of CashMovement)
        Return GetList(Of CashMovement)(StoreAPI.CashMovementsPath, "store=" & storeId & "&date=" & FormatDay(day))
    End Function
#End Region

#Region "HTTP"
    Private Shared Function FormatDay(value As Date) As String
        Return value.ToString(DayFormat, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>GETs a JSON array; never returns Nothing. Throws with the service's message on a non-success answer.</summary>
    Private Function GetList(Of T)(path As String, query As String) As List(Of T)
        Dim status As HttpStatusCode
        Dim body = Fetch(path, query, status)
        If CInt(status) >= 300 Then Throw New Exception(ErrorText(body, status))
        Return If(JsonConvert.DeserializeObject(Of List(Of T))(body), New List(Of T))
    End Function

    ''' <summary>GETs {domain}/treez/{path}?{query} and returns the body with the HTTP status. Throws only when no
    ''' answer arrives (transport failure).</summary>
    Private Function Fetch(path As String, query As String, ByRef status As HttpStatusCode) As String
        Dim url = _webServiceDomain & "/treez/" & path & "?" & query & If(_isSandbox, "&sandbox=true", "")
        Dim request = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = "GET"
        request.Accept = "application/json"
        request.Timeout = TimeoutMilliseconds
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using response
            status = response.StatusCode
            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>The "error" text of the service's JSON answer, else a generic message with the status.</summary>
    Private Shared Function ErrorText(body As String, status As HttpStatusCode) As String
        Dim answer As JsonDataStructure.ServiceError = Nothing
        Try
            answer = JsonConvert.DeserializeObject(Of JsonDataStructure.ServiceError)(body)
        Catch
        End Try
        If answer IsNot Nothing AndAlso Not String.IsNullOrEmpty(answer.error) Then Return answer.error
        Return "Treez web service answered " & CInt(status) & " (" & status.ToString & ")."
    End Function
#End Region

End Class

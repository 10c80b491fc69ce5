Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Licence login, assigned stores and usage check-in at the maker's web service, over HTTP with JSON bodies:
''' POST {domain}/api/login, GET {domain}/api/assignedentities?customerId=..&amp;productId=.., POST {domain}/api/activity.
''' None of them throws or returns Nothing: a refusal or a failure to reach the service comes back as a non-zero
''' Code, an empty list or False.
''' </summary>
Public Module CheckinModule

#Region "Constants"
    ''' <summary>Login code when the service could not be reached or gave no readable answer.</summary>
    Public Const NoAnswerCode As Integer = -1
    Private Const TimeoutMilliseconds As Integer = 15000
#End Region

#Region "Public Methods"
    ''' <summary>Logs the user in for the product. The password is passed on as stored (encrypted).</summary>
    Public Function ZALROVIOProductLogin(ByVal userName As String, ByVal encryptedPassword As String, ByVal productId As String, ByVal flag As Boolean, ByVal isTestWebAPI As Boolean, ByVal webServiceDomain As String) As CheckinClass.ZALROVIOLoginResponse
        Dim body = New With {.userName = userName, .password = encryptedPassword, .productId = productId, .flag = flag, .isTestWebAPI = isTestWebAPI}
        Dim status As Integer
        Dim text As String = Nothing
        Dim errorMessage As String = Send("POST", BuildUrl(webServiceDomain, "/api/login"), JsonConvert.SerializeObject(body), status, text)

        ' The service's own answer counts whatever the HTTP status, as long as it carries a code.
        Dim answer As CheckinClass.ZALROVIOLoginResponse = Nothing
        Try
            If Not String.IsNullOrEmpty(text) Then answer = JsonConvert.DeserializeObject(Of CheckinClass.ZALROVIOLoginResponse)(text)
        Catch ex As Exception
            answer = Nothing
        End Try
        If answer IsNot Nothing AndAlso (answer.Code <> 0 OrElse (status >= 200 AndAlso status < 300)) Then
            If answer.Message Is Nothing Then answer.Message = ""
            Return answer
        End If

        If String.IsNullOrEmpty(errorMessage) Then errorMessage = "The licence service gave no readable answer (HTTP " & status & ")."
        Return New CheckinClass.ZALROVIOLoginResponse With {.Code = If(status > 0, status, NoAnswerCode), .Message = errorMessage}
    End Function

    ''' <summary>The stores licensed to the customer for the product; an empty list when there are none or the service fails.</summary>
    Public Function GetAssignedEntityList(ByVal customerId As String, ByVal productId As String, ByVal flag As Boolean, ByVal domain As String) As List(Of CheckinClass.AssignedEntity)
        Dim url = BuildUrl(domain, "/api/assignedentities?customerId=" & Uri.EscapeDataString(If(customerId, "")) & "&productId=" & Uri.EscapeDataString(If(productId, "")))
        Dim status As Integer
        Dim text As String = Nothing
        Send("GET", url, Nothing, status, text)
        If status < 200 OrElse status >= 300 OrElse String.IsNullOrEmpty(text) Then Return New List(Of CheckinClass.AssignedEntity)
        Try
            Return If(JsonConvert.DeserializeObject(Of List(Of CheckinClass.AssignedEntity))(text), New List(Of CheckinClass.AssignedEntity))
        Catch ex As Exception
            Return New List(Of CheckinClass.AssignedEntity)
        End Try
    End Function

    ''' <summary>Records a use of the product (e.g. "Store ID - 101"). True only when the service accepts it.</summary>
    Public Function GeneralProductActivity(ByVal description As String, ByVal productId As Integer, ByVal isTestWebAPI As Boolean, ByVal userName As String, ByVal webServiceDomain As String) As Boolean
        Dim body = New With {.description = description, .productId = productId, .isTestWebAPI = isTestWebAPI, .userName = userName}
        Dim status As Integer
        Dim text As String = Nothing
        Send("POST", BuildUrl(webServiceDomain, "/api/activity"), JsonConvert.SerializeObject(body), status, text)
        If status < 200 OrElse status >= 300 OrElse String.IsNullOrEmpty(text) Then Return False
        Try
            Dim answer = JsonConvert.DeserializeObject(Of ActivityAnswer)(text)
            Return answer IsNot Nothing AndAlso answer.Success
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Private Methods"
    Private Class ActivityAnswer
        Public Property Success As Boolean
        Public Property Message As String
    End Class

    Private Function BuildUrl(ByVal domain As String, ByVal pathAndQuery As String) As String
        Return If(domain, "").TrimEnd("/"c) & pathAndQuery
    End Function

    ''' <summary>
    ''' Sends one request. Gives back the HTTP status (0 when there was no answer) and the answer's text (also for
    ''' an error status); the result is the error text, or Nothing when the service answered 2xx.
    ''' </summary>
    Private Function Send(ByVal method As String, ByVal url As String, ByVal jsonBody As String, ByRef status As Integer, ByRef text As String) As String
        status = 0
        text = Nothing
        Try
            Dim request = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = method
            request.Accept = "application/json"
            request.Timeout = TimeoutMilliseconds
            request.ReadWriteTimeout = TimeoutMilliseconds
            If jsonBody IsNot Nothing Then
                Dim bytes = Encoding.UTF8.GetBytes(jsonBody)
                request.ContentType = "application/json"
                request.ContentLength = bytes.Length
                Using stream = request.GetRequestStream()
                    stream.Write(bytes, 0, bytes.Length)
                End Using
            End If
            Using response = CType(request.GetResponse(), HttpWebResponse)
                status = CInt(response.StatusCode)
                text = ReadText(response)
            End Using
            Return Nothing
        Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
            Using response = CType(ex.Response, HttpWebResponse)
                status = CInt(response.StatusCode)
                Try
                    text = ReadText(response)
                Catch
                    text = Nothing
                End Try
            End Using
            Return "The licence service answered HTTP " & status & ": " & ex.Message
        Catch ex As Exception
            Return "The licence service could not be reached at " & url & ": " & ex.Message
        End Try
    End Function

    Private Function ReadText(ByVal response As HttpWebResponse) As String
        Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
            Return reader.ReadToEnd()
        End Using
    End Function
#End Region

End Module

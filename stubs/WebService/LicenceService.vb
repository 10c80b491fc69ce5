' STAND-IN: part of the web-service stand-in (see Program.vb), not the maker's licence service. It refuses every
' licence request: the login gets a refusal code, the assigned-store list is empty and the usage check-in is not
' accepted. The update check answers the newest release of the product listed in Data/update.json.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module LicenceService

#Region "Constants"
    ''' <summary>The login refusal code: neither 0 (success) nor 601 (re-enter credentials) nor 801 (expired).</summary>
    Public Const RefusalCode As Integer = 401
    Public Const RefusalMessage As String = "Licence server stand-in: no licence is granted here."
#End Region

#Region "Dispatch"
    ''' <summary>
    ''' POST /api/login, GET /api/assignedentities?customerId=..&amp;productId=.., POST /api/activity,
    ''' GET /api/update/latest?productId=..; anything else is 404.
    ''' </summary>
    Public Sub Handle(ByVal ctx As HttpListenerContext)
        Dim path = ctx.Request.Url.AbsolutePath.TrimEnd("/"c).ToLowerInvariant()
        Dim method = ctx.Request.HttpMethod.ToUpperInvariant()

        If method = "POST" AndAlso path = "/api/login" Then
            Login(ctx)
        ElseIf method = "GET" AndAlso path = "/api/assignedentities" Then
            AssignedEntities(ctx)
        ElseIf method = "POST" AndAlso path = "/api/activity" Then
            Activity(ctx)
        ElseIf method = "GET" AndAlso path = "/api/update/latest" Then
            LatestUpdate(ctx)
        Else
            Program.WriteJson(ctx, 404, New With {.error = "No such service: " & method & " " & ctx.Request.Url.AbsolutePath})
        End If
    End Sub
#End Region

#Region "Licence (always refused)"
    ''' <summary>A login needs a user name, a password and a product; a complete one is refused all the same.</summary>
    Private Sub Login(ByVal ctx As HttpListenerContext)
        Dim request = ReadJsonObject(ctx)
        Dim missing = {"userName", "password", "productId"}.Where(Function(name) request Is Nothing OrElse String.IsNullOrEmpty(CStr(request(name)))).ToList()
        If missing.Count > 0 Then
            Program.WriteJson(ctx, 400, New With {.Code = 400, .Message = "The login lacks: " & String.Join(", ", missing) & "."})
        Else
            Program.WriteJson(ctx, RefusalCode, New With {.Code = RefusalCode, .Message = RefusalMessage})
        End If
    End Sub

    ''' <summary>No store is assigned to any customer here.</summary>
    Private Sub AssignedEntities(ByVal ctx As HttpListenerContext)
        If String.IsNullOrEmpty(ctx.Request.QueryString("customerId")) OrElse String.IsNullOrEmpty(ctx.Request.QueryString("productId")) Then
            Program.WriteJson(ctx, 400, New With {.error = "customerId and productId are required."})
        Else
            Program.WriteJson(ctx, 200, New Object() {})
        End If
    End Sub

    ''' <summary>The usage check-in is not accepted (there is no licence to record it against).</summary>
    Private Sub Activity(ByVal ctx As HttpListenerContext)
        Dim request = ReadJsonObject(ctx)
        If request Is Nothing OrElse String.IsNullOrEmpty(CStr(request("description"))) Then
            Program.WriteJson(ctx, 400, New With {.success = False, .message = "The check-in lacks a description."})
        Else
            Program.WriteJson(ctx, 403, New With {.success = False, .message = RefusalMessage})
        End If
    End Sub
#End Region

#Region "Update check"
    ''' <summary>
    ''' The newest release of the product in Data/update.json, an array of
    ''' {"productId": "42", "version": "2.1.0.0", "installerUrl": ""} (installerUrl may be empty); 404 when none.
    ''' </summary>
    Private Sub LatestUpdate(ByVal ctx As HttpListenerContext)
        Dim productId = ctx.Request.QueryString("productId")
        If String.IsNullOrEmpty(productId) Then
            Program.WriteJson(ctx, 400, New With {.error = "productId is required."})
            Return
        End If

        Dim releases = JArray.Parse(File.ReadAllText(Path.Combine(Program.DataFolder, "update.json")))
        Dim newest As JToken = Nothing
        Dim newestVersion As Version = Nothing
        For Each release In releases
            Dim releaseVersion As Version = Nothing
            If CStr(release("productId")) = productId AndAlso Version.TryParse(CStr(release("version")), releaseVersion) Then
                If newestVersion Is Nothing OrElse releaseVersion > newestVersion Then
                    newest = release
                    newestVersion = releaseVersion
                End If
            End If
        Next

        If newest Is Nothing Then
            Program.WriteJson(ctx, 404, New With {.error = "No release of product " & productId & "."})
        Else
            Program.WriteJson(ctx, 200, New With {.productId = productId, .version = newestVersion.ToString, .installerUrl = If(CStr(newest("installerUrl")), "")})
        End If
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>The request body as a JSON object, or Nothing when it is not one.</summary>
    Private Function ReadJsonObject(ByVal ctx As HttpListenerContext) As JObject
        Try
            Return TryCast(JToken.Parse(Program.ReadBody(ctx)), JObject)
        Catch ex As JsonException
            Return Nothing
        End Try
    End Function
#End Region

End Module

' STAND-IN: this is not the maker's web service. It is a small HttpListener program on 127.0.0.1 that answers
' what the program's libraries ask of that service: the licence login, assigned stores and usage check-in
' (LicenceService.vb, always refused), the update check (from Data/update.json) and the Treez data of the
' sample stores (TreezService.vb, computed from the JSON files in Data/).
' Usage: mono WebService.exe [port] [dataFolder]
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json

Public Module Program

    ''' <summary>The data folder of the listener whose request this thread serves: each listener keeps its own.</summary>
    <ThreadStatic> Public DataFolder As String

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8765)
        Start(port, If(args.Length > 1, args(1), Nothing))
        Console.WriteLine("Web service stand-in listening on http://127.0.0.1:" & port & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Starts listening on 127.0.0.1 at the port and serves requests on a background thread.</summary>
    Public Function Start(port As Integer, Optional dataFolderPath As String = Nothing) As HttpListener
        Dim folder = If(dataFolderPath, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data"))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim worker As New Thread(Sub()
                                     While listener.IsListening
                                         Try
                                             Dim ctx = listener.GetContext()
                                             ThreadPool.QueueUserWorkItem(Sub()
                                                                              DataFolder = folder
                                                                              Handle(ctx)
                                                                          End Sub)
                                         Catch
                                             Exit While
                                         End Try
                                     End While
                                 End Sub) With {.IsBackground = True}
        worker.Start()
        Return listener
    End Function

    Private Sub Handle(ctx As HttpListenerContext)
        Try
            Dim path = ctx.Request.Url.AbsolutePath
            If path.StartsWith("/treez/", StringComparison.OrdinalIgnoreCase) Then
                TreezService.Handle(ctx)
            Else
                LicenceService.Handle(ctx)
            End If
        Catch ex As Exception
            Try
                WriteJson(ctx, 500, New With {.error = ex.Message})
            Catch
            End Try
        End Try
    End Sub

    Public Function ReadBody(ctx As HttpListenerContext) As String
        Using reader As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Sub WriteJson(ctx As HttpListenerContext, status As Integer, value As Object)
        Dim bytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(value))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.OutputStream.Close()
    End Sub

End Module

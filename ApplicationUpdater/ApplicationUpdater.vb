Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Checks the maker's web service for a newer version of the product (GET {domain}/api/update/latest?productId=..,
''' answer {"productId", "version", "installerUrl"}) and, when there is one, downloads its installer into the app
''' folder and starts it. Each step is a line in the day's log. It never throws.
''' </summary>
Public Class ApplicationUpdater

#Region "Fields"
    Private Const TimeoutMilliseconds As Integer = 15000
    Private ReadOnly _productId As String
    Private ReadOnly _isTestWebAPI As Boolean
    Private ReadOnly _webServiceDomain As String
#End Region

#Region "Constructor"
    Public Sub New(ByVal productId As String, ByVal isTestWebAPI As Boolean, ByVal webServiceDomain As String)
        _productId = productId
        _isTestWebAPI = isTestWebAPI
        _webServiceDomain = webServiceDomain
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' The running version is the entry assembly's (else the caller's). <paramref name="installing"/> True means an
    ''' installer started the program: no other install is started.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Sub InstallUpdate(ByVal installing As Boolean, ByVal appFolder As String, ByVal commonDataFolder As String, ByVal logFile As String, ByVal isTestMode As Boolean, ByVal isTestWebAPI As Boolean)
        Try
            If installing Then
                Log(logFile, "Update check skipped: the program was started by an installer.")
                Return
            End If

            Dim running As Version = If(Assembly.GetEntryAssembly(), Assembly.GetCallingAssembly()).GetName().Version
            Dim url = If(_webServiceDomain, "").TrimEnd("/"c) & "/api/update/latest?productId=" & Uri.EscapeDataString(If(_productId, ""))

            Dim answer As UpdateAnswer
            Dim newest As Version = Nothing
            Try
                Using client As New TimedWebClient()
                    client.Encoding = Encoding.UTF8
                    answer = JsonConvert.DeserializeObject(Of UpdateAnswer)(client.DownloadString(url))
                End Using
            Catch ex As Exception
                Log(logFile, "Update check failed (" & url & "): " & ex.Message)
                Return
            End Try
            If answer Is Nothing OrElse Not Version.TryParse(answer.Version, newest) Then
                Log(logFile, "Update check failed: the update service named no valid version.")
                Return
            End If

            If newest <= running Then
                Log(logFile, "The program is up to date (version " & running.ToString & "; newest " & newest.ToString & ").")
                Return
            End If

            If String.IsNullOrEmpty(answer.InstallerUrl) Then
                Log(logFile, "Version " & newest.ToString & " is available (running " & running.ToString & "), but the update service names no installer: nothing downloaded.")
                Return
            End If

            Dim fileName = Path.GetFileName(New Uri(answer.InstallerUrl).AbsolutePath)
            If String.IsNullOrEmpty(fileName) Then fileName = "Setup_" & newest.ToString & ".exe"
            Dim installerPath = Path.Combine(appFolder, fileName)
            Try
                Directory.CreateDirectory(appFolder)
                Using client As New TimedWebClient()
                    client.DownloadFile(answer.InstallerUrl, installerPath)
                End Using
            Catch ex As Exception
                Log(logFile, "Version " & newest.ToString & " is available, but its installer could not be downloaded (" & answer.InstallerUrl & "): " & ex.Message)
                Return
            End Try
            Log(logFile, "Version " & newest.ToString & " downloaded to " & installerPath & ". Starting the installer.")
            Process.Start(installerPath)
        Catch ex As Exception
            Log(logFile, "Update failed: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Private Methods"
    Private Class UpdateAnswer
        Public Property ProductId As String
        Public Property Version As String
        Public Property InstallerUrl As String
    End Class

    ''' <summary>A WebClient with the short timeout.</summary>
    Private Class TimedWebClient
        Inherits WebClient

        Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
            Dim request = MyBase.GetWebRequest(address)
            request.Timeout = TimeoutMilliseconds
            Return request
        End Function
    End Class

    ''' <summary>Appends a line to the log; a log that cannot be written is left alone.</summary>
    Private Shared Sub Log(ByVal logFile As String, ByVal message As String)
        If String.IsNullOrEmpty(logFile) Then Return
        Try
            File.AppendAllText(logFile, CStr(DateTime.Now) & "|ApplicationUpdater|" & message & Environment.NewLine)
        Catch
        End Try
    End Sub
#End Region

End Class

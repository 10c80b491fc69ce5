Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports APIHelper

''' <summary>
''' The small libraries as the program calls them. The licence and update calls go to the web-service stand-in,
''' started in-process on a free 127.0.0.1 port with a data folder of its own.
''' </summary>
Public Class LibraryTests

#Region "Helpers"
    ''' <summary>Runs the test against the stand-in serving a temporary data folder: test(domain, dataFolder).</summary>
    Private Shared Sub WithStandIn(ByVal test As Action(Of String, String))
        ' Each call gets a fresh data folder, so files one test writes are never seen by another.
        Dim folder = Path.Combine(Path.GetTempPath(), "LibraryTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' A free port is picked on every call, so the listener does not clash with another one.
        Dim port = Run.FreePort()
        ' The listener serves files from this folder; tests write files such as update.json into
        ' it.
        Dim listener = WebService.Program.Start(port, folder)
        Try
            test("http://127.0.0.1:" & port, folder)
        Finally
            ' This runs even when an assertion fails, so the listener always stops and the folder
            ' is removed.
            listener.Close()
            Directory.Delete(folder, True)
        End Try
    End Sub
#End Region

#Region "Licence"
    <Fact>
    Public Sub LicenceCallsAreRefusedByTheStandIn()
        WithStandIn(Sub(domain, folder)
                        ' The login is given the encrypted password, made with the key text "42".
                        Dim password = ZALROVIOEncryption.Encryption.Encrypt("secret", "42")
                        Dim login = CheckinModule.ZALROVIOProductLogin("owner", password, "42", False, False, domain)
                        ' A refusal comes back as code 401 with the service's message instead of
                        ' an exception.
                        Assert.Equal(401, login.Code)
                        Assert.Equal("Licence server stand-in: no licence is granted here.", login.Message)
                        ' Once refused, the entity list is empty and the activity call returns
                        ' False.
                        Assert.Empty(CheckinModule.GetAssignedEntityList("1", "42", False, domain))
                        Assert.False(CheckinModule.GeneralProductActivity("Store ID - 101", 42, False, "owner", domain))
                    End Sub)
    End Sub

    <Fact>
    Public Sub LicenceCallsWithTheServiceUnreachableFailWithoutThrowing()
        ' A port just found free has no listener, so the calls below find nothing to connect to.
        Dim domain = "http://127.0.0.1:" & Run.FreePort()
        Dim login = CheckinModule.ZALROVIOProductLogin("owner", "x", "42", False, False, domain)
        ' The code is non-zero and the message says the service could not be reached, while the
        ' list and activity results match the refused case.
        Assert.NotEqual(0, login.Code)
        Assert.Contains("could not be reached", login.Message)
        Assert.Empty(CheckinModule.GetAssignedEntityList("1", "42", False, domain))
        Assert.False(CheckinModule.GeneralProductActivity("Store ID - 101", 42, False, "owner", domain))
    End Sub
#End Region

#Region "Update"
    <Fact>
    Public Sub UpdateCheckLogsItsFindingAndStartsNoInstallWithoutAnInstaller()
        ' The running version comes from the entry assembly, or from this assembly when there is
        ' none.
        Dim running = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly()).GetName().Version
        WithStandIn(Sub(domain, folder)
                        Dim updateFile = Path.Combine(folder, "update.json")
                        Dim appFolder = Path.Combine(folder, "App")
                        Dim logFile = Path.Combine(folder, "Processing.log")
                        Dim updater As New ApplicationUpdater.ApplicationUpdater("42", False, domain)

                        ' The listed version equals the running one, so the check logs that the
                        ' program is up to date.
                        File.WriteAllText(updateFile, "[{""productId"":""42"",""version"":""" & running.ToString & """,""installerUrl"":""""}]")
                        updater.InstallUpdate(False, appFolder, folder, logFile, False, False)
                        ' A higher version with an empty installerUrl is logged as available, and
                        ' the log says it names no installer.
                        File.WriteAllText(updateFile, "[{""productId"":""42"",""version"":""999.0.0.0"",""installerUrl"":""""}]")
                        updater.InstallUpdate(False, appFolder, folder, logFile, False, False)
                        ' With True as the first argument, the call is logged as started by an
                        ' installer.
                        updater.InstallUpdate(True, appFolder, folder, logFile, False, False)

                        Dim lines = File.ReadAllLines(logFile)
                        ' Each call writes one log line, in call order.
                        Assert.Equal(3, lines.Length)
                        Assert.Contains("up to date", lines(0))
                        Assert.Contains("999.0.0.0 is available", lines(1))
                        Assert.Contains("names no installer", lines(1))
                        Assert.Contains("started by an installer", lines(2))
                        ' No call created the app folder, so nothing was installed.
                        Assert.False(Directory.Exists(appFolder))
                    End Sub)
    End Sub
#End Region

#Region "Summary and encryption"
    <Fact>
    Public Sub SummaryRowsBindToTheGridWithBlankDateAndMessageLast()
        Dim summary As New CommonClass.SummaryList
        summary.Add("Green Leaf Downtown", "101", "Sales", #11/2/2026#, "Posted")
        summary.Add("Green Leaf Uptown", "202", "Bills", Nothing, "No bills")
        ' The BindingContext lets the grid bind its data without being placed on a form.
        Using grid As New DataGridView With {.BindingContext = New BindingContext()}
            grid.DataSource = summary.ItemList
            Dim lastColumn = grid.Columns(grid.Columns.Count - 1)
            Assert.Equal("Message", lastColumn.Name)
            Assert.Equal("No bills", grid.Item(lastColumn.Index, 1).Value)
            Assert.Equal(#11/2/2026#, grid.Item("ProcessDate", 0).Value)
            ' The date given as Nothing shows as empty text.
            Assert.Equal("", grid.Item("ProcessDate", 1).FormattedValue)
        End Using
    End Sub

    <Fact>
    Public Sub EncryptGivesTheTextUnderAesWithTheDerivedKey()
        ' The stored bytes are a 16-byte salt, a 16-byte IV and then the cipher text, decoded from
        ' Base64.
        Dim stored = Convert.FromBase64String(ZALROVIOEncryption.Encryption.Encrypt("pa55 wörd", "42"))
        ' PBKDF2 over the key text, the stored salt and 10000 iterations yields the 32-byte AES
        ' key.
        Using derive As New Rfc2898DeriveBytes("42", stored.Take(16).ToArray(), 10000), aes As Aes = Aes.Create()
            aes.Key = derive.GetBytes(32)
            aes.IV = stored.Skip(16).Take(16).ToArray()
            Dim cipher = stored.Skip(32).ToArray()
            ' Decrypting with these parts must give the original UTF-8 text back, including the
            ' non-ASCII letter.
            Assert.Equal("pa55 wörd", Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(cipher, 0, cipher.Length)))
        End Using
    End Sub
#End Region

End Class

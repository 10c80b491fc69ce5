' Starts up the main form: it upgrades saved user settings, reads command-line switches and
' verifies the product login in a loop until the service accepts the credentials or the form
' closes. It then fetches the assigned entity list, runs the updater, prunes old logs and prepares
' the QB connection info and dropdown lists. It also migrates stored payment cross-references
' once, turning zero fee amounts into empty ones, after copying the settings file to a backup. The
' other handlers route menu picks to other forms, repeat the login for a user change, open release
' notes or logs, and keep the process button enabled only while a transaction checkbox is ticked.
Imports System.IO
Imports APIHelper
Imports CommonClass
Imports QBSDKHelperV2

Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "App Init"
    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'Needed for connect to APO
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        ' Any exception in the load path closes the form, and the Finally hides the splash on
        ' every way out, including the early Exit Sub returns inside the loop and switches.
        Try
            QBSDKHelper.CCRErrorMode.SetError()
            If New Version(My.Settings.SettingsVersion) < My.Application.Info.Version Then
                My.Settings.Upgrade()
                My.Settings.SettingsVersion = My.Application.Info.Version.ToString
                My.Settings.Save()
            End If

            ' Check for command line arguments
            ' Switches are matched without regard to case. Unknown arguments are ignored.
            For Each Arg As String In My.Application.CommandLineArgs

                If Arg.ToUpper = "XYZZY" Then
                ElseIf Arg.ToUpper = "HIDE" Then
                    hideGUI = True
                ElseIf Arg.ToUpper = "TESTAPI" Then
                    isTestWebAPI = True
                ElseIf Arg.ToUpper = "ALLENTITY" Then
                    allowAllEntity = True
                ElseIf Arg.ToUpper = "TREEZ3SANDBOX" Then
                    ' Answering No closes the form before folders, settings or login are touched.
                    Dim msgresult As MsgBoxResult = MessageBox.Show("Pointed to Treez 3 Sandbox URL." & vbLf & vbLf & " Continue er no?", "", MessageBoxButtons.YesNo)
                    If msgresult = MsgBoxResult.No Then
                        Me.Close()
                        Exit Sub
                    End If
                    isTreez3Sandbox = True
                ElseIf Arg.ToUpper = "DEMO" Then
                    demoLocation = "sparc-santarosa"
                ElseIf Arg.ToUpper = "INSTALLING" Then
                    installing = True
                End If
            Next

            ' Runs before appSettings is read from the common data folder and before any LogEntry
            ' call below.
            EstablishFoldersAndFiles()

            errorList = New List(Of ErrorItem)
            ActiveQBFileAndPath = ""

            ' Initialize
            SelectedTreezLocation = ""

            ' appSettings supplies TreezEntitySettings for the fee migration and LogFileRetention
            ' for log pruning further down.
            appSettings = New TreezToQBClassHelper.AppSettings(My.Settings.CommonDataFolder)
            Dim loginIsValid As Boolean = False

            ' Each pass asks for credentials only when the user name or encrypted password is
            ' empty, then verifies them with the web service. Code 0 ends the loop, code 601 with
            ' a Yes answer clears the stored credentials and loops again, and every other failure
            ' logs, shows a message unless hidden, and closes the form.
            Do While Not loginIsValid
                If String.IsNullOrEmpty(My.Settings.ZALROVIOUserName) Or String.IsNullOrEmpty(My.Settings.ZALROVIOEncryptedPassword) Then

                    Dim frm As New ProductLogin
                    frm.LoadProductLogin()
                    Dim response As DialogResult = DialogResult.Retry

                    ' The login dialog is shown again for as long as it returns Retry. Cancel
                    ' closes the main form, and any other result goes on to verification with
                    ' whatever the dialog left in My.Settings.
                    While response = DialogResult.Retry
                        response = frm.ShowDialog()
                    End While

                    If response = Windows.Forms.DialogResult.Cancel Then
                        Me.Close()
                        Exit Sub
                    End If
                End If

                ' The development domain needs confirmation on every pass of the loop, so a
                ' repeated login asks again.
                If webServiceDomain = "https://LanmevexDev.com" Then
                    Dim msgresult As MsgBoxResult = MessageBox.Show("Pointed to " & webServiceDomain & " Continue er no?", "", MessageBoxButtons.YesNo)
                    If msgresult = MsgBoxResult.No Then
                        Me.Close()
                        Exit Sub
                    End If
                End If

                zalrovioLogin = CheckinModule.ZALROVIOProductLogin(My.Settings.ZALROVIOUserName, My.Settings.ZALROVIOEncryptedPassword, "42", False, isTestWebAPI, webServiceDomain)

                ' demoText is rebuilt on each pass, and a kill date wins over a remaining count,
                ' e.g. a demo login with both KillDate and CountRemaining set shows only the
                ' expiry date.
                demoText = ""
                If zalrovioLogin.IsDemo Then
                    If zalrovioLogin.KillDate.HasValue Then
                        demoText = " (Trial Expires " & zalrovioLogin.KillDate.Value.ToShortDateString & ")"
                    ElseIf (zalrovioLogin.CountRemaining.HasValue) Then
                        demoText = " (Trial Count Remaining: " & zalrovioLogin.CountRemaining.Value.ToString & ")"
                    Else
                        demoText = " (Trial)"
                    End If

                End If

                If zalrovioLogin.Code = 0 Then
                    loginIsValid = True
                Else
                    LogEntry(logFile, "Product Verification Login failed.", False)
                    LogEntry(logFile, "Error Code: " & zalrovioLogin.Code.ToString & "  Error Message: " & zalrovioLogin.Message, False)
                    msg = "Product Verification failed." & vbLf & vbLf & "Error Code: " & zalrovioLogin.Code.ToString & vbLf & vbLf & "Error Message: " & zalrovioLogin.Message
                    ' With hideGUI set, a 601 skips the prompt and falls through to logging and
                    ' closing, so a hidden run never loops waiting for input.
                    If zalrovioLogin.Code = 601 Then

                        ' Invalid User Name Or Password. Re-enter login credentials. Reset User
                        If Not hideGUI Then
                            If MessageBox.Show(msg & vbLf & vbLf & "Re-enter login credentials?", "Product Verification", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                                My.Settings.ZALROVIOUserName = ""
                                My.Settings.ZALROVIOEncryptedPassword = ""
                                My.Settings.Save()
                                Continue Do
                            End If
                        End If
                    ElseIf zalrovioLogin.Code = 801 Then

                        ' The expiry wording replaces the message only when the GUI is shown;
                        ' hidden runs log the service's code and message instead.
                        If Not hideGUI Then
                            msg = "Your License Has Expired." & vbLf & vbLf & "Please Contact Lanmevex to renew your License."
                        End If
                    End If
                    LogEntry(logFile, msg, False)
                    If Not hideGUI Then
                        MessageBox.Show(msg, "Verification Error", MessageBoxButtons.OK)
                    End If
                    Me.Close()
                    Exit Sub
                End If
            Loop

            ' CustomerId and MaxDatabaseLicense are read with .Value, so a successful login
            ' lacking either throws here and the outer Catch closes the form.
            assignedEntityList = CheckinModule.GetAssignedEntityList(zalrovioLogin.CustomerId.Value.ToString, "42", False, "https://lanmevexcomputerservice.com")
            maxDatabaseLicense = zalrovioLogin.MaxDatabaseLicense.Value

            ' Hiding the release-notes item by name when no URL is returned keeps
            ' HelpReleaseNoteMenuItem_Click from being offered without a URL set here.
            If String.IsNullOrEmpty(zalrovioLogin.ReleaseNotesURL) Then

                For Each itm As ToolStripDropDownItem In HelpToolStripMenuItem.DropDownItems
                    If itm.Name = "HelpReleaseNoteMenuItem" Then
                        itm.Visible = False
                        Exit For
                    End If
                Next

            Else
                releaseNotesURL = zalrovioLogin.ReleaseNotesURL
            End If

            ' The installing flag from the INSTALLING switch is passed through, together with the
            ' test flags and the same service domain used for login.
            Dim Update As New ApplicationUpdater.ApplicationUpdater("42", isTestWebAPI, webServiceDomain)
            Update.InstallUpdate(installing, appFolder, My.Settings.CommonDataFolder, logFile, isTestMode, isTestWebAPI)

            ' Each pattern is pruned with the same retention setting; the wildcard
            ' "Processing_*.log" also matches the error log names, so both kinds are covered.
            DeleteOldLogs(logFile, "Processing_Error_*.log", appSettings.LogFileRetention)
            DeleteOldLogs(logFile, "Processing_*.log", appSettings.LogFileRetention)

            DeleteOldLogs(logFile, "Processing Error *.xls*", appSettings.LogFileRetention)
            DeleteOldLogs(logFile, "Processing *.xls*", appSettings.LogFileRetention)

            ' connInfo captures QBApp and useCurrentOpenQBFile as they stand at load time.
            connInfo = New QBSDKHelper.QBConnectionInfo
            connInfo.QbApp = QBApp
            connInfo.UseCurrentOpenQBFile = useCurrentOpenQBFile

            TreezAdultMedicalGroupByList = New List(Of String)
            TreezAdultMedicalGroupByList.Add("Item")
            TreezAdultMedicalGroupByList.Add("Class")
            ' Sorting with String.CompareTo orders the lists as "Class", "Item" and "Adult Use",
            ' "Medical 3rd Party", "Medical Use".
            TreezAdultMedicalGroupByList.Sort(Function(x, y) x.CompareTo(y))

            TreezAdultMedicalTypesList = New List(Of String)
            TreezAdultMedicalTypesList.Add("Adult Use")
            TreezAdultMedicalTypesList.Add("Medical Use")
            TreezAdultMedicalTypesList.Add("Medical 3rd Party")
            TreezAdultMedicalTypesList.Sort(Function(x, y) x.CompareTo(y))

            ' One-time migration: an entity counts as already converted when any of its xrefs has
            ' no FeeAmount; otherwise every zero fee becomes Nothing. Example: fees {0, 2.5}
            ' become {Nothing, 2.5} and settingsChanged is set, so the next load sees a Nothing
            ' and skips that entity. Fees {1, 2} are kept unchanged and do not set the flag.
            If appSettings.TreezEntitySettings IsNot Nothing AndAlso appSettings.TreezEntitySettings.Count > 0 Then
                Dim settingsChanged As Boolean = False
                Dim updatedSettings As TreezToQBClassHelper.AppSettings = appSettings
                Dim entityList As New List(Of TreezToQBClassHelper.TreezEntity)

                For Each entity As TreezToQBClassHelper.TreezEntity In appSettings.TreezEntitySettings
                    If entity.PaymentItemXref IsNot Nothing AndAlso entity.PaymentItemXref.Count > 0 Then
                        Dim alreadyConverted As Boolean = False
                        For Each xref As TreezToQBClassHelper.PaymentXref In entity.PaymentItemXref
                            If Not xref.FeeAmount.HasValue Then
                                alreadyConverted = True
                                Exit For
                            End If
                        Next

                        If alreadyConverted Then
                            entityList.Add(entity)
                        Else
                            Dim newEntity As TreezToQBClassHelper.TreezEntity = entity
                            Dim xrefList As New List(Of TreezToQBClassHelper.PaymentXref)
                            For Each xref As TreezToQBClassHelper.PaymentXref In entity.PaymentItemXref
                                ' Only exact zeros are cleared; non-zero fees are copied into the
                                ' new list as they are.
                                If xref.FeeAmount.HasValue AndAlso xref.FeeAmount.Value = 0 Then
                                    xref.FeeAmount = Nothing
                                    settingsChanged = True
                                End If
                                xrefList.Add(xref)
                            Next
                            newEntity.PaymentItemXref = xrefList
                            entityList.Add(newEntity)
                        End If
                    Else
                        entityList.Add(entity)
                    End If
                Next

                ' The file is rewritten only when at least one fee was actually cleared, so loads
                ' after the migration leave it alone.
                If settingsChanged Then
                    updatedSettings.TreezEntitySettings = entityList
                    strXMLAppSettingsFullFileName = CStr(BuildFullFilename(My.Settings.CommonDataFolder, My.Settings.SettingsXMLFileName, "\"))

                    ' The backup name puts "_B4PayMap" before the extension in the same folder,
                    ' e.g. Settings.xml becomes Settings_B4PayMap.xml. An existing backup is never
                    ' overwritten, so it keeps the first pre-migration copy, and a failed copy is
                    ' ignored so the migration still goes ahead.
                    Dim backupFileName As Object = BuildFullFilename(My.Settings.CommonDataFolder, My.Settings.SettingsXMLFileName, "\")
                    backupFileName = BuildFullFilename(Path.GetDirectoryName(backupFileName), Path.GetFileNameWithoutExtension(backupFileName) + "_B4PayMap" + Path.GetExtension(backupFileName), "\")

                    If Not File.Exists(CStr(backupFileName)) Then
                        Try
                            File.Copy(strXMLAppSettingsFullFileName, CStr(backupFileName))
                        Catch copyEx As Exception
                        End Try
                    End If

                    Try
                        ' After saving, appSettings is read again from disk so the rest of the
                        ' form works from the saved file. A failed save shows the inner
                        ' exception's detail when there is one and closes the form.
                        updatedSettings.Save(strXMLAppSettingsFullFileName)
                        appSettings = New TreezToQBClassHelper.AppSettings(My.Settings.CommonDataFolder)
                    Catch saveEx As Exception
                        Dim errMsg As String = "Error saving the updated Settings data" & vbLf & vbLf
                        If saveEx.InnerException Is Nothing Then
                            errMsg = errMsg & saveEx.Message & vbLf & vbLf & saveEx.StackTrace
                        Else
                            errMsg = errMsg & saveEx.InnerException.Message & vbLf & vbLf & saveEx.InnerException.StackTrace
                        End If
                        MessageBox.Show(errMsg, "Settings File Save Error", MessageBoxButtons.OK)
                        Me.Close()
                        Exit Sub
                    End Try
                End If
            End If

            ' checkedIn is cleared and the form reset only after login, update, pruning and
            ' migration have all succeeded.
            checkedIn = False
            ResetForm()

        Catch ex As Exception
            Me.Close()
            Exit Sub

        Finally

            Splash.Hide()
        End Try
    End Sub

#End Region

#Region "Menu Events"

    ''' <summary>
    ''' Both menu forms get the current location, which stays empty until one is chosen.
    ''' </summary>
    Private Sub menuFileSettingsTree_Click(sender As Object, e As EventArgs) Handles menuFileSettingsTree.Click
        CallTreezToQBSettingsTreeForm(SelectedTreezLocation)
    End Sub

    Private Sub menuFileDeleteTransactions_Click(sender As Object, e As EventArgs) Handles menuFileDeleteTransactions.Click
        CallDeleteTransactionsForm(SelectedTreezLocation)
    End Sub

    ''' <summary>
    ''' Clearing the stored credentials first means the first pass always opens the login dialog.
    ''' The verification rules then match Main_Load, except that there is no development-domain
    ''' confirmation and maxDatabaseLicense is not refreshed.
    ''' </summary>
    Private Sub menuFileChangeUser_Click(sender As Object, e As EventArgs) Handles menuFileChangeUser.Click
        Dim loginIsValid As Boolean = False

        My.Settings.ZALROVIOUserName = ""
        My.Settings.ZALROVIOEncryptedPassword = ""
        My.Settings.Save()

        While loginIsValid = False
            If String.IsNullOrEmpty(My.Settings.ZALROVIOUserName) Or String.IsNullOrEmpty(My.Settings.ZALROVIOEncryptedPassword) Then

                Dim frm As New ProductLogin
                frm.LoadProductLogin()
                Dim response As DialogResult = DialogResult.Retry

                While response = DialogResult.Retry
                    response = frm.ShowDialog()
                End While

                If response = Windows.Forms.DialogResult.Cancel Then
                    Me.Close()
                    Exit Sub
                End If
            End If

            zalrovioLogin = CheckinModule.ZALROVIOProductLogin(My.Settings.ZALROVIOUserName, My.Settings.ZALROVIOEncryptedPassword, "42", False, isTestWebAPI, webServiceDomain)

            demoText = ""
            If zalrovioLogin.IsDemo Then
                If zalrovioLogin.KillDate.HasValue Then
                    demoText = " (Trial Expires " & zalrovioLogin.KillDate.Value.ToShortDateString & ")"
                ElseIf (zalrovioLogin.CountRemaining.HasValue) Then
                    demoText = " (Trial Count Remaining: " & zalrovioLogin.CountRemaining.Value.ToString & ")"
                Else
                    demoText = " (Trial)"
                End If

            End If

            If zalrovioLogin.Code = 0 Then
                loginIsValid = True
            Else
                LogEntry(logFile, "Product Verification Login failed.", False)
                LogEntry(logFile, "Error Code: " & zalrovioLogin.Code.ToString & "  Error Message: " & zalrovioLogin.Message, False)
                msg = "Product Verification failed." & vbLf & vbLf & "Error Code: " & zalrovioLogin.Code.ToString & vbLf & vbLf & "Error Message: " & zalrovioLogin.Message
                If zalrovioLogin.Code = 601 Then

                    ' Invalid User Name Or Password. Re-enter login credentials. Reset User
                    If Not hideGUI Then
                        If MessageBox.Show(msg & vbLf & vbLf & "Re-enter login credentials?", "Product Verification", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                            My.Settings.ZALROVIOUserName = ""
                            My.Settings.ZALROVIOEncryptedPassword = ""
                            My.Settings.Save()
                            ' Continue While goes back to the outer While, because the inner Retry
                            ' loop has already ended, so the cleared credentials bring up the
                            ' dialog again.
                            Continue While
                        End If
                    End If
                ElseIf zalrovioLogin.Code = 801 Then
                    If Not hideGUI Then
                        msg = "Your License Has Expired." & vbLf & vbLf & "Please Contact Lanmevex to renew your License."
                    End If
                End If
                LogEntry(logFile, msg, False)
                If Not hideGUI Then
                    MessageBox.Show(msg, "Verification Error", MessageBoxButtons.OK)
                End If
                Me.Close()
                Exit Sub

            End If
        End While

        ' Success here also assumes CustomerId has a value. The location choices are then rebuilt
        ' from the new user's assigned entities before the form is reset.
        assignedEntityList = CheckinModule.GetAssignedEntityList(zalrovioLogin.CustomerId.Value.ToString, "42", False, "https://lanmevexcomputerservice.com")

        SetupLocationSelection()

        ResetForm()
    End Sub

#End Region

#Region "Help Menu Events"

    ''' <summary>
    ''' UseShellExecute lets the shell open the URL in the default handler rather than running it as
    ''' a program.
    ''' </summary>
    Private Sub HelpReleaseNoteMenuItem_Click(sender As Object, e As EventArgs) Handles HelpReleaseNoteMenuItem.Click
        Dim newProcess As New Process()
        newProcess.StartInfo = New ProcessStartInfo(releaseNotesURL)
        newProcess.StartInfo.UseShellExecute = True
        newProcess.Start()
    End Sub

    Private Sub HelpViewLogsMenuItem_Click(sender As Object, e As EventArgs) Handles HelpViewLogsMenuItem.Click
        ViewLogs()
    End Sub

    Private Sub HelpAboutMenuItem_Click(sender As Object, e As EventArgs) Handles HelpAboutMenuItem.Click
        Dim aboutBox As New AboutBox1
        aboutBox.ShowDialog(Me)
    End Sub
#End Region

#Region "Label Link Events"
    Private Sub lnkViewLogs_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkViewLogs.LinkClicked
        ViewLogs()
    End Sub
#End Region

#Region "Checkbox Events"

    ''' <summary>
    ''' Only visible boxes follow the master checkbox, so hidden transaction types keep their state.
    ''' Each assignment raises the shared CheckedChanged handler below, which updates the button.
    ''' </summary>
    Private Sub cbProcessSelected_CheckedChanged(sender As Object, e As EventArgs) Handles cbProcessSelected.CheckedChanged

        If cbProcessReceipts.Visible Then
            cbProcessReceipts.Checked = cbProcessSelected.Checked
        End If
        If cbProcessBills.Visible Then
            cbProcessBills.Checked = cbProcessSelected.Checked
        End If
        If cbProcessVendorCredits.Visible Then
            cbProcessVendorCredits.Checked = cbProcessSelected.Checked
        End If
        If cbCashDrop.Visible Then
            cbCashDrop.Checked = cbProcessSelected.Checked
        End If
        If cbInvAdjustment.Visible Then
            cbInvAdjustment.Checked = cbProcessSelected.Checked
        End If
    End Sub

    ''' <summary>
    ''' One handler serves all five boxes: the button is enabled while at least one is checked,
    ''' including a hidden box left checked.
    ''' </summary>
    Private Sub cbProcessReceipts_CheckedChanged(sender As Object, e As EventArgs) Handles cbProcessReceipts.CheckedChanged, cbProcessBills.CheckedChanged, cbProcessVendorCredits.CheckedChanged, cbCashDrop.CheckedChanged, cbInvAdjustment.CheckedChanged
        If cbProcessReceipts.Checked = True Or cbProcessBills.Checked = True Or cbProcessVendorCredits.Checked = True Or cbCashDrop.Checked = True Or cbInvAdjustment.Checked = True Then
            btnProcessSelected.Enabled = True
        Else
            btnProcessSelected.Enabled = False
        End If
    End Sub

#End Region

End Class

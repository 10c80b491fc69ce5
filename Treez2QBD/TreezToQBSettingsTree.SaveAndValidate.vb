' Implements the settings form's browse, exit, save and validation handlers and its reaction to
' the QuickBooks file list. Saving goes from SaveSettings to ValidateSettings, which chains check
' functions. Each check takes the error text gathered so far, appends its own messages through
' UpdateErrorMessage and returns the result, and an empty string means valid. The handlers share
' form-level state: dataChanged and atMaxEntity decide whether exiting prompts, appSettings is
' reloaded from the shared folder at several points, and initializing is set around programmatic
' control changes so that guarded event handlers ignore them.
Imports System.IO

Partial Public Class TreezToQBSettingsTree
    Inherits Form

#Region "Search Folder Functions"
    ''' <summary>
    ''' Starts browsing in the folder of the open QuickBooks file when one is known, otherwise in
    ''' appFolder, so the user begins near the data already in use.
    ''' </summary>
    Private Sub btnBrowseSharedFolder_Click(sender As Object, e As EventArgs) Handles btnBrowseSharedFolder.Click
        Try
            'Clear the global for the selected file path.
            defaultSharedFolderPath = ""
            'Open the Folder Browser dialog to search for file.
            Dim fldrSearch As New FolderBrowserDialog

            If Not String.IsNullOrEmpty(qbPathAndFileName) Then
                fldrSearch.SelectedPath = Path.GetDirectoryName(qbPathAndFileName)
            Else
                fldrSearch.SelectedPath = appFolder
            End If
            Try
                fldrSearch.ShowNewFolderButton = True
                Dim fldrResult As DialogResult = fldrSearch.ShowDialog()
                If fldrResult = DialogResult.OK Then
                    'Save the full path and make it the global value.
                    defaultSharedFolderPath = fldrSearch.SelectedPath
                    ' Assigning the text raises txtSharedFolder_TextChanged. When not
                    ' initializing, that handler may offer to adopt a settings file already in the
                    ' chosen folder and close the form, and it marks the data as changed.
                    txtSharedFolder.Text = defaultSharedFolderPath
                Else
                    ' Cancelling leaves the folder shown as it was.
                    defaultSharedFolderPath = ""
                End If
            Catch iox As AccessViolationException
                ' Both inner handlers rethrow a new exception whose message is the caught
                ' exception's stack trace. The outer handler then shows that text in the error
                ' box.
                Throw New Exception(iox.StackTrace)
            Catch ex As Exception
                Throw New Exception(ex.StackTrace)
            End Try
            Exit Sub
        Catch ex As Exception
            MessageBox.Show("Error browsing for Shared Folder:" & vbLf & vbLf & ex.Message, "Browse Directory Error", MessageBoxButtons.OK)
            Exit Sub
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' A changed form prompts before closing only when the maximum entity count has not been
    ''' reached. At the maximum it closes without asking, even if data changed.
    ''' </summary>
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        If dataChanged And Not atMaxEntity Then
            If MessageBox.Show("Do you want to exit without saving?", "Data Changed", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                Close()
            End If
        Else
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Runs however the form closes, including the Close call in txtSharedFolder_TextChanged, so
    ''' the QuickBooks file is closed on every exit path.
    ''' </summary>
    Private Sub TreezToQBSettingsTree_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        CloseQBFile()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        SaveSettings()
    End Sub

#Region "Cursor Functions"
    ''' <summary>
    ''' DoEvents lets the form process pending messages so the cursor change appears before any
    ''' long-running work that follows.
    ''' </summary>
    Private Sub RegularCursor()
        UseWaitCursor = False
        Cursor = Cursors.Default
        Application.DoEvents()
    End Sub

    Private Sub WaitCursor()
        Cursor = Cursors.WaitCursor
        UseWaitCursor = True
        Application.DoEvents()
    End Sub
#End Region

#Region "Validation And Save Methods"

    ''' <summary>
    ''' Calls ValidateSettings with no type, so only the shared folder and log retention are checked
    ''' here and entity fields are not. In-memory connection and entity lists take priority, and a
    ''' list left as Nothing falls back to the copy read from the current settings file.
    ''' </summary>
    Private Sub SaveSettings()
        Dim validMessage As String = ValidateSettings()
        If String.IsNullOrEmpty(validMessage) Then
            'Get the New Settings info.
            'NOTE: the settings list will be full if the maximum number of entities were configured so we must manually get the data.
            Dim newAppSettings As New AppSettings()
            'Get All the latest appsettings. Needed for detecting the changed shared folder and saving to the new location. 
            appFolder = My.Settings.CommonDataFolder
            ' This reads the file from the folder saved before this edit, and it must run
            ' before CommonDataFolder is overwritten below. The fallback connections and
            ' entities below then come from the old folder's file and get written into the new
            ' folder. Reading after the overwrite would look in the new folder, which may hold
            ' no settings file yet.
            appSettings = New AppSettings(My.Settings.CommonDataFolder)
            'Only update the Connections if they have changed.
            If qbFileInfoList Is Nothing Then
                newAppSettings.QBFileInfoList = appSettings.QBFileInfoList
            Else
                newAppSettings.QBFileInfoList = qbFileInfoList
            End If
            'Update the log file retention days.
            newAppSettings.LogFileRetention = CInt(txtLogRetention.Text)
            'Only update the Entities if Any have changed.
            If entitySettingsList Is Nothing Then
                newAppSettings.TreezEntitySettings = appSettings.TreezEntitySettings
            Else

                newAppSettings.TreezEntitySettings = entitySettingsList
            End If
            'Save the new settings to the selected file. (Full path and filename).
            strXMLAppSettingsFullFileName = Path.Combine(txtSharedFolder.Text.Trim(), My.Settings.SettingsXMLFileName)
            Try
                'Save the New settings file. Save replaces the old version only once the new one
                'is written.
                newAppSettings.Save(strXMLAppSettingsFullFileName)
                ' The folder setting moves to the new folder only once its settings file is written.
                My.Settings.CommonDataFolder = txtSharedFolder.Text.Trim()
                'Save the settings file.
                My.Settings.Save()
                'Reload the appsetings file or collection after deleting the file and saving the new version to ensure the current collection is loaded.
                appSettings = New AppSettings(My.Settings.CommonDataFolder)
                ' Reached only after both the file and My.Settings are saved. A failure in the Try
                ' block leaves dataChanged as it was, so exiting still prompts.
                dataChanged = False
                ' Recomputed from the reloaded file. With maxDatabaseLicense 3, two saved entities
                ' give False and three give True, which also turns off the unsaved-changes prompt
                ' in btnExit_Click.
                If appSettings.TreezEntitySettings.Count < maxDatabaseLicense Then
                    atMaxEntity = False
                Else
                    atMaxEntity = True
                End If

            Catch ex As Exception
                ' If the new file cannot be written, My.Settings.CommonDataFolder has not been
                ' moved yet, so the app keeps pointing at the old folder.
                MessageBox.Show("Error saving the updated Settings data", "Settings File Save Error", MessageBoxButtons.OK)
                Exit Sub
            End Try
        Else
            ' validMessage holds one problem per line, built by UpdateErrorMessage.
            MessageBox.Show("Please correct the following validation issues:" & vbLf & vbLf & validMessage)
        End If
    End Sub

    ''' <summary>
    ''' "SharedFolder" and the default empty type run the same two checks, and "Entity" runs only
    ''' ValidateEntity. Any other value runs no check and returns an empty string, which callers
    ''' read as valid.
    ''' </summary>
    Private Function ValidateSettings(Optional validationType As String = "") As String
        Dim validString As String = ""
        If validationType = "SharedFolder" Then
            validString = ValidateSharedFolder(validString)
            validString = ValidateLogRetention(validString)
        ElseIf validationType = "Entity" Then
            validString = ValidateEntity(validString)
        ElseIf validationType = "" Then
            validString = ValidateSharedFolder(validString)
            validString = ValidateLogRetention(validString)
        End If
        Return validString
    End Function

    ''' <summary>
    ''' Separates messages with a line feed only after the first. Appending "A" to "" gives "A", and
    ''' then appending "B" gives "A" &amp; vbLf &amp; "B".
    ''' </summary>
    Private Function UpdateErrorMessage(errorMsg As String, newError As String) As String
        If Not String.IsNullOrEmpty(errorMsg) Then
            errorMsg &= vbLf
        End If
        errorMsg &= newError
        Return errorMsg
    End Function

    ''' <summary>
    ''' The blank test uses the untrimmed text while the existence test trims it. Text of only
    ''' spaces therefore passes as not blank but reports "invalid", because Directory.Exists returns
    ''' False for an empty path.
    ''' </summary>
    Private Function ValidateSharedFolder(errorMsg) As String
        If String.IsNullOrEmpty(txtSharedFolder.Text) Then
            errorMsg = UpdateErrorMessage(errorMsg, "Shared Folder cannot be blank.")
        ElseIf Not Directory.Exists(txtSharedFolder.Text.Trim) Then
            errorMsg = UpdateErrorMessage(errorMsg, "Shared Folder name is invalid.")
        End If
        Return errorMsg
    End Function

    ''' <summary>
    ''' Replaces the shared TreezAPI field with a new instance on every call. A non-numeric Store
    ''' Number such as "abc" makes CInt throw, and the catch reports a failed connection followed by
    ''' the conversion error's message.
    ''' </summary>
    Private Function ValidateAPIConnection() As String
        Dim errorMsg As String = ""
        If String.IsNullOrEmpty(txtAPIStoreId.Text.Trim) Then
            errorMsg = UpdateErrorMessage(errorMsg, "Treez Store Number is required.")

        End If
        If Not String.IsNullOrEmpty(txtAPIStoreId.Text.Trim) Then
            'Test the API connection with the supplied data.
            Try
                TreezAPI = New Treez_3_API_Helper.TreezAPI(isTreez3Sandbox, webServiceDomain)
                If Not TreezAPI.isValidTreezAPIConnection(CInt(txtAPIStoreId.Text.Trim)) Then
                    errorMsg = UpdateErrorMessage(errorMsg, "Connection to Treez API database failed. Verify the Store Number.")
                End If
            Catch ex As Exception
                errorMsg = UpdateErrorMessage(errorMsg, "Connection to Treez API database failed. " & ex.Message)
            End Try
        End If
        Return errorMsg
    End Function

    ''' <summary>
    ''' "7" passes. "0" and "-3" parse but report the greater-than-zero message, while "abc" or an
    ''' empty box fails TryParse and reports the positive-integer message. Exactly one message is
    ''' added for any bad value.
    ''' </summary>
    Private Function ValidateLogRetention(errorMsg) As String
        'Validation required.
        ' 1. Must be a non-zero
        ' 2. Must be a positive integer.
        Dim logDays As Integer
        If Integer.TryParse(txtLogRetention.Text, logDays) Then
            If logDays <= 0 Then
                errorMsg = UpdateErrorMessage(errorMsg, "Log Retention Days must be greater than zero.")
            End If
        Else
            errorMsg = UpdateErrorMessage(errorMsg, "Log Retention Days must be a positive integer.")
        End If
        Return errorMsg
    End Function


    ''' <summary>
    ''' Runs every check rather than stopping at the first failure, so the user sees all problems at
    ''' once. A blank Store ID is reported twice: once through ValidateAPIConnection and again by
    ''' the Store ID check below.
    ''' </summary>
    Private Function ValidateEntity(errorMsg) As String
        If String.IsNullOrEmpty(txtEntityName.Text) Then
            errorMsg = UpdateErrorMessage(errorMsg, "Entity Name is required.")
        End If
        Dim connMsg As String = ValidateAPIConnection()
        If Not String.IsNullOrEmpty(connMsg) Then
            errorMsg = UpdateErrorMessage(errorMsg, connMsg)
        End If
        If String.IsNullOrEmpty(txtAPIStoreId.Text) Then
            errorMsg = UpdateErrorMessage(errorMsg, "Treez Strore ID is required.")
        End If
        ' Index 0 of the QuickBooks file combo is treated as the unselected entry.
        If cmbEntityQBFile.SelectedIndex = 0 Then
            errorMsg = UpdateErrorMessage(errorMsg, "QuickBooks File selection is required.")
        End If
        'Check for existing entity name with different ID from the current entity being modified and prevent it from being saved. 
        If lbEntity.SelectedIndex >= 0 Then
            ' With an entity selected, a name match is a conflict unless it is the entity being
            ' edited, which lblEntityID identifies. Names compare case-insensitively against the
            ' trimmed text. Editing Id G with text "main " passes against "Main" with Id G, but
            ' another "MAIN" with Id H, or a matching entry with no Id while the label has one, is
            ' a conflict.
            Dim badName As Boolean = False
            For Each ent As TreezEntity In lbEntity.Items
                If ent.EntityName.ToUpper = txtEntityName.Text.Trim.ToUpper Then
                    If Not ent.Id.HasValue Then
                        If Not String.IsNullOrEmpty(lblEntityID.Text) Then
                            badName = True
                        End If
                    Else
                        If String.IsNullOrEmpty(lblEntityID.Text) Then
                            badName = True
                        ElseIf ent.Id <> Guid.Parse(lblEntityID.Text) Then
                            badName = True
                        End If
                    End If
                End If
                If badName = True Then
                    errorMsg = UpdateErrorMessage(errorMsg, "Entity Name is already used.")
                    Exit For
                End If
            Next
        Else
            ' With no entity selected, the entry is new, so any case-insensitive match with a
            ' listed name is a conflict.
            For Each ent As TreezEntity In lbEntity.Items
                If ent.EntityName.ToUpper = txtEntityName.Text.Trim.ToUpper Then
                    errorMsg = UpdateErrorMessage(errorMsg, "Entity Name is already used.")
                    Exit For
                End If
            Next
        End If
        ' A combo fails when nothing is selected, or when index 0 is selected and either the list
        ' has several items or that item is named "<Not Selected>". ["<Not Selected>", "Cust A"]
        ' at index 0 fails, while ["Cust A"] at index 0 passes. The same rule is repeated for each
        ' required QuickBooks combo below.
        If cmbSalesRecCustomer.SelectedIndex < 0 OrElse (cmbSalesRecCustomer.SelectedIndex = 0 And (cmbSalesRecCustomer.Items.Count > 1 Or cmbSalesRecCustomer.SelectedItem.Name = "<Not Selected>")) Then
            errorMsg = UpdateErrorMessage(errorMsg, "QB Sales Receipt Customer selection is required.")
        End If
        If cmbPointsAccount.SelectedIndex < 0 OrElse (cmbPointsAccount.SelectedIndex = 0 And (cmbPointsAccount.Items.Count > 1 Or cmbPointsAccount.SelectedItem.Name = "<Not Selected>")) Then
            errorMsg = UpdateErrorMessage(errorMsg, "QB Points Payment Item selection is required.")
        End If
        If cmbCardFeesItem.SelectedIndex < 0 OrElse (cmbCardFeesItem.SelectedIndex = 0 And (cmbCardFeesItem.Items.Count > 1 Or cmbCardFeesItem.SelectedItem.Name = "<Not Selected>")) Then
            errorMsg = UpdateErrorMessage(errorMsg, "QB Card Fees Item selection is required.")
        End If
        If cmbTipItem.SelectedIndex < 0 OrElse (cmbTipItem.SelectedIndex = 0 And (cmbTipItem.Items.Count > 1 Or cmbTipItem.SelectedItem.Name = "<Not Selected>")) Then
            errorMsg = UpdateErrorMessage(errorMsg, "QB Tip Item selection is required.")
        End If
        If cmbSubtotalItem.SelectedIndex < 0 OrElse (cmbSubtotalItem.SelectedIndex = 0 And (cmbSubtotalItem.Items.Count > 1 Or cmbSubtotalItem.SelectedItem.Name = "<Not Selected>")) Then
            errorMsg = UpdateErrorMessage(errorMsg, "QB Subtotal Item selection is required.")
        End If
        If cmbTotalSalesOffestItem.SelectedIndex < 0 OrElse (cmbTotalSalesOffestItem.SelectedIndex = 0 And (cmbTotalSalesOffestItem.Items.Count > 1 Or cmbTotalSalesOffestItem.SelectedItem.Name = "<Not Selected>")) Then
            errorMsg = UpdateErrorMessage(errorMsg, "QB Total Sales Offset Item selection is required.")
        End If
        ' Discount and return items are only required when their display options are checked, and
        ' the same placeholder rule applies.
        If cbShowDiscount.Checked Then
            If cmbDiscountItem.SelectedIndex < 0 OrElse (cmbDiscountItem.SelectedIndex = 0 AndAlso (cmbDiscountItem.Items.Count > 1 OrElse cmbDiscountItem.SelectedItem.Name = "<Not Selected>")) Then
                errorMsg = UpdateErrorMessage(errorMsg, "QB Discount Item selection is required to show discounts.")
            End If
        End If
        If cbShowReturn.Checked Then
            If cmbReturnItem.SelectedIndex < 0 OrElse (cmbReturnItem.SelectedIndex = 0 AndAlso (cmbReturnItem.Items.Count > 1 OrElse cmbReturnItem.SelectedItem.Name = "<Not Selected>")) Then
                errorMsg = UpdateErrorMessage(errorMsg, "QB Item selection is required to show returns.")
            End If
        End If
        ' The adult/medical breakout only needs some selection in its two combos. Index 0 counts
        ' as chosen here, unlike the placeholder rule used for the QuickBooks combos.
        If cbBreakoutAdultMedical.Checked Then
            If cmbGroupAdultMedicalBy.SelectedIndex < 0 Then
                errorMsg = UpdateErrorMessage(errorMsg, "Adult/Medical grouping is required")
            End If
        End If
        If cbBreakoutAdultMedical.Checked Then
            If cmbGroupMedicalThirdParty.SelectedIndex < 0 Then
                errorMsg = UpdateErrorMessage(errorMsg, "Medical 3rd Party selection is required")
            End If
        End If
        If cmbBillAPAccount.SelectedIndex < 0 OrElse (cmbBillAPAccount.SelectedIndex = 0 And (cmbBillAPAccount.Items.Count > 1 Or cmbBillAPAccount.SelectedItem.Name = "<Not Selected>")) Then
            errorMsg = UpdateErrorMessage(errorMsg, "QB Bill A/P Account selection is required.")
        End If
        If cmbBillExciseCOGSAccount.SelectedIndex < 0 OrElse (cmbBillExciseCOGSAccount.SelectedIndex = 0 And (cmbBillExciseCOGSAccount.Items.Count > 1 Or cmbBillExciseCOGSAccount.SelectedItem.Name = "<Not Selected>")) Then
            errorMsg = UpdateErrorMessage(errorMsg, "QB Bill Excise COGS Account selection is required.")
        End If
        If cmbBillNonProductOffsetAccount.SelectedIndex < 0 OrElse (cmbBillNonProductOffsetAccount.SelectedIndex = 0 And (cmbBillNonProductOffsetAccount.Items.Count > 1 Or cmbBillNonProductOffsetAccount.SelectedItem.Name = "<Not Selected>")) Then
            errorMsg = UpdateErrorMessage(errorMsg, "QB Bill Credit Non-Product Offset Account selection is required.")
        End If
        If cmbDropClearingAccount.SelectedIndex < 0 OrElse (cmbDropClearingAccount.SelectedIndex = 0 And (cmbDropClearingAccount.Items.Count > 1 Or cmbDropClearingAccount.SelectedItem.Name = "<Not Selected>")) Then
            errorMsg = UpdateErrorMessage(errorMsg, "QB Asset Clearing Account selection is required.")
        End If
        ' The excise adjustment account is needed only when excise tax is kept out of COGS. When
        ' cbExciseInCOGS is checked, the combo is not examined at all.
        If cbExciseInCOGS.Checked = False AndAlso (cmbInvAdjustExciseTaxAdjustment.SelectedIndex < 0 OrElse (cmbInvAdjustExciseTaxAdjustment.SelectedIndex = 0 And (cmbInvAdjustExciseTaxAdjustment.Items.Count > 1 Or cmbInvAdjustExciseTaxAdjustment.SelectedItem.Name = "<Not Selected>"))) Then
            errorMsg = UpdateErrorMessage(errorMsg, "QB Excise Tax Adjustment Account selection is required when Excise Tax is not included in COGS.")
        End If
        ' The cross-reference lists are read from currentEntity rather than from form controls,
        ' and each must exist and hold at least one entry.
        If currentEntity.ProductXref Is Nothing OrElse currentEntity.ProductXref.Count = 0 Then
            errorMsg = UpdateErrorMessage(errorMsg, "Products must be set up.")
        End If
        If currentEntity.PaymentItemXref Is Nothing OrElse currentEntity.PaymentItemXref.Count = 0 Then
            errorMsg = UpdateErrorMessage(errorMsg, "Payment Items must be set up.")
        End If
        If currentEntity.TaxItemXref Is Nothing OrElse currentEntity.TaxItemXref.Count = 0 Then
            errorMsg = UpdateErrorMessage(errorMsg, "Tax Items must be set up.")
        End If
        Return errorMsg
    End Function



#End Region

#Region "Shared Folder Settings Form"

    ''' <summary>
    ''' Runs on every text change, including each keystroke, while not initializing. Choosing Yes
    ''' switches CommonDataFolder to the found folder and closes the form without going through
    ''' SaveSettings. Choosing No records the folder in origAppFolder.
    ''' </summary>
    Private Sub txtSharedFolder_TextChanged(sender As Object, e As EventArgs) Handles txtSharedFolder.TextChanged
        If Not initializing Then
            'Check for the existance of the Settings File.
            If File.Exists(Path.Combine(txtSharedFolder.Text, My.Settings.SettingsXMLFileName)) Then
                If MessageBox.Show("Do you want to use the shared data found in the selected folder?", "Shared Data", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                    My.Settings.CommonDataFolder = txtSharedFolder.Text.Trim
                    My.Settings.Save()
                    Me.Close()
                Else
                    origAppFolder = txtSharedFolder.Text.Trim
                End If
            End If
            ' Set on every change outside initialization, including after the Yes path's Close
            ' call returns.
            dataChanged = True
        End If
    End Sub

#End Region

#Region "QuickBooks File Methods"

    ''' <summary>
    ''' Compares the pending file entry with its initial state while ignoring ValidTransferAccounts.
    ''' Differences there alone never trigger the discard prompt.
    ''' </summary>
    Private Sub lbQBFiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbQBFiles.SelectedIndexChanged
        If Not initializing Then
            'Check for Changes and prompt to Save.
            btnQBSaveFiles.Enabled = True

            Dim excludeList As New Generic.List(Of String)
            excludeList.Add("ValidTransferAccounts")
            If Not CompareObjects(initialQBFileInfo, currentQBFileInfo, excludeList) Then
                If MessageBox.Show("Cancel current changes?", "Pending Changes", MessageBoxButtons.YesNo) = DialogResult.No Then
                    ' Restores the previous selection with initializing set, so the re-raised
                    ' SelectedIndexChanged returns at once instead of prompting again.
                    initializing = True
                    lbQBFiles.SelectedIndex = lbQBFileInfoLastIndex
                    initializing = False
                    Exit Sub
                End If
            End If
            If lbQBFiles.SelectedIndex >= 0 Then
                'This index change actually happens when the list is refreshed for a name change.
                'Check for a changes to the connection list. If so, load the new info.
                appSettings = New AppSettings(My.Settings.CommonDataFolder)
                ' When the selected list text already matches the company name box,
                ' case-insensitively, the fields are left as they are. This is the case after the
                ' list is refreshed for a rename, and it avoids reloading over the entry just
                ' edited.
                If lbQBFiles.Text.ToUpper <> txtQBCompanyName.Text.Trim.ToUpper Then
                    Dim qbFileInfoTemp As QBFileInfo = appSettings.GetQBFile(lbQBFiles.SelectedItem.Id)
                    ' A stored entry with an empty company name is not loaded into the fields.
                    If Not String.IsNullOrEmpty(qbFileInfoTemp.QBCompanyname) Then
                        'Get Connection info from qbFileInfo List
                        initializing = True
                        ' initializing stays set until SetQBFileFromEntry returns, so handlers
                        ' that check it ignore these programmatic field changes.
                        If qbFileInfoTemp.Id Is Nothing Then
                            lbQBFiles.Text = ""
                            txtQBFileID.Text = ""
                        Else
                            lbQBFiles.Text = qbFileInfoTemp.Id.ToString()
                            txtQBFileID.Text = qbFileInfoTemp.Id.ToString()
                        End If
                        txtQBCompanyName.Text = qbFileInfoTemp.QBCompanyname
                        txtQBPathOrRealm.Text = qbFileInfoTemp.QBPathOrRealm
                        txtQBVersion.Text = qbFileInfoTemp.QBVersion
                        txtQBReportUser.Text = qbFileInfoTemp.ReportingUser
                        txtQBReportPassword.Text = qbFileInfoTemp.ReportingPassword
                        ' The form shows the inverse of the stored flag: an active file leaves
                        ' Inactive unchecked.
                        If qbFileInfoTemp.Active Then
                            cbInactive.Checked = False
                        Else
                            cbInactive.Checked = True
                        End If
                        SetQBFileFromEntry()
                        initializing = False
                    End If
                End If
                ' Saved so a declined discard prompt can restore this selection.
                lbQBFileInfoLastIndex = lbQBFiles.SelectedIndex
                btnQBDelete.Enabled = True
            Else
                ' With no selection, the connect button is reset and the save and delete buttons
                ' are disabled.
                btnQBDesktop.Text = "Connect QB"
                btnQBSaveFiles.Enabled = False
                btnQBDelete.Enabled = False
            End If
            If lbQBFiles.SelectedIndex < 0 Then
                btnQBDelete.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The button caption works as the mode. "New" clears the QuickBooks fields for a fresh entry,
    ''' and any other caption calls CheckOpenQBFile.
    ''' </summary>
    Private Sub btnQBDesktop_Click(sender As Object, e As EventArgs) Handles btnQBDesktop.Click
        If btnQBDesktop.Text = "New" Then
            ClearQBInfoFields()
        Else
            CheckOpenQBFile()
        End If
    End Sub

#End Region

End Class

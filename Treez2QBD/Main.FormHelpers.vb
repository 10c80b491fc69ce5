' Helper routines of the main form that keep its controls in step with the processing state, the
' shared QB connection and the saved settings. Each category's processing controls are enabled or
' hidden according to its last processed date and the location choice. OpenQBFile and CloseQBFile
' swap the single connection held in TreezToQBMethodHelper fields and report progress on a status
' label. ResetForm clears the run state and keeps offering the setup dialog until the settings
' pass its checks or the user quits. It then rebuilds the location list through
' SetupLocationSelection and lays out the form. The two routines that open other dialogs end with
' ResetForm, so the form reloads whatever those dialogs changed.
Imports System.IO
Imports System.Xml.Serialization
Imports APIHelper
Imports ExcelHelper
Imports QBSDKHelperV2
Imports QBSDKHelperV2.QBSDKHelper
Imports QBSDKHelperV2.QBSDKHelper.SalesReceipt

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Updates one category's processed label, process button, checkbox and end date picker. The
    ''' button is off when several locations exist but none is chosen, or when the last run is too
    ''' recent and no start date was picked. In every other case the button is on.
    ''' </summary>
    Private Sub SetButtonAndDate(ByRef lblProcessed As Label,
                                 ByVal btnProcess As Button,
                                 ByVal cbProcess As CheckBox,
                                 ByVal lastProcessed As Date?,
                                 ByVal dtStartDate As DateTimePicker,
                                 ByVal dtendDate As DateTimePicker)
        If lastProcessed IsNot Nothing Then
            lblProcessed.Text = lastProcessed.Value.ToShortDateString
        Else
            lblProcessed.Text = ""
        End If
        cbProcess.Checked = False
        'Always turn button back on below, this was causing a weird bug as if the button was enabled it would auto check
        If cmbSelectLocation.Items.Count > 1 And cmbSelectLocation.SelectedIndex < 1 Then
            btnProcess.Enabled = False
            cbProcess.Visible = False
        Else
            If lastProcessed IsNot Nothing Then
                ' The time of day is kept on lastProcessed but dropped from today. For example, a
                ' run yesterday at 10:00 gives today 10:00, which is not earlier than today's
                ' midnight, so the button is disabled. A run two days ago gives yesterday 10:00,
                ' which is earlier, so the button is enabled. A checked start date overrides this
                ' and always enables it.
                If lastProcessed.Value.AddDays(1) >= Date.Now.Date And Not dtStartDate.Checked Then
                    btnProcess.Enabled = False
                    cbProcess.Visible = False
                Else
                    btnProcess.Enabled = True
                    cbProcess.Visible = True
                End If
            Else
                btnProcess.Enabled = True
                cbProcess.Visible = True
            End If
        End If

        ' The end date is offered only once a start date is checked. Otherwise it is unchecked as
        ' well as hidden, so an earlier choice does not stay checked out of sight.
        If dtStartDate.Checked Then
            dtendDate.Visible = True
        Else
            dtendDate.Checked = False
            dtendDate.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Clears and hides every control of one category without looking at lastProcessed. Unlike
    ''' SetButtonAndDate, it also hides the start date picker, so the category cannot be run by date
    ''' either.
    ''' </summary>
    Private Sub SuppressButtonAndDate(ByRef lblProcessed As Label,
                                      ByVal btnProcess As Button,
                                      ByVal cbProcess As CheckBox,
                                      ByVal lastProcessed As Date?,
                                      ByVal dtStartDate As DateTimePicker,
                                      ByVal dtendDate As DateTimePicker)
        lblProcessed.Text = ""
        cbProcess.Checked = False
        btnProcess.Enabled = False
        cbProcess.Visible = False
        dtStartDate.Visible = False
        dtendDate.Visible = False
    End Sub

    ''' <summary>
    ''' An empty name closes any open file and opens nothing. A different name closes the current
    ''' file before connecting. ActiveQBFileAndPath is set only after isValidQBConnection succeeds,
    ''' so a failed open of a new file leaves it empty and the label reads "Not connected to
    ''' QuickBooks".
    ''' </summary>
    Friend Sub OpenQBFile(ByVal qbFullFileName As String)
        If Not qbFullFileName.Equals(TreezToQBMethodHelper.ActiveQBFileAndPath) Then
            lblQBFileStatus.ForeColor = Color.Red
            lblQBFileStatus.Text = "Closing Connection to " & Path.GetFileName(TreezToQBMethodHelper.ActiveQBFileAndPath)
            lblQBFileStatus.Refresh()
            ' qbconn is Nothing until a first connection has been made, hence the check before
            ' Close.
            If TreezToQBMethodHelper.qbconn IsNot Nothing Then TreezToQBMethodHelper.qbconn.Close()
            TreezToQBMethodHelper.qbComp = Nothing
            TreezToQBMethodHelper.ActiveQBFileAndPath = ""
        End If

        If Not String.IsNullOrEmpty(qbFullFileName) Then
            'connect to QB
            lblQBFileStatus.ForeColor = Color.Red
            lblQBFileStatus.Text = "Connecting to " & Path.GetFileName(qbFullFileName)
            lblQBFileStatus.Refresh()
            ' connInfo is shared and reused, so its flag and path are overwritten here before Open
            ' reads them.
            TreezToQBMethodHelper.qbconn = New QBSDKHelper.QBConnection
            TreezToQBMethodHelper.connInfo.UseCurrentOpenQBFile = TreezToQBMethodHelper.useCurrentOpenQBFile
            TreezToQBMethodHelper.connInfo.QbFileAndPath = qbFullFileName
            TreezToQBMethodHelper.qbconn.Open(TreezToQBMethodHelper.connInfo)

            ' Refresh repaints the label straight away, so the status shows while the UI thread
            ' stays busy with the connection.
            If Not TreezToQBMethodHelper.qbconn.isValidQBConnection(TreezToQBMethodHelper.connInfo) Then
                lblQBFileStatus.ForeColor = Color.Red
                lblQBFileStatus.Text = "Not connected to QuickBooks"
                lblQBFileStatus.Refresh()
            Else
                TreezToQBMethodHelper.ActiveQBFileAndPath = qbFullFileName
                lblQBFileStatus.ForeColor = Color.Green
                lblQBFileStatus.Text = Path.GetFileName(TreezToQBMethodHelper.ActiveQBFileAndPath)
                lblQBFileStatus.Refresh()
            End If
        End If

    End Sub

    ''' <summary>
    ''' DoEvents lets the cursor change paint at once, before any long work that follows on the UI
    ''' thread.
    ''' </summary>
    Private Sub NormalCursor()
        Me.UseWaitCursor = False
        Me.Cursor = Cursors.Default
        Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub WaitCursor()
        Me.Cursor = Cursors.WaitCursor
        Me.UseWaitCursor = True
        Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Runs the same teardown as the first block of OpenQBFile, but always, and ends on "Not
    ''' connected". The closing message reads ActiveQBFileAndPath before it is cleared, so these
    ''' steps must stay in this order.
    ''' </summary>
    Private Sub CloseQBFile()
        lblQBFileStatus.ForeColor = Color.Red
        lblQBFileStatus.Text = "Closing Connection to " & Path.GetFileName(TreezToQBMethodHelper.ActiveQBFileAndPath)
        lblQBFileStatus.Refresh()
        If TreezToQBMethodHelper.qbconn IsNot Nothing Then TreezToQBMethodHelper.qbconn.Close()
        TreezToQBMethodHelper.qbComp = Nothing
        TreezToQBMethodHelper.ActiveQBFileAndPath = ""
        lblQBFileStatus.ForeColor = Color.Red
        lblQBFileStatus.Text = "Not connected"
        lblQBFileStatus.Refresh()
    End Sub

    ''' <summary>
    ''' Rebuilds the title from the selected location and demoText, then clears the per-run state,
    ''' labels, date pickers and summary grid before checking the settings.
    ''' </summary>
    Private Sub ResetForm()
        Me.Text = "Treez to QuickBooks Desktop"
        If Not String.IsNullOrEmpty(SelectedTreezLocation) Then Me.Text &= " (" & SelectedTreezLocation & ")"
        Me.Text &= demoText
        incompleteSettings = New List(Of String)
        initializing = False
        dgvSummary.Visible = False
        lblProcessSummary.Visible = False

        lblStatus.Text = ""
        lblReceiptsProcessed.Text = ""
        lblBillsProcessed.Text = ""
        lblDropProcessed.Text = ""
        dtStartReceipts.Checked = False
        dtStartBills.Checked = False
        dtStartVendorCredits.Checked = False
        dtStartCashDrop.Checked = False
        dtStartInvAdjustment.Checked = False

        'Manual Update portion
        manualCreditsProcessed = False
        cbSelectDates.Checked = False
        dtStartReceipts.Visible = False
        dtStartBills.Visible = False
        dtStartVendorCredits.Visible = False
        dtStartCashDrop.Visible = False
        dtStartInvAdjustment.Visible = False

        lblProcessThruDate.Visible = False
        dtProcessThruDate.Visible = False

        Try
            'Check to see if Settings have been completed. If not, then open the Setup modal
            While True
                ' An empty CommonDataFolder means setup never finished. This branch shows the
                ' settings dialog once and leaves the loop whether or not a folder was then saved.
                If String.IsNullOrEmpty(My.Settings.CommonDataFolder) Then
                    Dim ur As DialogResult = MessageBox.Show("The setup process is incomplete. Do you want to complete the setup?",
                                  "Incomplete Setup", MessageBoxButtons.YesNo)
                    If ur = DialogResult.No Then
                        Me.Close()
                        Exit While
                    End If

                    Dim setTree As New TreezToQBSettingsTree
                    Dim demoMode As Boolean = False
                    setTree.LoadSettings(SelectedTreezLocation, demoMode)
                    setTree.ShowDialog()
                    If Not String.IsNullOrEmpty(My.Settings.CommonDataFolder) Then
                        ' The dialog may have chosen a new data folder, so the settings are
                        ' reloaded from it and its folders and files are set up.
                        TreezToQBMethodHelper.appSettings = New TreezToQBClassHelper.AppSettings(My.Settings.CommonDataFolder)
                        TreezToQBMethodHelper.EstablishFoldersAndFiles()
                    End If

                    Exit While
                Else
                    TreezToQBMethodHelper.appSettings = New TreezToQBClassHelper.AppSettings(My.Settings.CommonDataFolder)
                    ' Too many stores for maxDatabaseLicense: after the dialog, the next pass
                    ' reloads the settings and compares the count again.
                    If TreezToQBMethodHelper.appSettings.TreezEntitySettings.Count > TreezToQBMethodHelper.maxDatabaseLicense Then
                        Dim resultString As String = "Your account allows a maximum of " & TreezToQBMethodHelper.maxDatabaseLicense.ToString & " stores."
                        resultString &= vbLf & "There are currently " & TreezToQBMethodHelper.appSettings.TreezEntitySettings.Count.ToString & " stores set up."
                        resultString &= vbLf & vbLf & "Do you want to remove one or more stores?" & vbLf
                        resultString &= vbLf & "(Contact Contoso to add additional licensing)"

                        Dim ur As DialogResult = MessageBox.Show(resultString, "Max Store Limit", MessageBoxButtons.YesNo)
                        If ur = DialogResult.No Then
                            Me.Close()
                            Exit While
                        End If

                        Dim setTree As New TreezToQBSettingsTree
                        Dim demoMode As Boolean = True
                        setTree.LoadSettings(SelectedTreezLocation, demoMode)
                        setTree.ShowDialog()
                        If Not String.IsNullOrEmpty(My.Settings.CommonDataFolder) Then
                            TreezToQBMethodHelper.appSettings = New TreezToQBClassHelper.AppSettings(My.Settings.CommonDataFolder)
                            TreezToQBMethodHelper.EstablishFoldersAndFiles()
                        End If
                    Else
                        Dim missingEntityName As String = ""
                        Dim setupComplete As Boolean = True
                        ' Stops at the first entity that has a product cross-reference without a
                        ' QB item ID. missingEntityName then holds that entity, and the message
                        ' says more may follow because the search stopped there.
                        For Each entity In TreezToQBMethodHelper.appSettings.TreezEntitySettings
                            missingEntityName = entity.EntityName
                            For Each pX In entity.ProductXref
                                If String.IsNullOrEmpty(pX.QBItemListID) Then
                                    setupComplete = False
                                    Exit For
                                End If
                            Next
                            If Not setupComplete Then Exit For
                        Next

                        If setupComplete Then Exit While

                        Dim ur As DialogResult = MessageBox.Show("""" & missingEntityName & """ and possibly more entities must have Product mapping QB Items set up." &
                                                                     " Do you want to complete the setup?",
                                      "Incomplete Setup", MessageBoxButtons.YesNo)
                        If ur = DialogResult.No Then
                            Me.Close()
                            Exit While
                        End If

                        Dim setTree As New TreezToQBSettingsTree
                        Dim demoMode As Boolean = True
                        setTree.LoadSettings(SelectedTreezLocation, demoMode)
                        setTree.ShowDialog()
                        If Not String.IsNullOrEmpty(My.Settings.CommonDataFolder) Then
                            TreezToQBMethodHelper.appSettings = New TreezToQBClassHelper.AppSettings(My.Settings.CommonDataFolder)
                            TreezToQBMethodHelper.EstablishFoldersAndFiles()
                        End If
                    End If
                End If
            End While

            ' Collects, one per line, every entity without a non-inventory fees item, for a single
            ' warning. This check only warns and does not stop the form from loading.
            Dim noConversion As String = ""
            If TreezToQBMethodHelper.appSettings.TreezEntitySettings.Count > 0 Then
                For Each entity In TreezToQBMethodHelper.appSettings.TreezEntitySettings
                    If entity.QBNonInvFeesItemID Is Nothing OrElse String.IsNullOrEmpty(entity.QBNonInvFeesItemID) Then
                        noConversion &= entity.EntityName & vbLf
                    End If
                Next
            End If

            If Not String.IsNullOrEmpty(noConversion) Then
                MessageBox.Show("Set Card Fees Item and verify ""NON-INV"" Product mapping for:" & vbLf & vbLf & noConversion, "Product Map Conversion", MessageBoxButtons.OK)
            End If

            ' The location list is built before the layout, and ResizeMain runs after the panel
            ' has been centred.
            SetupLocationSelection()

            ResizeObjects()
            ResizeMain()
        Catch ex As Exception
            MessageBox.Show("Error in ResetForm:" & vbLf & vbLf & ex.Message, "ResetForm Error", MessageBoxButtons.OK)
            Me.Close()
        End Try

    End Sub

    Private Sub ResizeObjects()
        ' Integer division centres the panel. For example, a client width of 1000 and a panel
        ' width of 600 give a left edge of 500 - 300 = 200.
        panSelection.Left = Me.ClientSize.Width \ 2 - panSelection.Width \ 2
    End Sub

    ''' <summary>
    ''' Shows each summary grid that holds rows of the current run, under its label, in a column to
    ''' the right of the processing controls, and sizes the form to fit that column. Grids without
    ''' rows are hidden with their labels, and with neither grid the form returns to its designed
    ''' width. The height is kept; when both grids show, the summary takes three fifths of it.
    ''' </summary>
    Private Sub ResizeMain()
        Dim showSummary As Boolean = summaryList IsNot Nothing AndAlso summaryList.ItemList.Count > 0 AndAlso dgvSummary.DataSource IsNot Nothing
        Dim showError As Boolean = summaryErrorList IsNot Nothing AndAlso summaryErrorList.ItemList.Count > 0 AndAlso dgvSummaryError.DataSource IsNot Nothing

        ' The panel is anchored on all sides, so it follows the form. The grid column starts just
        ' right of the end date pickers, the right-most processing controls. It is 600 wide, or
        ' narrower when the screen has less room, and the form is kept on the screen.
        Dim workArea As Rectangle = Screen.FromControl(Me).WorkingArea
        Dim gridLeft As Integer = dtEndReceipts.Right + 17
        ' Me.Width minus the panel width is the room taken by borders and margins. For example, a
        ' 1920 work area, a 900 form, an 880 panel and a gridLeft of 500 give 1920 - 20 - 500 - 3
        ' = 1397, so the width is capped at 600.
        Dim gridWidth As Integer = Math.Min(600, workArea.Width - (Me.Width - panSelection.Width) - gridLeft - 3)
        Dim panelWidth As Integer = If(showSummary Or showError, gridLeft + gridWidth + 3, dtEndReceipts.Right + 18)
        ' The gap between the panel and the form's client edges is kept, so only the panel's share
        ' of the width changes.
        Me.ClientSize = New Size(panelWidth + Me.ClientSize.Width - panSelection.Width, Me.ClientSize.Height)
        If Me.Right > workArea.Right Then Me.Left = Math.Max(workArea.Left, workArea.Right - Me.Width)

        ' Each grid shown has its label above it, and a gap of 8 separates two grids.
        Dim shownCount As Integer = If(showSummary, 1, 0) + If(showError, 1, 0)
        ' The 6 covers the 3-pixel margins at the top and bottom. Each shown grid also takes its
        ' label's height plus the 3-pixel gap below that label.
        Dim gridSpace As Integer = panSelection.ClientSize.Height - 6 - shownCount * (lblProcessSummary.Height + 3) - If(shownCount = 2, 8, 0)
        Dim nextTop As Integer = 3
        ' The lambda updates nextTop, which it shares with the calls below. So the error grid sits
        ' under the summary grid when both show, and at the top when the summary grid is hidden.
        Dim place = Sub(lbl As Label, grid As DataGridView, show As Boolean, height As Integer)
                        lbl.Visible = show
                        grid.Visible = show
                        If show Then
                            lbl.Location = New Point(gridLeft, nextTop)
                            grid.Bounds = New Rectangle(gridLeft, lbl.Bottom + 3, gridWidth, height)
                            nextTop = grid.Bottom + 8
                        End If
                    End Sub
        ' Example: gridSpace 500 with both grids shown gives the summary 500 * 3 \ 5 = 300 and the
        ' error grid the remaining 200. Subtracting from gridSpace makes the rounding remainder go
        ' to the error grid.
        place(lblProcessSummary, dgvSummary, showSummary, If(showError, gridSpace * 3 \ 5, gridSpace))
        place(lblProcessErrorSummary, dgvSummaryError, showError, If(showSummary, gridSpace - gridSpace * 3 \ 5, gridSpace))
    End Sub

    ''' <summary>
    ''' Any exception from the dialog or from reloading the settings is swallowed. The log paths are
    ''' then worked out again, from the possibly changed data folder or else from appFolder. The
    ''' file names carry today's date as yyyyMMdd, so each day writes to its own pair of logs.
    ''' ResetForm runs last so the form reflects the new settings.
    ''' </summary>
    Private Sub CallTreezToQBSettingsTreeForm(ByVal compName As String)
        Dim setTree As New TreezToQBSettingsTree
        setTree.LoadSettings(compName, True)
        lblStatus.Text = ""
        lblStatus.Refresh()
        Try
            setTree.ShowDialog()
            TreezToQBMethodHelper.appSettings = New TreezToQBClassHelper.AppSettings(My.Settings.CommonDataFolder)
        Catch ex As Exception
        End Try

        If Not String.IsNullOrEmpty(My.Settings.CommonDataFolder) Then
            TreezToQBMethodHelper.logFolder = My.Settings.CommonDataFolder & "\Logs"
        Else
            TreezToQBMethodHelper.logFolder = TreezToQBMethodHelper.appFolder & "\Logs"
        End If

        TreezToQBMethodHelper.logFile = TreezToQBMethodHelper.logFolder & "\Processing_" & Date.Now.ToString("yyyyMMdd") & ".Log"
        TreezToQBMethodHelper.logErrorFile = TreezToQBMethodHelper.logFolder & "\Processing_Error_" & Date.Now.ToString("yyyyMMdd") & ".Log"
        If Not My.Computer.FileSystem.DirectoryExists(TreezToQBMethodHelper.logFolder) Then My.Computer.FileSystem.CreateDirectory(TreezToQBMethodHelper.logFolder)

        ResetForm()
    End Sub

    ''' <summary>
    ''' The dialog's exceptions are swallowed, and ResetForm always runs afterwards to reload the
    ''' settings and the location list.
    ''' </summary>
    Private Sub CallDeleteTransactionsForm(ByVal compName As String)
        Dim delTrans As New DeleteTransactions
        delTrans.LoadSettings()
        lblStatus.Text = ""
        lblStatus.Refresh()
        Try
            delTrans.ShowDialog()
        Catch ex As Exception

        End Try
        ResetForm()
    End Sub

    ''' <summary>
    ''' Fills cmbSelectLocation with the entities in this order: "&lt;Select Entity&gt;", then the
    ''' automated entry when included, then the process-all entry, then the entities.
    ''' processAllCount ends as the index of the process-all entry, and entityStart as the index of
    ''' the first entity. With both special entries they are 2 and 3; without the automated entry, 1
    ''' and 2; with neither, 0 and 1.
    ''' </summary>
    Private Sub SetupLocationSelection()
        ' The counters start from their first values on every call, because the steps below lower
        ' them for each entry that is left out.
        processAllCount = 2
        entityStart = 3

        treezEntityList = New List(Of TreezToQBClassHelper.TreezEntity)
        If TreezToQBMethodHelper.appSettings.TreezEntitySettings IsNot Nothing Then
            For Each entity In TreezToQBMethodHelper.appSettings.TreezEntitySettings
                treezEntityList.Add(entity)
            Next
        End If

        ' When allowAllEntity is off, only entities whose EntityName appears in assignedEntityList
        ' are kept. The loop runs backwards so that RemoveAt does not shift entries not yet
        ' visited.
        If TreezToQBMethodHelper.allowAllEntity = False Then
            'Remove any EntityNames from the list of appSettings.TreezEntitySettings that is not in the list of assignedEntityList
            For i = treezEntityList.Count - 1 To 0 Step -1
                Dim currentEntity As TreezToQBClassHelper.TreezEntity = treezEntityList(i)
                Dim matchingAssignEntity = TreezToQBMethodHelper.assignedEntityList.Find(Function(assigned) assigned.EntityName = currentEntity.EntityName)
                If matchingAssignEntity Is Nothing Then
                    treezEntityList.RemoveAt(i)
                End If
            Next
        End If

        Dim specialEntry As New TreezToQBClassHelper.TreezEntity
        specialEntry.EntityName = processAllVerbiage

        ' The process-all entry is added only when at least two entities remain.
        If treezEntityList.Count > 1 Then
            treezEntityList.Insert(0, specialEntry)
        Else
            processAllCount -= 1
            entityStart -= 1
        End If

        ' The count here already includes the "process all" entry when it was added, so with a
        ' single real entity the automated entry is left out too.
        If includeAutoProcess AndAlso treezEntityList.Count > 1 Then
            specialEntry = New TreezToQBClassHelper.TreezEntity
            specialEntry.EntityName = processAutomatedVerbiage
            treezEntityList.Insert(0, specialEntry)
        Else
            processAllCount -= 1
            entityStart -= 1
        End If

        specialEntry = New TreezToQBClassHelper.TreezEntity
        specialEntry.EntityName = "<Select Entity>"

        ' The placeholder always ends up at index 0, which SetButtonAndDate relies on to tell that
        ' no location is chosen.
        treezEntityList.Insert(0, specialEntry)

        ' Display and value are both EntityName. DataSource is assigned last, after the member
        ' names are set.
        cmbSelectLocation.DisplayMember = "EntityName"
        cmbSelectLocation.ValueMember = "EntityName"
        cmbSelectLocation.DataSource = treezEntityList
    End Sub

    ''' <summary>
    ''' Cuts the name to 41 characters, then keeps only the part before the first colon. For
    ''' example, "Parent:Child" becomes "Parent", and a name that starts with a colon becomes empty.
    ''' A name without a colon is returned as cut to length.
    ''' </summary>
    Private Function AdjustVendorName(ByVal fullName As String) As String
        Dim result As String = fullName
        If fullName.Length > 41 Then
            result = fullName.Substring(0, 41)
        End If

        Dim nameLength As Integer = result.IndexOf(":")
        If nameLength > 0 Then
            result = result.Substring(0, nameLength)
        ElseIf nameLength = 0 Then
            result = ""
        End If
        Return result
    End Function

End Class

' For each configured entity that has no product mappings yet, this builds a default list of
' fifteen category mappings and matches each category to QuickBooks sub-accounts where they exist.
' LoadSettings first lays out one disabled checkbox and label per such entity through
' AddNewCheckbox and AddNewLabel, which share the paramaterRows counter to place each row 30
' pixels lower. It then walks the entities again. For each one it closes the shared connection,
' opens the entity's company file, builds the list with CreateProductMap and refines the account
' IDs by query. It stores the sorted list back into the shared settings, ticks the entity's
' checkbox and saves the settings file. The form closes itself when done.
Imports QBSDKHelperV2.QBSDKHelper
Public Class GenerateProductMap
	''' <summary>
	''' Count of checkbox and label rows added so far. It sets each row's vertical position and
	''' decides whether the form grows. In this class it is only ever incremented.
	''' </summary>
	Private paramaterRows As Integer = 0
    ''' <summary>
    ''' The work runs in one pass, so each status label is repainted at once with Refresh, letting
    ''' progress show while the slow connection steps run.
    ''' </summary>
    Friend Sub LoadSettings()
        lblStatus.Text = ""
        lblQBFileStatus.Text = ""
        lblMapped.Refresh()
        lblEntity.Refresh()

        ' Only entities whose ProductXref is Nothing or empty get a row. Entities that already
        ' have mappings are skipped here and again in the second loop.
        panEntity.Controls.Clear()
        Dim name As String
        Dim cbName As String
        Dim AtLeastOneMapGenerated = False
        For Each locToSet As TreezToQBClassHelper.TreezEntity In TreezToQBMethodHelper.appSettings.TreezEntitySettings

            'Add a checkbox to the entity 
            'The check box is used to record whether the list of product mappings has been created for the entity. 

            If locToSet.ProductXref Is Nothing OrElse locToSet.ProductXref.Count = 0 Then
                paramaterRows += 1

                ' The first row fits the designed height. Each extra row adds 30 pixels, matching
                ' the 30-pixel spacing used by AddNewCheckbox and AddNewLabel.
                If paramaterRows > 1 Then
                    Me.Height = Me.Height + 30
                End If

                name = locToSet.EntityName

                'add controls for location
                AddNewCheckbox(name)
                ' The checkbox and label get the same Top, with the checkbox at Left 10 and the
                ' label at Left 50, forming one row.
                AddNewLabel(name)

                panEntity.Refresh()

            End If

        Next

        ' In this second pass every entity gets a status update and a connection close. Only
        ' unmapped entities that have a company file name are connected and mapped.
        For Each locToSet As TreezToQBClassHelper.TreezEntity In TreezToQBMethodHelper.appSettings.TreezEntitySettings
            lblStatus.Text = "Creating Product mapping for " & locToSet.EntityName
            lblStatus.Refresh()

            'This section is to have some sort of status at the top since it can take a few seconds if connecting to a different data file.

            lblQBFileStatus.ForeColor = System.Drawing.Color.Red
            lblQBFileStatus.Text = "Closing QuickBooks Connection"
            lblQBFileStatus.Refresh()
            ' The connection lives in TreezToQBMethodHelper and is shared. It is closed and the
            ' cached company and active file are cleared before switching files, so no earlier
            ' entity's file stays in use.
            If TreezToQBMethodHelper.qbconn IsNot Nothing Then
                TreezToQBMethodHelper.qbconn.Close()
            End If

            TreezToQBMethodHelper.qbComp = Nothing
            TreezToQBMethodHelper.ActiveQBFileAndPath = ""

            'connect
            If locToSet.ProductXref Is Nothing OrElse locToSet.ProductXref.Count = 0 Then

                If Not String.IsNullOrEmpty(locToSet.QBFullFileName) Then
                    'connect to qb

                    lblQBFileStatus.ForeColor = System.Drawing.Color.Red
                    lblQBFileStatus.Text = "Connecting to " & System.IO.Path.GetFileName(locToSet.QBFullFileName)
                    lblQBFileStatus.Refresh()

                    ' A new connection object is made per entity. connInfo is shared and is
                    ' rewritten with this entity's file before Open is called.
                    TreezToQBMethodHelper.qbconn = New QBConnection
                    TreezToQBMethodHelper.connInfo.UseCurrentOpenQBFile = TreezToQBMethodHelper.useCurrentOpenQBFile
                    TreezToQBMethodHelper.connInfo.QbFileAndPath = locToSet.QBFullFileName

                    'this allows the open of both existing open and new closed file.Opens Open Connections,Closed Connections are always open in single user mode
                    'Also connects to desktop QB from older codebase.Includes validity check
                    TreezToQBMethodHelper.qbconn.Open(TreezToQBMethodHelper.connInfo)

                    ' When the validity check fails, the entity is left unmapped, its checkbox
                    ' stays clear, and the loop moves on.
                    If Not TreezToQBMethodHelper.qbconn.isValidQBConnection(TreezToQBMethodHelper.connInfo) Then
                        lblQBFileStatus.ForeColor = System.Drawing.Color.Red
                        lblQBFileStatus.Text = "Not connected to QuickBooks"
                        lblQBFileStatus.Refresh()
                    Else
                        TreezToQBMethodHelper.ActiveQBFileAndPath = locToSet.QBFullFileName
                        'Populate a list in the entity above checkbox with the assets and cog sold accounts

                        lblQBFileStatus.ForeColor = System.Drawing.Color.Green
                        lblQBFileStatus.Text = System.IO.Path.GetFileName(TreezToQBMethodHelper.ActiveQBFileAndPath)
                        lblQBFileStatus.Refresh()

                        ' Each entry starts with the entity's parent inventory asset and COGS
                        ' account IDs as defaults. The queries below replace them only when a
                        ' matching sub-account exists.
                        Dim products As New List(Of TreezToQBClassHelper.ProductXref)
                        products.Add(CreateProductMap(locToSet, "BEVERAGE"))
                        products.Add(CreateProductMap(locToSet, "CARTRIDGE"))
                        products.Add(CreateProductMap(locToSet, "CBD"))
                        products.Add(CreateProductMap(locToSet, "EDIBLE"))
                        products.Add(CreateProductMap(locToSet, "EXTRACT"))
                        products.Add(CreateProductMap(locToSet, "FLOWER"))
                        products.Add(CreateProductMap(locToSet, "MERCH"))
                        products.Add(CreateProductMap(locToSet, "MISC"))
                        products.Add(CreateProductMap(locToSet, "NON-INV"))
                        products.Add(CreateProductMap(locToSet, "PILL"))
                        products.Add(CreateProductMap(locToSet, "PLANT"))
                        products.Add(CreateProductMap(locToSet, "PREROLL"))
                        products.Add(CreateProductMap(locToSet, "PREPACK"))
                        products.Add(CreateProductMap(locToSet, "TINCTURE"))
                        products.Add(CreateProductMap(locToSet, "TOPICAL"))

                        AtLeastOneMapGenerated = True

                        ' For each category, the parent account is fetched by ListID, then a child
                        ' named Parent:CATEGORY is fetched by full name. Every QuerySingle writes
                        ' the shared qbResponse, so its validity is checked right after each query
                        ' before the result is used.
                        For Each prd As TreezToQBClassHelper.ProductXref In products
                            Dim qbquery As New AccountQuery
                            qbquery.ListIDList.Add(locToSet.QBInvAdjustInvAssetAccountID)
                            Dim assetAccount = qbquery.QuerySingle(TreezToQBMethodHelper.qbconn, TreezToQBMethodHelper.qbResponse)
                            If TreezToQBMethodHelper.qbResponse.isValidResponse AndAlso Not String.IsNullOrEmpty(assetAccount.Name) Then
                                'Check if account exists
                                qbquery = New AccountQuery
                                qbquery.FullNameList.Add(assetAccount.FullName & ":" & prd.TreezValue)
                                Dim invAssetAccount = qbquery.QuerySingle(TreezToQBMethodHelper.qbconn, TreezToQBMethodHelper.qbResponse)
                                If TreezToQBMethodHelper.qbResponse.isValidResponse AndAlso Not String.IsNullOrEmpty(invAssetAccount.Name) Then
                                    'Assign account
                                    Dim categoryName As String = invAssetAccount.FullName.Substring((assetAccount.FullName.Length + 1))
                                    ' categoryName is the part after "Parent:". For example "Inventory
                                    ' Asset:FLOWER" minus "Inventory Asset:" gives "FLOWER". The
                                    ' override applies only when exactly one entry has that
                                    ' category.
                                    Dim categoryEntries = products.Where(Function(x) x.TreezValue = categoryName)
                                    ' Count is checked before Single because Single throws when
                                    ' there are zero matches or several.
                                    If categoryEntries.Count = 1 Then
                                        categoryEntries.Single.QBInventoryAssetListID = invAssetAccount.ListID
                                    End If
                                End If
                            End If

                            qbquery = New AccountQuery
                            qbquery.ListIDList.Add(locToSet.QBInvAdjustCOGSAccountID)
                            Dim cogsAccount = qbquery.QuerySingle(TreezToQBMethodHelper.qbconn, TreezToQBMethodHelper.qbResponse)
                            If TreezToQBMethodHelper.qbResponse.isValidResponse AndAlso Not String.IsNullOrEmpty(cogsAccount.Name) Then
                                'Check if account exists
                                qbquery = New AccountQuery
                                qbquery.FullNameList.Add(cogsAccount.FullName & ":" & prd.TreezValue)
                                Dim cogsRexpenseAccount = qbquery.QuerySingle(TreezToQBMethodHelper.qbconn, TreezToQBMethodHelper.qbResponse)
                                If TreezToQBMethodHelper.qbResponse.isValidResponse AndAlso Not String.IsNullOrEmpty(cogsRexpenseAccount.Name) Then
                                    'Assign account

                                    Dim categoryName As String = cogsRexpenseAccount.FullName.Substring((cogsAccount.FullName.Length + 1))
                                    Dim categoryEntries = products.Where(Function(x) x.TreezValue = categoryName)
                                    If categoryEntries.Count = 1 Then
                                        categoryEntries.Single.QBCostOfGoodsSoldListID = cogsRexpenseAccount.ListID
                                    End If

                                End If
                            End If
                        Next
                        ' The sort orders entries alphabetically by TreezValue, so PREPACK ends up
                        ' before PREROLL even though it was added after it.
                        products.Sort(Function(x, y) x.TreezValue.CompareTo(y.TreezValue))

                        'save to the the config file.
                        'set the props
                        Dim lcSet = (From ntt As TreezToQBClassHelper.TreezEntity In TreezToQBMethodHelper.appSettings.TreezEntitySettings Where ntt.EntityName = locToSet.EntityName)
                        If lcSet.Count = 1 Then
                            lcSet.Single.ProductXref = products
                        End If

                        'tick the entity's checkbox
                        cbName = "cb" & locToSet.EntityName.Replace(" ", "_").Replace("'", "")
                        For Each ctrl As Control In panEntity.Controls
                            If ctrl.Name = cbName Then
                                Dim cb As CheckBox = CType(ctrl, CheckBox)
                                cb.Checked = True
                                Exit For
                            End If
                        Next

                    End If
                End If
            End If 'end If If locToSet.ProductXref Is Nothing OrElse locToSet.ProductXref.Count = 0 Then

            ' For entities that were skipped or failed to connect, ActiveQBFileAndPath is still
            ' empty, so only the prefix text is shown.
            lblQBFileStatus.Text = "Closing Connection to " & System.IO.Path.GetFileName(TreezToQBMethodHelper.ActiveQBFileAndPath)
            lblQBFileStatus.Refresh()
            If TreezToQBMethodHelper.qbconn IsNot Nothing Then
                TreezToQBMethodHelper.qbconn.Close()
            End If

            'at the end save settings
            If AtLeastOneMapGenerated Then
                ' The full path joins the common data folder and the settings file name with a
                ' backslash separator.
                TreezToQBMethodHelper.strXMLAppSettingsFullFileName = CommonMethod.BuildFullFilename(My.Settings.CommonDataFolder, My.Settings.SettingsXMLFileName, "\")

                Try
                    ' Save replaces the old file only once the new one is written.
                    TreezToQBMethodHelper.appSettings.Save(TreezToQBMethodHelper.strXMLAppSettingsFullFileName)
                    ' After the save, the settings object is reloaded from the common data folder.
                    ' A failure in either step only shows a message, and the loop continues.
                    TreezToQBMethodHelper.appSettings = New TreezToQBClassHelper.AppSettings(My.Settings.CommonDataFolder)
                Catch ex As Exception
                    MessageBox.Show("Error saving the updated Settings data", "Settings File Save Error", MessageBoxButtons.OK)
                End Try
            End If
        Next

        ' The form closes once all entities are processed, whether or not any map was generated.
        Me.Close()

    End Sub

    ''' <summary>
    ''' Builds one default mapping from the category text plus the entity's parent asset and COGS
    ''' account IDs. LoadSettings overrides these per category when sub-accounts exist.
    ''' </summary>
    Private Function CreateProductMap(entity As TreezToQBClassHelper.TreezEntity, product As String) As TreezToQBClassHelper.ProductXref
        Dim prod As New TreezToQBClassHelper.ProductXref

        prod.TreezValue = product
        prod.QBInventoryAssetListID = entity.QBInvAdjustInvAssetAccountID
        prod.QBCostOfGoodsSoldListID = entity.QBInvAdjustCOGSAccountID

        Return prod
    End Function

    Public Function AddNewLabel(prompt As String) As Label
        ' Spaces become underscores and apostrophes are dropped, the same naming rule used for the
        ' checkboxes.
        Dim newLabelName As String = "lbl" & prompt.Replace(" ", "_").Replace("'", "")

        Dim newLabel As New Label

        'the change in groupbox caused the adding of labesl into the panel not the groupbox
        panEntity.Controls.Add(newLabel)
        ' With paramaterRows at 1 the row sits at Top 22, and at 2 it sits at 52. The caller must
        ' increment the counter before calling.
        newLabel.Top = (paramaterRows * 30) - 8
        newLabel.Left = 50
        newLabel.Name = newLabelName
        newLabel.Text = prompt
        newLabel.AutoSize = True
        newLabel.ForeColor = System.Drawing.Color.Black
        Return newLabel
    End Function

    Public Function AddNewCheckbox(prompt As String) As CheckBox
        Dim newCheckboxName As String = "cb" & prompt.Replace(" ", "_").Replace("'", "")

        Dim newcbox As New CheckBox

        panEntity.Controls.Add(newcbox)
        ' Uses the same Top formula as AddNewLabel, so the checkbox lines up with its label.
        newcbox.Top = (paramaterRows * 30) - 8
        newcbox.Left = 10
        newcbox.Name = newCheckboxName
        newcbox.Text = ""
        newcbox.AutoSize = True
        newcbox.ForeColor = System.Drawing.Color.Black
        ' Disabled so the user cannot tick it. Only LoadSettings sets Checked, once an entity's
        ' map has been generated.
        newcbox.Enabled = False
        Return newcbox
    End Function

End Class

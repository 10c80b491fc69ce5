' Drives a settings form from a tree view: selecting a second-level node shows one of three panels
' and fills it, while selecting a node at any other level hides all three. The QB Files branch
' copies the saved file list, rebinds the list box, then opens a connection to the company file
' currently open in order to select its saved entry and set the buttons, closing the connection
' whatever happens. The POS Entity branch builds its entity list, its entity-type combo and a
' sorted file combo headed by a <None> entry on the first visit only. It then copies the form's
' current control values into currentEntity on every visit, and into initialEntity the first time.
' The shared initializing flag is held True while selections are set from code.
Imports ZALROVIOEncryption
Imports APIHelper
Imports ApplicationUpdater
Imports ExcelHelper
Imports QBSDKHelperV2
Imports Treez2QBD.TreezToQBMethodHelper
Imports Treez2QBD.TreezToQBClassHelper
Imports VB = Microsoft.VisualBasic

Partial Public Class TreezToQBSettingsTree
    Inherits Form


#Region "Events"

    ''' <summary>
    ''' Panels are chosen by the node's Level and exact Text, so a Level 1 node whose text matches
    ''' none of the three names leaves panel visibility as it was.
    ''' </summary>
    Private Sub tvSettings_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvSettings.AfterSelect

        If e.Node.Level = 1 Then ' child
            If e.Node.Text = "General" Then
                PanQBFiles.Visible = False
                panEntity.Visible = False

                ' General shows only the shared-folder panel and does no loading.
                panSharedFolder.Visible = True
                panSharedFolder.BringToFront()
            ElseIf e.Node.Text = "QB Files" Then
                panSharedFolder.Visible = False
                panEntity.Visible = False

                PanQBFiles.Visible = True
                PanQBFiles.BringToFront()

                lblStatus.Text = "Retrieving QB Files ..."
                lblStatus.Refresh()

                ' A new list is built on every visit, so sorting it in ResetQBFilesListbox never
                ' reorders appSettings.QBFileInfoList itself.
                qbFileInfoList = New List(Of QBFileInfo)

                If Not IsNothing(appSettings.QBFileInfoList) Then
                    For Each qbF In appSettings.QBFileInfoList
                        qbFileInfoList.Add(qbF)
                    Next

                    ' The current file is cleared only when saved settings exist; with none it
                    ' keeps its previous value.
                    currentQBFileInfo = Nothing

                End If

                ' ResetQBFilesListbox sets initializing back to False when it finishes, which is
                ' why the flag is raised again on the next line.
                ResetQBFilesListbox()

                ' Stays True through the whole connection attempt and is cleared only after the
                ' Try block, so every selection change below happens while it is raised.
                initializing = True

                ' Only a remembered index above 0 is restored; 0 or a negative value leaves
                ' nothing selected.
                If lbQBFileInfoLastIndex > 0 Then
                    lbQBFiles.SelectedIndex = lbQBFileInfoLastIndex
                Else
                    lbQBFiles.SelectedIndex = -1
                End If

                btnQBSaveFiles.Enabled = False

                ' The connection targets whatever company file is open at the moment, not a path
                ' chosen in the form.
                connInfo.UseCurrentOpenQBFile = True

                ' A new connection is made on each visit and closed in the Finally block, so none
                ' is held open between visits.
                qbconn = New QBSDKHelper.QBConnection

                Try
                    qbconn.Open(connInfo)

                    ' When Open succeeds but the connection is not valid, nothing is selected and
                    ' the buttons keep the states set above: Save is disabled.
                    If qbconn.isValidQBConnection(connInfo) Then

                        btnQBDesktop.Text = "New"

                        Dim qbCompanyQuery As New QBSDKHelper.CompanyQuery
                        qbComp = qbCompanyQuery.GetCompany(qbconn, qbResponse)

                        If Not IsNothing(qbFileInfoList) Then
                            btnQBSaveFiles.Enabled = True

                            ' The open file is matched by path. FindString then finds it in the
                            ' list box by display name, which is the first item whose text starts
                            ' with that name. With saved names "Acme" and "Acme East", searching
                            ' "Acme" returns the first of them after sorting. Single throws if two
                            ' saved entries share a path, and that is handled by the Catch below.
                            Dim QBFile = From qbF In qbFileInfoList Where qbF.QBPathOrRealm = qbconn.CurrentQBCompanyFileName
                            If QBFile.Count > 0 Then
                                Dim qbFileIndex = lbQBFiles.FindString(QBFile.Single.QBCompanyname)
                                If Not lbQBFiles.SelectedIndex = qbFileIndex Then
                                    lbQBFiles.SelectedIndex = qbFileIndex
                                End If
                                UpdateDeskTopScreenFields()
                                txtQBFileID.Text = QBFile.Single.Id.Value.ToString
                                btnQBDelete.Enabled = True
                            Else
                                ' The open file is not among the saved entries. The screen fields
                                ' are still refreshed, but nothing is selected and Delete is
                                ' disabled, while Save stays enabled.
                                UpdateDeskTopScreenFields()
                                currentQBFileInfo = Nothing
                                txtQBFileID.Text = ""
                                lbQBFiles.SelectedIndex = -1
                                btnQBDelete.Enabled = False

                            End If
                        Else
                            UpdateDeskTopScreenFields()
                            currentQBFileInfo = Nothing
                            txtQBFileID.Text = ""
                            lbQBFiles.SelectedIndex = -1
                            btnQBSaveFiles.Enabled = True
                            btnQBDelete.Enabled = False

                        End If


                        ' This second pass walks the bound items by position and selects the item
                        ' whose path matches exactly. It overrides the prefix-based FindString
                        ' result above whenever an exact match exists.
                        If Not qbFileInfoList Is Nothing Then
                            If qbFileInfoList.Count > 0 Then

                                Dim i As Integer = 0

                                For Each q As QBFileInfo In lbQBFiles.Items
                                    If q.QBPathOrRealm = qbconn.CurrentQBCompanyFileName Then
                                        lbQBFiles.SelectedIndex = i

                                        btnQBDelete.Enabled = True
                                        Exit For
                                    End If
                                    i += 1
                                Next


                            Else
                                ' An empty saved list leaves nothing to select or delete, but Save
                                ' stays available.
                                lbQBFiles.SelectedIndex = -1
                                btnQBDelete.Enabled = False

                                btnQBSaveFiles.Enabled = True
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure in opening, validating, querying the company or matching lands
                    ' here. The button goes back to its unconnected label and the selection is
                    ' cleared.
                    btnQBDesktop.Text = "Connect QB"
                    btnQBDelete.Enabled = False
                    lbQBFiles.SelectedIndex = -1
                Finally

                    ' Close runs whether or not Open succeeded.
                    If Not qbconn Is Nothing Then
                        qbconn.Close()
                    End If
                End Try


                ' Cleared only after every selection set from code in this branch is done.
                initializing = False
                lblStatus.Text = ""
                lblStatus.Refresh()
            ElseIf e.Node.Text = "POS Entity" Then
                panSharedFolder.Visible = False
                PanQBFiles.Visible = False


                panEntity.Visible = True
                panEntity.BringToFront()

                ' Unlike the QB files list, the entity list is built only on the first visit.
                ' Edits to it therefore survive switching panels, and currentEntity is replaced
                ' only on that first visit.
                If entitySettingsList Is Nothing Then
                    lblStatus.Text = "Retrieving data for Entity settings ..."
                    lblStatus.Refresh()

                    entitySettingsList = New List(Of TreezEntity)

                    If Not appSettings.TreezEntitySettings Is Nothing Then

                        For Each eSet In appSettings.TreezEntitySettings
                            entitySettingsList.Add(eSet)
                        Next
                    End If

                    currentEntity = New TreezEntity

                End If

                If cmbEntityType.Items.Count = 0 Then

                    ' The combo lists the enum member names as strings, which is why EntityType is
                    ' read later with Convert.ToString of SelectedItem.
                    cmbEntityType.Items.AddRange([Enum].GetNames(GetType(TreezEntityType)))
                    initializing = True
                    cmbEntityType.SelectedIndex = 0
                    initializing = False

                End If
                ResetEntityListbox()

                initializing = True

                ' Here index 0 is restored too, because the test is >= 0.
                If lbEntityLastIndex >= 0 Then
                    lbEntity.SelectedIndex = lbEntityLastIndex
                Else
                    lbEntity.SelectedIndex = -1
                End If

                initializing = False

                ' Built once, and later visits reuse it. Each entry copies only name, path and
                ' version from the saved settings, so the combo is separate from the list edited
                ' on the QB Files panel.
                If qbFileList Is Nothing Then
                    qbFileList = New List(Of QBFileInfo)
                    If Not appSettings.QBFileInfoList Is Nothing Then
                        For Each qbF In appSettings.QBFileInfoList


                            Dim newqbF = New QBFileInfo

                            newqbF.QBCompanyname = qbF.QBCompanyname
                            newqbF.QBPathOrRealm = qbF.QBPathOrRealm
                            newqbF.QBVersion = qbF.QBVersion


                            qbFileList.Add(newqbF)

                        Next
                    End If

                    ' The list is sorted before <None> is inserted, so <None> always stays at
                    ' index 0 above the alphabetical names.
                    qbFileList.Sort(Function(x, y) x.QBCompanyname.CompareTo(y.QBCompanyname))

                    Dim fileNone = New QBFileInfo

                    ' Choosing <None> gives an empty path as SelectedValue, which becomes an empty
                    ' QBFullFileName below.
                    fileNone.QBCompanyname = "<None>"
                    fileNone.QBPathOrRealm = ""

                    qbFileList.Insert(0, fileNone)

                    initializing = True

                    ' Clearing DataSource first makes the combo rebind to the list.
                    cmbEntityQBFile.DataSource = Nothing
                    cmbEntityQBFile.DataSource = qbFileList
                    cmbEntityQBFile.DisplayMember = "QBCompanyname"
                    ' With the path as ValueMember, SelectedValue gives the file path rather than
                    ' the displayed company name.
                    cmbEntityQBFile.ValueMember = "QBPathOrRealm"


                    initializing = False


                End If

                ' An empty name disables Add and Delete. A name with a remembered list position
                ' switches the buttons to Update and Reset; a name without one uses Add and Clear.
                If String.IsNullOrEmpty(txtEntityName.Text) Then
                    btnEntityAddUpdate.Enabled = False
                    btnEntityDelete.Enabled = False
                    btnEntityAddUpdate.Text = "Add"
                    btnEntityClear.Text = "Clear"
                Else
                    If lbEntityLastIndex >= 0 Then
                        btnEntityAddUpdate.Text = "Update"
                        btnEntityClear.Text = "Reset"
                    Else
                        btnEntityAddUpdate.Text = "Add"
                        btnEntityClear.Text = "Clear"
                    End If

                End If

                ' From here, every control value is copied into currentEntity on every visit, so
                ' it always reflects what the form shows right now.
                currentEntity.EntityName = txtEntityName.Text.Trim


                currentEntity.PartialEntityData = True


                Dim n1 As Integer
                ' The trimmed text is assigned only when it parses as an Integer. For example " 15
                ' " is stored as "15", while "abc" leaves the previous ProcessBuffer unchanged.
                If Integer.TryParse(txtProcessBuffer.Text.Trim, n1) Then currentEntity.ProcessBuffer = txtProcessBuffer.Text.Trim

                currentEntity.TreezAPIClientID = txtAPIClientID.Text.Trim
                currentEntity.TreezAPIClientSecret = txtAPIClientSecret.Text.Trim

                Dim n As Long
                ' A store ID that is not a valid Int64, such as empty text, leaves the previous
                ' TreezAPIStoreID unchanged.
                If Int64.TryParse(txtAPIStoreId.Text.Trim, n) Then currentEntity.TreezAPIStoreID = Convert.ToInt64(txtAPIStoreId.Text.Trim)

                currentEntity.ExciseInCOGS = cbExciseInCOGS.Checked
                currentEntity.ShowDiscount = cbShowDiscount.Checked
                currentEntity.ShowReturn = cbShowReturn.Checked

                ' Convert.ToString turns a missing SelectedValue into an empty string, so
                ' unselected combos store "" rather than Nothing. The same holds for the ID fields
                ' below.
                currentEntity.QBFullFileName = Convert.ToString(cmbEntityQBFile.SelectedValue)
                currentEntity.EntityType = Convert.ToString(cmbEntityType.SelectedItem)

                ' Date drops the time of day, so only the calendar day of each last-processed
                ' picker is kept.
                currentEntity.ReceiptLastProcessed = dtReceiptLastProcessed.Value.Date


                currentEntity.BillLastProcessed = dtBillLastProcessed.Value.Date

                currentEntity.BillCreditLastProcessed = dtBillCreditLastProcessed.Value.Date

                currentEntity.DropLastProcessed = dtDropLastProcessed.Value.Date
                currentEntity.InvAdjustLastProcessed = dtInvAdjustProcessed.Value.Date


                currentEntity.AllowAutomatedProcess = cbAutomatedProcess.Checked

                currentEntity.ExcludeBillProcessing = cbExcludeBills.Checked
                currentEntity.ExcludeCashMovementProcessing = cbExcludeCashMovement.Checked

                currentEntity.ExcludeInvAdjustProcessing = cbExcludeInvAdjust.Checked


                currentEntity.QBClassID = Convert.ToString(cmbQBClass.SelectedValue)
                currentEntity.QBReceiptCustomerItemID = Convert.ToString(cmbSalesRecCustomer.SelectedValue)
                currentEntity.QBPointsItemID = Convert.ToString(cmbPointsAccount.SelectedValue)
                currentEntity.QBNonInvFeesItemID = Convert.ToString(cmbCardFeesItem.SelectedValue)

                currentEntity.QBTipItemID = Convert.ToString(cmbTipItem.SelectedValue)
                currentEntity.QBSubtotalItemID = Convert.ToString(cmbSubtotalItem.SelectedValue)
                currentEntity.QBTotalSalesOffsetItemID = Convert.ToString(cmbTotalSalesOffestItem.SelectedValue)

                ' The discount and return item IDs are updated only while their boxes are checked;
                ' otherwise the earlier values are kept.
                If cbShowDiscount.Checked Then
                    currentEntity.QBDiscountItemID = Convert.ToString(cmbDiscountItem.SelectedValue)
                End If

                If cbShowReturn.Checked Then
                    currentEntity.QBReturnItemID = Convert.ToString(cmbReturnItem.SelectedValue)
                End If

                ' Both branches come to the same result: the excise adjustment combo is enabled
                ' exactly when ExciseInCOGS is False.
                If Not currentEntity.ExciseInCOGS Then
                    cmbInvAdjustExciseTaxAdjustment.Enabled = True
                Else
                    cmbInvAdjustExciseTaxAdjustment.Enabled = Not currentEntity.ExciseInCOGS
                End If

                currentEntity.BreakoutAdultMedical = cbBreakoutAdultMedical.Checked
                ' The grouping choices are copied only when breakout is checked; otherwise
                ' currentEntity keeps its earlier values.
                If cbBreakoutAdultMedical.Checked Then
                    currentEntity.GroupAdultMedicalBy = Convert.ToString(cmbGroupAdultMedicalBy.SelectedItem)
                    currentEntity.GroupMedicalThirdPartyBy = Convert.ToString(cmbGroupMedicalThirdParty.SelectedItem)
                End If

                currentEntity.QBBillAPAccountID = Convert.ToString(cmbBillAPAccount.SelectedValue)

                currentEntity.QBBillExciseCOGSAccountID = Convert.ToString(cmbBillExciseCOGSAccount.SelectedValue)

                currentEntity.QBBillNonProductOffsetAccountID = Convert.ToString(cmbBillNonProductOffsetAccount.SelectedValue)

                currentEntity.BillTreezPORefNum = cbBillTreezPORefNum.Checked


                currentEntity.BillReducedFilter = cbReducedBillFilter.Checked
                currentEntity.VendorCreditReducedFilter = cbReducedVendorCreditFilter.Checked

                currentEntity.BillUseVendorMap = cbBillUseVendorMap.Checked

                currentEntity.QBDropClearingAccountID = Convert.ToString(cmbDropClearingAccount.SelectedValue)

                currentEntity.CashDropSummary = cbCashDropSummary.Checked


                currentEntity.QBInvAdjustExciseTaxAdjustAccountID = Convert.ToString(cmbInvAdjustExciseTaxAdjustment.SelectedValue)


                ' initialEntity is filled once, while it is still Nothing, which keeps a baseline
                ' copy of the values first shown. The entity ID label is cleared at the same
                ' point.
                If initialEntity Is Nothing Then

                    lblEntityID.Text = ""

                    initialEntity = New TreezEntity
                    initialEntity.EntityName = txtEntityName.Text.Trim

                    initialEntity.PartialEntityData = True

                    ' The same parse rules as for currentEntity apply: text that is not numeric
                    ' leaves the default value.
                    If Integer.TryParse(txtProcessBuffer.Text.Trim, n1) Then initialEntity.ProcessBuffer = txtProcessBuffer.Text.Trim


                    initialEntity.TreezAPIClientID = txtAPIClientID.Text.Trim
                    initialEntity.TreezAPIClientSecret = txtAPIClientSecret.Text.Trim

                    If Int64.TryParse(txtAPIStoreId.Text.Trim, n) Then initialEntity.TreezAPIStoreID = Convert.ToInt64(txtAPIStoreId.Text.Trim)

                    initialEntity.ExciseInCOGS = cbExciseInCOGS.Checked
                    initialEntity.ShowDiscount = cbShowDiscount.Checked
                    initialEntity.ShowReturn = cbShowReturn.Checked

                    initialEntity.QBFullFileName = Convert.ToString(cmbEntityQBFile.SelectedValue)
                    initialEntity.EntityType = Convert.ToString(cmbEntityType.SelectedItem)

                    initialEntity.ReceiptLastProcessed = dtReceiptLastProcessed.Value.Date

                    initialEntity.BillLastProcessed = dtBillLastProcessed.Value.Date
                    initialEntity.BillCreditLastProcessed = dtBillCreditLastProcessed.Value.Date

                    initialEntity.DropLastProcessed = dtDropLastProcessed.Value.Date

                    initialEntity.InvAdjustLastProcessed = dtInvAdjustProcessed.Value.Date

                    initialEntity.AllowAutomatedProcess = cbAutomatedProcess.Checked


                    initialEntity.ExcludeBillProcessing = cbExcludeBills.Checked
                    initialEntity.ExcludeCashMovementProcessing = cbExcludeCashMovement.Checked

                    initialEntity.ExcludeInvAdjustProcessing = cbExcludeInvAdjust.Checked

                    initialEntity.QBClassID = Convert.ToString(cmbQBClass.SelectedValue)
                    initialEntity.QBReceiptCustomerItemID = Convert.ToString(cmbSalesRecCustomer.SelectedValue)
                    initialEntity.QBPointsItemID = Convert.ToString(cmbPointsAccount.SelectedValue)
                    initialEntity.QBNonInvFeesItemID = Convert.ToString(cmbCardFeesItem.SelectedValue)

                    initialEntity.QBTipItemID = Convert.ToString(cmbTipItem.SelectedValue)
                    initialEntity.QBSubtotalItemID = Convert.ToString(cmbSubtotalItem.SelectedValue)
                    initialEntity.QBTotalSalesOffsetItemID = Convert.ToString(cmbTotalSalesOffestItem.SelectedValue)

                    If cbShowDiscount.Checked Then
                        initialEntity.QBDiscountItemID = Convert.ToString(cmbDiscountItem.SelectedValue)
                    End If

                    If cbShowReturn.Checked Then
                        initialEntity.QBReturnItemID = Convert.ToString(cmbReturnItem.SelectedValue)
                    End If

                    initialEntity.BreakoutAdultMedical = cbBreakoutAdultMedical.Checked
                    ' Unlike currentEntity, the grouping values here are taken whatever the
                    ' breakout box says, and are "" when nothing is selected.
                    If cmbGroupAdultMedicalBy.SelectedIndex >= 0 Then
                        initialEntity.GroupAdultMedicalBy = Convert.ToString(cmbGroupAdultMedicalBy.SelectedItem)
                    Else
                        initialEntity.GroupAdultMedicalBy = ""
                    End If

                    If cmbGroupMedicalThirdParty.SelectedIndex >= 0 Then
                        initialEntity.GroupMedicalThirdPartyBy = Convert.ToString(cmbGroupMedicalThirdParty.SelectedItem)
                    Else
                        initialEntity.GroupMedicalThirdPartyBy = ""
                    End If

                    initialEntity.QBBillAPAccountID = Convert.ToString(cmbBillAPAccount.SelectedValue)

                    initialEntity.QBBillExciseCOGSAccountID = Convert.ToString(cmbBillExciseCOGSAccount.SelectedValue)

                    initialEntity.QBBillNonProductOffsetAccountID = Convert.ToString(cmbBillNonProductOffsetAccount.SelectedValue)

                    initialEntity.BillTreezPORefNum = cbBillTreezPORefNum.Checked
                    initialEntity.BillReducedFilter = cbReducedBillFilter.Checked
                    initialEntity.VendorCreditReducedFilter = cbReducedVendorCreditFilter.Checked


                    initialEntity.BillUseVendorMap = cbBillUseVendorMap.Checked

                    initialEntity.QBDropClearingAccountID = Convert.ToString(cmbDropClearingAccount.SelectedValue)

                    initialEntity.CashDropSummary = cbCashDropSummary.Checked


                    initialEntity.QBInvAdjustExciseTaxAdjustAccountID = Convert.ToString(cmbInvAdjustExciseTaxAdjustment.SelectedValue)

                End If
                lblStatus.Text = ""
                lblStatus.Refresh()
                ' Selecting the whole name and focusing it lets the user type over it straight
                ' away.
                txtEntityName.SelectAll()

                txtEntityName.Focus()


            End If
        Else
            ' Level 0 nodes, and any node deeper than Level 1, hide all three panels.
            panSharedFolder.Visible = False
            PanQBFiles.Visible = False
            panEntity.Visible = False

        End If

    End Sub
#End Region

#Region "QB File Tab Methods"
    ''' <summary>
    ''' Sorts the working list by company name with culture-aware string comparison and rebinds the
    ''' list box to it, ending with nothing selected. It sets initializing back to False whatever
    ''' its value was on entry.
    ''' </summary>
    Private Sub ResetQBFilesListbox()

        initializing = True
        If Not qbFileInfoList Is Nothing Then
            ' A Nothing list is bound as is, which leaves the list box empty.
            qbFileInfoList.Sort(Function(x, y) x.QBCompanyname.CompareTo(y.QBCompanyname))

        End If
        ' As for the store list: under Mono, unbinding after the selected last entry was removed
        ' throws unless the binding is told first that the list changed.
        If lbQBFiles.DataSource IsNot Nothing Then CType(BindingContext(lbQBFiles.DataSource), CurrencyManager).Refresh()
        ' Assigning the same list again would not rebind, so DataSource is cleared first to make
        ' the list box read the re-sorted list.
        lbQBFiles.DataSource = Nothing
        lbQBFiles.DataSource = qbFileInfoList
        lbQBFiles.DisplayMember = "QBCompanyname"
        ' With Id as ValueMember, SelectedValue gives the saved entry's Id rather than its path.
        lbQBFiles.ValueMember = "Id"

        lbQBFiles.SelectedIndex = -1
        initializing = False
    End Sub

    ''' <summary>
    ''' Returns the QB file panel to its unconnected state: text fields blank, button labelled
    ''' "Connect QB", Save and Delete disabled, nothing selected and no current file. It does not
    ''' raise initializing around the selection change.
    ''' </summary>
    Private Sub ClearQBInfoFields()

        txtQBCompanyName.Text = ""
        txtQBPathOrRealm.Text = ""
        txtQBVersion.Text = ""

        txtQBReportPassword.Text = ""
        txtQBReportUser.Text = ""

        btnQBDesktop.Text = "Connect QB"

        btnQBSaveFiles.Enabled = False
        btnQBDelete.Enabled = False

        lbQBFiles.SelectedIndex = -1

        currentQBFileInfo = Nothing

    End Sub

#End Region

End Class

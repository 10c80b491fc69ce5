Imports System.Windows.Forms
Imports QBSDKHelperV2.QBSDKHelper

''' <summary>
''' Form class for Mapping Treez Products to QuickBooks. Object maps Treez valid Product Type values to
''' a QuickBooks ItemNonInventory list value for QB Item and Account list value for both QB Inventory Asset
''' and QB CoGS Account.
''' </summary>
Public Class ProductItemMap
    Private parentAppSettings As TreezToQBSettingsTree
    Private treezProductXRefList As List(Of TreezToQBClassHelper.ProductXref)
    Private treezProductIdx As Integer
    Private qbItemIdx As Integer
    Private qbInventoryAssetIdx As Integer
    Private qbCostOfGoodsSoldIdx As Integer
    Private qbCOGSAdultIdx As Integer
    Private qbCOGSMedicalIdx As Integer
    Private qbCOGS3rdPartyIdx As Integer
    ''' <summary>
    ''' True while code fills rows, so RowEnter does not overwrite cells that are still being
    ''' populated.
    ''' </summary>
    Private initializing As Boolean


    ''' <summary>
    ''' Executes when Product Map Form is called. This method loads parameter values from the parent app's configuration settings 
    ''' object and sets them to member variables. It then calls method to construct the Cross Reference Data Grid View.
    ''' </summary>
    ''' <param name="appSettings">TreezToQBSettingsTree object passed from parent app.</param>
    Friend Sub LoadSettings(appSettings As TreezToQBSettingsTree)
        ' This must be called before the form is shown. Every other method reads
        ' parentAppSettings.
        parentAppSettings = appSettings
        ' Under Mono the first editing combo in this window would make the window's binding context,
        ' and that ends its edit with the item's type name in the cell, so the context is made first.
        BindingContext = New BindingContext
        ' The grid must be built before LoadCurrentItems, which fills it using the column indices
        ' set here.
        Call Me.SetupProductMapXrefGrid()
        Call LoadCurrentItems()
    End Sub

    ''' <summary>
    ''' Adds any fixed product category missing from the grid. Existing rows and their mappings are
    ''' left untouched.
    ''' </summary>
    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        Try
            Dim posCatList As New List(Of String)
            posCatList.Add("BEVERAGE")
            posCatList.Add("BLANK PRODUCT")
            posCatList.Add("CARTRIDGE")
            posCatList.Add("CBD")
            posCatList.Add("EDIBLE")
            posCatList.Add("EXTRACT")
            posCatList.Add("FLOWER")
            posCatList.Add("MERCH")
            posCatList.Add("MISC")
            posCatList.Add("NON-INV")
            posCatList.Add("PILL")
            posCatList.Add("PLANT")
            posCatList.Add("PREROLL")
            posCatList.Add("PREPACK")
            posCatList.Add("TINCTURE")
            posCatList.Add("TOPICAL")

            ' The categories are sorted so new rows are appended in alphabetical order. Existing
            ' rows keep their place.
            posCatList.Sort(Function(x, y) x.CompareTo(y))

            Dim posCatFound As Boolean = False

            If posCatList.Count > 0 Then
                For Each prodName As String In posCatList
                    posCatFound = False
                    For Each dgr As DataGridViewRow In dgvProductMap.Rows
                        If Not dgr.IsNewRow Then
                            ' Matching ignores case and surrounding spaces, so a category already
                            ' in the grid is not added twice.
                            If prodName.Trim.ToUpper = dgr.Cells(treezProductIdx).FormattedValue.ToString.Trim.ToUpper Then
                                posCatFound = True
                                Exit For
                            End If
                        End If
                    Next

                    If Not posCatFound Then
                        ' New rows get "" in every combo cell, which shows as "<Not Selected>" and
                        ' forces a choice before Update passes validation.
                        initializing = True
                        Dim newRowIdx As Integer = dgvProductMap.Rows.Add
                        dgvProductMap.Rows(newRowIdx).Cells(treezProductIdx).Value = prodName
                        dgvProductMap.Rows(newRowIdx).Cells(qbItemIdx).Value = ""
                        dgvProductMap.Rows(newRowIdx).Cells(qbInventoryAssetIdx).Value = ""
                        dgvProductMap.Rows(newRowIdx).Cells(qbCostOfGoodsSoldIdx).Value = ""
                        dgvProductMap.Rows(newRowIdx).Cells(qbCOGSAdultIdx).Value = ""
                        dgvProductMap.Rows(newRowIdx).Cells(qbCOGSMedicalIdx).Value = ""
                        dgvProductMap.Rows(newRowIdx).Cells(qbCOGS3rdPartyIdx).Value = ""
                        initializing = False
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure while adding rows is reported here. Rows added before the failure stay
            ' in the grid.
            MessageBox.Show("Error getting list Treez Product Types:" & ControlChars.Lf & ControlChars.Lf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Button Click Event that creates List of ProductXref objects from the cross reference data grid 
    ''' values and then assigns to the parent app's configuration setting objects ProductXref List property.
    ''' </summary>
    ''' <param name="sender">Button reference</param>
    ''' <param name="e">Array of method arguments determined from object invoking the method.</param>
    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        parentAppSettings.ComboTextsToValues(dgvProductMap)
        ' Nothing is saved and the form stays open when validation fails. ValidateGrid has already
        ' shown the message and focused the cell.
        If ValidateGrid() Then
            Dim newProductXrefValues As New List(Of TreezToQBClassHelper.ProductXref)

            For Each dgr As DataGridViewRow In dgvProductMap.Rows
                If Not dgr.IsNewRow Then
                    Dim newProductXrefValue As New TreezToQBClassHelper.ProductXref()
                    ' Only the product type is trimmed. The ListIDs are stored exactly as the
                    ' combo values hold them, with "" meaning not selected.
                    newProductXrefValue.TreezValue = dgr.Cells(treezProductIdx).Value.ToString.Trim
                    newProductXrefValue.QBItemListID = dgr.Cells(qbItemIdx).Value.ToString
                    newProductXrefValue.QBInventoryAssetListID = dgr.Cells(qbInventoryAssetIdx).Value.ToString
                    newProductXrefValue.QBCostOfGoodsSoldListID = dgr.Cells(qbCostOfGoodsSoldIdx).Value.ToString
                    newProductXrefValue.QBCOGSAdultListID = dgr.Cells(qbCOGSAdultIdx).Value.ToString
                    newProductXrefValue.QBCOGSMedicalListID = dgr.Cells(qbCOGSMedicalIdx).Value.ToString
                    newProductXrefValue.QBCOGS3rdPartyListID = dgr.Cells(qbCOGS3rdPartyIdx).Value.ToString

                    newProductXrefValues.Add(newProductXrefValue)
                End If
            Next

            ' The saved list is ordered by product type, ignoring case, whatever the row order in
            ' the grid.
            If newProductXrefValues.Count > 1 Then
                newProductXrefValues.Sort(Function(x, y) x.TreezValue.ToUpper.CompareTo(y.TreezValue.ToUpper))
            End If

            ' The entity's list is replaced only after validation passes. Closing through Exit
            ' leaves the saved mapping unchanged.
            parentAppSettings.currentEntity.ProductXref = newProductXrefValues
            Me.Close()
        End If
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Creates Cross Reference Data Grid to user that will allow for mapping Treez Product Type
    ''' value list to QuickBooks Items and related accounts. Uses the CommonMethod class as helper 
    ''' methods to insert text and combo box columns, define Data Grid column properties, set combo 
    ''' box data sources and error handling events.
    ''' </summary>
    Private Sub SetupProductMapXrefGrid()
        ' The placeholders have ListID "", so a blank cell value and an unselected choice are the
        ' same thing throughout the form.
        Dim notSelectedItemNInv As New ItemNonInventory
        Dim notSelectedAcct As New Account

        notSelectedItemNInv.ListID = ""
        notSelectedItemNInv.FullName = "<Not Selected>"
        notSelectedAcct.ListID = ""
        notSelectedAcct.FullName = "<Not Selected>"

        ' The placeholder is inserted only when the list is empty or its first entry is not already
        ' "<Not Selected>". These lists belong to the parent settings and keep the insertion after
        ' the form closes, so reopening the form must not add a second placeholder. Sorting happens
        ' before the insert so the placeholder stays at index 0.
        If parentAppSettings.qbNonInventoryItemList.Count = 0 OrElse parentAppSettings.qbNonInventoryItemList(0).FullName <> notSelectedItemNInv.FullName Then
            parentAppSettings.qbNonInventoryItemList.Sort(Function(x, y) x.FullName.CompareTo(y.FullName))
            parentAppSettings.qbNonInventoryItemList.Insert(0, notSelectedItemNInv)
        End If

        If parentAppSettings.qbInvAssetAccountList.Count = 0 OrElse parentAppSettings.qbInvAssetAccountList(0).FullName <> notSelectedAcct.FullName Then
            parentAppSettings.qbInvAssetAccountList.Sort(Function(x, y) x.FullName.CompareTo(y.FullName))
            parentAppSettings.qbInvAssetAccountList.Insert(0, notSelectedAcct)
        End If

        If parentAppSettings.qbCOGSAccountList.Count = 0 OrElse parentAppSettings.qbCOGSAccountList(0).FullName <> notSelectedAcct.FullName Then
            parentAppSettings.qbCOGSAccountList.Sort(Function(x, y) x.FullName.CompareTo(y.FullName))
            parentAppSettings.qbCOGSAccountList.Insert(0, notSelectedAcct)
        End If

        If parentAppSettings.qbCOGSAdultAccountList.Count = 0 OrElse parentAppSettings.qbCOGSAdultAccountList(0).FullName <> notSelectedAcct.FullName Then
            parentAppSettings.qbCOGSAdultAccountList.Sort(Function(x, y) x.FullName.CompareTo(y.FullName))
            parentAppSettings.qbCOGSAdultAccountList.Insert(0, notSelectedAcct)
        End If

        If parentAppSettings.qbCOGSMedicalAccountList.Count = 0 OrElse parentAppSettings.qbCOGSMedicalAccountList(0).FullName <> notSelectedAcct.FullName Then
            parentAppSettings.qbCOGSMedicalAccountList.Sort(Function(x, y) x.FullName.CompareTo(y.FullName))
            parentAppSettings.qbCOGSMedicalAccountList.Insert(0, notSelectedAcct)
        End If

        If parentAppSettings.qbCOGS3rdPartyAccountList.Count = 0 OrElse parentAppSettings.qbCOGS3rdPartyAccountList(0).FullName <> notSelectedAcct.FullName Then
            parentAppSettings.qbCOGS3rdPartyAccountList.Sort(Function(x, y) x.FullName.CompareTo(y.FullName))
            parentAppSettings.qbCOGS3rdPartyAccountList.Insert(0, notSelectedAcct)
        End If

        treezProductXRefList = New List(Of TreezToQBClassHelper.ProductXref)

        ' Deleting rows is allowed. A removed product type is simply left out of the list saved by
        ' Update.
        Me.dgvProductMap.AllowUserToDeleteRows = True

        ' Add Treez Product Type Column
        Dim newColIndx As Integer = 0

        CommonMethod.InsertGridTextColumn(Me.dgvProductMap, newColIndx, "Treez Product Type",
                                         "TreezProductType", False, True, 150, "Cell", "", True, "")
        newColIndx += 1

        CommonMethod.InsertGridComboBoxColumn(Me.dgvProductMap, newColIndx, "QB Item", "QBItem", False,
                                              True, 30, "Fill", "", False)
        newColIndx += 1
        CommonMethod.InsertGridComboBoxColumn(Me.dgvProductMap, newColIndx, "QB Inventory Asset",
                                             "QBInventoryAsset", False, True, 30, "Fill", "", False)
        newColIndx += 1


        ' "= Not True" is the same as "= False". All seven columns are created in every mode, so
        ' every index lookup in the rows below finds its column. Only the arguments for the mode's
        ' unused columns differ.
        If parentAppSettings.currentEntity.BreakoutAdultMedical = Not True Then
            CommonMethod.InsertGridComboBoxColumn(Me.dgvProductMap, newColIndx, "QB Cost of Goods Sold",
                                         "QBCostofGoodsSold", False, True, 30, "Fill", "", False)
            newColIndx += 1

            CommonMethod.InsertGridComboBoxColumn(Me.dgvProductMap, newColIndx, "QB COGS Adult",
                                         "QBCOGSAdult", True, False, 5, "Fill", "", False)
            newColIndx += 1
            CommonMethod.InsertGridComboBoxColumn(Me.dgvProductMap, newColIndx, "QB COGS Medical",
                                         "QBCOGSMedical", True, False, 5, "Fill", "", False)
            newColIndx += 1
            CommonMethod.InsertGridComboBoxColumn(Me.dgvProductMap, newColIndx, "QB COGS 3rd Party",
                                         "QBCOGS3rdParty", True, False, 5, "Fill", "", False)
            newColIndx += 1
        Else
            CommonMethod.InsertGridComboBoxColumn(Me.dgvProductMap, newColIndx, "QB Cost of Goods Sold",
                                         "QBCostofGoodsSold", True, False, 5, "Fill", "", False)
            newColIndx += 1
            CommonMethod.InsertGridComboBoxColumn(Me.dgvProductMap, newColIndx, "QB COGS Adult",
                                         "QBCOGSAdult", False, True, 30, "Fill", "", False)
            newColIndx += 1
            CommonMethod.InsertGridComboBoxColumn(Me.dgvProductMap, newColIndx, "QB COGS Medical",
                                         "QBCOGSMedical", False, True, 30, "Fill", "", False)
            newColIndx += 1

            If parentAppSettings.currentEntity.GroupMedicalThirdPartyBy = "Medical 3rd Party" Then
                CommonMethod.InsertGridComboBoxColumn(Me.dgvProductMap, newColIndx, "QB COGS 3rd Party",
                                                 "QBCOGS3rdParty", False, True, 30, "Fill", "", False)
                newColIndx += 1
            Else
                CommonMethod.InsertGridComboBoxColumn(Me.dgvProductMap, newColIndx, "QB COGS 3rd Party",
                                                 "QBCOGS3rdParty", True, False, 5, "Fill", "", False)
                newColIndx += 1
            End If
        End If

        ' Indices are looked up by header text, so changing a header string in the Insert calls
        ' above also means changing it here and in nothing else. Changing column order is
        ' harmless.
        treezProductIdx = Me.dgvProductMap.Columns.IndexOf(Me.dgvProductMap.Columns("Treez Product Type"))
        qbItemIdx = Me.dgvProductMap.Columns.IndexOf(Me.dgvProductMap.Columns("QB Item"))
        qbInventoryAssetIdx = Me.dgvProductMap.Columns.IndexOf(Me.dgvProductMap.Columns("QB Inventory Asset"))
        qbCostOfGoodsSoldIdx = Me.dgvProductMap.Columns.IndexOf(Me.dgvProductMap.Columns("QB Cost of Goods Sold"))
        qbCOGSAdultIdx = Me.dgvProductMap.Columns.IndexOf(Me.dgvProductMap.Columns("QB COGS Adult"))
        qbCOGSMedicalIdx = Me.dgvProductMap.Columns.IndexOf(Me.dgvProductMap.Columns("QB COGS Medical"))
        qbCOGS3rdPartyIdx = Me.dgvProductMap.Columns.IndexOf(Me.dgvProductMap.Columns("QB COGS 3rd Party"))

        CType(dgvProductMap.Columns(qbItemIdx), DataGridViewComboBoxColumn).DisplayMember = "FullName"
        CType(dgvProductMap.Columns(qbItemIdx), DataGridViewComboBoxColumn).ValueMember = "ListId"
        CType(dgvProductMap.Columns(qbItemIdx), DataGridViewComboBoxColumn).DataSource = parentAppSettings.qbNonInventoryItemList
        CType(dgvProductMap.Columns(qbInventoryAssetIdx), DataGridViewComboBoxColumn).DisplayMember = "AccountNumberName"
        CType(dgvProductMap.Columns(qbInventoryAssetIdx), DataGridViewComboBoxColumn).ValueMember = "ListID"
        CType(dgvProductMap.Columns(qbInventoryAssetIdx), DataGridViewComboBoxColumn).DataSource = parentAppSettings.qbInvAssetAccountList
        CType(dgvProductMap.Columns(qbCostOfGoodsSoldIdx), DataGridViewComboBoxColumn).DisplayMember = "AccountNumberName"
        CType(dgvProductMap.Columns(qbCostOfGoodsSoldIdx), DataGridViewComboBoxColumn).ValueMember = "ListID"
        CType(dgvProductMap.Columns(qbCostOfGoodsSoldIdx), DataGridViewComboBoxColumn).DataSource = parentAppSettings.qbCOGSAccountList
        CType(dgvProductMap.Columns(qbCOGSAdultIdx), DataGridViewComboBoxColumn).DisplayMember = "AccountNumberName"
        CType(dgvProductMap.Columns(qbCOGSAdultIdx), DataGridViewComboBoxColumn).ValueMember = "ListID"
        CType(dgvProductMap.Columns(qbCOGSAdultIdx), DataGridViewComboBoxColumn).DataSource = parentAppSettings.qbCOGSAdultAccountList
        CType(dgvProductMap.Columns(qbCOGSMedicalIdx), DataGridViewComboBoxColumn).DisplayMember = "AccountNumberName"
        CType(dgvProductMap.Columns(qbCOGSMedicalIdx), DataGridViewComboBoxColumn).ValueMember = "ListID"
        CType(dgvProductMap.Columns(qbCOGSMedicalIdx), DataGridViewComboBoxColumn).DataSource = parentAppSettings.qbCOGSMedicalAccountList
        CType(dgvProductMap.Columns(qbCOGS3rdPartyIdx), DataGridViewComboBoxColumn).DisplayMember = "AccountNumberName"
        CType(dgvProductMap.Columns(qbCOGS3rdPartyIdx), DataGridViewComboBoxColumn).ValueMember = "ListID"
        CType(dgvProductMap.Columns(qbCOGS3rdPartyIdx), DataGridViewComboBoxColumn).DataSource = parentAppSettings.qbCOGS3rdPartyAccountList

        ' Rows added while filling must not trigger the RowEnter reset.
        initializing = True
        ' If length of Treez Prod XRef List Member Variable is greater that zero
        ' then use this to populate the cross reference grid
        If treezProductXRefList IsNot Nothing AndAlso treezProductXRefList.Count > 0 Then
            For Each treezProdXRefVal As TreezToQBClassHelper.ProductXref In treezProductXRefList
                Dim newProdIdx As Integer = dgvProductMap.Rows.Add
                dgvProductMap.Rows(newProdIdx).Cells(treezProductIdx).Value = treezProdXRefVal.TreezValue
                If String.IsNullOrEmpty(treezProdXRefVal.QBItemListID) Then
                    dgvProductMap.Rows(newProdIdx).Cells(qbItemIdx).Value = notSelectedItemNInv.ListID
                Else
                    Dim itemRecord = (From noninvItems As ItemNonInventory In parentAppSettings.qbNonInventoryItemList
                                      Where noninvItems.ListID = treezProdXRefVal.QBItemListID)
                    ' Only a single exact ListID match is kept. No match or several matches both
                    ' fall back to "", so the cell never holds a value outside its combo data
                    ' source.
                    If itemRecord.Count = 1 Then
                        dgvProductMap.Rows(newProdIdx).Cells(qbItemIdx).Value = itemRecord.Single.ListID
                    Else
                        dgvProductMap.Rows(newProdIdx).Cells(qbItemIdx).Value = notSelectedAcct.ListID
                    End If
                End If
                If String.IsNullOrEmpty(treezProdXRefVal.QBInventoryAssetListID) Then
                    dgvProductMap.Rows(newProdIdx).Cells(qbInventoryAssetIdx).Value = notSelectedAcct.ListID
                Else
                    Dim assetAcctRecord = (From assetAccount As Account In parentAppSettings.qbInvAssetAccountList
                                           Where assetAccount.ListID = treezProdXRefVal.QBInventoryAssetListID)
                    If assetAcctRecord.Count = 1 Then
                        dgvProductMap.Rows(newProdIdx).Cells(qbInventoryAssetIdx).Value = assetAcctRecord.Single.ListID
                    Else
                        dgvProductMap.Rows(newProdIdx).Cells(qbInventoryAssetIdx).Value = notSelectedAcct.ListID
                    End If
                End If
                If String.IsNullOrEmpty(treezProdXRefVal.QBCostOfGoodsSoldListID) Then
                    dgvProductMap.Rows(newProdIdx).Cells(qbCostOfGoodsSoldIdx).Value = notSelectedAcct.ListID
                Else
                    Dim cogsAcctRecord = (From cogsAccount As Account In parentAppSettings.qbCOGSAccountList
                                          Where cogsAccount.ListID = treezProdXRefVal.QBCostOfGoodsSoldListID)
                    If cogsAcctRecord.Count = 1 Then
                        dgvProductMap.Rows(newProdIdx).Cells(qbCostOfGoodsSoldIdx).Value = cogsAcctRecord.Single.ListID
                    Else
                        dgvProductMap.Rows(newProdIdx).Cells(qbCostOfGoodsSoldIdx).Value = notSelectedAcct.ListID
                    End If
                End If
                If String.IsNullOrEmpty(treezProdXRefVal.QBCOGSAdultListID) Then
                    dgvProductMap.Rows(newProdIdx).Cells(qbCOGSAdultIdx).Value = notSelectedAcct.ListID
                Else
                    Dim cogsAdultAcctRecord = (From cogsAdultAccount As Account In parentAppSettings.qbCOGSAdultAccountList
                                               Where cogsAdultAccount.ListID = treezProdXRefVal.QBCOGSAdultListID)
                    If cogsAdultAcctRecord.Count = 1 Then
                        dgvProductMap.Rows(newProdIdx).Cells(qbCOGSAdultIdx).Value = cogsAdultAcctRecord.Single.ListID
                    Else
                        dgvProductMap.Rows(newProdIdx).Cells(qbCOGSAdultIdx).Value = notSelectedAcct.ListID
                    End If
                End If
                If String.IsNullOrEmpty(treezProdXRefVal.QBCOGSMedicalListID) Then
                    dgvProductMap.Rows(newProdIdx).Cells(qbCOGSMedicalIdx).Value = notSelectedAcct.ListID
                Else
                    Dim cogsMedicalAcctRecord = (From cogsMedicalAccount As Account In parentAppSettings.qbCOGSMedicalAccountList
                                                 Where cogsMedicalAccount.ListID = treezProdXRefVal.QBCOGSMedicalListID)
                    If cogsMedicalAcctRecord.Count = 1 Then
                        dgvProductMap.Rows(newProdIdx).Cells(qbCOGSMedicalIdx).Value = cogsMedicalAcctRecord.Single.ListID
                    Else
                        dgvProductMap.Rows(newProdIdx).Cells(qbCOGSMedicalIdx).Value = notSelectedAcct.ListID
                    End If
                End If
                If String.IsNullOrEmpty(treezProdXRefVal.QBCOGS3rdPartyListID) Then
                    dgvProductMap.Rows(newProdIdx).Cells(qbCOGS3rdPartyIdx).Value = notSelectedAcct.ListID
                Else
                    Dim cogs3rdPartyAcctRecord = (From cogs3rdPartyAccount As Account In parentAppSettings.qbCOGS3rdPartyAccountList
                                                  Where cogs3rdPartyAccount.ListID = treezProdXRefVal.QBCOGS3rdPartyListID)
                    If cogs3rdPartyAcctRecord.Count = 1 Then
                        dgvProductMap.Rows(newProdIdx).Cells(qbCOGS3rdPartyIdx).Value = cogs3rdPartyAcctRecord.Single.ListID
                    Else
                        dgvProductMap.Rows(newProdIdx).Cells(qbCOGS3rdPartyIdx).Value = notSelectedAcct.ListID
                    End If
                End If
            Next
        Else ' If Treez XRef is empty create a initial row with Not Selected values
            ' With no saved mapping, only an existing first row gets its combo cells set to the
            ' placeholder.
            If dgvProductMap.Rows.Count > 0 Then
                dgvProductMap.Rows(0).Cells(qbItemIdx).Value = notSelectedItemNInv.ListID
                dgvProductMap.Rows(0).Cells(qbInventoryAssetIdx).Value = notSelectedAcct.ListID
                dgvProductMap.Rows(0).Cells(qbCostOfGoodsSoldIdx).Value = notSelectedAcct.ListID
                dgvProductMap.Rows(0).Cells(qbCOGSAdultIdx).Value = notSelectedAcct.ListID
                dgvProductMap.Rows(0).Cells(qbCOGSMedicalIdx).Value = notSelectedAcct.ListID
                dgvProductMap.Rows(0).Cells(qbCOGS3rdPartyIdx).Value = notSelectedAcct.ListID
            End If
        End If

        initializing = False

        ' The handler is attached after the grid is filled, so it applies only to editing by the
        ' user.
        AddHandler dgvProductMap.EditingControlShowing, AddressOf dgvProductMap_EditingControlShowing

        dgvProductMap.ClearSelection()
    End Sub

    Private Sub dgvProductMap_EditingControlShowing(sender As Object, e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs)
        If TypeOf e.Control Is ComboBox Then
            Dim cb As ComboBox = TryCast(e.Control, ComboBox)
            If cb IsNot Nothing Then
                ' The editing combo uses the default regular font no matter what the cell style
                ' is.
                e.CellStyle.Font = New System.Drawing.Font(Windows.Forms.Control.DefaultFont, FontStyle.Regular)
            End If
            ' The editor starts on the cell's own value, as on Windows; Mono starts it on the last
            ' one picked in the grid, which a cell left without a choice would then take.
            If dgvProductMap.CurrentCell.Value IsNot Nothing Then cb.SelectedValue = dgvProductMap.CurrentCell.Value
            ' Owner drawing is needed for DrawItem to fire, and DrawItem is what shows the
            ' full-name tooltip.
            cb.DrawMode = DrawMode.OwnerDrawFixed
            ' The grid reuses its editing combo, so the handlers of an earlier edit are taken off first.
            RemoveHandler cb.DrawItem, AddressOf Cb_DrawItem
            RemoveHandler cb.DropDownClosed, AddressOf Cb_DropDownClosed
            AddHandler cb.DrawItem, AddressOf Cb_DrawItem
            AddHandler cb.DropDownClosed, AddressOf Cb_DropDownClosed
        End If
    End Sub


    Private Sub Cb_DrawItem(sender As Object, e As DrawItemEventArgs)
        ' DrawItem can be raised with Index -1 when there is no item to draw. Reading Items(-1)
        ' would throw.
        If e.Index < 0 Then
            Exit Sub
        End If
        Dim cb As ComboBox = TryCast(sender, ComboBox)
        Dim itemRec As Object = cb.Items(e.Index)
        Dim s As String = cb.GetItemText(itemRec)
        Dim fullName As String = ""

        ' FullName is read through late binding, and the class is picked by type name only.
        ' Account combos display AccountNumberName, so the tooltip shows the FullName that the
        ' cell text may not include.
        If itemRec.GetType.UnderlyingSystemType.Name = "ItemNonInventory" Then
            fullName = itemRec.FullName
        ElseIf itemRec.GetType.UnderlyingSystemType.Name = "Account" Then
            fullName = itemRec.FullName
        ElseIf itemRec.GetType.UnderlyingSystemType.Name = "ItemOtherCharge" Then
            fullName = itemRec.FullName
        Else
            fullName = "List Type not defined"
        End If

        e.DrawBackground()

        Using br = New SolidBrush(e.ForeColor)
            e.Graphics.DrawString(s, e.Font, br, e.Bounds)
        End Using

        ' The tooltip is shown for the focused item only while the list is open, and it disappears
        ' after 2000 ms.
        If (e.State And DrawItemState.Focus) = DrawItemState.Focus AndAlso cb.DroppedDown Then
            ToolTip1.Show(fullName, cb, 2000)
        End If

        e.DrawFocusRectangle()
    End Sub

    Private Sub Cb_DropDownClosed(ByVal sender As Object, ByVal e As EventArgs)
        Dim cb As ComboBox = TryCast(sender, ComboBox)
        ' Hides the tooltip once the list closes, so it does not stay over the grid.
        ToolTip1.Hide(cb)
    End Sub


    ''' <summary>
    ''' When exiting form returns to calling form, any current settings are loaded into the
    ''' cross reference grid.
    ''' </summary>
    Private Sub LoadCurrentItems()
        ' This must run after SetupProductMapXrefGrid, because it needs the column indices and
        ' combo data sources set there. Ids are written without checking them against the lists.
        ' Unknown ids fall through to the DataError handler, which blanks them.
        If parentAppSettings.currentEntity.ProductXref IsNot Nothing AndAlso parentAppSettings.currentEntity.ProductXref.Count > 0 Then
            initializing = True
            For Each currentProdXref As TreezToQBClassHelper.ProductXref In parentAppSettings.currentEntity.ProductXref
                Dim newProdIdx As Integer = dgvProductMap.Rows.Add
                dgvProductMap.Rows(newProdIdx).Cells(treezProductIdx).Value = currentProdXref.TreezValue
                dgvProductMap.Rows(newProdIdx).Cells(qbItemIdx).Value = currentProdXref.QBItemListID
                dgvProductMap.Rows(newProdIdx).Cells(qbInventoryAssetIdx).Value = currentProdXref.QBInventoryAssetListID
                dgvProductMap.Rows(newProdIdx).Cells(qbCostOfGoodsSoldIdx).Value = currentProdXref.QBCostOfGoodsSoldListID
                dgvProductMap.Rows(newProdIdx).Cells(qbCOGSAdultIdx).Value = currentProdXref.QBCOGSAdultListID
                dgvProductMap.Rows(newProdIdx).Cells(qbCOGSMedicalIdx).Value = currentProdXref.QBCOGSMedicalListID
                dgvProductMap.Rows(newProdIdx).Cells(qbCOGS3rdPartyIdx).Value = currentProdXref.QBCOGS3rdPartyListID
            Next
            initializing = False
        End If
    End Sub

    ''' <summary>
    ''' When the user enters the blank new row, its combo cells are set to "" so they show "&lt;Not
    ''' Selected&gt;" rather than an empty box. Rows added by code are skipped through the
    ''' initializing flag.
    ''' </summary>
    Private Sub dgvProductMap_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvProductMap.RowEnter
        If Not initializing Then
            If dgvProductMap.Rows(e.RowIndex).IsNewRow Then
                dgvProductMap.Rows(e.RowIndex).Cells(qbItemIdx).Value = ""
                dgvProductMap.Rows(e.RowIndex).Cells(qbInventoryAssetIdx).Value = ""
                dgvProductMap.Rows(e.RowIndex).Cells(qbCostOfGoodsSoldIdx).Value = ""
                dgvProductMap.Rows(e.RowIndex).Cells(qbCOGSAdultIdx).Value = ""
                dgvProductMap.Rows(e.RowIndex).Cells(qbCOGSMedicalIdx).Value = ""
                dgvProductMap.Rows(e.RowIndex).Cells(qbCOGS3rdPartyIdx).Value = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Edit Checks Data Grid Cross Reference records before allowing user to exit form. Checks to
    ''' ensure that QB Items valid and mapped values are set, as well as duplicate Treez Product Type
    ''' values.
    ''' </summary>
    ''' <returns>True/False </returns>
    Private Function ValidateGrid() As Boolean
        Dim isGridValid As Boolean = True
        Dim dgvRow As DataGridViewRow
        Dim dgvRowCnt As Integer

        ' Every non-new row is checked for required selections and then for a duplicate product
        ' type.
        For rowIdx As Integer = 0 To dgvProductMap.Rows.Count - 1
            dgvRow = dgvProductMap.Rows(rowIdx)

            If Not dgvRow.IsNewRow Then
                ' The product type is normalized once per row, for the duplicate comparison below.
                Dim currentprodVal As String = dgvRow.Cells(treezProductIdx).FormattedValue.ToString.Trim.ToUpper

                ' A row added in the grid may have no product type, and is refused before its
                ' choices are checked.
                ' The check uses the ListID ("" for the placeholder), not the displayed text, which is
                ' blank under Mono. Required fields: item and
                ' asset are always required. COGS is required only without breakout. Adult and
                ' Medical are required only with breakout. 3rd Party is required only with
                ' breakout when grouping is "Medical 3rd Party". This must stay in step with which
                ' columns SetupProductMapXrefGrid makes editable.
                If String.IsNullOrEmpty(currentprodVal) Then
                    MessageBox.Show("The Treez Product Type cannot be blank")
                    isGridValid = False
                    dgvProductMap.CurrentCell = dgvProductMap.Rows(rowIdx).Cells(treezProductIdx)
                    dgvProductMap.BeginEdit(True)
                ElseIf dgvProductMap.Rows(rowIdx).Cells(qbItemIdx).Value = "" Or
                        dgvProductMap.Rows(rowIdx).Cells(qbInventoryAssetIdx).Value = "" Or
                        (parentAppSettings.currentEntity.BreakoutAdultMedical = Not True And
                         dgvProductMap.Rows(rowIdx).Cells(qbCostOfGoodsSoldIdx).Value = "") Or
                        (parentAppSettings.currentEntity.BreakoutAdultMedical And
                         dgvProductMap.Rows(rowIdx).Cells(qbCOGSAdultIdx).Value = "") Or
                        (parentAppSettings.currentEntity.BreakoutAdultMedical And
                         dgvProductMap.Rows(rowIdx).Cells(qbCOGSMedicalIdx).Value = "") Or
                        (parentAppSettings.currentEntity.BreakoutAdultMedical And
                         parentAppSettings.currentEntity.GroupMedicalThirdPartyBy = "Medical 3rd Party" And
                         dgvProductMap.Rows(rowIdx).Cells(qbCOGS3rdPartyIdx).Value = "") Then
                    MessageBox.Show("QuickBooks Item, Inventory Asset, and Cost of Goods Sold accounts must be selected")
                    isGridValid = False
                    ' The focus order matches the check order: item, asset, then the COGS field
                    ' for the current mode. The final Else assumes that only 3rd Party can remain.
                    If dgvProductMap.Rows(rowIdx).Cells(qbItemIdx).Value = "" Then
                        dgvProductMap.CurrentCell = dgvProductMap.Rows(rowIdx).Cells(qbItemIdx)
                        dgvProductMap.BeginEdit(True)
                    ElseIf dgvProductMap.Rows(rowIdx).Cells(qbInventoryAssetIdx).Value = "" Then
                        dgvProductMap.CurrentCell = dgvProductMap.Rows(rowIdx).Cells(qbInventoryAssetIdx)
                        dgvProductMap.BeginEdit(True)
                    ElseIf parentAppSettings.currentEntity.BreakoutAdultMedical = Not True Then

                        dgvProductMap.CurrentCell = dgvProductMap.Rows(rowIdx).Cells(qbCostOfGoodsSoldIdx)
                        dgvProductMap.BeginEdit(True)
                    Else
                        If dgvProductMap.Rows(rowIdx).Cells(qbCOGSAdultIdx).Value = "" Then
                            dgvProductMap.CurrentCell = dgvProductMap.Rows(rowIdx).Cells(qbCOGSAdultIdx)
                            dgvProductMap.BeginEdit(True)
                        ElseIf dgvProductMap.Rows(rowIdx).Cells(qbCOGSMedicalIdx).Value = "" Then
                            dgvProductMap.CurrentCell = dgvProductMap.Rows(rowIdx).Cells(qbCOGSMedicalIdx)
                            dgvProductMap.BeginEdit(True)
                        Else
                            dgvProductMap.CurrentCell = dgvProductMap.Rows(rowIdx).Cells(qbCOGS3rdPartyIdx)
                            dgvProductMap.BeginEdit(True)
                        End If
                    End If
                End If

                ' dgvRowCnt tracks the index of dgvr, so a row is never compared with itself. Each
                ' row is compared with every other row, so n rows cost about n×n comparisons.
                dgvRowCnt = 0

                For Each dgvr As DataGridViewRow In dgvProductMap.Rows
                    ' don't validate if on the "New Row" as it is blank
                    If Not (dgvr.IsNewRow) And (rowIdx <> dgvRowCnt) Then
                        ' The comparison trims and upper-cases the text, so "Flower" and " FLOWER"
                        ' count as duplicates. When a duplicate is found, focus goes to the outer
                        ' row, not the one it matched.
                        If dgvr.Cells(treezProductIdx).FormattedValue.ToString.Trim.ToUpper = currentprodVal Then
                            MessageBox.Show("The Treez Product '" & dgvr.Cells(treezProductIdx).FormattedValue.ToString.Trim & "' is already in the cross reference table.")
                            isGridValid = False
                            dgvProductMap.CurrentCell = dgvProductMap.Rows(rowIdx).Cells(treezProductIdx)
                            dgvProductMap.BeginEdit(True)
                            Exit For
                        End If
                    End If

                    dgvRowCnt += 1
                Next

                ' Validation stops at the first bad row, so the user sees at most one message per
                ' Update click. The first missing field wins.
                If Not isGridValid Then
                    Exit For
                End If
            End If
        Next

        Return isGridValid
    End Function

    ''' <summary>
    ''' When Grid Rows Are Deleted by User resizes form to accommodate new Grid Height
    ''' </summary>
    ''' <param name="sender">DataGridView object that invokes the method.</param>
    ''' <param name="e">Array of method arguments determined from object invoking the method.</param>
    Private Sub dgvProductMap_RowsRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs) Handles dgvProductMap.RowsRemoved
        ' Shrinks by the same 22 px per row, as long as at least one row remains, keeping the
        ' height in step with RowsAdded.
        If dgvProductMap.Rows.Count >= 1 Then
            Me.Height -= 22
        End If
    End Sub

    ''' <summary>
    ''' When Grid Rows Are Added by User resizes form to accommodate new Grid Height
    ''' </summary>
    ''' <param name="sender">DataGridView object that invokes the method.</param>
    ''' <param name="e">Array of method arguments determined from object invoking the method.</param>
    Private Sub dgvProductMap_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles dgvProductMap.RowsAdded
        ' The form grows 22 px for each added row beyond the first, because the designer height
        ' fits one row. For example, starting from the new row only, adding 16 product types grows
        ' the form by 16 × 22 = 352 px.
        If dgvProductMap.Rows.Count > 1 Then
            Me.Height += 22
        End If
    End Sub

    ''' <summary>
    ''' When Grid Data Error exception occurs sets value to blank.
    ''' </summary>
    ''' <param name="sender">DataGridView object that invokes the event.</param>
    ''' <param name="e">Array of method arguments determined from object invoking the event.</param>
    Private Sub dgvProductMap_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvProductMap.DataError
        ' Setting "" makes the cell match the placeholder's ListID, so a value missing from the
        ' combo's data source shows as "<Not Selected>" instead of raising the error again. For
        ' example, a saved item id that no longer exists in the item list is loaded into its cell, fails
        ' here, and is then caught by ValidateGrid.
        dgvProductMap.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = ""
    End Sub

End Class

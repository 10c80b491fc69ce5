' Edits the cross reference from Treez taxes, keyed by name plus rate, to QuickBooks tax items for
' the settings tree's current entity, and picks the QuickBooks item for Arms Length excise tax.
' LoadSettings must run first: it keeps the settings object, builds the grid columns and both item
' lists from the shared qbTaxItemList, then fills rows from the saved cross reference. Refresh
' pulls tax types from the Treez API and appends any name and rate pair the grid lacks. Update
' validates the grid, writes a new sorted list and the excise item back to the current entity,
' then closes. The initializing flag marks rows filled by code so RowEnter leaves them alone.
Imports Treez_3_API_Helper
Imports QBSDKHelperV2
Public Class TaxItemMap
    Private parentAppSettings As TreezToQBSettingsTree
    ''' <summary>
    ''' Set to a new empty list during grid setup.
    ''' </summary>
    Dim treezTaxItemXRefList As List(Of TreezXref)
    ''' <summary>
    ''' Column positions found by name in SetupTaxItemMapXrefGrid; every cell read or write goes
    ''' through them, so setup must run before rows are touched.
    ''' </summary>
    Dim treezTaxItemIdx As Integer
    Dim treezTaxRateIdx As Integer
    Dim treezExciseIdx As Integer
    Dim qbTaxItemIdx As Integer
    ''' <summary>
    ''' True while code, not the user, is adding or filling rows.
    ''' </summary>
    Dim initializing As Boolean
    Friend Sub LoadSettings(ByVal appSettings As TreezToQBSettingsTree)
        parentAppSettings = appSettings
        ' First day of the current month with the time dropped: on the 17th, AddDays(-17 + 1)
        ' moves back 16 days to the 1st.
        dtStartDate.Value = DateTime.Now.AddDays(-DateTime.Now.Day + 1).Date
        SetupTaxItemMapXrefGrid()

        ' Comes after setup because it needs the column indexes and the combo data source in
        ' place.
        LoadCurrentItems()
    End Sub
    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        ' A new API client is built on each click.
        TreezAPI = New Treez_3_API_Helper.TreezAPI(isTreez3Sandbox, webServiceDomain)
        ' CInt throws if the store id text box is blank or not a whole number.
        Dim treezTaxList = TreezAPI.GetTaxTypes(CInt(parentAppSettings.txtAPIStoreId.Text.Trim), dtStartDate.Value.Date, 1)
        ' Sorted by name so rows that are not yet in the grid are appended in name order.
        treezTaxList.Sort(Function(x, y) x.Area_Tax_Name.CompareTo(y.Area_Tax_Name))
        Dim isFound As Boolean = False
        For Each tax As Treez_3_API_Helper.TreezAPI.Tax In treezTaxList
            isFound = False
            For Each dr As DataGridViewRow In dgvTaxItemMap.Rows
                If dr.IsNewRow = False Then
                    ' A match needs the same name, ignoring case and outer spaces, and an equal
                    ' rate. So "City Tax" at 2.5 in the grid does not match "CITY TAX" at 3.0 from
                    ' the API, and a second row is added.
                    If dr.Cells(treezTaxItemIdx).Value.ToString.ToUpper.Trim = tax.Area_Tax_Name.ToUpper.Trim And CDec(dr.Cells(treezTaxRateIdx).Value) = tax.Area_Tax_Rate.Value Then
                        isFound = True
                    End If
                End If
            Next
            If isFound = False Then
                initializing = True
                Dim idx As Integer = dgvTaxItemMap.Rows.Add()
                dgvTaxItemMap.Rows(idx).Cells(treezTaxItemIdx).Value = tax.Area_Tax_Name
                dgvTaxItemMap.Rows(idx).Cells(treezTaxRateIdx).Value = tax.Area_Tax_Rate.Value
                ' A tax type of "Excise" in any letter case checks the AL Excise box.
                If tax.Area_Tax_Type.ToUpper = "Excise".ToUpper Then
                    dgvTaxItemMap.Rows(idx).Cells(treezExciseIdx).Value = True
                Else
                    dgvTaxItemMap.Rows(idx).Cells(treezExciseIdx).Value = False
                End If
                ' An empty ListID is the placeholder's value, so the new row shows "<Not
                ' Selected>".
                dgvTaxItemMap.Rows(idx).Cells(qbTaxItemIdx).Value = ""
                initializing = False
            End If
        Next
        MessageBox.Show("Treez Tax Items refresh is completed.", "Treez Tax", MessageBoxButtons.OK)
    End Sub
    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        parentAppSettings.ComboTextsToValues(dgvTaxItemMap)
        If ValidateGrid() Then
            Dim newTaxItemXRefList As New List(Of TreezXref)
            For Each dr As DataGridViewRow In dgvTaxItemMap.Rows
                If dr.IsNewRow = False Then
                    Dim treezTaxItemXRef As New TreezXref
                    treezTaxItemXRef.TreezValue = dr.Cells(treezTaxItemIdx).Value.ToString.Trim
                    ' CDec throws if a rate cell cannot be read as a number, but ValidateGrid has
                    ' already converted every rate by this point.
                    treezTaxItemXRef.TreezRate = CDec(dr.Cells(treezTaxRateIdx).Value)
                    treezTaxItemXRef.IsALExciseTax = dr.Cells(treezExciseIdx).Value
                    treezTaxItemXRef.QBListID = dr.Cells(qbTaxItemIdx).Value.ToString
                    newTaxItemXRefList.Add(treezTaxItemXRef)
                End If
            Next
            ' SelectedValue is the ListID; the placeholder yields an empty string.
            parentAppSettings.currentEntity.QBExciseALTaxItemID = cmbALExciseTaxItem.SelectedValue
            ' Entries are ordered by Treez name ignoring case; a single entry needs no sort.
            If newTaxItemXRefList.Count > 1 Then newTaxItemXRefList.Sort(Function(x, y) x.TreezValue.ToUpper.CompareTo(y.TreezValue.ToUpper))
            ' The entity's list is replaced as a whole, so rows deleted in the grid drop out. When
            ' validation fails the form stays open with nothing saved.
            parentAppSettings.currentEntity.TaxItemXref = newTaxItemXRefList
            Me.Close()
        End If
    End Sub
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub
    Private Sub SetupTaxItemMapXrefGrid()
        ' Placeholder item with an empty ListID; a cell or combo with no choice holds "" and
        ' displays this entry.
        Dim notSelectedTaxItem As New QBSDKHelper.ItemOtherCharge
        notSelectedTaxItem.ListID = ""
        notSelectedTaxItem.FullName = "<Not Selected>"
        Dim alExciseTaxItemList As List(Of QBSDKHelper.ItemOtherCharge)
        ' qbTaxItemList is sorted and given the placeholder in place, so later opens of this form
        ' find it at index 0 and skip this step. An empty list gets the placeholder alone.
        If parentAppSettings.qbTaxItemList.Count > 0 AndAlso parentAppSettings.qbTaxItemList(0).FullName = notSelectedTaxItem.FullName Then
            'Do nothing already in place
        Else
            parentAppSettings.qbTaxItemList.Sort(Function(x, y) x.FullName.CompareTo(y.FullName))
            parentAppSettings.qbTaxItemList.Insert(0, notSelectedTaxItem)
        End If
        ' The standalone combo gets its own list object holding the same items as the shared list.
        alExciseTaxItemList = New List(Of QBSDKHelper.ItemOtherCharge)
        For Each taxCharge As QBSDKHelper.ItemOtherCharge In parentAppSettings.qbTaxItemList
            alExciseTaxItemList.Add(taxCharge)
        Next

        initializing = True
        ' The data source is cleared and then set, and display and value members follow it.
        ' SelectedIndex 0 starts the combo on the placeholder.
        cmbALExciseTaxItem.DataSource = Nothing
        cmbALExciseTaxItem.DataSource = alExciseTaxItemList
        cmbALExciseTaxItem.DisplayMember = "FullName"
        cmbALExciseTaxItem.ValueMember = "ListID"
        cmbALExciseTaxItem.SelectedIndex = 0
        initializing = False

        treezTaxItemXRefList = New List(Of TreezXref)
        ' Rows come only from Refresh or saved data; the user may delete them but not add them.
        dgvTaxItemMap.AllowUserToAddRows = False
        dgvTaxItemMap.AllowUserToDeleteRows = True
        Dim colCount As Integer = 0
        InsertGridTextColumn(dgvTaxItemMap, colCount, "Treez Tax", "TreezTax", False, True, 200, "Cell", "", True, "")
        colCount += 1
        InsertGridTextColumn(dgvTaxItemMap, colCount, "Tax Rate", "TaxRate", True, True, 50, "Cell", "", False, "Right")
        colCount += 1
        InsertGridCheckboxColumn(dgvTaxItemMap, colCount, "AL Excise?", "ALExcise", True, True, 50, "Cell", "Tax is an Arms Length/Non Arms Length Excise Tax", False)
        colCount += 1
        InsertGridComboBoxColumn(dgvTaxItemMap, colCount, "QB Tax Item", "QBTaxItem", False, True, 30, "Fill", "", False)
        colCount += 1

        ' Indexes are looked up by the names given at insertion, so they stay right if the column
        ' order changes.
        treezTaxItemIdx = dgvTaxItemMap.Columns.IndexOf(dgvTaxItemMap.Columns("Treez Tax"))
        treezTaxRateIdx = dgvTaxItemMap.Columns.IndexOf(dgvTaxItemMap.Columns("Tax Rate"))
        treezExciseIdx = dgvTaxItemMap.Columns.IndexOf(dgvTaxItemMap.Columns("AL Excise?"))
        qbTaxItemIdx = dgvTaxItemMap.Columns.IndexOf(dgvTaxItemMap.Columns("QB Tax Item"))
        ' The combo column is bound to the shared qbTaxItemList by ListID. A cell value must be a
        ' ListID in that list, or "" for the placeholder; any other value raises DataError.
        DirectCast(dgvTaxItemMap.Columns(qbTaxItemIdx), DataGridViewComboBoxColumn).DisplayMember = "FullName"
        DirectCast(dgvTaxItemMap.Columns(qbTaxItemIdx), DataGridViewComboBoxColumn).ValueMember = "ListID"
        DirectCast(dgvTaxItemMap.Columns(qbTaxItemIdx), DataGridViewComboBoxColumn).DataSource = parentAppSettings.qbTaxItemList

        initializing = True
        If treezTaxItemXRefList IsNot Nothing AndAlso treezTaxItemXRefList.Count > 0 Then
            For Each treezTaxItemMap As TreezXref In treezTaxItemXRefList
                Dim newRowIdx As Integer = dgvTaxItemMap.Rows.Add()
                dgvTaxItemMap.Rows(newRowIdx).Cells(treezTaxItemIdx).Value = treezTaxItemMap.TreezValue
                dgvTaxItemMap.Rows(newRowIdx).Cells(treezTaxRateIdx).Value = treezTaxItemMap.TreezRate.Value
                dgvTaxItemMap.Rows(newRowIdx).Cells(treezExciseIdx).Value = treezTaxItemMap.IsALExciseTax.Value

                ' A saved ListID that is blank, or that does not match exactly one QuickBooks
                ' item, falls back to the placeholder.
                If String.IsNullOrEmpty(treezTaxItemMap.QBListID) Then
                    dgvTaxItemMap.Rows(newRowIdx).Cells(qbTaxItemIdx).Value = notSelectedTaxItem.ListID
                Else
                    Dim matchingTaxItems = From ic In parentAppSettings.qbTaxItemList Where ic.ListID = treezTaxItemMap.QBListID
                    If matchingTaxItems.Count = 1 Then
                        dgvTaxItemMap.Rows(newRowIdx).Cells(qbTaxItemIdx).Value = matchingTaxItems.Single.ListID
                    Else
                        dgvTaxItemMap.Rows(newRowIdx).Cells(qbTaxItemIdx).Value = notSelectedTaxItem.ListID
                    End If
                End If
            Next
        Else
            If dgvTaxItemMap.Rows.Count > 0 Then dgvTaxItemMap.Rows(0).Cells(qbTaxItemIdx).Value = notSelectedTaxItem.ListID
        End If
        initializing = False
        ' Added here rather than with Handles, after the columns exist.
        AddHandler Me.dgvTaxItemMap.EditingControlShowing, AddressOf dgvTaxItemMap_EditingControlShowing
        dgvTaxItemMap.ClearSelection()
    End Sub

    Private Sub dgvTaxItemMap_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        If TypeOf e.Control Is ComboBox Then
            Dim comboBox As ComboBox = TryCast(e.Control, ComboBox)

            If comboBox IsNot Nothing Then
                ' The editing combo text uses the regular default font.
                e.CellStyle.Font = New Font(System.Windows.Forms.Control.DefaultFont, FontStyle.Regular)
            End If
            ' The editor starts on the cell's own value, as on Windows; Mono starts it on the last
            ' one picked in the grid, which a cell left without a choice would then take.
            If dgvTaxItemMap.CurrentCell.Value IsNot Nothing Then comboBox.SelectedValue = dgvTaxItemMap.CurrentCell.Value
            ' Owner-draw lets Cb_DrawItem paint each entry and show its tooltip.
            comboBox.DrawMode = DrawMode.OwnerDrawFixed
            ' The grid reuses its editing combo, so the handlers of an earlier edit are taken off first.
            RemoveHandler comboBox.DrawItem, AddressOf Cb_DrawItem
            RemoveHandler comboBox.DropDownClosed, AddressOf Cb_DropDownClosed
            AddHandler comboBox.DrawItem, AddressOf Cb_DrawItem
            AddHandler comboBox.DropDownClosed, AddressOf Cb_DropDownClosed
        End If
    End Sub

    ''' <summary>
    ''' Paints one entry of the grid's combo editor and, while the list is dropped down, shows a
    ''' 2-second tooltip with the hovered item's full name.
    ''' </summary>
    Private Sub Cb_DrawItem(sender As Object, e As DrawItemEventArgs)

        If e.Index >= 0 Then
            Dim comboBox As ComboBox = TryCast(sender, ComboBox)
            Dim currentItem = comboBox.Items(e.Index)
            Dim itemText = comboBox.GetItemText(currentItem)

            Dim itemFullname As String = ""
            ' The item type is checked by name at run time, and its members are read late-bound.
            ' Types other than the two named show a fixed message instead.
            If currentItem.GetType.UnderlyingSystemType.Name = "Item" Then
                itemFullname = currentItem.FullyQualifiedName
            ElseIf currentItem.GetType.UnderlyingSystemType.Name = "ItemOtherCharge" Then
                itemFullname = currentItem.FullName
            Else
                itemFullname = "List Type not defined"
            End If
            e.DrawBackground()
            Using brush As SolidBrush = New SolidBrush(e.ForeColor)
                e.Graphics.DrawString(itemText, e.Font, brush, e.Bounds)
            End Using
            'if the ComboBox is in dropdown state, show ToolTip for the hovered item
            If (e.State And DrawItemState.Focus) = DrawItemState.Focus AndAlso comboBox.DroppedDown Then
                ToolTip1.Show(itemFullname, comboBox, 2000)
            End If
            e.DrawFocusRectangle()
        End If
    End Sub

    ''' <summary>
    ''' Closing the list hides any tooltip left on the combo.
    ''' </summary>
    Private Sub Cb_DropDownClosed(ByVal sender As Object, ByVal e As EventArgs)
        Dim cmbs As ComboBox = TryCast(sender, ComboBox)
        ToolTip1.Hide(cmbs)
    End Sub

    Private Sub LoadCurrentItems()
        ' With no saved excise item the combo stays on the placeholder; otherwise it selects the
        ' saved ListID.
        If parentAppSettings.currentEntity.QBExciseALTaxItemID Is Nothing Then
            cmbALExciseTaxItem.SelectedIndex = 0
        Else
            cmbALExciseTaxItem.SelectedValue = parentAppSettings.currentEntity.QBExciseALTaxItemID
        End If
        If parentAppSettings.currentEntity.TaxItemXref IsNot Nothing AndAlso parentAppSettings.currentEntity.TaxItemXref.Count > 0 Then
            initializing = True
            For Each TreezXref As TreezXref In parentAppSettings.currentEntity.TaxItemXref
                Dim idx As Integer = dgvTaxItemMap.Rows.Add()
                dgvTaxItemMap.Rows(idx).Cells(treezTaxItemIdx).Value = TreezXref.TreezValue
                dgvTaxItemMap.Rows(idx).Cells(treezTaxRateIdx).Value = TreezXref.TreezRate.Value
                dgvTaxItemMap.Rows(idx).Cells(treezExciseIdx).Value = TreezXref.IsALExciseTax.Value
                ' The saved ListID is written as it is. If it is not in the item list, DataError
                ' resets the cell to "", which shows the placeholder.
                dgvTaxItemMap.Rows(idx).Cells(qbTaxItemIdx).Value = TreezXref.QBListID
            Next
            initializing = False
        End If
    End Sub

    ''' <summary>
    ''' A row entered by the user as a new row starts on the placeholder; rows filled by code are
    ''' skipped.
    ''' </summary>
    Private Sub dgvTaxItemMap_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvTaxItemMap.RowEnter
        If Not initializing Then
            If dgvTaxItemMap.Rows(e.RowIndex).IsNewRow Then
                dgvTaxItemMap.Rows(e.RowIndex).Cells(qbTaxItemIdx).Value = ""
            End If
        End If
    End Sub
    ''' <summary>
    ''' Checks the rows in order. A blank Treez name is an error. A blank QB item is a warning the
    ''' user may accept. The same name and rate on two rows is an error. Scanning stops at the first
    ''' row with a blank field or a duplicate.
    ''' </summary>
    Private Function ValidateGrid() As Boolean
        Dim isValid = True
        Dim qbTaxItemSelectedAll As Boolean = True
        Dim selectedALExcise As Boolean = False
        For cnt As Integer = 0 To dgvTaxItemMap.Rows.Count - 1
            Dim tr As DataGridViewRow = dgvTaxItemMap.Rows(cnt)
            If tr.IsNewRow = False Then
                Dim treezTaxItem As String = tr.Cells(treezTaxItemIdx).FormattedValue.ToString.Trim.ToUpper
                ' Rates are compared as decimals, so "2.50" and "2.5" count as the same rate.
                Dim treezTaxRate As Decimal = CDec(tr.Cells(treezTaxRateIdx).FormattedValue)
                Dim qbTaxValue As String = ""
                ' A cell with no value or the placeholder gives an empty qbTaxValue.
                If tr.Cells(qbTaxItemIdx).Value IsNot Nothing Then qbTaxValue = tr.Cells(qbTaxItemIdx).Value.ToString.Trim.ToUpper
                ' Any checked AL Excise box makes the standalone excise item required further
                ' down.
                If CBool(tr.Cells(treezExciseIdx).Value) Then selectedALExcise = True
                If String.IsNullOrEmpty(treezTaxItem) Or String.IsNullOrEmpty(qbTaxValue) Then
                    If String.IsNullOrEmpty(treezTaxItem) = True Then
                        MessageBox.Show("The Treez Tax Item cannot be blank")
                        ' The failing cell is focused and opened for editing so the user lands on
                        ' it.
                        dgvTaxItemMap.CurrentCell = dgvTaxItemMap.Rows(cnt).Cells(treezTaxItemIdx)
                        dgvTaxItemMap.BeginEdit(True)
                        isValid = False
                    Else
                        qbTaxItemSelectedAll = False
                    End If
                    Exit For
                Else
                    Dim rowcnt As Integer = 0
                    For Each innerRow As DataGridViewRow In dgvTaxItemMap.Rows
                        ' rowcnt tracks the index of innerRow so a row is not compared with
                        ' itself. Rows 0 "A" at 5 and 2 "a " at 5 clash when cnt is 0; the message
                        ' names row 2's text and row 0 is focused.
                        If innerRow.IsNewRow = False And cnt <> rowcnt Then
                            If innerRow.Cells(treezTaxItemIdx).FormattedValue.ToString.Trim.ToUpper = treezTaxItem And CDec(innerRow.Cells(treezTaxRateIdx).FormattedValue) = treezTaxRate Then
                                MessageBox.Show("The Treez Tax '" & innerRow.Cells(treezTaxItemIdx).FormattedValue.ToString.Trim & "' with Tax Rate " & treezTaxRate.ToString & " is already in the cross reference table.")
                                isValid = False
                                dgvTaxItemMap.CurrentCell = dgvTaxItemMap.Rows(cnt).Cells(treezTaxItemIdx)
                                dgvTaxItemMap.BeginEdit(True)
                                ' This leaves only the inner loop; the check below leaves the
                                ' outer one.
                                Exit For
                            End If
                        End If
                        rowcnt += 1
                    Next
                End If
                If isValid = False Then Exit For
            End If
        Next
        ' Answering Yes keeps the grid valid with blank items. The excise check is skipped on this
        ' path, since it sits in the ElseIf.
        If qbTaxItemSelectedAll = False Then
            If MessageBox.Show("Not all items have a QB Tax Item Selected" & vbLf & vbLf & "Are all entries correct?", "Entry Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.No Then
                isValid = False
            End If

        ElseIf selectedALExcise And cmbALExciseTaxItem.SelectedIndex <= 0 Then
            MessageBox.Show("A QB Arms Length Tax Item must be selected", "Entry Error", MessageBoxButtons.OK)
            isValid = False
        End If
        Return isValid
    End Function
    ''' <summary>
    ''' A cell value the grid cannot show, such as a ListID that is not in the combo list, is
    ''' replaced with "", which is the placeholder's value.
    ''' </summary>
    Private Sub dgvTaxItemMap_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvTaxItemMap.DataError
        dgvTaxItemMap.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = ""
    End Sub

    ''' <summary>
    ''' Runs only if the combo is owner-drawn. It paints each entry's text and shows it as a
    ''' 2-second tooltip on every draw, with no check of focus or drop-down state.
    ''' </summary>
    Private Sub cmbALExciseTaxItem_DrawItem(sender As Object, e As DrawItemEventArgs) Handles cmbALExciseTaxItem.DrawItem
        If e.Index >= 0 Then
            Dim comboBox As ComboBox = TryCast(sender, ComboBox)
            Dim currentItem = comboBox.Items(e.Index)
            Dim itemText = comboBox.GetItemText(currentItem)
            e.DrawBackground()
            Using brush = New SolidBrush(e.ForeColor)
                e.Graphics.DrawString(itemText, e.Font, brush, e.Bounds)
            End Using
            ToolTip1.Show(itemText, comboBox, 2000)
        End If
    End Sub

    ''' <summary>
    ''' Hides the tooltip when the excise combo's list closes.
    ''' </summary>
    Private Sub cmbALExciseTaxItem_DropDownClosed(sender As Object, e As EventArgs) Handles cmbALExciseTaxItem.DropDownClosed
        Dim cmbs As ComboBox = TryCast(sender, ComboBox)
        ToolTip1.Hide(cmbs)
    End Sub
End Class

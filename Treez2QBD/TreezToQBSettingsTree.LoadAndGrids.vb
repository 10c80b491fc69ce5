' Resets the settings form for one company and builds its three cross-reference grids, each
' pairing a value typed into a text column with a QB account or vendor picked from a combo column.
' LoadSettings puts the title, status labels, date pickers and settings tree into a starting
' state. Each grid setup reads the map of the store selected in lbEntity and adds one row per
' entry. Each grid's combo editor is routed to a shared owner-draw handler, which paints items and
' shows a tooltip for the highlighted one; the drop-down close handler hides that tooltip. The
' initializing flag is raised around programmatic changes, and each grid setup restores the flag's
' earlier value rather than clearing it.
Imports QBSDKHelperV2
Imports APIHelper
Imports System.Security.Cryptography
Imports System.Windows.Forms.Design
Imports System.Configuration
Imports ZALROVIOEncryption
Imports System.IO

Partial Public Class TreezToQBSettingsTree
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    'Vendor grid data sources

    'Cash Drop grid data sources

    'Inventory Adjustment grid data sources

    'Entity Type Mapping

#End Region
#Region "Methods"

    ''' <summary>
    ''' Resets the form for the company passed in. With setupComplete False, the tree is cut back to
    ''' its first root and that root's "General" child. Every step runs inside one Try, so an
    ''' exception skips the rest of the reset and is reported in a message box rather than reaching
    ''' the caller.
    ''' </summary>
    Friend Sub LoadSettings(passedComp As String, Optional setupComplete As Boolean = True)
        Try
            ' The default process date set next is the first of January of the current year. Since
            ' day and month are both 1, the built string reads the same under month-first and
            ' day-first cultures.
            compName = passedComp
            'Set the default process date
            defaultProcessDate = CType("01/01/" & System.DateTime.Now.Year.ToString(), Date)

            Text = "Treez To QuickBooks Desktop Settings"
            ' The company appears in parentheses only when a name was passed; "X" gives "Treez To
            ' QuickBooks Desktop Settings (X)".
            If Not String.IsNullOrEmpty(compName) Then
                Text = Text & " (" & compName & ")"
            End If
            lblStatus.Text = ""

            'Make sure we start with no company file open
            lblQBFileStatus.ForeColor = Color.Red
            lblQBFileStatus.Text = "Not Connected"

            dataChanged = False
            maxDatabaseLicense = zalrovioLogin.MaxDatabaseLicense.Value

            ' Raised while the shared folder box is filled and the tree is trimmed, then lowered
            ' before the log retention is shown.
            initializing = True
            'Shared folder and initialization file defaulted to the common local Application Data folder
            '   appFolder is system wide local application folder
            '   This setting is used to store common data referenced by all users
            '       Such as the default Qb file and the Initizalization file for customer specific info
            txtSharedFolder.Text = ""
            ' An empty saved CommonDataFolder falls back to appFolder.
            If String.IsNullOrEmpty(My.Settings.CommonDataFolder) Then
                txtSharedFolder.Text = appFolder
            Else
                txtSharedFolder.Text = My.Settings.CommonDataFolder
            End If
            'Get rid of all tree nodes but general
            If setupComplete = False Then

                If Me.tvSettings.Nodes.Count > 0 Then
                    ' Runs from the last root down to index 1, so each removal leaves the indexes
                    ' still to visit unchanged. With three roots, index 2 and then index 1 go and
                    ' root 0 stays. With one root the range is 0 To 1 Step -1, which runs no pass.
                    For node = Me.tvSettings.Nodes.Count - 1 To 1 Step -1
                        tvSettings.Nodes(node).Remove()
                    Next
                End If

                ' A copy of the child nodes is walked, so each removal shifts no node still to visit.
                For Each n As TreeNode In tvSettings.Nodes(0).Nodes.Cast(Of TreeNode).ToList()
                    If n.Text <> "General" Then
                        n.Remove()
                    End If
                Next
            End If
            initializing = False

            SetControlsSizeAndLocaton()
            ' A stored retention of 0 counts as unset, so the My.Settings value is shown instead.
            If appSettings.LogFileRetention = 0 Then
                txtLogRetention.Text = My.Settings.LogFileRetention.ToString
            Else
                txtLogRetention.Text = appSettings.LogFileRetention.ToString
            End If

            ' Set to -1, the same value SelectedIndex uses for no selection.
            lbEntityLastIndex = -1
            initializing = True
            ' Every last-processed picker starts at the default date computed at the top of the
            ' method.
            dtReceiptLastProcessed.Value = defaultProcessDate
            dtBillLastProcessed.Value = defaultProcessDate
            dtBillCreditLastProcessed.Value = defaultProcessDate
            dtDropLastProcessed.Value = defaultProcessDate
            dtInvAdjustProcessed.Value = defaultProcessDate
            cbAutomatedProcess.Checked = False

            lblEntityType.Visible = False
            cmbEntityType.Visible = False

            lnkMapProducts.Enabled = False
            lnkMapPayments.Enabled = False
            lnkMapTaxes.Enabled = False
            btnTestAPIConnection.Visible = False

            ' The vendor map label and grid follow the checkbox's current state.
            lblVendorXref.Visible = cbBillUseVendorMap.Checked
            dgvVendorXref.Visible = cbBillUseVendorMap.Checked
            initializing = False

            ' Records appFolder as it stands at load.
            origAppFolder = appFolder

            AdjustControlPositions()
        Catch ex As Exception
            MessageBox.Show("Error Initializing TreezToQBSettingsTree Form: " & vbLf & vbLf & ex.Message, "Initialize Error", MessageBoxButtons.OK)
        End Try

    End Sub

    Private Sub SetControlsSizeAndLocaton()

        ' Expands every node so all settings pages are listed without clicking.
        tvSettings.ExpandAll()

    End Sub

    ''' <summary>
    ''' Builds the cash drop grid. The account list is sorted and topped with placeholders, two
    ''' columns are inserted, and then one row is added per mapping of the selected store, with its
    ''' account resolved by ListID.
    ''' </summary>
    Private Sub SetupCashDropXrefGrid()
        If qbCashDropAccountList Is Nothing Then
            qbCashDropAccountList = New List(Of QBSDKHelper.Account)
        End If

        ' Sorting before the inserts keeps the placeholders on top: [B, A] becomes [<None>,
        ' <Exclude from Cash Drop>, A, B]. The placeholders are added only when the list holds
        ' accounts, so an empty list gives the combo no choices.
        If qbCashDropAccountList.Count > 1 Then
            qbCashDropAccountList.Sort(Function(x, y) x.AccountNumberName.CompareTo(y.AccountNumberName))
        End If

        Dim emptyAccount As New QBSDKHelper.Account
        emptyAccount.ListID = ""
        emptyAccount.FullName = "<None>"

        Dim excludeAccount As New QBSDKHelper.Account
        excludeAccount.ListID = "1"
        excludeAccount.FullName = "<Exclude from Cash Drop>"

        If qbCashDropAccountList.Count > 0 Then
            qbCashDropAccountList.Insert(0, emptyAccount)
            qbCashDropAccountList.Insert(1, excludeAccount)
        End If

        ' The rows come from the store selected in the list. With none selected the grid starts empty.
        treezCashDropXRefList = If(lbEntity.SelectedIndex >= 0, CType(lbEntity.SelectedItem, TreezEntity).CashDropXref, Nothing)
        dgvDropXref.AllowUserToAddRows = True
        dgvDropXref.AllowUserToDeleteRows = True

        'Setup the Treez cash drop column
        CommonMethod.InsertGridTextColumn(dgvDropXref, 0, "Treez To/From", "TreezToFrom",
                                          False, True, 140, "Cell", "", True, "")

        CommonMethod.InsertGridComboBoxColumn(dgvDropXref, 1, "QB G/L Account", "QBItem",
                                              False, True, 30, "Fill", "", False)

        ' The indexes are looked up by header text after insertion, so the fill code below does
        ' not depend on column order.
        treezCashDropToFromIdx = dgvDropXref.Columns.IndexOf(dgvDropXref.Columns("Treez To/From"))
        qbCashDropAcctIdx = dgvDropXref.Columns.IndexOf(dgvDropXref.Columns("QB G/L Account"))

        ' The combo shows AccountNumberName but stores ListID in the cell. Every value written
        ' below is therefore a ListID, and "" selects <None>.
        DirectCast(dgvDropXref.Columns(qbCashDropAcctIdx), DataGridViewComboBoxColumn).DisplayMember = "AccountNumberName"
        DirectCast(dgvDropXref.Columns(qbCashDropAcctIdx), DataGridViewComboBoxColumn).ValueMember = "ListID"
        DirectCast(dgvDropXref.Columns(qbCashDropAcctIdx), DataGridViewComboBoxColumn).DataSource = qbCashDropAccountList

        ' The flag's current value is saved so a caller that had already raised it keeps it raised
        ' afterwards.
        Dim hold As Boolean = initializing
        initializing = True

        'Fill the cash drop x-ref grid
        If (treezCashDropXRefList IsNot Nothing) AndAlso (treezCashDropXRefList.Count > 0) Then

            For Each xr In treezCashDropXRefList
                Dim idx As Integer = dgvDropXref.Rows.Add()
                dgvDropXref.Rows(idx).Cells(treezCashDropToFromIdx).Value = xr.TreezValue

                ' Resolution rule: an empty QBListID, and an ID that matches no account or more
                ' than one, both end as "" and show <None>. Only an ID found exactly once is kept.
                If String.IsNullOrEmpty(xr.QBListID) Then
                    dgvDropXref.Rows(idx).Cells(qbCashDropAcctIdx).Value = emptyAccount.ListID
                Else
                    Dim acct = From a In qbCashDropAccountList
                               Where a.ListID = xr.QBListID
                    If acct.Count = 1 Then
                        dgvDropXref.Rows(idx).Cells(qbCashDropAcctIdx).Value = acct.Single.ListID
                    Else
                        dgvDropXref.Rows(idx).Cells(qbCashDropAcctIdx).Value = emptyAccount.ListID
                    End If
                End If
            Next
        Else
            ' With AllowUserToAddRows set, the grid holds its new-row line, which is row 0 when
            ' there are no other rows, and that line gets <None>.
            dgvDropXref.Rows(0).Cells(qbCashDropAcctIdx).Value = emptyAccount.ListID
        End If

        initializing = hold

        ' The grid is set up again for each store, so its handler is taken off before it is added.
        RemoveHandler dgvDropXref.EditingControlShowing, AddressOf dgvDropXref_EditingControlShowing
        AddHandler dgvDropXref.EditingControlShowing, AddressOf dgvDropXref_EditingControlShowing
        ' Clears the selection so no cell shows as highlighted after the fill.
        dgvDropXref.ClearSelection()
    End Sub

    ''' <summary>
    ''' Runs each time a cell editor opens; only a combo editor is changed.
    ''' </summary>
    Private Sub dgvDropXref_EditingControlShowing(sender As Object,
                                                          e As DataGridViewEditingControlShowingEventArgs)
        If TypeOf e.Control Is ComboBox Then
            Dim comboBox = TryCast(e.Control, ComboBox)

            If comboBox IsNot Nothing Then
                ' The list uses a regular font whatever style the cell has.
                e.CellStyle.Font = New Font(DefaultFont, FontStyle.Regular)
            End If
            ' The editor starts on the cell's own account, as on Windows; Mono starts it on the
            ' last one picked in the grid, which a cell left without a choice would then take.
            If dgvDropXref.CurrentCell.Value IsNot Nothing Then comboBox.SelectedValue = dgvDropXref.CurrentCell.Value

            ' Owner drawing hands item painting to Cb_DrawItem, which also raises the tooltip.
            comboBox.DrawMode = DrawMode.OwnerDrawFixed
            ' The grid reuses its editing combo, so the handlers of an earlier edit are taken off first.
            RemoveHandler comboBox.DrawItem, AddressOf Cb_DrawItem
            RemoveHandler comboBox.DropDownClosed, AddressOf Cb_DropDownClosed
            AddHandler comboBox.DrawItem, AddressOf Cb_DrawItem
            AddHandler comboBox.DropDownClosed, AddressOf Cb_DropDownClosed
        End If
    End Sub
    ''' <summary>
    ''' Follows the cash drop steps, but for COGS accounts and the store's InvAdjustXref, with a
    ''' single &lt;None&gt; placeholder.
    ''' </summary>
    Private Sub SetupInvAdjustXrefGrid()
        If qbInvAdjustAccountList Is Nothing Then
            qbInvAdjustAccountList = New List(Of QBSDKHelper.Account)
        End If

        If qbInvAdjustAccountList.Count > 1 Then
            qbInvAdjustAccountList.Sort(Function(x, y) x.AccountNumberName.CompareTo(y.AccountNumberName))
        End If

        Dim emptyAccount As New QBSDKHelper.Account
        emptyAccount.ListID = ""
        emptyAccount.FullName = "<None>"

        ' [B, A] becomes [<None>, A, B]; an empty list gets no placeholder.
        If qbInvAdjustAccountList.Count > 0 Then
            qbInvAdjustAccountList.Insert(0, emptyAccount)
        End If

        treezInvAdjustXRefList = If(lbEntity.SelectedIndex >= 0, CType(lbEntity.SelectedItem, TreezEntity).InvAdjustXref, Nothing)
        dgvInvAdjustXref.AllowUserToAddRows = True
        dgvInvAdjustXref.AllowUserToDeleteRows = True

        'Setup the Treez adjust reason column
        CommonMethod.InsertGridTextColumn(dgvInvAdjustXref, 0, "Treez Adjust Reason", "TreezToFrom",
                                          False, True, 140, "Cell", "", True, "")

        CommonMethod.InsertGridComboBoxColumn(dgvInvAdjustXref, 1, "QB COGS Account", "QBItem",
                                              False, True, 30, "Fill", "", False)

        treezInvAdjustReasonIdx = dgvInvAdjustXref.Columns.IndexOf(dgvInvAdjustXref.Columns("Treez Adjust Reason"))
        qbInvAdjustReasonAcctIdx = dgvInvAdjustXref.Columns.IndexOf(dgvInvAdjustXref.Columns("QB COGS Account"))

        DirectCast(dgvInvAdjustXref.Columns(qbInvAdjustReasonAcctIdx), DataGridViewComboBoxColumn).DisplayMember = "AccountNumberName"
        DirectCast(dgvInvAdjustXref.Columns(qbInvAdjustReasonAcctIdx), DataGridViewComboBoxColumn).ValueMember = "ListID"
        DirectCast(dgvInvAdjustXref.Columns(qbInvAdjustReasonAcctIdx), DataGridViewComboBoxColumn).DataSource = qbInvAdjustAccountList

        Dim hold As Boolean = initializing
        initializing = True

        'Fill the inventory adjustment x-ref grid
        If (treezInvAdjustXRefList IsNot Nothing) AndAlso (treezInvAdjustXRefList.Count > 0) Then

            For Each xr In treezInvAdjustXRefList
                Dim idx As Integer = dgvInvAdjustXref.Rows.Add()
                dgvInvAdjustXref.Rows(idx).Cells(treezInvAdjustReasonIdx).Value = xr.TreezValue

                ' Same rule as the cash drop grid: an empty, unmatched or ambiguous ID shows
                ' <None>.
                If String.IsNullOrEmpty(xr.QBListID) Then
                    dgvInvAdjustXref.Rows(idx).Cells(qbInvAdjustReasonAcctIdx).Value = emptyAccount.ListID
                Else
                    Dim acct = From a In qbInvAdjustAccountList
                               Where a.ListID = xr.QBListID
                    If acct.Count = 1 Then
                        dgvInvAdjustXref.Rows(idx).Cells(qbInvAdjustReasonAcctIdx).Value = acct.Single.ListID
                    Else
                        dgvInvAdjustXref.Rows(idx).Cells(qbInvAdjustReasonAcctIdx).Value = emptyAccount.ListID
                    End If
                End If
            Next
        Else
            ' The new-row line, row 0 when the grid has no other rows, starts on <None>.
            dgvInvAdjustXref.Rows(0).Cells(qbInvAdjustReasonAcctIdx).Value = emptyAccount.ListID
        End If

        initializing = hold

        ' The grid is set up again for each store, so its handler is taken off before it is added.
        RemoveHandler dgvInvAdjustXref.EditingControlShowing, AddressOf dgvInvAdjustXref_EditingControlShowing
        AddHandler dgvInvAdjustXref.EditingControlShowing, AddressOf dgvInvAdjustXref_EditingControlShowing
        dgvInvAdjustXref.ClearSelection()

    End Sub

    ''' <summary>
    ''' Same handling as the cash drop editor, applied to this grid.
    ''' </summary>
    Private Sub dgvInvAdjustXref_EditingControlShowing(sender As Object,
                                                          e As DataGridViewEditingControlShowingEventArgs)
        If TypeOf e.Control Is ComboBox Then
            Dim comboBox = TryCast(e.Control, ComboBox)

            If comboBox IsNot Nothing Then
                e.CellStyle.Font = New Font(DefaultFont, FontStyle.Regular)
            End If
            ' The editor starts on the cell's stored ListID.
            If dgvInvAdjustXref.CurrentCell.Value IsNot Nothing Then comboBox.SelectedValue = dgvInvAdjustXref.CurrentCell.Value

            comboBox.DrawMode = DrawMode.OwnerDrawFixed
            ' The grid reuses its editing combo, so the handlers of an earlier edit are taken off first.
            RemoveHandler comboBox.DrawItem, AddressOf Cb_DrawItem
            RemoveHandler comboBox.DropDownClosed, AddressOf Cb_DropDownClosed
            AddHandler comboBox.DrawItem, AddressOf Cb_DrawItem
            AddHandler comboBox.DropDownClosed, AddressOf Cb_DropDownClosed
        End If
    End Sub
    ''' <summary>
    ''' Differs from the other two setups: the columns are built only when the grid has none, users
    ''' cannot add rows, and vendors are sorted by Name.
    ''' </summary>
    Private Sub SetupVendorXrefGrid()

        If qbVendorList Is Nothing Then
            qbVendorList = New List(Of QBSDKHelper.Vendor)
        End If

        If qbVendorList.Count > 1 Then
            qbVendorList.Sort(Function(x, y) x.Name.CompareTo(y.Name))
        End If

        Dim emptyVendor As New QBSDKHelper.Vendor
        emptyVendor.ListID = ""
        emptyVendor.Name = "<None>"

        If qbVendorList.Count > 0 Then
            qbVendorList.Insert(0, emptyVendor)
        End If

        treezVendorList = If(lbEntity.SelectedIndex >= 0, CType(lbEntity.SelectedItem, TreezEntity).VendorXref, Nothing)

        ' This guard keeps repeated calls from inserting a second pair of columns. Later calls
        ' reuse the treezVendorIdx and qbVendorIdx found on the first call.
        If dgvVendorXref.Columns.Count = 0 Then

            dgvVendorXref.AutoGenerateColumns = False
            dgvVendorXref.AllowUserToAddRows = False
            dgvVendorXref.AllowUserToDeleteRows = True

            'Setup the Treez Vendor column on the data grid
            CommonMethod.InsertGridTextColumn(dgvVendorXref, 0, "Treez Vendor", "TreezVendor",
                                              False, True, 140, "Fill", "", True, "")

            'Setup the QB Vendor column on the data grid
            CommonMethod.InsertGridComboBoxColumn(dgvVendorXref, 1, "QB Vendor", "QBVendor",
                                                  False, True, 30, "Fill", "", False)

            treezVendorIdx = dgvVendorXref.Columns.IndexOf(dgvVendorXref.Columns("Treez Vendor"))
            qbVendorIdx = dgvVendorXref.Columns.IndexOf(dgvVendorXref.Columns("QB Vendor"))

        End If

        'Since both columns were previously setup, we don't need to setup again

        DirectCast(dgvVendorXref.Columns(qbVendorIdx), DataGridViewComboBoxColumn).DisplayMember = "Name"
        ' The combo shows the vendor Name and stores its ListID, so "" selects <None>.
        DirectCast(dgvVendorXref.Columns(qbVendorIdx), DataGridViewComboBoxColumn).ValueMember = "ListID"
        DirectCast(dgvVendorXref.Columns(qbVendorIdx), DataGridViewComboBoxColumn).DataSource = qbVendorList

        Dim hold As Boolean = initializing
        initializing = True

        'Fill the Vendor x-ref grid
        If (treezVendorList IsNot Nothing) AndAlso (treezVendorList.Count > 0) Then

            For Each xr In treezVendorList
                Dim idx As Integer = dgvVendorXref.Rows.Add()
                dgvVendorXref.Rows(idx).Cells(treezVendorIdx).Value = xr.TreezValue

                If String.IsNullOrEmpty(xr.QBListID) Then
                    dgvVendorXref.Rows(idx).Cells(qbVendorIdx).Value = emptyVendor.ListID
                Else
                    Dim v = From a In qbVendorList
                               Where a.ListID = xr.QBListID
                    ' Only a vendor found exactly once keeps its ID; any other case falls back to
                    ' <None>.
                    If v.Count = 1 Then
                        dgvVendorXref.Rows(idx).Cells(qbVendorIdx).Value = v.Single.ListID
                    Else
                        dgvVendorXref.Rows(idx).Cells(qbVendorIdx).Value = emptyVendor.ListID
                    End If
                End If
            Next
        Else
            ' With AllowUserToAddRows False there is no new-row line, so an empty grid has no row
            ' 0, and this guard skips the write.
            If dgvVendorXref.Rows.Count > 0 Then
                dgvVendorXref.Rows(0).Cells(qbVendorIdx).Value = emptyVendor.ListID
            End If
        End If

        initializing = hold

        ' The grid is set up again for each store, so its handler is taken off before it is added.
        RemoveHandler dgvVendorXref.EditingControlShowing, AddressOf dgvVendorXref_EditingControlShowing
        AddHandler dgvVendorXref.EditingControlShowing, AddressOf dgvVendorXref_EditingControlShowing
        dgvVendorXref.ClearSelection()

    End Sub

    ''' <summary>
    ''' Same handling as the other grid editors, applied to the vendor grid.
    ''' </summary>
    Private Sub dgvVendorXref_EditingControlShowing(sender As Object,
                                                          e As DataGridViewEditingControlShowingEventArgs)
        If TypeOf e.Control Is ComboBox Then
            Dim comboBox = TryCast(e.Control, ComboBox)

            If comboBox IsNot Nothing Then
                e.CellStyle.Font = New Font(DefaultFont, FontStyle.Regular)
            End If
            If dgvVendorXref.CurrentCell.Value IsNot Nothing Then comboBox.SelectedValue = dgvVendorXref.CurrentCell.Value

            comboBox.DrawMode = DrawMode.OwnerDrawFixed
            ' The grid reuses its editing combo, so the handlers of an earlier edit are taken off first.
            RemoveHandler comboBox.DrawItem, AddressOf Cb_DrawItem
            RemoveHandler comboBox.DropDownClosed, AddressOf Cb_DropDownClosed
            AddHandler comboBox.DrawItem, AddressOf Cb_DrawItem
            AddHandler comboBox.DropDownClosed, AddressOf Cb_DropDownClosed
        End If
    End Sub

    ''' <summary>
    ''' Paints one list item and, while the list is open, shows a tooltip for the highlighted item.
    ''' </summary>
    Private Sub Cb_DrawItem(sender As Object, e As DrawItemEventArgs)
        'Used as a hover window for long text in drop down list
        If e.Index >= 0 Then
            ' A negative index, meaning no item, is skipped by the check above. Items are matched
            ' by their runtime class name, and since listItem is an Object, the member reads below
            ' are late bound and resolved at run time.
            Dim combo = TryCast(sender, ComboBox)
            Dim listItem = combo.Items(e.Index)
            Dim itemText As String = combo.GetItemText(listItem)
            Dim tipText As String = ""


            ' Account gives AccountNumberName and Vendor gives Name; any other class gets fixed
            ' text instead of a member value.
            If listItem.GetType.UnderlyingSystemType.Name = "Item" Then
                tipText = listItem.FullyQualifiedName
            ElseIf listItem.GetType.UnderlyingSystemType.Name = "ItemOtherCharge" Then
                tipText = listItem.FullName
            ElseIf listItem.GetType.UnderlyingSystemType.Name = "Account" Then
                tipText = listItem.AccountNumberName
            ElseIf listItem.GetType.UnderlyingSystemType.Name = "Vendor" Then
                tipText = listItem.Name
            Else
                tipText = "List Type not defined"
            End If

            ' The background is drawn in the state's colors and the text in e.ForeColor, so the
            ' highlighted row shows in selection colors.
            e.DrawBackground()
            Using brush As New SolidBrush(e.ForeColor)
                e.Graphics.DrawString(itemText, e.Font, brush, e.Bounds)
            End Using

            ' The tooltip appears only for the highlighted item while the list is dropped down,
            ' and shows next to the combo for 2000 ms.
            If ((e.State And DrawItemState.Selected) = DrawItemState.Selected) Then
                If combo.DroppedDown Then
                    Me.ToolTip1.Show(tipText, combo, 2000)
                End If
            End If
            e.DrawFocusRectangle()

        End If

    End Sub
    ''' <summary>
    ''' Hides the tooltip when the list closes, so it does not linger after a pick.
    ''' </summary>
    Private Sub Cb_DropDownClosed(sender As Object, e As EventArgs)
        Dim c As ComboBox = TryCast(sender, ComboBox)
        Me.ToolTip1.Hide(c)
    End Sub


    Private Sub AdjustControlPositions()
    End Sub

#End Region

End Class

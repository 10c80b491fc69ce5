<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TaxItemMap
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TaxItemMap))
        Me.dgvTaxItemMap = New System.Windows.Forms.DataGridView()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmbALExciseTaxItem = New System.Windows.Forms.ComboBox()
        Me.lblALExciseTaxItem = New System.Windows.Forms.Label()
        Me.lblStartDate = New System.Windows.Forms.Label()
        Me.dtStartDate = New System.Windows.Forms.DateTimePicker()
        CType(Me.dgvTaxItemMap, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvTaxItemMap
        '
        Me.dgvTaxItemMap.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.dgvTaxItemMap.BackgroundColor = System.Drawing.SystemColors.ControlLight
        Me.dgvTaxItemMap.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvTaxItemMap.Location = New System.Drawing.Point(14, 47)
        Me.dgvTaxItemMap.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.dgvTaxItemMap.Name = "dgvTaxItemMap"
        Me.dgvTaxItemMap.Size = New System.Drawing.Size(700, 153)
        Me.dgvTaxItemMap.TabIndex = 1
        '
        'btnUpdate
        '
        Me.btnUpdate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnUpdate.Location = New System.Drawing.Point(14, 208)
        Me.btnUpdate.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(108, 27)
        Me.btnUpdate.TabIndex = 2
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Location = New System.Drawing.Point(606, 208)
        Me.btnExit.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(108, 27)
        Me.btnExit.TabIndex = 3
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnRefresh
        '
        Me.btnRefresh.Location = New System.Drawing.Point(14, 14)
        Me.btnRefresh.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(108, 27)
        Me.btnRefresh.TabIndex = 4
        Me.btnRefresh.Text = "Refresh List"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'cmbALExciseTaxItem
        '
        Me.cmbALExciseTaxItem.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbALExciseTaxItem.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbALExciseTaxItem.FormattingEnabled = True
        Me.cmbALExciseTaxItem.Location = New System.Drawing.Point(558, 17)
        Me.cmbALExciseTaxItem.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.cmbALExciseTaxItem.Name = "cmbALExciseTaxItem"
        Me.cmbALExciseTaxItem.Size = New System.Drawing.Size(156, 24)
        Me.cmbALExciseTaxItem.TabIndex = 143
        '
        'lblALExciseTaxItem
        '
        Me.lblALExciseTaxItem.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblALExciseTaxItem.AutoSize = True
        Me.lblALExciseTaxItem.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblALExciseTaxItem.Location = New System.Drawing.Point(447, 20)
        Me.lblALExciseTaxItem.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblALExciseTaxItem.Name = "lblALExciseTaxItem"
        Me.lblALExciseTaxItem.Size = New System.Drawing.Size(103, 15)
        Me.lblALExciseTaxItem.TabIndex = 144
        Me.lblALExciseTaxItem.Text = "AL Excise Tax Item"
        '
        'lblStartDate
        '
        Me.lblStartDate.AutoSize = True
        Me.lblStartDate.Location = New System.Drawing.Point(129, 20)
        Me.lblStartDate.Name = "lblStartDate"
        Me.lblStartDate.Size = New System.Drawing.Size(66, 15)
        Me.lblStartDate.TabIndex = 145
        Me.lblStartDate.Text = "Taxes Since"
        '
        'dtStartDate
        '
        Me.dtStartDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtStartDate.Location = New System.Drawing.Point(201, 17)
        Me.dtStartDate.Name = "dtStartDate"
        Me.dtStartDate.Size = New System.Drawing.Size(86, 23)
        Me.dtStartDate.TabIndex = 146
        '
        'TaxItemMap
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(728, 248)
        Me.Controls.Add(Me.dtStartDate)
        Me.Controls.Add(Me.lblStartDate)
        Me.Controls.Add(Me.cmbALExciseTaxItem)
        Me.Controls.Add(Me.lblALExciseTaxItem)
        Me.Controls.Add(Me.btnRefresh)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.dgvTaxItemMap)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "TaxItemMap"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Map Tax Items"
        CType(Me.dgvTaxItemMap, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dgvTaxItemMap As DataGridView
    Friend WithEvents btnUpdate As Button
    Friend WithEvents btnExit As Button
    Friend WithEvents btnRefresh As Button
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents cmbALExciseTaxItem As ComboBox
    Friend WithEvents lblALExciseTaxItem As Label
    Friend WithEvents lblStartDate As Label
    Friend WithEvents dtStartDate As DateTimePicker
End Class

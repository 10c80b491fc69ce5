' Declares the state of a Windows Forms form marked as designer-generated, with WithEvents control
' fields for cash-drop, inventory-adjustment, API-credential and QuickBooks-file settings. The
' other fields hold working data: lists of TreezEntity and QBFileInfo records with separate
' current and initial references, lists of QBSDKHelper types (Customer, Class, Account and several
' item kinds), and TreezXref lists kept beside QB vendor or account lists. Integer fields hold
' positions for those pairings and last-index values, and Boolean flags plus a default Date hold
' form-level state.
Imports QBSDKHelperV2.QBSDKHelper

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class TreezToQBSettingsTree
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods attach to these controls' events with Handles clauses. Friend makes
    ''' each control reachable from any code in the same assembly, not just this class.
    ''' </summary>
    Friend WithEvents tcEntityCashDrop As TabPage
    Friend WithEvents cmbDropClearingAccount As ComboBox
    Friend WithEvents lblDropClearingAccount As Label
    Friend WithEvents tcEntityInvAdjust As TabPage
    Friend WithEvents lblBillCreditLastProcessed As Label
    Friend WithEvents dtBillCreditLastProcessed As DateTimePicker
    Friend WithEvents cmbPointsAccount As ComboBox
    Friend WithEvents lblPointsAccount As Label
    Friend WithEvents cmbTotalSalesOffestItem As ComboBox
    Friend WithEvents lblTotalSalesOffsetItem As Label
    Friend WithEvents cbExciseInCOGS As CheckBox
    Friend WithEvents lblShowDiscount As Label
    Friend WithEvents cbShowDiscount As CheckBox
    Friend WithEvents cmbDiscountItem As ComboBox
    Friend WithEvents lblDiscountItem As Label
    Friend WithEvents cmbReturnItem As ComboBox
    Friend WithEvents lblReturnItem As Label
    Friend WithEvents lblShowReturns As Label
    Friend WithEvents cbShowReturn As CheckBox
    Friend WithEvents lblCashDropSummary As Label
    Friend WithEvents cbCashDropSummary As CheckBox
    Friend WithEvents btnCashDropRefresh As Button
    Friend WithEvents btnTestAPIConnection As Button
    Friend WithEvents txtAPIStoreId As TextBox
    Friend WithEvents lblEntityStoreId As Label
    Friend WithEvents txtAPIClientSecret As TextBox
    Friend WithEvents lblClientSecret As Label
    Friend WithEvents txtAPIClientID As TextBox
    Friend WithEvents lblClientID As Label
    Friend WithEvents lblBillTreezPORefNum As Label
    Friend WithEvents cbBillTreezPORefNum As CheckBox
    Friend WithEvents lnkMapPayments As LinkLabel
    Friend WithEvents lnkMapTaxes As LinkLabel
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents cmbInvAdjustCOGSAccount As ComboBox
    Friend WithEvents lblInvAdjustCOGSAccount As Label
    Friend WithEvents cmbInvAdjustInvAssetAccount As ComboBox
    Friend WithEvents lblInvAdjustInvAssetAccount As Label
    ''' <summary>
    ''' This field's type is GroupBox, not CheckBox, so it has no Checked property despite its
    ''' prefix.
    ''' </summary>
    Friend WithEvents cbInvAdjust As GroupBox
    Friend WithEvents btnInvAdjustRefresh As Button
    Friend WithEvents lblInvAdjustXref As Label
    Friend WithEvents dgvInvAdjustXref As DataGridView
    Friend WithEvents lblInvAdjustProcessed As Label
    Friend WithEvents dtInvAdjustProcessed As DateTimePicker
    Friend WithEvents PanQBFiles As Panel
    Friend WithEvents btnQBDelete As Button
    Friend WithEvents cbInactive As CheckBox
    Friend WithEvents txtQBReportPassword As TextBox
    Friend WithEvents txtQBReportUser As TextBox

    Private compName As String
    Private dbErrMessage As String
    Private origAppFolder As String
    Private treezLocationList As List(Of String)
    ''' <summary>
    ''' qbFileInfoList and qbFileList share the element type QBFileInfo. Nothing declared here ties
    ''' one to the other.
    ''' </summary>
    Private entitySettingsList As List(Of TreezToQBClassHelper.TreezEntity)
    Private qbFileInfoList As List(Of TreezToQBClassHelper.QBFileInfo)
    Private qbFileList As List(Of TreezToQBClassHelper.QBFileInfo)
    Friend currentEntity As TreezToQBClassHelper.TreezEntity '*** 20210414 - remove private, need to use in other partial class
    ''' <summary>
    ''' initialEntity has the same type as currentEntity. Both stay Nothing until something assigns
    ''' them. The same holds for initialQBFileInfo and currentQBFileInfo.
    ''' </summary>
    Private initialEntity As TreezToQBClassHelper.TreezEntity
    Private currentQBFileInfo As TreezToQBClassHelper.QBFileInfo
    Private initialQBFileInfo As TreezToQBClassHelper.QBFileInfo
    ''' <summary>
    ''' An Integer field starts at 0 until assigned, and 0 is also a valid first index. An unset
    ''' value therefore looks the same as a selection of the first row; this applies to every index
    ''' field in the class.
    ''' </summary>
    Private lbQBFileInfoLastIndex As Integer

    'QB Chart of Account Lists
    Private qbCustomerList As List(Of Customer)
    ''' <summary>
    ''' The square brackets escape the VB keyword Class so the QBSDKHelper type of that name can be
    ''' used.
    ''' </summary>
    Private qbClassList As List(Of [Class])
    Friend qbTaxItemList As List(Of ItemOtherCharge)

    ''' <summary>
    ''' Each list field is Nothing until assigned. Calling Count or For Each on one before it is
    ''' filled raises NullReferenceException.
    ''' </summary>
    Private qbTotalSalesOffsetItemList As List(Of ItemOtherCharge)
    Friend qbPaymentItemList As List(Of ItemPayment)
    Friend qbPaymentOffsetItemList As List(Of ItemOtherCharge)
    Private qbPointsItemList As List(Of ItemOtherCharge)
    Private qbNonInvCardFeesItemList As List(Of ItemOtherCharge)
    Private qbTipItemList As List(Of ItemOtherCharge)
    Friend qbProcessorFeesItemList As List(Of ItemOtherCharge)
    Private qbSubtotalItemList As List(Of ItemSubtotal)
    Private qbDiscountItemList As List(Of ItemDiscount)
    Private qbReturnItemList As List(Of ItemOtherCharge)
    Private qbBillAPAccountList As List(Of Account)
    Private qbBillOverrideAccountList As List(Of Account)
    Private qbBillExciseCOGSAccountList As List(Of Account)
    Private qbBillNonProductOffsetList As List(Of Account)
    Private qbDropClearingAccountList As List(Of Account)
    Friend qbNonInventoryItemList As List(Of ItemNonInventory)
    Friend qbInvAssetAccountList As List(Of Account)
    Friend qbCOGSAccountList As List(Of Account)
    Friend qbCOGSAdultAccountList As List(Of Account)
    Friend qbCOGSMedicalAccountList As List(Of Account)
    Friend qbCOGS3rdPartyAccountList As List(Of Account)
    Private qbExciseTaxAdjustmentAccountList As List(Of Account)

    'Treez vendor to QBD vendor mapping
    Private qbVendorList As List(Of Vendor)
    ''' <summary>
    ''' treezVendorIdx and qbVendorIdx below hold positions. Those positions only have meaning for
    ''' the lists they index, so they must be reset whenever the list they point into is replaced.
    ''' </summary>
    Private treezVendorList As List(Of TreezToQBClassHelper.TreezXref)
    Private treezVendorIdx As Integer
    Private qbVendorIdx As Integer

    'Treez cash drop to/from and QB cash drop accounts
    Private qbCashDropAccountList As List(Of Account)
    ''' <summary>
    ''' The cash-drop cross-reference list and qbCashDropAccountList follow the same layout as the
    ''' vendor pair: a list of TreezXref entries, a QB list, and one index into each.
    ''' </summary>
    Private treezCashDropXRefList As List(Of TreezToQBClassHelper.TreezXref)
    Private treezCashDropToFromIdx As Integer
    Private qbCashDropAcctIdx As Integer

    'Treez inventory category and QB Inventory Asset accounts
    Private treezInvAdjustReasonIdx As Integer
    Private qbInvAdjustReasonAcctIdx As Integer
    ''' <summary>
    ''' The inventory-adjustment pair uses a QB Account list with TreezXref entries. Its two indices
    ''' are declared just above the lists rather than after them.
    ''' </summary>
    Private qbInvAdjustAccountList As List(Of Account)
    Private treezInvAdjustXRefList As List(Of TreezToQBClassHelper.TreezXref)

    Private lbEntityLastIndex As Integer
    Private defaultSharedFolderPath As String

    Private treezDbMapIdx As Integer
    Private qbDbMapIdx As Integer

    ''' <summary>
    ''' All three flags start as False until code sets them.
    ''' </summary>
    Private atMaxEntity As Boolean
    Private dataChanged As Boolean
    Private initializing As Boolean
    ''' <summary>
    ''' An unassigned Date field holds Date.MinValue, which is midnight on 1 January of year 1. Code
    ''' should assign it before use, for example before giving its value to a DateTimePicker,
    ''' because that value is below the control's minimum date.
    ''' </summary>
    Private defaultProcessDate As Date

#Region "Cash Drop Controls"


#End Region

#Region "Inventory Adjustment Controls"

#End Region

#Region "Treez API"

#End Region

End Class

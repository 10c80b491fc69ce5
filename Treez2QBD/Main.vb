' Partial Windows Forms main window class: it releases its designer component container on
' disposal, declares several WithEvents controls, holds form-level state fields, and builds its
' controls in the constructor. The rest of the class's behaviour lives in its other partial parts.
Imports ZALROVIOEncryption.Encryption
Imports APIHelper
Imports ApplicationUpdater
Imports CommonClass
Imports ExcelHelper
Imports QBSDKHelperV2
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes the base form's Dispose run even if disposing the component
        ' container throws.
        Try
            ' When disposing is False, the call comes from finalization, so the managed component
            ' container is left alone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents fields stay Nothing until InitializeComponent assigns them, so their event
    ''' handlers only start firing after construction.
    ''' </summary>
    Friend WithEvents menuFileDeleteTransactions As ToolStripMenuItem
    Friend WithEvents lblProcessThruDate As Label
    Friend WithEvents dtProcessThruDate As DateTimePicker
    Friend WithEvents menuFileChangeUser As ToolStripMenuItem

#Region "Form Variables"
    Dim errorList As List(Of ErrorItem)
    Dim errorSpreadsheet As String
    Dim summaryList As SummaryList
    Dim summaryErrorList As SummaryList
    Dim manualCreditsProcessed As Boolean
    Dim dbErrMessage As String
    Dim SelectedTreezLocation As String
    Dim treezEntityList As List(Of TreezEntity)
    Dim SettingsList As List(Of ConfigItem)
    Dim hideGUI As Boolean
    Dim checkedIn As Boolean
    Dim demoText As String 'When set to visible, this will indicate it is a demo version
    Dim installing As Boolean
    Dim isTestMode As Boolean
    Dim processAllVerbiage As String = "<Process All>"
    Dim processAutomatedVerbiage As String = "<Process Automated>"
    Dim origSelection As String 'Holds the original processing selection when using "<Process All>"
    Dim includeAutoProcess As Boolean = False
    Dim processAllCount As Integer = 2
    Dim entityStart As Integer = 3
    Dim incompleteSettings As List(Of String)
    Dim initializing As Boolean
    Dim msg As String
#End Region

    ''' <summary>
    ''' InitializeComponent must run first, because it creates and wires the designer controls that
    ''' the rest of the form relies on.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class

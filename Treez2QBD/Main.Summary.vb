' Groups cash movements into one line per QuickBooks account, shows run summaries in a grid and
' copies that grid into a dated Excel workbook. UpdateSummaryList merges amounts into a list the
' caller owns, keyed by account ID. It looks up the QB account name only when an ID is new, and it
' records each step in the shared summaryList, summaryErrorList and log files. DisplaySummary
' binds a SummaryList to a grid, and UpdateSummarySpreadsheet reads its rows from that grid, not
' from the list.
Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.IO
Imports System.Threading.Thread
Imports ZALROVIOEncryption
Imports ApplicationUpdater
Imports APIHelper
Imports APIHelper.CheckinClass
Imports CommonClass
Imports ExcelHelper
Imports Treez_3_API_Helper
Imports Treez_3_API_Helper.JsonDataStructure

Partial Public Class Main
    Inherits Form

#Region "Subroutines and Functions"

    ''' <summary>
    ''' The caller's list is changed in place. Only the first time an account ID is seen does this
    ''' call QuickBooks.
    ''' </summary>
    Private Sub UpdateSummaryList(ByRef SummarizedKVPList As List(Of CashDropSummaryItem), ByVal accountName As String, ByVal accountID As String, ByVal lineAmt As Decimal, ByVal entryType As String, ByVal entity As TreezEntity, processDate As Date)
        Dim foundKVP As IEnumerable(Of CashDropSummaryItem)

        ' Items are keyed by QB account ID, so repeated cash movements to one account add to one
        ' summarized line.
        foundKVP = SummarizedKVPList.Where(Function(x) x.AccountID = accountID)
        ' With exactly one match the amount is added to it: movements of $50 and then $25 to one
        ' account leave a single item of $75. Any other count appends a new item.
        If foundKVP.Count = 1 Then
            Dim found As CashDropSummaryItem = foundKVP.Single
            found.LineAmount += lineAmt
            msg = "  Treez account (" & accountName & ") summarized as a " & entryType & " to QB account (" & foundKVP.Single.Account & "). Amount: " & lineAmt.ToString("C2")
            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", processDate, msg)
            LogEntry(logFile, "  Treez account (" & accountName & ") summarized as a " & entryType & " to QB account (" & foundKVP.Single.Account & "). Amount: " & lineAmt.ToString("C2"), False)
        Else
            ' look up the account Name
            Dim acctName As String = ""

            Dim accountList As New List(Of QBSDKHelperV2.QBSDKHelper.Account)
            Dim accountIdList As New List(Of String)
            If Not String.IsNullOrEmpty(accountID) Then accountIdList.Add(accountID)
            Try
                accountList = GetAccountList(QBSDKHelperV2.QBSDKHelper.ActiveStatus.All, Nothing, accountIdList, Nothing)
                ' acctName stays empty unless the lookup returns exactly one account.
                If accountList.Count = 1 Then
                    acctName = accountList(0).FullName
                End If
            Catch ex As Exception
                ' A failed lookup is reported and logged but not rethrown, so the item below is
                ' still added, with an empty QB account name.
                msg = "Exception error looking up Account ListID '" & accountID & "'. See logs for more information."
                summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", processDate, msg)
                summaryErrorList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", processDate, msg)
                LogEntry(logFile, "QB SDK error looking up Account ListID (" & accountID & "): " & ex.Message, False)
                LogEntry(logErrorFile, "QB SDK error looking up Account ListID (" & accountID & "): " & ex.Message, True)
                If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                    LogEntry(logErrorFile, vbTab & "Inner Exception: " & ex.InnerException.Message, True)
                End If
            End Try

            Dim newCD As New CashDropSummaryItem(accountName, accountID, acctName, lineAmt)
            SummarizedKVPList.Add(newCD)
            msg = "  Treez account (" & accountName & ") summarized as a " & entryType & " to QB account (" & acctName & "). Amount: " & lineAmt.ToString("C2")
            summaryList.Add(entity.EntityName, entity.TreezAPIStoreID.Value.ToString, "Cash Movement", processDate, msg)
            LogEntry(logFile, "  Treez account (" & accountName & ") summarized as a " & entryType & " to QB account (" & acctName & "). Amount: " & lineAmt.ToString("C2"), False)
        End If

    End Sub

    Private Sub DisplaySummary(ByVal dgvGrid As DataGridView, ByVal summList As SummaryList)
        ' An empty list leaves the grid's previous contents and settings untouched, but the form
        ' is still resized.
        If summList.ItemList.Count > 0 Then

            dgvGrid.ColumnHeadersVisible = True
            dgvGrid.DataSource = summList.ItemList

            dgvGrid.AutoResizeColumns()

            ' The last column takes the width left over after the other columns auto-size.
            dgvGrid.Columns(dgvGrid.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End If

        ResizeMain()
    End Sub

    Private Sub UpdateSummarySpreadsheet(ByVal summaryType As String, dgvGrid As DataGridView)
        ' One workbook per summary type per day. Each export adds a sheet named by 12-hour time
        ' and the first letter of AM/PM, such as "02.05.09 P".
        Dim excelFileName As String = Path.Combine(logFolder, summaryType & " " & Date.Now.ToString("yyyyMMdd") & ".xlsx")
        Dim excelSheetName As String = Date.Now.ToString("hh.mm.ss t")
        Dim runOK As Boolean = False
        Dim exApp As ExcelHelper.ZALROVIOExcel = Nothing

        Try

            Do Until runOK

                ' A retry closes the workbook of the failed save before starting again.
                If exApp IsNot Nothing Then exApp.Close()
                exApp = New ExcelHelper.ZALROVIOExcel

                ' excel file exists?
                If File.Exists(excelFileName) Then
                    'open the excel file
                    exApp.Open(excelFileName, True)
                Else 'create the file
                    exApp.FullName = excelFileName
                End If

                ' A newly created workbook's default Sheet1 is reused by renaming it. Otherwise a
                ' new sheet is added.
                If exApp.SheetExists("Sheet1") Then
                    exApp.RenameSheet("Sheet1", excelSheetName, True)
                Else
                    exApp.AddSheet(ZALROVIOExcel.SheetPosition.Before, excelSheetName, "", True)
                End If


                exApp.ActiveSheet(excelSheetName, True)

                ' write the version number # and user
                exApp.xlWorkSheet.Cells(1, 1) = "Version"
                exApp.xlWorkSheet.Cells(1, 2) = My.Application.Info.Version.ToString
                exApp.xlWorkSheet.Cells(1, 3) = "User"
                exApp.xlWorkSheet.Cells(1, 4) = Split(My.User.Name, "\")(1)

                ' write out the headers
                Dim headerRow As Integer = 2
                ' Row 1 holds version and user, row 2 the grid's column names, and data starts at
                ' row 3, so grid row 0 goes to Excel row 3.
                Dim dataRow As Integer = 3
                For colCount As Integer = 0 To dgvGrid.ColumnCount - 1
                    exApp.xlWorkSheet.Cells(headerRow, colCount + 1) = dgvGrid.Columns(colCount).Name
                Next

                For viewRow As Integer = 0 To dgvGrid.RowCount - 1
                    For viewCol As Integer = 0 To dgvGrid.ColumnCount - 1
                        Dim gridCell As DataGridViewCell = dgvGrid.Item(viewCol, viewRow)
                        exApp.xlWorkSheet.Cells(viewRow + dataRow, viewCol + 1) = gridCell.Value
                    Next
                Next

                ' With 5 grid rows the data fills rows 3 to 7, so this footer lands on row 9,
                ' after one blank row.
                exApp.xlWorkSheet.Cells(dgvGrid.RowCount + 4, 1) = "End of processing"

                ' apply Autofit to all columns
                exApp.Autofit(excelSheetName, True)

                'save the excel book
                exApp.Save(True, "")
                runOK = False

                ' The loop ends on a successful save or when the user picks Cancel. Retry repeats
                ' the whole open, write and save pass.
                If exApp.Success Then runOK = True Else runOK = (MessageBox.Show(exApp.ExtendedMessage, "Save Error", MessageBoxButtons.RetryCancel) = DialogResult.Cancel)

            Loop

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' Excel is closed even when an exception ended the loop.
            If exApp IsNot Nothing Then
                exApp.Close()
            End If
        End Try

    End Sub

#End Region

End Class

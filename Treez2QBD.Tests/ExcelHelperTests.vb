Imports System.IO
Imports ClosedXML.Excel
Imports ExcelHelper

''' <summary>
''' ExcelHelper.ZALROVIOExcel driven as its callers drive it (through the Excel stand-in), with the written
''' workbooks read back through ClosedXML.
''' </summary>
Public Class ExcelHelperTests
	Implements IDisposable

	Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "ExcelHelperTests_" & Guid.NewGuid().ToString("N"))

	Public Sub New()
		Directory.CreateDirectory(folder)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Directory.Delete(folder, True)
	End Sub

#Region " Helpers "

	''' <summary>One run of Main.UpdateSummarySpreadsheet: the day's workbook gets a sheet for the run.</summary>
	Private Shared Sub WriteSummaryRun(excelFileName As String, excelSheetName As String, gridRows As Object()())
		Dim exApp As New ZALROVIOExcel
		If File.Exists(excelFileName) Then
			exApp.Open(excelFileName, True)
		Else
			exApp.FullName = excelFileName
		End If
		If exApp.SheetExists("Sheet1") Then
			exApp.RenameSheet("Sheet1", excelSheetName, True)
		Else
			exApp.AddSheet(ZALROVIOExcel.SheetPosition.Before, excelSheetName, "", True)
		End If
		exApp.ActiveSheet(excelSheetName, True)

		exApp.xlWorkSheet.Cells(1, 1) = "Version"
		exApp.xlWorkSheet.Cells(1, 2) = "1.0.0.0"
		exApp.xlWorkSheet.Cells(2, 1) = "Entity"
		exApp.xlWorkSheet.Cells(2, 2) = "ProcessDate"
		exApp.xlWorkSheet.Cells(2, 3) = "Message"
		For r As Integer = 0 To gridRows.Length - 1
			For c As Integer = 0 To gridRows(r).Length - 1
				exApp.xlWorkSheet.Cells(r + 3, c + 1) = gridRows(r)(c)
			Next
		Next
		exApp.xlWorkSheet.Cells(gridRows.Length + 4, 1) = "End of processing"

		exApp.Autofit(excelSheetName, True)
		exApp.Save(True, "")
		Assert.True(exApp.Success, exApp.ExtendedMessage)
		exApp.Close()
	End Sub

#End Region

	<Fact>
	Public Sub SummarySpreadsheet_FirstRunCreatesDayFile_SecondRunAddsSheet()
		Dim dayFile As String = Path.Combine(folder, "Summary 20261102.xlsx")

		WriteSummaryRun(dayFile, "09.15.00 A", {
			New Object() {"Green Leaf Downtown", #11/2/2026#, "Sales receipt posted"},
			New Object() {"Green Leaf Uptown", Nothing, "No tickets"}})
		WriteSummaryRun(dayFile, "09.20.00 A", {
			New Object() {"Green Leaf Uptown", #11/3/2026#, "Bill posted"}})

		Using wb As New XLWorkbook(dayFile)
			Assert.Equal({"09.15.00 A", "09.20.00 A"}, wb.Worksheets.Select(Function(ws) ws.Name).ToArray())

			Dim first As IXLWorksheet = wb.Worksheet("09.15.00 A")
			Assert.Equal("Version", first.Cell(1, 1).GetString())
			Assert.Equal("Message", first.Cell(2, 3).GetString())
			Assert.Equal("Green Leaf Downtown", first.Cell(3, 1).GetString())
			Assert.Equal(#11/2/2026#, first.Cell(3, 2).GetDateTime())
			Assert.True(first.Cell(4, 2).IsEmpty())
			Assert.Equal("End of processing", first.Cell(6, 1).GetString())
			' Autofit widened the first column to its longest text.
			Assert.True(first.Column(1).Width > wb.ColumnWidth, "column 1 width " & first.Column(1).Width)

			Dim second As IXLWorksheet = wb.Worksheet("09.20.00 A")
			Assert.Equal("Bill posted", second.Cell(3, 3).GetString())
			Assert.Equal("End of processing", second.Cell(5, 1).GetString())
		End Using
	End Sub

	<Fact>
	Public Sub ReadingMembers_FindColumnsAndParseCells()
		Dim bookFile As String = Path.Combine(folder, "Tickets.xlsx")
		Dim writer As New ZALROVIOExcel
		Dim rows As Object()() = {
			New Object() {"Store", "Amount", "Items", "Date Posted"},
			New Object() {"Uptown", 12.5D, 3, #11/2/2026#},
			New Object() {"Downtown", "n/a", 3.5D, "not a date"},
			New Object() {"Uptown", 7D, Nothing, #11/5/2026#},
			New Object() {Nothing, 1D, 1, #11/3/2026#}}
		For r As Integer = 0 To rows.Length - 1
			For c As Integer = 0 To rows(r).Length - 1
				writer.xlWorkSheet.Cells(r + 1, c + 1) = rows(r)(c)
			Next
		Next
		writer.Save(True, bookFile)
		Assert.True(writer.Success, writer.ExtendedMessage)
		writer.Close()

		Dim reader As New ZALROVIOExcel(bookFile)
		Assert.True(reader.Success, reader.ExtendedMessage)
		Assert.Equal(5, reader.LastRow())
		Assert.Equal(4, reader.LastColumn())

		Assert.Equal(2, reader.GetColIdx("SHEET1", " amount "))
		Assert.Equal(4, reader.GetColIdx("Sheet1", "Date", False))
		Assert.Equal(-1, reader.GetColIdx("Sheet1", "Date"))

		Assert.Equal({"Uptown", "Downtown", "Uptown", ""}, reader.AllColumnValues(1).ToArray())
		Assert.Equal({"", "Downtown", "Uptown"}, reader.UniqueColumnValues(1).ToArray())

		Assert.Equal(12.5D, reader.ParseToDecimal(2, 2))
		Assert.Equal(0D, reader.ParseToDecimal(3, 2))
		Assert.Equal(3, reader.ParseToInteger(2, 3))
		Assert.Equal(0, reader.ParseToInteger(3, 3))
		Assert.Equal(#11/5/2026#, reader.ParseToDate(4, 4))
		Assert.Equal(Date.MinValue, reader.ParseToDate(3, 4))
		reader.Close()
	End Sub

	<Fact>
	Public Sub SheetManagement_AddRenameDeleteFreeze_MissingSheetIsReported()
		Dim bookFile As String = Path.Combine(folder, "Sheets.xlsx")
		Dim exApp As New ZALROVIOExcel

		exApp.AddSheet(ZALROVIOExcel.SheetPosition.After, "Sales", "Sheet1")
		exApp.AddSheet(ZALROVIOExcel.SheetPosition.After, "Taxes", "Sales")
		exApp.RenameSheet("Sales", "Tickets")
		exApp.DeleteSheet("Sheet1")
		Assert.True(exApp.Success, exApp.ExtendedMessage)
		Assert.Equal({"Tickets", "Taxes"}, exApp.WorkSheetList().ToArray())
		Assert.False(exApp.SheetExists("Sales"))

		exApp.DeleteSheet("Payments")
		Assert.False(exApp.Success)
		Assert.Contains("""Payments"" does Not exist", exApp.Message)

		exApp.FreezeTopRow("Tickets")
		Assert.True(exApp.Success, exApp.ExtendedMessage)
		exApp.Save(True, bookFile)
		exApp.Close()

		Using wb As New XLWorkbook(bookFile)
			Assert.Equal({"Tickets", "Taxes"}, wb.Worksheets.Select(Function(ws) ws.Name).ToArray())
			Assert.Equal(1, wb.Worksheet("Tickets").SheetView.SplitRow)
			Assert.Equal(0, wb.Worksheet("Taxes").SheetView.SplitRow)
		End Using
	End Sub

End Class

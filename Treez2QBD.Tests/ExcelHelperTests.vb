Imports System.IO
Imports ClosedXML.Excel
Imports ExcelHelper

''' <summary>
''' ExcelHelper.ZALROVIOExcel driven as its callers drive it (through the Excel stand-in), with the written
''' workbooks read back through ClosedXML.
''' </summary>
Public Class ExcelHelperTests
	Implements IDisposable

	''' <summary>
	''' Each test class instance gets its own directory under the temp path, named by a GUID without
	''' hyphens, so workbooks written by one test never share a path with another's.
	''' </summary>
	Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "ExcelHelperTests_" & Guid.NewGuid().ToString("N"))

	''' <summary>
	''' xUnit builds a new instance for every test, so every test starts with its own empty folder,
	''' and Dispose removes it again.
	''' </summary>
	Public Sub New()
		Directory.CreateDirectory(folder)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' This is a recursive delete, so every workbook the test wrote goes with the folder; the
		' tests close their readers before it runs.
		Directory.Delete(folder, True)
	End Sub

	''' <summary>
	''' Main.UpdateSummarySpreadsheet as each run calls it with its summary grid: the first run of the day creates the
	''' day's workbook, the next adds a sheet of its own.
	''' </summary>
	<Fact>
	Public Sub SummarySpreadsheet_FirstRunCreatesDayFile_SecondRunAddsSheet()
		' Everything, including reading the day's workbook back, happens inside the Run scope.
		Using run As New Run()
			' With AllowUserToAddRows off, Rows holds exactly the rows added below, with no blank
			' new-row entry.
			Using form As New Main, grid As New DataGridView With {.AllowUserToAddRows = False}
				For Each column In {"Entity", "ProcessDate", "Message"}
					grid.Columns.Add(column, column)
				Next
				grid.Rows.Add("Green Leaf Downtown", #11/2/2026#, "Sales receipt posted")
				' This row's date is Nothing, and the sheet must leave that cell empty; row 4,
				' column 2 is checked below.
				grid.Rows.Add("Green Leaf Uptown", Nothing, "No tickets")
				' The prefix "Processing" names the day's file, which is opened below as
				' "Processing yyyyMMdd.xlsx" in the log folder.
				Run.CallPrivate(form, "UpdateSummarySpreadsheet", "Processing", grid)
				' A run's sheet is named by its time to the second.
				Threading.Thread.Sleep(1100)
				' Clearing the grid leaves the second sheet one data row, which moves its closing
				' line up to row 5.
				grid.Rows.Clear()
				grid.Rows.Add("Green Leaf Uptown", #11/3/2026#, "Bill posted")
				Run.CallPrivate(form, "UpdateSummarySpreadsheet", "Processing", grid)
			End Using

			' The path is the log folder, the prefix, a space, today's yyyyMMdd and .xlsx, so both
			' calls above must have written to this one file.
			Using wb As New XLWorkbook(Path.Combine(TreezToQBMethodHelper.logFolder, "Processing " & Date.Now.ToString("yyyyMMdd") & ".xlsx"))
				' Two sheets show that the second call added to the existing workbook rather than
				' replacing it.
				Assert.Equal(2, wb.Worksheets.Count)
				' Every name must be three two-digit groups joined by dots, then a space and A or
				' P, e.g. "02.05.09 P".
				Assert.All(wb.Worksheets, Sub(ws) Assert.Matches("^\d\d\.\d\d\.\d\d [AP]$", ws.Name))

				Dim first As IXLWorksheet = wb.Worksheet(1)
				' Each sheet puts the version header in row 1, the column names in row 2 and data
				' from row 3. The closing line follows one blank row later: 2 rows fill rows 3–4,
				' row 5 is blank and the closing line is at row 6; with 1 row it is at row 5.
				Assert.Equal("Version", first.Cell(1, 1).GetString())
				Assert.Equal("Message", first.Cell(2, 3).GetString())
				Assert.Equal("Green Leaf Downtown", first.Cell(3, 1).GetString())
				Assert.Equal(#11/2/2026#, first.Cell(3, 2).GetDateTime())
				Assert.True(first.Cell(4, 2).IsEmpty())
				Assert.Equal("End of processing", first.Cell(6, 1).GetString())
				' Autofit widened the first column to its longest text.
				Assert.True(first.Column(1).Width > wb.ColumnWidth, "column 1 width " & first.Column(1).Width)

				Dim second As IXLWorksheet = wb.Worksheet(2)
				' The names differ only because the sleep pushed the second run into a later
				' second.
				Assert.NotEqual(first.Name, second.Name)
				Assert.Equal("Bill posted", second.Cell(3, 3).GetString())
				Assert.Equal("End of processing", second.Cell(5, 1).GetString())
			End Using
		End Using
	End Sub

	<Fact>
	Public Sub ReadingMembers_FindColumnsAndParseCells()
		Dim bookFile As String = Path.Combine(folder, "Tickets.xlsx")
		' The parameterless constructor gives a blank workbook whose active sheet, "Sheet1" in the
		' lookups below, receives the rows.
		Dim writer As New ZALROVIOExcel
		' There is a header row and four data rows, with awkward values: text in the amount
		' column, 3.5 in the integer column, text in the date column and a blank store.
		Dim rows As Object()() = {
			New Object() {"Store", "Amount", "Items", "Date Posted"},
			New Object() {"Uptown", 12.5D, 3, #11/2/2026#},
			New Object() {"Downtown", "n/a", 3.5D, "not a date"},
			New Object() {"Uptown", 7D, Nothing, #11/5/2026#},
			New Object() {Nothing, 1D, 1, #11/3/2026#}}
		For r As Integer = 0 To rows.Length - 1
			For c As Integer = 0 To rows(r).Length - 1
				' Cells are 1-based, hence the +1 on both array indexes.
				writer.xlWorkSheet.Cells(r + 1, c + 1) = rows(r)(c)
			Next
		Next
		writer.Save(True, bookFile)
		Assert.True(writer.Success, writer.ExtendedMessage)
		writer.Close()

		Dim reader As New ZALROVIOExcel(bookFile)
		Assert.True(reader.Success, reader.ExtendedMessage)
		' The header row is counted, so there are 5 rows and 4 columns.
		Assert.Equal(5, reader.LastRow())
		Assert.Equal(4, reader.LastColumn())

		' Sheet and header lookups ignore case and surrounding spaces: "SHEET1" finds Sheet1, and
		' " amount " finds column 2.
		Assert.Equal(2, reader.GetColIdx("SHEET1", " amount "))
		' With False as the third argument, "Date" matches "Date Posted" in column 4; by default
		' only a whole header matches, so the next lookup gives -1.
		Assert.Equal(4, reader.GetColIdx("Sheet1", "Date", False))
		Assert.Equal(-1, reader.GetColIdx("Sheet1", "Date"))

		' Values start below the header, and the blank store comes back as an empty string.
		Assert.Equal({"Uptown", "Downtown", "Uptown", ""}, reader.AllColumnValues(1).ToArray())
		' Unique values are distinct and sorted, with the empty string first.
		Assert.Equal({"", "Downtown", "Uptown"}, reader.UniqueColumnValues(1).ToArray())

		' Arguments are (row, column). "n/a" in row 3 parses to 0 rather than failing.
		Assert.Equal(12.5D, reader.ParseToDecimal(2, 2))
		Assert.Equal(0D, reader.ParseToDecimal(3, 2))
		' 3.5 in row 3 gives 0 instead of being rounded to an integer.
		Assert.Equal(3, reader.ParseToInteger(2, 3))
		Assert.Equal(0, reader.ParseToInteger(3, 3))
		' The written date reads back intact, and the text "not a date" in row 3 gives
		' Date.MinValue.
		Assert.Equal(#11/5/2026#, reader.ParseToDate(4, 4))
		Assert.Equal(Date.MinValue, reader.ParseToDate(3, 4))
		reader.Close()
	End Sub

	<Fact>
	Public Sub SheetManagement_AddRenameDeleteFreeze_MissingSheetIsReported()
		Dim bookFile As String = Path.Combine(folder, "Sheets.xlsx")
		Dim exApp As New ZALROVIOExcel

		' AddSheet takes (position, new name, reference sheet). These three calls give Sheet1,
		' Sales, Notes, Taxes; the rename and delete then leave Tickets, Notes, Taxes.
		exApp.AddSheet(ZALROVIOExcel.SheetPosition.After, "Sales", "Sheet1")
		exApp.AddSheet(ZALROVIOExcel.SheetPosition.After, "Taxes", "Sales")
		exApp.AddSheet(ZALROVIOExcel.SheetPosition.Before, "Notes", "Taxes")
		exApp.RenameSheet("Sales", "Tickets")
		exApp.DeleteSheet("Sheet1")
		Assert.True(exApp.Success, exApp.ExtendedMessage)
		Assert.Equal({"Tickets", "Notes", "Taxes"}, exApp.WorkSheetList().ToArray())
		Assert.False(exApp.SheetExists("Sales"))

		' Deleting a missing sheet sets Success to False, and the message quotes the name.
		exApp.DeleteSheet("Payments")
		Assert.False(exApp.Success)
		Assert.Contains("""Payments"" does Not exist", exApp.Message)

		' The freeze applies to the named sheet only: the saved file shows split row 1 on Tickets
		' and 0 on Taxes.
		exApp.FreezeTopRow("Tickets")
		Assert.True(exApp.Success, exApp.ExtendedMessage)
		exApp.Save(True, bookFile)
		exApp.Close()

		Using wb As New XLWorkbook(bookFile)
			Assert.Equal({"Tickets", "Notes", "Taxes"}, wb.Worksheets.Select(Function(ws) ws.Name).ToArray())
			Assert.Equal(1, wb.Worksheet("Tickets").SheetView.SplitRow)
			Assert.Equal(0, wb.Worksheet("Taxes").SheetView.SplitRow)
		End Using
	End Sub

	''' <summary>
	''' Close closes the workbook, saved or not, and quits Excel; Open afterwards starts Excel again. Cancelling OpenFrom
	''' closes the workbook that was open, and so does an Open that fails after New's blank workbook, as the summary
	''' spreadsheet opens the day's workbook.
	''' </summary>
	<Fact>
	Public Sub Close_QuitsExcel_OpenAfterCloseStartsItAgain_CancelledOpenFromCloses()
		Dim bookFile As String = Path.Combine(folder, "Book.xlsx")
		' ClosedXML writes a valid one-sheet workbook so that Open has a real file to load.
		Using wb As New XLWorkbook
			wb.AddWorksheet("Sheet1")
			wb.SaveAs(bookFile)
		End Using
		Dim exApp As New ZALROVIOExcel
		' The application object is kept so calls on it after Close can show that it quit: adding
		' a workbook then throws COMException.
		Dim excel = exApp.xlApp
		exApp.Close()
		Assert.Throws(Of Runtime.InteropServices.COMException)(Sub() excel.Workbooks.Add())

		' Open after Close must bring up a new application, and Success confirms that it loaded.
		exApp.Open(bookFile)
		Assert.True(exApp.Success, exApp.ExtendedMessage)
		excel = exApp.xlApp
		' The file dialog OpenFrom shows is answered with Cancel, which must close the open
		' workbook and quit the application captured on the line before.
		Run.AnswerDialogs(Sub() exApp.OpenFrom(folder), Sub(dialog) dialog.DialogResult = DialogResult.Cancel)
		Assert.Equal("OpenFrom cancelled", exApp.Message)
		Assert.Throws(Of Runtime.InteropServices.COMException)(Sub() excel.Workbooks.Add())

		' A text file with an .xlsx name cannot load as a workbook.
		Dim corruptFile As String = Path.Combine(folder, "Processing.xlsx")
		File.WriteAllText(corruptFile, "not a workbook")
		exApp = New ZALROVIOExcel
		excel = exApp.xlApp
		' The Open with True fails, yet it still closes the blank workbook New made and quits that
		' application.
		exApp.Open(corruptFile, True)
		Assert.False(exApp.Success)
		Assert.Throws(Of Runtime.InteropServices.COMException)(Sub() excel.Workbooks.Add())
	End Sub

End Class

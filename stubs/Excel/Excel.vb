' STAND-IN: this is not Microsoft Excel's interop assembly (Microsoft.Office.Interop.Excel). It has the same
' assembly and namespace name, but only the types and members that ExcelHelper (ZALROVIOExcel.vb) uses, and it
' starts no Excel: it hands the work to the ClosedXML package, so workbooks are real .xlsx files.
' Application carries <ProgId("Excel.Application")>, so CreateObject("Excel.Application") under Mono finds it in
' the program's folder. Only blank workbooks and .xlsx files are handled; there are no prompts (DisplayAlerts and
' Visible are only kept).

#Region " Enums "

Public Enum XlFileFormat
	xlOpenXMLWorkbook = 51
End Enum

Public Enum XlDirection
	xlToLeft = -4159
End Enum

#End Region

#Region " Application "

''' <summary>
''' The Excel application: its open workbooks, the active one and the settings ExcelHelper sets.
''' </summary>
<ProgId("Excel.Application")>
Public Class Application

	Private ReadOnly _workbooks As Workbooks
	Private _quit As Boolean

	Public Sub New()
		_workbooks = New Workbooks(Me)
		DisplayAlerts = True
		DefaultSaveFormat = XlFileFormat.xlOpenXMLWorkbook
	End Sub

	Public Property DefaultSaveFormat As XlFileFormat
	Public Property DisplayAlerts As Boolean
	Public Property Visible As Boolean

	''' <summary>The workbook last added, opened or activated.</summary>
	Friend Property ActiveWorkbook As Workbook

	''' <summary>Throws once the application has quit, as a quit Excel's server is gone.</summary>
	Public ReadOnly Property Workbooks As Workbooks
		Get
			If _quit Then Throw New COMException("The RPC server is unavailable.", &H800706BA)
			Return _workbooks
		End Get
	End Property

	''' <summary>The worksheets of the active workbook.</summary>
	Public ReadOnly Property Worksheets As Sheets
		Get
			If ActiveWorkbook Is Nothing Then Throw New InvalidOperationException("No workbook is open.")
			Return ActiveWorkbook.Worksheets
		End Get
	End Property

	''' <summary>The window of the active workbook.</summary>
	Public ReadOnly Property ActiveWindow As Window
		Get
			If ActiveWorkbook Is Nothing Then Throw New InvalidOperationException("No workbook is open.")
			Return ActiveWorkbook.Window
		End Get
	End Property

	''' <summary>Closes every workbook without saving, as Excel does with alerts off, and ends the application.</summary>
	Public Sub Quit()
		For Each wb As Workbook In _workbooks.List.ToArray()
			wb.Close(False)
		Next
		_quit = True
	End Sub

End Class

''' <summary>
''' The open workbooks of one application.
''' </summary>
Public Class Workbooks

	Private ReadOnly _app As Application
	Friend ReadOnly List As New List(Of Workbook)

	Friend Sub New(app As Application)
		_app = app
	End Sub

	''' <summary>
	''' A new blank workbook with one sheet "Sheet1", which becomes the active workbook. Template is not used.
	''' </summary>
	Public Function Add(Optional Template As Object = Nothing) As Workbook
		Dim book As New XLWorkbook()
		book.Worksheets.Add("Sheet1")
		Return Attach(New Workbook(_app, book, ""))
	End Function

	''' <summary>Reads an .xlsx file into a workbook, which becomes the active workbook.</summary>
	Public Function Open(Filename As String) As Workbook
		Dim fullPath As String = Path.GetFullPath(Filename)
		Return Attach(New Workbook(_app, New XLWorkbook(fullPath), fullPath))
	End Function

	Private Function Attach(wb As Workbook) As Workbook
		List.Add(wb)
		_app.ActiveWorkbook = wb
		Return wb
	End Function

End Class

#End Region

#Region " Workbook, Sheets, Window "

''' <summary>
''' One workbook, held in memory by ClosedXML until it is saved.
''' </summary>
Public Class Workbook

	Friend ReadOnly App As Application
	Friend ReadOnly Book As XLWorkbook
	Private ReadOnly _window As Window

	Friend Sub New(app As Application, book As XLWorkbook, fileName As String)
		Me.App = app
		Me.Book = book
		FullName = fileName
		_window = New Window(Me)
	End Sub

	''' <summary>The file the workbook was opened from or last saved to; "" while never saved.</summary>
	Friend Property FullName As String

	Public ReadOnly Property Sheets As Sheets
		Get
			Return New Sheets(Me)
		End Get
	End Property

	Public ReadOnly Property Worksheets As Sheets
		Get
			Return New Sheets(Me)
		End Get
	End Property

	Friend ReadOnly Property Window As Window
		Get
			Return _window
		End Get
	End Property

	''' <summary>The sheet whose tab is active, else the first sheet.</summary>
	Friend ReadOnly Property ActiveSheet As Worksheet
		Get
			Dim sheet As IXLWorksheet = Book.Worksheets.FirstOrDefault(Function(ws) ws.TabActive)
			If sheet Is Nothing Then sheet = Book.Worksheet(1)
			Return New Worksheet(Me, sheet)
		End Get
	End Property

	Friend Sub SaveAs(Filename As String)
		Dim fullPath As String = Path.GetFullPath(Filename)
		Book.SaveAs(fullPath)
		FullName = fullPath
	End Sub

	''' <summary>
	''' Closes the workbook, saving it first to FullName when SaveChanges is True. Unsaved changes are otherwise
	''' lost.
	''' </summary>
	Public Sub Close(Optional SaveChanges As Object = Nothing)
		If SaveChanges IsNot Nothing AndAlso Not TypeOf SaveChanges Is System.Reflection.Missing AndAlso CBool(SaveChanges) Then
			If String.IsNullOrEmpty(FullName) Then Throw New InvalidOperationException("The workbook has no file name to save to.")
			SaveAs(FullName)
		End If
		Book.Dispose()
		App.Workbooks.List.Remove(Me)
		If App.ActiveWorkbook Is Me Then App.ActiveWorkbook = App.Workbooks.List.LastOrDefault()
	End Sub

End Class

''' <summary>
''' The sheets of a workbook in tab order, found by position (1-based) or by name (any case).
''' </summary>
Public Class Sheets
	Implements IEnumerable

	Private ReadOnly _wb As Workbook

	Friend Sub New(wb As Workbook)
		_wb = wb
	End Sub

	Public ReadOnly Property Count As Integer
		Get
			Return _wb.Book.Worksheets.Count
		End Get
	End Property

	''' <summary>Throws when no sheet has that position or name.</summary>
	Default Public ReadOnly Property Item(Index As Object) As Worksheet
		Get
			If TypeOf Index Is String Then
				Return New Worksheet(_wb, _wb.Book.Worksheet(CStr(Index)))
			End If
			Return New Worksheet(_wb, _wb.Book.Worksheet(CInt(Index)))
		End Get
	End Property

	''' <summary>
	''' Adds a sheet named "SheetN" before or after the given sheet (else before the active sheet), makes it the
	''' active sheet and returns it.
	''' </summary>
	Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing) As Worksheet
		Dim position As Integer
		If TypeOf Before Is Worksheet Then
			position = DirectCast(Before, Worksheet).Sheet.Position
		ElseIf TypeOf After Is Worksheet Then
			position = DirectCast(After, Worksheet).Sheet.Position + 1
		Else
			position = _wb.ActiveSheet.Sheet.Position
		End If

		Dim n As Integer = Count + 1
		Do While _wb.Book.Worksheets.Contains("Sheet" & n)
			n += 1
		Loop

		Dim added As New Worksheet(_wb, _wb.Book.Worksheets.Add("Sheet" & n, position))
		added.Activate()
		Return added
	End Function

	Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
		Return _wb.Book.Worksheets.OrderBy(Function(ws) ws.Position).Select(Function(ws) New Worksheet(_wb, ws)).ToList().GetEnumerator()
	End Function

End Class

''' <summary>
''' The workbook's window. A split set on it is frozen on the active sheet when FreezePanes is set True.
''' </summary>
Public Class Window

	Private ReadOnly _wb As Workbook

	Friend Sub New(wb As Workbook)
		_wb = wb
	End Sub

	Public Property SplitRow As Integer

	Public Property FreezePanes As Boolean
		Get
			Return _wb.ActiveSheet.Sheet.SheetView.SplitRow > 0
		End Get
		Set(value As Boolean)
			If value Then
				_wb.ActiveSheet.Sheet.SheetView.FreezeRows(SplitRow)
			Else
				_wb.ActiveSheet.Sheet.SheetView.Freeze(0, 0)
			End If
		End Set
	End Property

End Class

#End Region

#Region " Worksheet, Range "

''' <summary>
''' One worksheet of a workbook.
''' </summary>
Public Class Worksheet

	Private ReadOnly _wb As Workbook
	Friend ReadOnly Sheet As IXLWorksheet

	Friend Sub New(wb As Workbook, sheet As IXLWorksheet)
		_wb = wb
		Me.Sheet = sheet
	End Sub

	Public Property Name As String
		Get
			Return Sheet.Name
		End Get
		Set(value As String)
			Sheet.Name = value
		End Set
	End Property

	Public ReadOnly Property Application As Application
		Get
			Return _wb.App
		End Get
	End Property

	''' <summary>Every cell of the sheet; Cells(row, column) is one cell, and assigning to it sets its value.</summary>
	Public ReadOnly Property Cells As Range
		Get
			Return New Range(Sheet, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber, RangeKind.Cells)
		End Get
	End Property

	''' <summary>Every column of the sheet (Count is the sheet's column limit).</summary>
	Public ReadOnly Property Columns As Range
		Get
			Return New Range(Sheet, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber, RangeKind.Columns)
		End Get
	End Property

	''' <summary>The block from the first to the last cell holding a value; A1 on an empty sheet.</summary>
	Public ReadOnly Property UsedRange As Range
		Get
			Dim used As IXLRange = Sheet.RangeUsed()
			If used Is Nothing Then Return New Range(Sheet, 1, 1, 1, 1, RangeKind.Cells)
			Return New Range(Sheet, used.RangeAddress.FirstAddress.RowNumber, used.RangeAddress.FirstAddress.ColumnNumber,
				used.RangeAddress.LastAddress.RowNumber, used.RangeAddress.LastAddress.ColumnNumber, RangeKind.Cells)
		End Get
	End Property

	''' <summary>Makes this the active sheet of its workbook, and its workbook the active one.</summary>
	Public Sub Activate()
		Sheet.SetTabActive()
		_wb.App.ActiveWorkbook = _wb
	End Sub

	Public Sub Delete()
		Sheet.Delete()
	End Sub

	''' <summary>Saves the whole workbook as Filename (.xlsx), as Excel does.</summary>
	Public Sub SaveAs(Filename As String)
		_wb.SaveAs(Filename)
	End Sub

End Class

Friend Enum RangeKind
	Cells
	Rows
	Columns
End Enum

''' <summary>
''' A block of cells (r1, c1)-(r2, c2) on a sheet, seen as cells, rows or columns (this decides Count and
''' AutoFit).
''' </summary>
Public Class Range

	Private ReadOnly _sheet As IXLWorksheet
	Private ReadOnly _r1, _c1, _r2, _c2 As Integer
	Private ReadOnly _kind As RangeKind

	Friend Sub New(sheet As IXLWorksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, kind As RangeKind)
		_sheet = sheet
		_r1 = r1
		_c1 = c1
		_r2 = r2
		_c2 = c2
		_kind = kind
	End Sub

	''' <summary>
	''' The cell at (RowIndex, ColumnIndex) counted from the range's first cell. Reading gives that cell as a
	''' Range; assigning sets its value.
	''' </summary>
	Default Public Property Item(RowIndex As Integer, ColumnIndex As Integer) As Object
		Get
			Return New Range(_sheet, _r1 + RowIndex - 1, _c1 + ColumnIndex - 1, _r1 + RowIndex - 1, _c1 + ColumnIndex - 1, RangeKind.Cells)
		End Get
		Set(value As Object)
			Dim cell As New Range(_sheet, _r1 + RowIndex - 1, _c1 + ColumnIndex - 1, _r1 + RowIndex - 1, _c1 + ColumnIndex - 1, RangeKind.Cells)
			cell.Value = value
		End Set
	End Property

	''' <summary>
	''' The first cell's value: Nothing when empty, else a String, Double, Date or Boolean. Assigning sets every
	''' cell of the range; Nothing empties them.
	''' </summary>
	Public Property Value As Object
		Get
			Dim v As Object = _sheet.Cell(_r1, _c1).Value
			If TypeOf v Is String AndAlso CStr(v) = "" Then Return Nothing
			Return v
		End Get
		Set(value As Object)
			Dim target As IXLRange = _sheet.Range(_r1, _c1, _r2, _c2)
			If value Is Nothing OrElse TypeOf value Is DBNull Then
				target.Clear(XLClearOptions.Contents)
			Else
				target.Value = value
			End If
		End Set
	End Property

	Public ReadOnly Property Column As Integer
		Get
			Return _c1
		End Get
	End Property

	''' <summary>The number of cells, rows or columns, as the range is seen.</summary>
	Public ReadOnly Property Count As Integer
		Get
			Select Case _kind
				Case RangeKind.Rows
					Return _r2 - _r1 + 1
				Case RangeKind.Columns
					Return _c2 - _c1 + 1
				Case Else
					Return (_r2 - _r1 + 1) * (_c2 - _c1 + 1)
			End Select
		End Get
	End Property

	Public ReadOnly Property Rows As Range
		Get
			Return New Range(_sheet, _r1, _c1, _r2, _c2, RangeKind.Rows)
		End Get
	End Property

	Public ReadOnly Property Columns As Range
		Get
			Return New Range(_sheet, _r1, _c1, _r2, _c2, RangeKind.Columns)
		End Get
	End Property

	''' <summary>
	''' Fits the width of the range's columns (or the height of its rows) to their contents; as in Excel, only a
	''' range seen as rows or columns can be fitted.
	''' </summary>
	Public Sub AutoFit()
		Select Case _kind
			Case RangeKind.Columns
				_sheet.Columns(_c1, _c2).AdjustToContents(_r1, _r2)
			Case RangeKind.Rows
				_sheet.Rows(_r1, _r2).AdjustToContents(_c1, _c2)
			Case Else
				Throw New InvalidOperationException("AutoFit method of Range class failed")
		End Select
	End Sub

	''' <summary>
	''' The cell Ctrl+Left reaches from the range's first cell: the left end of its block of filled cells, else
	''' the next filled cell to the left, else column 1.
	''' </summary>
	Public Function [End](Direction As XlDirection) As Range
		Dim filled As New HashSet(Of Integer)(_sheet.Row(_r1).CellsUsed().Select(Function(c) c.Address.ColumnNumber))
		Dim col As Integer = _c1
		If filled.Contains(col) AndAlso filled.Contains(col - 1) Then
			Do While filled.Contains(col - 1)
				col -= 1
			Loop
		Else
			Dim left As Integer() = filled.Where(Function(c) c < col).ToArray()
			col = If(left.Length = 0, 1, left.Max())
		End If
		Return New Range(_sheet, _r1, col, _r1, col, RangeKind.Cells)
	End Function

End Class

#End Region

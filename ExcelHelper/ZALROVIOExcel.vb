Option Explicit On
Option Infer On

Imports System.Runtime.InteropServices
Imports System.Math

Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Reflection

Imports System.ComponentModel

Imports System.Runtime.InteropServices.ComTypes
Imports Microsoft.VisualBasic.FileIO

Public Class ZALROVIOExcel

	'  	Reference in the Visual Studio .Net IDE >> Project >> Add Reference >> COM >> select Microsoft Excel <Major>.<Minor> Object Library
	Dim _xlApp As Microsoft.Office.Interop.Excel.Application
	Dim _xlWorkBook As Microsoft.Office.Interop.Excel.Workbook
	Dim _xlWorkSheet As Microsoft.Office.Interop.Excel.Worksheet
	Dim _fullName As String

	Private _success As Boolean
	Private _message As String
	Private _extendedMessage As String

#Region " Constructor "
	Public Sub New()
		Success = True
		Message = "OK"
		ExtendedMessage = ""

		Dim misValue As Object = System.Reflection.Missing.Value

		Try
			xlApp = CType(CreateObject("Excel.Application"), Microsoft.Office.Interop.Excel.Application)

			'if this computer has Excel 2007, create files in 2007 format
			xlApp.DefaultSaveFormat = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook

			'create a blank work book
			xlWorkBook = xlApp.Workbooks.Add(misValue)

			'Grab the first worksheet.
			'Note:  They get added in reverse order every close / open
			'Note:  Cannot get collections count prior to saving
			Dim strSheetName As String = xlWorkBook.Worksheets(1).Name.ToString
			xlWorkSheet = DirectCast(xlWorkBook.Sheets(strSheetName), Microsoft.Office.Interop.Excel.Worksheet)

			Dim blnReportStatus As Boolean = False
			' reportStatus False keeps Success unchanged when the workbook has no "Sheet2" or
			' "Sheet3", so their absence is not reported as an error.
			DeleteSheet("Sheet2", blnReportStatus)
			DeleteSheet("Sheet3", blnReportStatus)

			' An empty FullName marks an unsaved workbook. Save then needs an explicit name.
			FullName = ""

		Catch ex As Exception
			Success = False
			Message = "Error creating a blank Excel spreadsheet"
			ExtendedMessage = "Error creating a blank Excel spreadsheet:" & vbLf & vbLf & ex.Message

		End Try

		' On any failure all references are dropped and FullName is cleared. Callers must check
		' Success before using the workbook.
		If Success = False Then
			xlApp = Nothing
			xlWorkBook = Nothing
			xlWorkSheet = Nothing
			FullName = ""
		End If
	End Sub
	Public Sub New(workBook As String)
		Open(workBook)
	End Sub
#End Region

#Region " Public methods "

	Public Sub Open(workBook As String, Optional allowReadOnly As Boolean = True)
		Success = True
		Message = "OK"
		ExtendedMessage = ""

		If My.Computer.FileSystem.FileExists(workBook) Then

			' Check for file already open
			Dim blnReadOnly As Boolean = False
			' Only when read-only use is not allowed, an exclusive FileShare.None open tests
			' whether another process holds the file. If it does, the open is refused.
			If allowReadOnly = False Then
				Try
					Dim fs As System.IO.FileStream = File.Open(workBook, FileMode.Open, FileAccess.Read, FileShare.None)
					fs.Close()
					fs.Dispose()
					fs = Nothing

				Catch ex As Exception
					' Open for ReadOnly or ReadWrite failed - file is already open by another   
					blnReadOnly = True

				End Try
			End If

			If blnReadOnly = True Then
				Success = False
				Message = "Error opening spreadsheet """ & workBook & """"
				ExtendedMessage = "The spreadsheet is already open and cannot be opened by the " & _
					"application."

			Else
				Try
					' An existing application instance is reused, so several Open calls share one
					' Excel process.
					If xlApp Is Nothing Then
						xlApp = CType(CreateObject("Excel.Application"), Microsoft.Office.Interop.Excel.Application)
						'if this computer has Excel 2007, create files in 2007 format
						xlApp.DefaultSaveFormat = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook
					End If

					'----------------------------------------------------------
					'Note:  MSDN-Microsoft^recommendations:
					'		a)	Running Office applications on a server is not recommended.
					'		b)	COM objects require a user interface as a method of input; that is,
					'			they are designed for a one-to-one use. 
					'		c)	Office applications are designed to be single-user applications, 
					'			and they are not multithreaded. Therefore, an Office application 
					'			can only handle one request at a time.
					' '-----------------------------------------------------------------
					'Note:  Must manually terminate excel task after finished because quit does not quit Excel 
					'-----------------------------------------------------------------

					'open the file
					xlWorkBook = xlApp.Workbooks.Open(workBook)

					'GET SPECIFIC SHEET
					Dim strSheetName As String
					strSheetName = xlWorkBook.Worksheets(1).Name.ToString
					' The first worksheet by index becomes the current sheet for the cell and
					' parse methods.
					xlWorkSheet = DirectCast(xlWorkBook.Sheets(strSheetName), Microsoft.Office.Interop.Excel.Worksheet)

					FullName = workBook


				Catch ex As Exception
					Success = False
					Message = "Error opening spreadsheet """ & workBook & """"
					ExtendedMessage = "Error opening spreadsheet:" & vbLf & vbLf & _
						"File """ & workBook & """" & vbLf & vbLf & ex.Message

				End Try

			End If
		Else
			Success = False
			Message = "File """ & workBook & """ not found."
			ExtendedMessage = "Error opening spreadsheet: " & vbLf & vbLf & "File """ & workBook & """ not found."
		End If

		If Success = False Then
			If xlApp IsNot Nothing AndAlso xlWorkBook Is Nothing Then xlApp.Quit()
			' A workbook still held, such as the blank one of New, is closed unsaved and Excel quits with it.
			If xlWorkBook IsNot Nothing Then Close()
			xlApp = Nothing
			xlWorkBook = Nothing
			xlWorkSheet = Nothing
			FullName = ""
		End If
	End Sub

	Public Sub OpenFrom(Optional defaultFolder As String = "", Optional baseBookName As String = "", Optional allowReadOnly As Boolean = True)
		Success = True
		Message = "OK"
		ExtendedMessage = ""

		Dim dialogFile As New OpenFileDialog

		If String.IsNullOrEmpty(defaultFolder) Then
			defaultFolder = My.Computer.FileSystem.SpecialDirectories.MyDocuments
		End If

		'	Populate dialog
		dialogFile.Title = "Open File"
		dialogFile.InitialDirectory = defaultFolder
		If String.IsNullOrEmpty(baseBookName) Then
			dialogFile.Filter = "Excel (Excel/CSV files (*.xls*, *.csv)|*.xls*;*.csv|All files (*.*)|*.*"
		Else
			' Example: baseBookName "Sales" makes the first filter show only "Sales*.xls*" files.
			dialogFile.Filter = "Excel (" & baseBookName.Trim() & "*.xls*)|" & baseBookName.Trim() & "*.xls*|Excel/CSV files (*.xls*, *.csv)|*.xls*;*.csv|All files (*.*)|*.*"
		End If
		dialogFile.FilterIndex = 0
		dialogFile.RestoreDirectory = True

		'	Get file from target folder
		If (dialogFile.ShowDialog() = DialogResult.OK) Then
			'	Open target file
			Open(dialogFile.FileName, allowReadOnly)

		Else
			Success = False
			Message = "OpenFrom cancelled"
			ExtendedMessage = "OpenFrom cancelled"

		End If

		' Cancelling also closes any workbook that was already open and clears its references.
		If Success = False Then
			Close()
		End If
	End Sub

	Public Sub Save(Optional overWrite As Boolean = True, Optional fullFileName As String = "")
		Success = True
		Message = "OK"
		ExtendedMessage = ""

		If String.IsNullOrEmpty(fullFileName) Then
			fullFileName = FullName
			If String.IsNullOrEmpty(fullFileName) Then
				Success = False
				Message = "File name to Save has not been provided"
				ExtendedMessage = "File name to Save has not been provided"
			End If
		End If

		If Not String.IsNullOrEmpty(fullFileName) Then

			' overWrite False redirects the save to a numbered name instead of replacing the file.
			fullFileName = BuildSaveName(fullFileName, overWrite)

			Try
				' Alerts are off so SaveAs replaces an existing file without prompting.
				xlApp.DisplayAlerts = False
				xlWorkSheet.SaveAs(fullFileName)
				xlApp.DisplayAlerts = True

				' FullName records the name actually used, which may carry a "(n)" suffix.
				FullName = fullFileName

			Catch ex As Exception
				Success = False
				Message = "Error trying to save """ & fullFileName & """"
				ExtendedMessage = "Error trying to save """ & fullFileName & _
					""" " & vbLf & vbLf & ex.Message

			End Try
		End If
	End Sub

	''' <summary>
	''' Builds the actual target path. A name without a folder goes under My Documents, and a name
	''' without an extension gets ".xlsx". With overWrite False, numbered names are tried until one
	''' is free. Example: if "C:\Data\Report.xlsx" and "Report(1).xlsx" both exist, the result is
	''' "C:\Data\Report(2).xlsx".
	''' </summary>
	Private Shared Function BuildSaveName(fullFileName As String, overWrite As Boolean) As String
		'	Parse name components
		Dim filePath As String = Path.GetDirectoryName(fullFileName)
		Dim fileNameExc As String = Path.GetFileNameWithoutExtension(fullFileName)
		Dim fileExt As String = Path.GetExtension(fullFileName)

		'	Require a file path
		If String.IsNullOrEmpty(filePath) Then
			'	No path provided, default to My Document root
			filePath = My.Computer.FileSystem.SpecialDirectories.MyDocuments
			fullFileName = My.Computer.FileSystem.CombinePath(filePath, Path.GetFileName(fullFileName))
		End If
		'	Require a file extension
		If String.IsNullOrEmpty(fileExt) Then
			fileExt = ".xlsx"
			fullFileName = fullFileName & fileExt
		End If

		If overWrite = False Then
			'	Avoid overwrite, change file name
			Dim newFileNameExt As String = ""
			Dim i As Integer = 0
			Do Until File.Exists(fullFileName) = False
				i += 1
				' The number is always appended to the original base name, so a second collision
				' gives "Report(2)", never "Report(1)(1)".
				newFileNameExt = fileNameExc & "(" & i.ToString & ")" & fileExt
				fullFileName = My.Computer.FileSystem.CombinePath(filePath, newFileNameExt)
			Loop
		End If

		Return fullFileName
	End Function

	Public Sub SaveAs(Optional defaultFullFileName As String = "")
		Success = True
		Message = "OK"
		ExtendedMessage = ""

		'	Use full file name provided for initial directory and file name
		'	Override dialog if none provided
		If String.IsNullOrEmpty(defaultFullFileName) Then
			defaultFullFileName = FullName
		End If

		'	Default to My Document root
		Dim filePath As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments
		If Not String.IsNullOrEmpty(defaultFullFileName) Then
			filePath = Path.GetDirectoryName(defaultFullFileName)
		End If
		Dim fileNameExc As String = Path.GetFileNameWithoutExtension(defaultFullFileName)

		Dim dialogFile As New SaveFileDialog

		'	Populate dialog
		dialogFile.Title = "Save File"
		dialogFile.InitialDirectory = filePath
		dialogFile.FileName = Path.GetFileName(defaultFullFileName)
		' The first filter is built from the current base name. With no current name it becomes
		' "*.xls*".
		dialogFile.Filter = "Excel (" & fileNameExc.Trim() & "*.xls*)|" & fileNameExc.Trim() & "*.xls*|Excel files (*.xls*)|*.xls*|All files (*.*)|*.*"
		dialogFile.FilterIndex = 0
		dialogFile.RestoreDirectory = True

		'	Request destination file
		If (dialogFile.ShowDialog() = DialogResult.OK) Then
			'	Save target file
			Save(dialogFile.OverwritePrompt, dialogFile.FileName)

		Else
			Success = False
			Message = "SaveAs cancelled"
			ExtendedMessage = "SaveAs cancelled"
		End If
	End Sub

	Public Sub Close()
		'make sure you call xlApp.Quit(), that is what releases the file only if the workbook is open

		If Not xlWorkBook Is Nothing Then
			' Close(False) discards unsaved changes, also those of a workbook never saved.
			Try
				xlWorkBook.Close(False)
			Catch ex As Exception
			Finally
				xlApp.Quit()
			End Try
		End If

		releaseObject(xlApp)
		releaseObject(xlWorkBook)
		releaseObject(xlWorkSheet)
		' Released wrappers are not used again: a later Open starts a new application.
		xlApp = Nothing
		xlWorkBook = Nothing
		xlWorkSheet = Nothing

		FullName = ""

	End Sub

	Public Sub Hide()
		_xlApp.Visible = False
	End Sub

	Public Sub Show()
		_xlApp.Visible = True
	End Sub

	Public Function WorkSheetList() As List(Of String)
		Dim list As New List(Of String)
		For Each wksht As Microsoft.Office.Interop.Excel.Worksheet In xlWorkBook.Sheets
			list.Add(wksht.Name)
		Next
		Return list
	End Function

	Public Function SheetExists(sheetName As String) As Boolean
		Dim result As Boolean = False

		For Each sht As Microsoft.Office.Interop.Excel.Worksheet In xlWorkBook.Sheets
			If sht.Name = sheetName Then
				result = True
				Exit For
			End If
		Next

		Return result
	End Function

	Public Function LastColumn() As Integer
		Dim result As Integer
		Try
			' UsedRange counts columns from the first used column, not from column A. Data only in
			' C1:E1 gives 3, not 5. Returns 0 when the used range cannot be read.
			result = _xlWorkSheet.UsedRange.Columns.Count

		Catch ex As Exception
			' Used range exception
			result = 0
			' place a break point to find out which sheet caused the error when debugging
		End Try

		Return result
	End Function

	Public Function LastRow() As Integer

		' Throws exception if sheet is empty
		Return _xlWorkSheet.UsedRange.Rows.Count
	End Function

	Public Enum SheetPosition
		First
		Before
		After
		Last
	End Enum

	Public Sub AddSheet(sheetPosition As SheetPosition, newSheetName As String, Optional targetSheetName As String = "", Optional reportStatus As Boolean = True)
		' reportStatus False suppresses only the duplicate-name report. A failure inside Add still
		' sets Success False.
		If reportStatus = True Then
			Success = True
			Message = "OK"
			ExtendedMessage = ""
		End If

		' A name that already exists is never added again. The new sheet becomes the current sheet
		' in every position.
		If SheetExists(newSheetName) = False Then
			'   create the new sheet (First - before everything, Before - before targetSheetName, After - after targetSheetName, Last - after everything)
			Select Case sheetPosition
				Case SheetPosition.First
					Try
						Dim firstSheetName As String = xlWorkBook.Worksheets(1).Name.ToString
						' The first sheet is looked up by name to anchor the Before position.
						xlWorkBook.Sheets.Add(Before:=xlWorkBook.Sheets(firstSheetName)).Name = newSheetName
						xlWorkSheet = DirectCast(xlWorkBook.Sheets(newSheetName), Microsoft.Office.Interop.Excel.Worksheet)
					Catch ex As Exception
						Success = False
						Message = "Sheet Not added"
						ExtendedMessage = "Error adding New sheet """ & newSheetName & """." & vbLf & vbLf & ex.Message
					End Try

				Case SheetPosition.Before
					'	Add prior to specified target sheet
					Try
						xlWorkBook.Sheets.Add(Before:=xlWorkBook.Sheets(targetSheetName)).Name = newSheetName
						xlWorkSheet = DirectCast(xlWorkBook.Sheets(newSheetName), Microsoft.Office.Interop.Excel.Worksheet)

					Catch ex As Exception
						'	Error adding sheet beside target
						Try
							'	Try adding sheet as last in collection
							'	A Before/After sheet name may have been deleted after workbook was opened
							Dim lastXlSheet As String = xlWorkBook.Worksheets(xlWorkBook.Sheets.Count).Name.ToString
							xlWorkBook.Sheets.Add(After:=xlWorkBook.Sheets(lastXlSheet)).Name = newSheetName
							xlWorkSheet = DirectCast(xlWorkBook.Sheets(newSheetName), Microsoft.Office.Interop.Excel.Worksheet)

						Catch ex2 As Exception
							'	Unable to add sheet
							Success = False
							Message = "Error adding New worksheet """ & newSheetName & """."
							ExtendedMessage = "Error adding New worksheet """ & newSheetName & """." & vbLf & vbLf & ex2.Message

						End Try
					End Try

				Case SheetPosition.After
					'	Add after specified target sheet
					Try
						xlWorkBook.Sheets.Add(After:=xlWorkBook.Sheets(targetSheetName)).Name = newSheetName
						xlWorkSheet = DirectCast(xlWorkBook.Sheets(newSheetName), Microsoft.Office.Interop.Excel.Worksheet)

					Catch ex As Exception
						'	Error adding sheet beside target
						Try
							'	Try adding sheet as last in collection
							'	A Before/After sheet name may have been deleted after workbook was opened
							Dim lastXlSheet As String = xlWorkBook.Worksheets(xlWorkBook.Sheets.Count).Name.ToString
							xlWorkBook.Sheets.Add(After:=xlWorkBook.Sheets(lastXlSheet)).Name = newSheetName
							xlWorkSheet = DirectCast(xlWorkBook.Sheets(newSheetName), Microsoft.Office.Interop.Excel.Worksheet)

						Catch ex2 As Exception
							'	Unable to add sheet
							Success = False
							Message = "Error adding New worksheet """ & newSheetName & """."
							ExtendedMessage = "Error adding New worksheet """ & newSheetName & """." & vbLf & vbLf & ex2.Message

						End Try
					End Try

				Case SheetPosition.Last
					Try
						' The anchor is the worksheet at the position equal to the Sheets count,
						' which is the end of the collection.
						Dim finalXlSheet As String = xlWorkBook.Worksheets(xlWorkBook.Sheets.Count).Name.ToString
						xlWorkBook.Sheets.Add(After:=xlWorkBook.Sheets(finalXlSheet)).Name = newSheetName
						xlWorkSheet = DirectCast(xlWorkBook.Sheets(newSheetName), Microsoft.Office.Interop.Excel.Worksheet)

					Catch ex As Exception
						Success = False
						Message = "Error adding New worksheet """ & newSheetName & """."
						ExtendedMessage = "Error adding New worksheet """ & newSheetName & """." & vbLf & vbLf & ex.Message
					End Try

				Case Else
					'   position was not addressed and could not be created
					Success = False
					Message = "Error adding New worksheet. Sheet position was Not specified."
					ExtendedMessage = "Error adding New worksheet. Sheet position was Not specified."

			End Select

		Else
			' sheet to add already exists - return an error - if worksheets do not match then return mismatch error
			If reportStatus = True Then
				Success = False
				Message = "Workbook sheet """ & newSheetName & """ already exists. New worksheet Is Not added."
				ExtendedMessage = "Workbook sheet """ & newSheetName & """ already exists. New worksheet Is Not added."
			End If

		End If
	End Sub

	Public Sub RenameSheet(oldSheetName As String, newSheetName As String, Optional reportStatus As Boolean = True)
		If reportStatus = True Then
			Success = True
			Message = "OK"
			ExtendedMessage = ""
		End If

		If SheetExists(oldSheetName) Then
			If Not SheetExists(newSheetName) Then
				' Renaming leaves the current sheet reference unchanged.
				xlWorkBook.Sheets(oldSheetName).Name = newSheetName

			Else
				' sheet to rename to/add already exists - return an error 
				If reportStatus = True Then
					Success = False
					Message = "Workbook sheet """ & newSheetName & """ already exists. Worksheet Is Not renamed from """ & oldSheetName & """."
					ExtendedMessage = "Workbook sheet """ & newSheetName & """ already exists. Worksheet Is Not renamed from """ & oldSheetName & """."
				End If
			End If
		Else
			If reportStatus = True Then
				Success = False
				Message = "Worksheet """ & oldSheetName & """ Not found. Worksheet Is Not renamed To """ & newSheetName & """."
				ExtendedMessage = "Worksheet """ & oldSheetName & """ Not found. Worksheet Is Not renamed To """ & newSheetName & """."
			End If
		End If
	End Sub

	Public Sub DeleteSheet(sheetName As String, Optional reportStatus As Boolean = True)
		If reportStatus = True Then
			Success = True
			Message = "OK"
			ExtendedMessage = ""
		End If

		If SheetExists(sheetName) Then
			' Alerts are off so Delete does not ask the user for confirmation.
			xlApp.DisplayAlerts = False
			xlWorkBook.Sheets(sheetName).Delete()
			xlApp.DisplayAlerts = True
		Else
			' Sheet to delete does not exist - return an error
			If reportStatus = True Then
				Success = False
				Message = "Workbook sheet """ & sheetName & """ does Not exist. Sheet Is Not deleted."
				ExtendedMessage = "Workbook sheet """ & sheetName & """ does Not exist. Sheet Is Not deleted."
			End If
		End If

	End Sub

	Public Sub ActiveSheet(sheetName As String, Optional reportStatus As Boolean = True)
		If reportStatus = True Then
			Success = True
			Message = "OK"
			ExtendedMessage = ""
		End If

		If SheetExists(sheetName) Then
			Try
				' The sheet becomes current even if activating it below fails.
				xlWorkSheet = DirectCast(xlWorkBook.Worksheets(sheetName), Microsoft.Office.Interop.Excel.Worksheet)
				'----------------------------------------------------------
				'Note:  MSDN-Microsoft^recommendations:
				'		a)	Running Office applications on a server is not recommended.
				'		b)	COM objects require a user interface as a method of input; that is, 
				'			they are designed for a one-to-one use. 
				'		c)	Office applications are designed to be single-user applications, 
				'			and they are not multithreaded. Therefore, an Office application 
				'			can only handle one request at a time.
				' '-----------------------------------------------------------------
				Try
					xlApp.Worksheets(sheetName).Activate()
				Catch e As Exception
					If reportStatus = True Then
						Success = False
						Message = "Error setting selected sheet " & sheetName & " As active sheet."
						ExtendedMessage = "Error setting selected sheet " & sheetName & " As active sheet." & vbLf & vbLf & e.Message
					End If
				End Try

			Catch ex As Exception
				If reportStatus = True Then
					Success = False
					Message = "Error selecting sheet " & sheetName & " To make active."
					ExtendedMessage = "Error selecting sheet " & sheetName & " To make active." & vbLf & vbLf & ex.Message
				End If

			End Try
		Else
			' Sheet to make active was not found - return an error
			If reportStatus = True Then
				Success = False
				Message = "Worksheet """ & sheetName & """ does Not exists. Not Set As active worksheet."
				ExtendedMessage = "Worksheet """ & sheetName & """ does Not exists. Not Set As active worksheet."
			End If
		End If
	End Sub

	Public Function ParseToDecimal(rowIdx As Integer, colIdx As Integer) As Decimal
		Dim obj As Object
		Dim result As New Decimal

		' Keep old value if result is not changed below
		obj = _xlWorkSheet.Cells(rowIdx, colIdx).Value
		Dim objDec As Decimal = 0D
		' The cell value is converted to text before parsing. An empty or non-numeric cell returns
		' 0.
		If Decimal.TryParse(obj, objDec) Then
			result = objDec
		End If

		Return result
	End Function

	Public Function ParseToInteger(rowIdx As Integer, colIdx As Integer) As Integer
		Dim obj As Object
		Dim result As Integer = 0

		' Keep old value if result is not changed below
		obj = _xlWorkSheet.Cells(rowIdx, colIdx).Value
		Dim objDec As Decimal = 0D

		' Text with a fractional part, such as "3.5", does not parse as Integer and returns 0.
		If Integer.TryParse(obj, objDec) Then
			result = CInt(objDec)
		End If

		Return result
	End Function

	Public Function ParseToDate(rowIdx As Integer, colIdx As Integer) As Date
		Dim obj As Object
		Dim result As Date = Nothing

		' Keep old value if result is not changed below
		obj = _xlWorkSheet.Cells(rowIdx, colIdx).Value
		Dim objParse As Date = Nothing

		' Date cells are round-tripped through text in the current culture. An unparsable or empty
		' cell returns the default Date value.
		If Date.TryParse(obj, objParse) Then
			result = objParse
		End If

		Return result
	End Function

	Public Sub Autofit(sheetName As String, Optional reportStatus As Boolean = True)
		If reportStatus = True Then
			Success = True
			Message = "OK"
			ExtendedMessage = ""
		End If

		If SheetExists(sheetName) Then
			' Autofit also makes the named sheet current.
			xlWorkSheet = DirectCast(xlWorkBook.Worksheets(sheetName), Microsoft.Office.Interop.Excel.Worksheet)
			Dim rng As Microsoft.Office.Interop.Excel.Range
			rng = xlWorkSheet.UsedRange

			rng.Columns.AutoFit()
			rng.Rows.AutoFit()

		Else
			If reportStatus = True Then
				Success = False
				Message = "Workbook sheet """ & sheetName & """ does Not exist. Sheet Is Not Autofit."
				ExtendedMessage = "Workbook sheet """ & sheetName & """ does Not exist. Sheet Is Not Autofit."
			End If
		End If
	End Sub

	Public Sub FreezeTopRow(sheetName As String, Optional reportStatus As Boolean = True)
		If reportStatus = True Then
			Success = True
			Message = "OK"
			ExtendedMessage = ""
		End If

		If SheetExists(sheetName) Then
			xlWorkSheet = DirectCast(xlWorkBook.Worksheets(sheetName), Microsoft.Office.Interop.Excel.Worksheet)
			' ActiveWindow acts on the active sheet, so the sheet must be activated before
			' splitting.
			xlWorkSheet.Activate()
			' Splitting below row 1 and then freezing keeps only the header row fixed.
			xlWorkSheet.Application.ActiveWindow.SplitRow = 1
			xlWorkSheet.Application.ActiveWindow.FreezePanes = True
		Else
			If reportStatus = True Then
				Success = False
				Message = "Workbook sheet """ & sheetName & """ does Not exist. Top Row is NOT Frozen."
				ExtendedMessage = "Workbook sheet """ & sheetName & """ does Not exist. Top Row is NOT Frozen."
			End If
		End If
	End Sub
	''' <summary>
	''' Releasing the Com Objects
	''' </summary>
	''' <param name="obj"></param>
	''' <remarks></remarks>
	Private Sub releaseObject(ByVal obj As Object)
		Try
			' obj is passed ByVal, so setting it to Nothing clears only this copy. The caller's
			' property keeps its reference.
			System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
			obj = Nothing
		Catch ex As Exception
			obj = Nothing
		Finally
			' Forces a collection so released runtime callable wrappers are finalized promptly.
			GC.Collect()
		End Try
	End Sub

#End Region

#Region " Public properties "


	Public Function GetColIdx(sheet As String, headerVerbiage As String, Optional exactMatch As Boolean = True,
		  Optional rowNum As Integer = 1, Optional occurrence As Integer = 1) As Integer
		Dim rtnVal As Integer = -1
		Dim occur As Integer = 0
		Dim hdr As String

		Try
			For Each sht As Microsoft.Office.Interop.Excel.Worksheet In xlWorkBook.Worksheets
				' Each sheet visited becomes the current sheet. After the call, the current sheet
				' is the matching sheet when the header was found, or otherwise the last sheet
				' visited.
				_xlWorkSheet = sht
				Dim usedRange = _xlWorkSheet.UsedRange
				Dim shtTxt As String = _xlWorkSheet.Name & vbLf & usedRange.Columns.Count.ToString & vbLf

				' Sheet names are compared case-insensitively.
				If _xlWorkSheet.Name.ToUpper = sheet.ToUpper Then

					With _xlWorkSheet
						'	Moving left, last col with data on row 1
						Dim colCnt As Integer = .Cells(rowNum, .Columns.Count).End(Microsoft.Office.Interop.Excel.XlDirection.xlToLeft).Column
						For col = 1 To colCnt

							hdr = .Cells(rowNum, col).value
							If Not hdr Is Nothing Then
								' Headers are trimmed and compared case-insensitively. Exact and
								' prefix matches share the same occurrence counter, so occurrence
								' = 2 returns the second header that matches either way.
								If hdr.ToString.Trim.ToUpper = headerVerbiage.Trim.ToUpper Then
									occur = occur + 1
									If occur = occurrence Then
										rtnVal = col
										Exit For
									End If
								Else
									If Not exactMatch Then
										' A prefix match applies only when exactMatch is False and
										' the untrimmed header is longer than headerVerbiage.
										' Example: "Date" matches "Date Created".
										If hdr.Length > headerVerbiage.Length Then
											If Left(hdr, headerVerbiage.Length).ToUpper = headerVerbiage.Trim.ToUpper Then
												occur = occur + 1
												If occur = occurrence Then
													rtnVal = col
													Exit For
												End If
											End If
										End If
									End If
								End If
							End If
						Next
					End With
					If rtnVal > 0 Then
						Exit For
					End If
				End If
			Next

		Catch ex As Exception

		End Try


		' -1 means no match. It is also returned when any exception was swallowed above.
		Return rtnVal

	End Function

	Public Function GetExcelColumn(colIdx As Integer) As String
		' 	Returns column header letter based on index value
		Dim rtnVal As String = ""

		' Converts a 1-based column index to letters; the letters before the last are those of quot.
		' Example: 28 gives mdl = 27 Mod 26 = 1 ("B") and quot = 27 / 26 truncated = 1 ("A"), so the
		' result is "AB". 26 gives "Z", 27 gives "AA" and 703 gives "AAA".
		Dim mdl As Integer = (colIdx - 1) Mod 26
		rtnVal = Chr(65 + mdl).ToString

		Dim extra As String = ""
		Dim quot As Integer = CInt(Decimal.Truncate((colIdx - 1) / 26))
		If quot > 0 Then
			extra = GetExcelColumn(quot)
		End If

		rtnVal = extra & rtnVal
		Return rtnVal

	End Function

	Public Function AllColumnValues(colIdx As Integer, Optional headerRow As Integer = 1) As List(Of String)
		Dim colVals As New List(Of String)

		Try
			If colIdx > 0 Then
				Dim lastRowIdx As Integer = xlWorkSheet.UsedRange.Rows.Count
				Dim colVal As String
				' Reads from the row after headerRow up to the UsedRange row count. Empty cells
				' become "", so 10 used rows with header row 1 give 9 entries. A colIdx of 0 or
				' less returns an empty list, and an exception returns what was collected so far.
				For i = headerRow + 1 To lastRowIdx
					colVal = xlWorkSheet.Cells(i, colIdx).value
					If colVal Is Nothing Then
						colVal = ""
					End If
					If colVal IsNot Nothing Then
						colVals.Add(colVal)
					End If
				Next
			End If

		Catch ex As Exception

		End Try

		Return colVals

	End Function

	Public Function UniqueColumnValues(colIdx As Integer, Optional headerRow As Integer = 1) As List(Of String)
		Dim uniqColVals As New List(Of String)

		Try
			If colIdx > 0 Then
				Dim lastRowIdx As Integer = xlWorkSheet.UsedRange.Rows.Count
				Dim colVal As String
				For i = headerRow + 1 To lastRowIdx
					colVal = xlWorkSheet.Cells(i, colIdx).value
					If colVal Is Nothing Then
						colVal = ""
					End If
					If colVal IsNot Nothing Then
						If uniqColVals.Count = 0 Then
							uniqColVals.Add(colVal)
						Else
							' Duplicates are removed with case-sensitive comparison, and "" is
							' kept once as a value.
							If Not uniqColVals.Contains(colVal) Then
								uniqColVals.Add(colVal)
							End If
						End If
					End If
				Next
				' 	Sort list
				If uniqColVals.Count > 1 Then
					' CompareTo sorts by the current culture's string rules, so numeric text sorts
					' as text: "10" comes before "9".
					uniqColVals.Sort(Function(x1, x2) x1.CompareTo(x2))
				End If
			End If

		Catch ex As Exception

		End Try

		Return uniqColVals

	End Function

	Public Property xlApp() As Microsoft.Office.Interop.Excel.Application
		Get
			Return _xlApp
		End Get
		Set(ByVal value As Microsoft.Office.Interop.Excel.Application)
			_xlApp = value
		End Set
	End Property

	Public Property xlWorkBook() As Microsoft.Office.Interop.Excel.Workbook
		Get
			Return _xlWorkBook
		End Get
		Set(ByVal value As Microsoft.Office.Interop.Excel.Workbook)
			_xlWorkBook = value
		End Set
	End Property

	Public Property xlWorkSheet() As Microsoft.Office.Interop.Excel.Worksheet
		Get
			Return _xlWorkSheet
		End Get
		Set(ByVal value As Microsoft.Office.Interop.Excel.Worksheet)
			_xlWorkSheet = value
		End Set
	End Property

	Public Property FullName() As String
		Get
			Return _fullName
		End Get
		Set(ByVal value As String)
			_fullName = value
		End Set
	End Property

	Public Property Success() As Boolean
		Get
			Return _success
		End Get
		Set(ByVal value As Boolean)
			_success = value
		End Set
	End Property

	Public Property Message() As String
		Get
			Return _message
		End Get
		Set(ByVal value As String)
			_message = value
		End Set
	End Property

	Public Property ExtendedMessage() As String
		Get
			Return _extendedMessage
		End Get
		Set(ByVal value As String)
			_extendedMessage = value
		End Set
	End Property

#End Region


End Class

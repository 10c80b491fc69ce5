' Shared helpers for a Windows Forms program. They build and insert DataGridView columns of
' several kinds, bind combo box cells to key/value lists, join paths with file names, split
' comma-separated records that may hold quoted fields, read and write objects as XML files, and
' append lines to a log file. The module keeps no state of its own; each method works only on the
' grid, list, string or file it is given. ParseCSVRec drives SplitString, which consumes its ByRef
' input one field per call until the input is empty. LogEntry and GetUserName both derive the user
' name from My.User.Name by taking the part after the backslash.
Option Explicit On

#Region "Imports calls"
' Provide access to XML serialization class for writing config file
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
' Needed for windows user objects
Imports Microsoft.VisualBasic.Devices
Imports System.Security.Principal
#End Region

Public Module CommonMethod
    ''' <summary>
    ''' Creates a check box column, sets it up from the arguments and inserts it at colIdx, so
    ''' existing columns at that index and after shift one place right. colIdx must lie between 0
    ''' and the current column count.
    ''' </summary>
    Public Sub InsertGridCheckboxColumn(ByVal Grid As DataGridView, ByVal colIdx As Integer, ByVal colName As String, ByVal colDataName As String, ByVal colReadOnly As Boolean, ByVal colVisible As Boolean, ByVal colMinWidth As Integer, ByVal fillMode As String,
                Optional ByVal toolTip As String = "", Optional ByVal sortCol As Boolean = True)
        Dim NewCol As New DataGridViewCheckBoxColumn

        NewCol.Name = colName
        NewCol.DataPropertyName = colDataName
        NewCol.ReadOnly = colReadOnly
        NewCol.HeaderCell.Style.Alignment = DataGridViewContentAlignment.TopCenter
        ' UCase makes the test case-insensitive, so "fill" and "Fill" both match. Any other value,
        ' including an empty string, gives AllCells sizing.
        If UCase(fillMode) = "FILL" Then
            NewCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Else
            NewCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        End If
        NewCol.Visible = colVisible
        NewCol.MinimumWidth = colMinWidth
        ' The tooltip is set only when text is given, so an empty argument leaves the column's
        ' default tooltip in place.
        If Not String.IsNullOrEmpty(toolTip) Then
            NewCol.ToolTipText = toolTip
        End If
        If sortCol Then
            NewCol.SortMode = DataGridViewColumnSortMode.Automatic
        Else
            NewCol.SortMode = DataGridViewColumnSortMode.NotSortable
        End If

        Grid.Columns.Insert(colIdx, NewCol)
    End Sub

    ''' <summary>
    ''' Same steps as InsertGridCheckboxColumn for a text column, plus an optional alignment that
    ''' applies to both the header and the cells.
    ''' </summary>
    Public Sub InsertGridTextColumn(ByVal Grid As DataGridView, ByVal colIdx As Integer, ByVal colName As String, ByVal colDataName As String, ByVal colReadOnly As Boolean, ByVal colVisible As Boolean, ByVal colMinWidth As Integer, ByVal fillMode As String,
            Optional ByVal toolTip As String = "", Optional ByVal sortCol As Boolean = True, Optional ByVal align As String = "")
        Dim NewCol As New DataGridViewTextBoxColumn()

        NewCol.Name = colName
        NewCol.DataPropertyName = colDataName
        NewCol.ReadOnly = colReadOnly
        If UCase(fillMode) = "FILL" Then
            NewCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Else
            NewCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        End If
        NewCol.Visible = colVisible
        NewCol.MinimumWidth = colMinWidth

        If Not String.IsNullOrEmpty(toolTip) Then
            NewCol.ToolTipText = toolTip
        End If

        ' Trim and ToUpper let " right " match "RIGHT". A value that is not LEFT, CENTER or RIGHT,
        ' including the default "", leaves both alignments at their defaults.
        If align.Trim().ToUpper() = "LEFT" Then
            NewCol.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
            NewCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        ElseIf align.Trim().ToUpper() = "CENTER" Then
            NewCol.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            NewCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        ElseIf align.Trim().ToUpper() = "RIGHT" Then
            NewCol.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            NewCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If

        If sortCol Then
            NewCol.SortMode = DataGridViewColumnSortMode.Automatic
        Else
            NewCol.SortMode = DataGridViewColumnSortMode.NotSortable
        End If
        Grid.Columns.Insert(colIdx, NewCol)
    End Sub

    ''' <summary>
    ''' Same steps as InsertGridCheckboxColumn for a combo box column. The column gets no items
    ''' here; SetupComboboxCell binds a list to each cell.
    ''' </summary>
    Public Sub InsertGridComboBoxColumn(ByVal Grid As DataGridView, ByVal colIdx As Integer, ByVal colName As String, ByVal colDataName As String, ByVal colReadOnly As Boolean, ByVal colVisible As Boolean, ByVal colMinWidth As Integer, ByVal fillMode As String,
            Optional ByVal toolTip As String = "", Optional ByVal sortCol As Boolean = True)
        Dim NewCol As New DataGridViewComboBoxColumn

        NewCol.Name = colName
        NewCol.DataPropertyName = colDataName
        NewCol.ReadOnly = colReadOnly
        If UCase(fillMode) = "FILL" Then
            NewCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Else
            NewCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        End If
        NewCol.Visible = colVisible
        NewCol.MinimumWidth = colMinWidth
        If Not String.IsNullOrEmpty(toolTip) Then
            NewCol.ToolTipText = toolTip
        End If
        If sortCol Then
            NewCol.SortMode = DataGridViewColumnSortMode.Automatic
        Else
            NewCol.SortMode = DataGridViewColumnSortMode.NotSortable
        End If
        Grid.Columns.Insert(colIdx, NewCol)
    End Sub

    ''' <summary>
    ''' CType throws an InvalidCastException when CellObj is not a combo box cell. Each list entry's
    ''' Key is stored as the cell value and its Value is shown to the user.
    ''' </summary>
    Public Function SetupComboboxCell(ByVal CellObj As Object, ByVal KVPList As List(Of KeyValuePair(Of String, String)), ByVal DefaultID As String) As DataGridViewComboBoxCell
        ' Sets the values for a combobox cell
        Dim TmpCell As DataGridViewComboBoxCell

        TmpCell = CType(CellObj, DataGridViewComboBoxCell)
        TmpCell.DataSource = KVPList
        TmpCell.ValueMember = "Key"
        TmpCell.DisplayMember = "Value"
        ' With an empty DefaultID the cell keeps whatever value it already holds.
        If Not String.IsNullOrEmpty(DefaultID) Then
            TmpCell.Value = DefaultID
        End If
        Return TmpCell
    End Function

    ''' <summary>
    ''' Same steps as the other insert methods, for a CommonClass.CalendarColumn.
    ''' </summary>
    Public Sub InsertGridCalendarColumn(ByVal Grid As DataGridView, ByVal colIdx As Integer, ByVal colName As String, ByVal colDataName As String, ByVal colReadOnly As Boolean, ByVal colVisible As Boolean, ByVal colMinWidth As Integer, ByVal fillMode As String,
            Optional ByVal toolTip As String = "", Optional ByVal sortCol As Boolean = True)
        Dim NewCol As New CommonClass.CalendarColumn

        NewCol.Name = colName
        NewCol.DataPropertyName = colDataName
        NewCol.ReadOnly = colReadOnly
        If UCase(fillMode) = "FILL" Then
            NewCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Else
            NewCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        End If
        NewCol.Visible = colVisible
        NewCol.MinimumWidth = colMinWidth
        If Not String.IsNullOrEmpty(toolTip) Then
            NewCol.ToolTipText = toolTip
        End If
        If sortCol Then
            NewCol.SortMode = DataGridViewColumnSortMode.Automatic
        Else
            NewCol.SortMode = DataGridViewColumnSortMode.NotSortable
        End If
        Grid.Columns.Insert(colIdx, NewCol)
    End Sub

    ''' <summary>
    ''' Unlike the Insert methods, this one changes a column that already exists at colNum instead
    ''' of adding one.
    ''' </summary>
    Public Sub AddGridColumn_OLD(ByVal Grid As DataGridView, ByVal colNum As Integer, ByVal colName As String, ByVal colDataName As String, ByVal colReadOnly As Boolean, ByVal colVisible As Boolean, ByVal colMinWidth As Integer, ByVal fillMode As String,
    Optional ByVal toolTip As String = "", Optional ByVal sortCol As Boolean = True)
        Grid.Columns(colNum).Name = colName
        Grid.Columns(colNum).DataPropertyName = colDataName
        Grid.Columns(colNum).ReadOnly = colReadOnly
        ' This setting applies to the whole grid, not just the column, and is applied on every
        ' call.
        Grid.AllowUserToDeleteRows = True
        If UCase(fillMode) = "FILL" Then
            Grid.Columns(colNum).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Else
            Grid.Columns(colNum).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        End If
        Grid.Columns(colNum).Visible = colVisible
        Grid.Columns(colNum).MinimumWidth = colMinWidth
        If Not String.IsNullOrEmpty(toolTip) Then
            Grid.Columns(colNum).ToolTipText = toolTip
        End If
        If sortCol Then
            Grid.Columns(colNum).SortMode = DataGridViewColumnSortMode.Automatic
        Else
            Grid.Columns(colNum).SortMode = DataGridViewColumnSortMode.NotSortable
        End If
    End Sub

    ''' <summary>
    ''' Joins a path and a file name, adding the delimiter only when the path does not already end
    ''' with it. For example, ("C:\data ", "log.txt") gives "C:\data\log.txt", while "C:\data\"
    ''' gives the same result with no doubled backslash.
    ''' </summary>
    Function BuildFullFilename(ByVal filePath As String, ByVal fileName As String, Optional delimiter As String = "\")
        Dim fullFilename As String

        fullFilename = Trim(filePath)

        If fullFilename.Length > 0 Then
            If fullFilename.Substring(fullFilename.Length - 1) <> delimiter Then
                fullFilename += (delimiter + Trim(fileName))
            Else
                fullFilename += Trim(fileName)
            End If
        Else    ' No path to the file
            ' An empty or blank path returns just the trimmed file name.
            fullFilename = Trim(fileName)
        End If

        Return fullFilename
    End Function

    ''' <summary>
    ''' Negative lengths are clamped to 0 before the item is stored.
    ''' </summary>
    Public Sub AddListItem(ByVal SettingsList As List(Of CommonClass.ConfigItem), ByVal cfgName As String, ByVal cfgDescription As String, ByVal cfgDataType As String, Optional ByVal cfgDataMinLength As Integer = 0, Optional ByVal cfgDataMaxLength As Integer = 0)
        ' Add an item to the configuration settings
        If cfgDataMinLength < 0 Then
            cfgDataMinLength = 0
        End If

        If cfgDataMaxLength < 0 Then
            cfgDataMaxLength = 0
        End If

        Dim TmpItem As New CommonClass.ConfigItem
        TmpItem.ConfigName = cfgName
        TmpItem.ConfigDescription = cfgDescription
        TmpItem.ConfigDataType = cfgDataType
        TmpItem.ConfigDataMinLength = cfgDataMinLength
        TmpItem.ConfigDataMaxLength = cfgDataMaxLength
        SettingsList.Add(TmpItem)
    End Sub


    ''' <summary>
    ''' Same join as BuildFullFilename, with a fixed backslash and no separate branch for an empty
    ''' path.
    ''' </summary>
    Function BuildPathAndFileName(ByVal Path As String, ByVal File As String)
        Dim tmpPath As String = Trim(Path)

        If tmpPath.Substring(tmpPath.Length - 1) <> "\" Then
            tmpPath += ("\" + Trim(File))
        Else
            tmpPath += Trim(File)
        End If
        Return tmpPath
    End Function

    Public Function GetUserName(Optional ByVal fullName As Boolean = False) As String
        If fullName Then
            Return My.User.Name
        Else
            If TypeOf My.User.CurrentPrincipal Is WindowsPrincipal Then
                Dim parts() As String = Split(My.User.Name, "\")
                Return parts(1)

            Else
                Return My.User.Name
            End If
        End If
    End Function

    ''' <summary>
    ''' For example, a,"b,c",d gives the list a / b,c / d, and a,,b gives a / (empty) / b. An empty
    ''' record gives an empty list. A trailing comma adds no empty last field, because the remainder
    ''' is already empty when the loop checks it.
    ''' </summary>
    Public Function ParseCSVRec(ByVal msetuprec As String) As List(Of String)
        ' Take a CSV record (string) and return a List of string values (fields)
        ' The values are separated by a comma. 
        ' Can include double quotes around a value that could contain the delimiter itself (comma).  The double quotes are dropped.
        Dim ValuesList As New List(Of String)
        Dim singleValue As String = ""
        Dim splitRec As String = msetuprec
        Dim isSplitByEquals As Boolean = False

        ' SplitString empties splitRec by reference once it reaches the last field. msetuprec is
        ' cleared only so that this loop ends.
        While (msetuprec.Length > 0)
            If isSplitByEquals Then
                singleValue = SplitString(splitRec, "=", """", "~")
                isSplitByEquals = False
            Else
                singleValue = SplitString(splitRec, ",", """", "~")
            End If
            ValuesList.Add(singleValue)
            If splitRec.Length <= 0 Then
                msetuprec = ""
            End If
        End While
        Return ValuesList
    End Function

    ''' <summary>
    ''' Returns the next field and cuts it, along with its delimiter, from fullString in place.
    ''' </summary>
    Public Function SplitString(ByRef fullString As String, Optional ByVal primaryDelim As String = ",", Optional ByVal secondaryDelim As String = """", Optional ByVal replaceDelim As String = "~") As String
        ' Function to break up a string based possibly on an embedded delimiter that gets ignored
        Dim RetStr As String = ""
        Dim tmpStr As String
        Dim embeddedIdx As Integer

        ' With no delimiter left, the whole rest is the last field, without the double quotes around
        ' it, and fullString is emptied, which ends the caller's loop.
        If (fullString.IndexOf(primaryDelim) < 0) Then
            RetStr = fullString
            If RetStr.Length > 1 AndAlso RetStr.StartsWith(secondaryDelim) AndAlso RetStr.EndsWith(secondaryDelim) Then RetStr = RetStr.Substring(1, RetStr.Length - 2)
            fullString = ""
        Else
            ' A leading quote marks a quoted field. Its delimiters are swapped for replaceDelim so
            ' that the split below does not break the field apart, and are swapped back
            ' afterwards.
            If fullString.IndexOf(secondaryDelim) = 0 Then
                fullString = fullString.Substring(1)
                embeddedIdx = fullString.IndexOf(secondaryDelim)
                ' Trace for "b,c",d: once the leading quote is dropped the text is b,c",d and
                ' embeddedIdx is 3. The comma at 1 becomes ~, which gives b~c",d. No comma remains
                ' before index 3, so the loop stops, and removing the quote gives b~c,d.
                While (fullString.IndexOf(primaryDelim, 0, embeddedIdx) >= 0)
                    ' Start 1 and count 1 replace only the first delimiter on each pass.
                    fullString = Replace(fullString, (primaryDelim), replaceDelim, 1, 1)
                End While
                fullString = fullString.Remove(fullString.IndexOf(secondaryDelim), 1)
            End If

            tmpStr = fullString
            RetStr = tmpStr.Split({primaryDelim}, StringSplitOptions.None)(0)
            If RetStr.IndexOf(replaceDelim) >= 0 Then
                RetStr = Replace(RetStr, replaceDelim, primaryDelim)
            End If
            ' The +1 also skips the delimiter after the field. In the trace, b~c,d leaves d for
            ' the next call.
            If fullString.Length > RetStr.Length Then
                fullString = fullString.Substring(RetStr.Length + 1)
            Else
                fullString = ""
            End If
        End If
        Return RetStr
    End Function

    ''' <summary>
    ''' The element is created by doc but not attached to it; the caller must append it. InnerText
    ''' escapes any markup characters in tagVal.
    ''' </summary>
    Public Function MakeSimpleElem(ByVal doc As Xml.XmlDocument, ByVal tagName As String, ByVal tagVal As String) As Xml.XmlElement
        ' Creates the xml document object for the tag called tagName and assigns it the value tagVal.
        Dim tmpElem As Xml.XmlElement = doc.CreateElement(tagName)
        tmpElem.InnerText = tagVal
        Return tmpElem
    End Function

    ''' <summary>
    ''' Writes obj to the file as indented XML, creating or overwriting it. CloseOutput makes Close
    ''' also close the underlying file stream.
    ''' </summary>
    Public Sub Serialize(Of T)(ByVal obj As T, ByVal sConfigFilePath As String)
        Dim xmlserial As XmlSerializer = New XmlSerializer(GetType(T))
        Dim xmlsettings As XmlWriterSettings = New XmlWriterSettings()
        xmlsettings.Indent = True
        xmlsettings.CloseOutput = True
        Dim xmlWriter As XmlWriter = XmlWriter.Create(sConfigFilePath, xmlsettings)
        xmlserial.Serialize(xmlWriter, obj)
        xmlWriter.Flush()
        xmlWriter.Close()
    End Sub

    ''' <summary>
    ''' Returns the object read from the file, or Nothing (the default of T) when the root element
    ''' does not match what T expects.
    ''' </summary>
    Public Function Deserialize(Of T)(ByVal filePath As String) As T
        Dim xmlserial As XmlSerializer = New XmlSerializer(GetType(T))
        ' The file is only read, and Using closes it also when the content throws.
        Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
            Dim tr As New Xml.XmlTextReader(fs)
            ' With no resolver, DTDs and external entities named in the file are not fetched.
            tr.XmlResolver = Nothing

            If xmlserial.CanDeserialize(tr) Then
                Dim tmpReadObj As Object = CType(xmlserial.Deserialize(tr), T)
                tr.Close()
                Return tmpReadObj
            End If
            tr.Close()
            Return Nothing
        End Using
    End Function

    ''' <summary>
    ''' Appends one line of the form date|version|user|message to the log file, creating the file if
    ''' it does not exist.
    ''' </summary>
    Public Sub LogEntry(ByVal logFilename As String, ByVal logMessage As String, Optional ByVal errorLog As Boolean = False)
        ' The check must come before File.Open, because FileMode.Append creates the file. The
        ' result decides whether a start header is written first.
        Dim tmpLogFileFound As Boolean = File.Exists(logFilename)

        ' Store the date/time and version of this product for the log file to make it easier to debug if needed.
        ' Add the user name that is running this process for logged activity
        Dim parts() As String = Split(My.User.Name, "\")
        Dim tmpUser As String = parts(1)

        logMessage = "|" + My.Application.Info.Version.ToString + "|" + tmpUser + "|" + logMessage   ' User name to identify who ran the app.

        ' Now write to the log file.
        Using logWriter As New System.IO.StreamWriter(File.Open(logFilename, FileMode.Append))
            ' Only a new file gets the start header, and the wording depends on errorLog.
            If Not tmpLogFileFound Then
                If errorLog Then
                    logWriter.WriteLine(CStr(DateTime.Now) + " -- Start Error Log for " + DateTime.Now.ToString("MM/dd/yyyy") + " --")
                Else
                    logWriter.WriteLine(CStr(DateTime.Now) + " -- Start Log for " + DateTime.Now.ToString("MM/dd/yyyy") + " --")
                End If
            End If
            logWriter.WriteLine(CStr(DateTime.Now) + logMessage)
            logWriter.Close()
        End Using
    End Sub
End Module

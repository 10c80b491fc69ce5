''' <summary>A DataGridView column whose cells show a date and are edited with a date picker.</summary>
Public Class CalendarColumn
    Inherits DataGridViewColumn

#Region "Constructor"
    ''' <summary>
    ''' The base constructor takes the cell template, so each cell this column creates for a new row
    ''' is a clone of a CalendarCell.
    ''' </summary>
    Public Sub New()
        MyBase.New(New CalendarCell())
    End Sub
#End Region

#Region "Properties"
    ''' <summary>The cell template must stay a CalendarCell.</summary>
    Public Overrides Property CellTemplate As DataGridViewCell
        Get
            Return MyBase.CellTemplate
        End Get
        Set(value As DataGridViewCell)
            ' Nothing is let through to the base, but any other cell type is refused, so the
            ' column's cells are always edited with CalendarEditingControl.
            If value IsNot Nothing AndAlso Not TypeOf value Is CalendarCell Then
                Throw New InvalidCastException("The cell template must be a CalendarCell.")
            End If
            MyBase.CellTemplate = value
        End Set
    End Property
#End Region

End Class

''' <summary>A text-box cell that holds a date (short date format) and is edited with <see cref="CalendarEditingControl"/>.</summary>
Public Class CalendarCell
    Inherits DataGridViewTextBoxCell

#Region "Constructor"
    Public Sub New()
        ' The "d" standard format shows the short date only, the same form the editing control
        ' reports through ToShortDateString, so a committed edit displays as it was edited.
        Me.Style.Format = "d"
    End Sub
#End Region

#Region "Overrides"
    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As DataGridViewCellStyle)
        ' The base call prepares the grid's editing control first; only after it does the code
        ' below set the picker's date from this cell.
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)

        ' The picker starts at the cell's date; an empty cell starts at the default (today).
        Dim ctl As CalendarEditingControl = CType(DataGridView.EditingControl, CalendarEditingControl)
        ' DBNull is what a data-bound cell holds for a null column, and casting it to Date would
        ' throw, so both it and Nothing take the default.
        If Me.Value Is Nothing OrElse IsDBNull(Me.Value) Then
            ctl.Value = CType(Me.DefaultNewRowValue, Date)
        Else
            ' Assumes the stored value is a Date or converts to one; ValueType below tells the
            ' grid to store Date values.
            ctl.Value = CType(Me.Value, Date)
        End If
    End Sub

    Public Overrides ReadOnly Property EditType As Type
        Get
            ' The grid creates the editing control from this type and may reuse it for later
            ' edits, which is why InitializeEditingControl sets the picker's value on every edit.
            Return GetType(CalendarEditingControl)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueType As Type
        Get
            ' Edited text is parsed into a Date before it is stored in the cell.
            Return GetType(Date)
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultNewRowValue As Object
        Get
            ' Read anew each time, so an empty cell opens at the current date and time, including
            ' the time of day.
            Return Date.Now
        End Get
    End Property
#End Region

End Class

''' <summary>The date picker a <see cref="CalendarCell"/> is edited with.</summary>
Public Class CalendarEditingControl
    Inherits DateTimePicker
    Implements IDataGridViewEditingControl

    ''' <summary>
    ''' Set by the grid through EditingControlDataGridView; until then it is Nothing and
    ''' OnValueChanged only records the change locally.
    ''' </summary>
    Private dataGridViewControl As DataGridView
    ''' <summary>
    ''' Read and reset by the grid through EditingControlValueChanged to know whether the edit must
    ''' be pushed to the cell.
    ''' </summary>
    Private valueIsChanged As Boolean = False
    Private rowIndexNum As Integer

#Region "Constructor"
    Public Sub New()
        ' Short format shows the date alone, matching the cell's "d" format.
        Me.Format = DateTimePickerFormat.Short
    End Sub
#End Region

#Region "IDataGridViewEditingControl"
    Public Property EditingControlFormattedValue As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            ' Uses the current culture's short date; the grid parses this text back into a Date
            ' for the cell.
            Return Me.Value.ToShortDateString()
        End Get
        Set(value As Object)
            ' Values that are not strings are ignored; Date.Parse uses the current culture and
            ' throws on text it cannot read, such as an empty string.
            If TypeOf value Is String Then
                Me.Value = Date.Parse(CStr(value))
            End If
        End Set
    End Property

    Public Function GetEditingControlFormattedValue(ByVal context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
        ' The context is ignored: the picker always holds a date, so the text is the same whatever
        ' the grid is doing.
        Return Me.Value.ToShortDateString()
    End Function

    Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        ' Only the font and the drop-down calendar's colours follow the cell style; the picker's
        ' own box keeps its colours.
        Me.Font = dataGridViewCellStyle.Font
        Me.CalendarForeColor = dataGridViewCellStyle.ForeColor
        Me.CalendarMonthBackground = dataGridViewCellStyle.BackColor
    End Sub

    Public Property EditingControlRowIndex As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex
        Get
            Return rowIndexNum
        End Get
        Set(value As Integer)
            rowIndexNum = value
        End Set
    End Property

    ''' <summary>The picker keeps the keys it navigates with; the grid gets the rest.</summary>
    Public Function EditingControlWantsInputKey(ByVal key As Keys, ByVal dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey
        ' Masking with Keys.KeyCode drops Shift, Ctrl and Alt, so Shift+Left is kept by the picker
        ' just like Left.
        Select Case key And Keys.KeyCode
            Case Keys.Left, Keys.Up, Keys.Down, Keys.Right, Keys.Home, Keys.End, Keys.PageDown, Keys.PageUp
                Return True
            Case Else
                ' Any other key stays with the picker only when the grid does not claim it, so the
                ' grid keeps the keys it uses to move between cells.
                Return Not dataGridViewWantsInputKey
        End Select
    End Function

    Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
        ' Nothing to prepare.
    End Sub

    Public ReadOnly Property RepositionEditingControlOnValueChange As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            ' The picker keeps its size and place when the date changes.
            Return False
        End Get
    End Property

    Public Property EditingControlDataGridView As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView
        Get
            Return dataGridViewControl
        End Get
        Set(value As DataGridView)
            dataGridViewControl = value
        End Set
    End Property

    Public Property EditingControlValueChanged As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return valueIsChanged
        End Get
        Set(value As Boolean)
            valueIsChanged = value
        End Set
    End Property

    Public ReadOnly Property EditingPanelCursor As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
        Get
            ' The picker's own cursor is also shown over the editing panel around it.
            Return MyBase.Cursor
        End Get
    End Property
#End Region

#Region "Overrides"
    ''' <summary>Tells the grid the cell changed, so it commits the new date.</summary>
    Protected Overrides Sub OnValueChanged(ByVal eventargs As EventArgs)
        ' Set before the grid is told, so the grid already sees the change flag when it handles
        ' the dirty notice.
        valueIsChanged = True
        If dataGridViewControl IsNot Nothing Then
            dataGridViewControl.NotifyCurrentCellDirty(True)
        End If
        ' The base raises ValueChanged only after the grid has been notified.
        MyBase.OnValueChanged(eventargs)
    End Sub
#End Region

End Class

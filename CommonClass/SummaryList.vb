''' <summary>
''' The rows of a run's summary. The program binds <see cref="ItemList"/> to a DataGridView: the grid's columns
''' are the row's public properties in declaration order, the message last (the grid fills the rest of its width
''' with it), and the column names become the header row of the summary spreadsheet.
''' </summary>
Public Class SummaryList

#Region "Properties"
    Public Property ItemList As New List(Of SummaryItem)
#End Region

#Region "Methods"
    ''' <summary>Appends one row. A date of Nothing leaves the row's date cell blank.</summary>
    Public Sub Add(ByVal entityName As String, ByVal storeId As String, ByVal process As String, ByVal processDate As Date?, ByVal message As String)
        ItemList.Add(New SummaryItem With {
            .Entity = entityName,
            .StoreID = storeId,
            .Process = process,
            .ProcessDate = processDate,
            .Message = message})
    End Sub
#End Region

End Class

''' <summary>One row of a <see cref="SummaryList"/>. Keep Message the last property: it is the grid's last column.</summary>
Public Class SummaryItem

#Region "Properties"
    Public Property Entity As String
    Public Property StoreID As String
    Public Property Process As String
    Public Property ProcessDate As Date?
    Public Property Message As String
#End Region

End Class

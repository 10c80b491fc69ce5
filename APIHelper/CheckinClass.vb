''' <summary>The answers of the licence web service (see <see cref="CheckinModule"/>).</summary>
Public Class CheckinClass

#Region "Class ZALROVIOLoginResponse"
    ''' <summary>
    ''' The answer to a product login. Code 0 is the only success (then CustomerId and MaxDatabaseLicense have
    ''' values); 601 = invalid user name or password; 801 = licence expired; any other code is a failure whose
    ''' Message says why (a failure to reach the service included).
    ''' </summary>
    Public Class ZALROVIOLoginResponse
        Public Property Code As Integer
        Public Property Message As String
        Public Property IsDemo As Boolean
        Public Property KillDate As Date?
        Public Property CountRemaining As Integer?
        Public Property CustomerId As Integer?
        ''' <summary>The maximum number of stores the licence allows.</summary>
        Public Property MaxDatabaseLicense As Integer?
        Public Property ReleaseNotesURL As String
    End Class
#End Region

#Region "Class AssignedEntity"
    ''' <summary>A store the customer's licence covers.</summary>
    Public Class AssignedEntity
        Public Property EntityName As String
        ''' <summary>The Treez store ID as text.</summary>
        Public Property Entity As String
        Public Property StoreID As Long
    End Class
#End Region

End Class

''' <summary>JSON shapes of the web service that are not Treez data.</summary>
Public Class JsonDataStructure

    ''' <summary>The body of a non-success answer: {"error": "..."}.</summary>
    Public Class ServiceError
        Public Property [error] As String
    End Class

End Class

Option Explicit On
Option Infer On

Partial Public Class QBSDKHelper

#Region "Company, host, preferences"
    ''' <summary>
    ''' GetCompany fills it; after an error answer CompanyName stays Nothing and DataExtRetList
    ''' stays empty.
    ''' </summary>
    Public Class Company
        Public Property CompanyName As String
        Public Property DataExtRetList As New List(Of QBDataExt)
    End Class

    ''' <summary>A custom field (DataExtRet) of the company.</summary>
    Public Class QBDataExt
        Public Property OwnerID As String
        Public Property DataExtName As String
        Public Property DataExtValue As String
    End Class

    Public Class CompanyQuery
        ''' <summary>
        ''' CompanyQueryRq with the public custom fields (OwnerID 0). Without a session it throws;
        ''' when QuickBooks answers with an error the result is an empty Company.
        ''' </summary>
        Public Function GetCompany(conn As QBConnection, ByRef response As QBResponse) As Company
            ' Created up front so every answer, an error included, gives back a Company rather
            ' than Nothing.
            Dim company As New Company
            Dim rs As XElement = Send(conn, New XElement("CompanyQueryRq", New XElement("OwnerID", "0")), response)
            ' The answer element is read before its status is checked; the check on the next line
            ' decides whether its contents are used.
            Dim ret As XElement = rs.Element("CompanyRet")
            ' Both a valid answer and a present CompanyRet are needed; a valid answer without
            ' CompanyRet also gives the empty Company.
            If response.isValidResponse AndAlso ret IsNot Nothing Then
                company.CompanyName = ReadText(ret, "CompanyName")
                ' Each DataExtRet becomes one entry, in the order QuickBooks sent them; a company
                ' without custom fields gives an empty list.
                For Each ext As XElement In ret.Elements("DataExtRet")
                    company.DataExtRetList.Add(New QBDataExt With {.OwnerID = ReadText(ext, "OwnerID"),
                                                                   .DataExtName = ReadText(ext, "DataExtName"),
                                                                   .DataExtValue = ReadText(ext, "DataExtValue")})
                Next
            End If
            Return company
        End Function
    End Class

    Public Class Host
        Public Property ProductName As String
    End Class

    Public Class HostQuery
        ''' <summary>HostQueryRq; an empty Host when QuickBooks answers with an error.</summary>
        Public Function GetHostQuery(conn As QBConnection, ByRef response As QBResponse) As Host
            Dim host As New Host
            Dim rs As XElement = Send(conn, New XElement("HostQueryRq"), response)
            Dim ret As XElement = rs.Element("HostRet")
            ' Same guard as GetCompany: ProductName stays Nothing unless the answer is valid and
            ' holds a HostRet.
            If response.isValidResponse AndAlso ret IsNot Nothing Then host.ProductName = ReadText(ret, "ProductName")
            Return host
        End Function
    End Class

    Public Class Preferences
        Public Property AccountingPreferences As New AccountingPreferences
    End Class

    Public Class AccountingPreferences
        ''' <summary>Nothing when the company file has no closing date.</summary>
        Public Property ClosingDate As Date?
    End Class

    Public Class PreferencesQuery
        ''' <summary>PreferencesQueryRq; empty preferences when QuickBooks answers with an error.</summary>
        Public Function GetPreferences(conn As QBConnection, ByRef response As QBResponse) As Preferences
            ' AccountingPreferences is created with the Preferences, so callers can read
            ' ClosingDate without a null check even after an error.
            Dim preferences As New Preferences
            Dim rs As XElement = Send(conn, New XElement("PreferencesQueryRq"), response)
            ' The null-conditional ?. turns a missing PreferencesRet into Nothing instead of an
            ' exception, so a missing level at either depth ends in empty preferences.
            Dim accounting As XElement = rs.Element("PreferencesRet")?.Element("AccountingPreferences")
            If response.isValidResponse AndAlso accounting IsNot Nothing Then
                preferences.AccountingPreferences.ClosingDate = ReadDate(accounting, "ClosingDate")
            End If
            Return preferences
        End Function
    End Class
#End Region

End Class

' STAND-IN, not QuickBooks: CompanyQueryRq, HostQueryRq and PreferencesQueryRq.

Partial Public Class RequestProcessor

#Region " Company, host, preferences "

    ''' <summary>CompanyRet: CompanyName, and a DataExtRet for each data extension of an OwnerID the request names.</summary>
    Private Sub QueryCompany(file As CompanyFile, rq As XElement, rs As XElement)
        Dim owners = rq.Elements("OwnerID").Select(Function(e) e.Value.Trim()).ToList()
        Dim ret As New XElement("CompanyRet",
                                New XElement("IsSampleCompany", "false"),
                                New XElement("CompanyName", Text(file.Company, "CompanyName")))
        For Each ext In file.Company.Elements("DataExt")
            If owners.Contains(CStr(ext.Attribute("OwnerID")), StringComparer.OrdinalIgnoreCase) Then
                ret.Add(New XElement("DataExtRet",
                                     New XElement("OwnerID", CStr(ext.Attribute("OwnerID"))),
                                     New XElement("DataExtName", CStr(ext.Attribute("Name"))),
                                     New XElement("DataExtType", If(CStr(ext.Attribute("Type")), "STR255TYPE")),
                                     New XElement("DataExtValue", ext.Value)))
            End If
        Next
        rs.Add(ret)
    End Sub

    ''' <summary>HostRet: the product this stand-in poses as, and the qbXML versions it reads.</summary>
    Private Shared Sub QueryHost(rs As XElement)
        ' Every value here is fixed in this stub, whereas QuickBooks reports the running product,
        ' its version and the open file's actual mode.
        Dim ret As New XElement("HostRet",
                                New XElement("ProductName", "QuickBooks Desktop Pro 2024 (stand-in)"),
                                New XElement("MajorVersion", "34"),
                                New XElement("MinorVersion", "0"),
                                New XElement("Country", "US"))
        For Each version In {"1.0", "1.1", "2.0", "2.1", "3.0", "4.0", "4.1", "5.0", "6.0", "7.0", "8.0", "9.0", "10.0", "11.0", "12.0", "13.0"}
            ret.Add(New XElement("SupportedQBXMLVersion", version))
        Next
        ret.Add(New XElement("IsAutomaticLogin", "false"), New XElement("QBFileMode", "SingleUser"))
        rs.Add(ret)
    End Sub

    ''' <summary>PreferencesRet/AccountingPreferences, with the closing date when the company file has one.</summary>
    Private Shared Sub QueryPreferences(file As CompanyFile, rs As XElement)
        ' These flags are fixed in this stub, whereas QuickBooks returns the company's own
        ' accounting settings; only ClosingDate is read from the file.
        Dim accounting As New XElement("AccountingPreferences",
                                       New XElement("IsUsingAccountNumbers", "true"),
                                       New XElement("IsRequiringAccounts", "true"),
                                       New XElement("IsUsingClassTracking", "true"),
                                       New XElement("IsUsingAuditTrail", "true"),
                                       New XElement("IsAssigningJournalEntryNumbers", "false"))
        Dim closingDate = Text(file.Company, "ClosingDate")
        If Not String.IsNullOrEmpty(closingDate) Then accounting.Add(New XElement("ClosingDate", closingDate))
        rs.Add(New XElement("PreferencesRet", accounting))
    End Sub

#End Region

End Class

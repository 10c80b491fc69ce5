' STAND-IN, not QuickBooks: list queries, VendorAddRq and the list elements' qbXML Ret form.

Partial Public Class RequestProcessor

    Private Shared ReadOnly ActiveStatuses As String() = {"ActiveOnly", "InactiveOnly", "All"}
    Private Shared ReadOnly AccountTypes As String() = {"AccountsPayable", "AccountsReceivable", "Bank", "CostOfGoodsSold",
        "CreditCard", "Equity", "Expense", "FixedAsset", "Income", "LongTermLiability", "NonPosting", "OtherAsset",
        "OtherCurrentAsset", "OtherCurrentLiability", "OtherExpense", "OtherIncome"}

#Region " List queries "

    ''' <summary>
    ''' Answers a list query (ListQuery of qbXML): ListID* or FullName* (each must exist: any missing gives status
    ''' 500 with the ones found), else the list filter: ActiveStatus (default ActiveOnly), From/ToModifiedDate,
    ''' AccountType (accounts), MaxReturned. Other filters are ignored.
    ''' </summary>
    Private Sub QueryList(file As CompanyFile, rq As XElement, rs As XElement, kinds As String())
        Dim ids = rq.Elements("ListID").Select(Function(e) e.Value.Trim()).ToList()
        Dim names = rq.Elements("FullName").Select(Function(e) e.Value.Trim()).ToList()
        If ids.Count > 0 OrElse names.Count > 0 Then
            Dim missing As New List(Of String)
            For Each id In ids
                Dim el = file.FindByListID(kinds, id)
                If el Is Nothing Then missing.Add(id) Else rs.Add(ListRet(file, el))
            Next
            For Each name In names
                Dim el = file.FindByFullName(kinds, name)
                If el Is Nothing Then missing.Add(name) Else rs.Add(ListRet(file, el))
            Next
            If missing.Count > 0 Then
                SetStatus(rs, 500, "Warn", "The query request has not been fully completed. There was a required element (""" &
                          missing(0) & """) that could not be found in QuickBooks.")
            End If
            Return
        End If

        ' A NameFilter or NameRangeFilter in the request is not applied in this stub, so such a
        ' query returns every element that passes the other filters, unlike QuickBooks, which
        ' returns only the elements whose names match.
        Dim active = OneOf(rq, "ActiveStatus", ActiveStatuses, "ActiveOnly")
        Dim fromModified = DateTimeOf(rq, "FromModifiedDate")
        Dim toModified = DateTimeOf(rq, "ToModifiedDate")
        Dim accountType = OneOf(rq, "AccountType", AccountTypes, Nothing)
        Dim maxReturned = Number(rq, "MaxReturned")
        Dim found = file.ListOf(kinds).Where(Function(el)
                                                 If active = "ActiveOnly" AndAlso Not CompanyFile.IsActive(el) Then Return False
                                                 If active = "InactiveOnly" AndAlso CompanyFile.IsActive(el) Then Return False
                                                 If accountType IsNot Nothing AndAlso CStr(el.Attribute("AccountType")) <> accountType Then Return False
                                                 Dim modified = DateTimeOffset.Parse(file.TimeOf(el, "TimeModified"), CultureInfo.InvariantCulture)
                                                 If fromModified.HasValue AndAlso modified < fromModified.Value Then Return False
                                                 If toModified.HasValue AndAlso modified > toModified.Value Then Return False
                                                 Return True
                                             End Function)
        If maxReturned.HasValue Then found = found.Take(CInt(maxReturned.Value))
        rs.Add(found.Select(Function(el) ListRet(file, el)).ToList())
    End Sub

#End Region

#Region " VendorAddRq "

    ''' <summary>
    ''' Adds a vendor: Name (required, at most 41 characters, not used by another customer or vendor), IsActive and
    ''' AdditionalNotes/Note are kept.
    ''' </summary>
    Private Sub AddVendor(file As CompanyFile, rq As XElement, rs As XElement)
        ' Fields of VendorAdd other than Name, IsActive and AdditionalNotes (such as CompanyName
        ' or VendorAddress) are dropped without an error in this stub, and ListRet never returns
        ' them, unlike QuickBooks, which stores them with the vendor.
        Dim add = Required(rq, "VendorAdd")
        Dim name = Text(add, "Name")
        If String.IsNullOrEmpty(name) Then Throw Malformed("the element Name is missing in VendorAdd")
        If name.Length > 41 Then Throw New QBStatusException(3070, "The string """ & name & """ in the field ""Name"" is too long.")
        If file.FindByFullName({"Customer", "Vendor"}, name) IsNot Nothing Then
            Throw New QBStatusException(3100, "The name """ & name & """ of the list element is already in use.")
        End If

        Dim stamp = CompanyFile.TimeStamp()
        Dim vendor As New XElement("Vendor",
                                   New XAttribute("ListID", file.NewID(True)),
                                   New XAttribute("Name", name),
                                   New XAttribute("TimeCreated", stamp),
                                   New XAttribute("TimeModified", stamp),
                                   New XAttribute("EditSequence", CompanyFile.EditSequenceOf(stamp)))
        If Text(add, "IsActive") = "false" Then vendor.SetAttributeValue("IsActive", "false")
        Dim noteID = 0
        For Each note In add.Elements("AdditionalNotes").Select(Function(n) Text(n, "Note")).Where(Function(n) n IsNot Nothing)
            noteID += 1
            vendor.Add(New XElement("Note", New XAttribute("NoteID", noteID), New XAttribute("Date", stamp.Substring(0, 10)), note))
        Next

        Dim lastVendor = file.ListOf({"Vendor"}).LastOrDefault()
        If lastVendor Is Nothing Then file.Lists.Add(vendor) Else lastVendor.AddAfterSelf(vendor)
        file.Save()
        rs.Add(ListRet(file, vendor))
    End Sub

#End Region

#Region " Ret elements of list elements "

    ''' <summary>A reference to a list element as QuickBooks returns it: ListID and FullName.</summary>
    Private Shared Function RefTo(refName As String, el As XElement) As XElement
        Return New XElement(refName,
                            New XElement("ListID", CStr(el.Attribute("ListID"))),
                            New XElement("FullName", CompanyFile.FullName(el)))
    End Function

    ''' <summary>A reference to the list element of the given full name, or Nothing when the name is empty.</summary>
    Private Shared Function RefToName(file As CompanyFile, refName As String, kinds As String(), name As String) As XElement
        If String.IsNullOrEmpty(name) Then Return Nothing
        Dim el = file.FindByFullName(kinds, name)
        Return If(el Is Nothing, Nothing, RefTo(refName, el))
    End Function

    ''' <summary>
    ''' The qbXML *Ret element of a list element, its children in the order of the qbXML 13.0 schema (only the
    ''' elements this stand-in keeps).
    ''' </summary>
    Private Shared Function ListRet(file As CompanyFile, el As XElement) As XElement
        Dim kind = el.Name.LocalName
        Dim created = file.TimeOf(el, "TimeCreated")
        Dim modified = file.TimeOf(el, "TimeModified")
        Dim ret As New XElement(kind & "Ret",
                                New XElement("ListID", CStr(el.Attribute("ListID"))),
                                New XElement("TimeCreated", created),
                                New XElement("TimeModified", modified),
                                New XElement("EditSequence", If(CStr(el.Attribute("EditSequence")), CompanyFile.EditSequenceOf(modified))),
                                New XElement("Name", CStr(el.Attribute("Name"))))
        Dim fullName = CompanyFile.FullName(el)
        Dim hasHierarchy = Not {"Vendor", "ItemPayment", "ItemSubtotal"}.Contains(kind)
        If hasHierarchy Then ret.Add(New XElement("FullName", fullName))
        ret.Add(New XElement("IsActive", If(CompanyFile.IsActive(el), "true", "false")))
        If hasHierarchy Then
            Dim parentName = CStr(el.Attribute("Parent"))
            ret.Add(RefToName(file, "ParentRef", {kind}, parentName))
            ret.Add(New XElement("Sublevel", fullName.Count(Function(c) c = ":"c)))
        End If

        Dim desc = CStr(el.Attribute("Desc"))
        Select Case kind
            Case "Account"
                ret.Add(New XElement("AccountType", CStr(el.Attribute("AccountType"))))
                If el.Attribute("AccountNumber") IsNot Nothing Then ret.Add(New XElement("AccountNumber", CStr(el.Attribute("AccountNumber"))))
                If desc IsNot Nothing Then ret.Add(New XElement("Desc", desc))
            Case "Vendor"
                For Each note In el.Elements("Note")
                    ret.Add(New XElement("AdditionalNotesRet",
                                         New XElement("NoteID", CStr(note.Attribute("NoteID"))),
                                         New XElement("Date", CStr(note.Attribute("Date"))),
                                         New XElement("Note", note.Value)))
                Next
            Case "ItemNonInventory", "ItemOtherCharge"
                Dim sale As New XElement("SalesOrPurchase")
                If desc IsNot Nothing Then sale.Add(New XElement("Desc", desc))
                sale.Add(RefToName(file, "AccountRef", {"Account"}, CStr(el.Attribute("Account"))))
                ret.Add(sale)
            Case "ItemPayment"
                If desc IsNot Nothing Then ret.Add(New XElement("ItemDesc", desc))
                ret.Add(RefToName(file, "DepositToAccountRef", {"Account"}, CStr(el.Attribute("DepositTo"))))
            Case "ItemSubtotal"
                If desc IsNot Nothing Then ret.Add(New XElement("ItemDesc", desc))
            Case "ItemDiscount"
                If desc IsNot Nothing Then ret.Add(New XElement("ItemDesc", desc))
                ret.Add(RefToName(file, "AccountRef", {"Account"}, CStr(el.Attribute("Account"))))
        End Select
        Return ret
    End Function

#End Region

End Class

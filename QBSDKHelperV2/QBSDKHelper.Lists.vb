Option Explicit On
Option Infer On

Partial Public Class QBSDKHelper

#Region "List query contract"
    ''' <summary>
    ''' What every list query shares. The filters are exclusive, in this order: ListIDList (when it
    ''' has entries), FullNameList (when it has entries), then ActiveStatus / FromModifiedDate and
    ''' what the query adds. A list whose entries are all empty answers "not found" (statusCode 1)
    ''' without asking QuickBooks, so it never turns into "no filter".
    ''' </summary>
    Public MustInherit Class QBListQuery(Of T As New)
        ''' <summary>
        ''' Checked first in QueryList; while it has any entry, FullNameList, ActiveStatus and the
        ''' modified date are all ignored.
        ''' </summary>
        Public Property ListIDList As New List(Of String)
        Public Property FullNameList As New List(Of String)
        ''' <summary>
        ''' Sent only when neither ID nor name list is used; ToString writes the enum member's name
        ''' as the element text, so with the default ActiveOnly the answer holds active records
        ''' only.
        ''' </summary>
        Public Property ActiveStatus As QBSDKHelper.ActiveStatus = QBSDKHelper.ActiveStatus.ActiveOnly

        ''' <summary>
        ''' Prefix of the request and answer element names, e.g. "Vendor" gives VendorQueryRq and
        ''' VendorRet.
        ''' </summary>
        Private ReadOnly _listName As String
        ''' <summary>
        ''' Turns one answer element into a T; each subclass passes its own FromRet.
        ''' </summary>
        Private ReadOnly _read As Func(Of XElement, T)

        ''' <param name="listName">qbXML list name: "Account" gives AccountQueryRq / AccountRet.</param>
        Protected Sub New(listName As String, read As Func(Of XElement, T))
            _listName = listName
            _read = read
        End Sub

        ''' <summary>FromModifiedDate of the list filter (qbXML DATETIMETYPE); Nothing leaves it out.</summary>
        Protected Property ModifiedFrom As Date?

        ''' <summary>
        ''' Elements after ActiveStatus/FromModifiedDate in the list filter. Each entry is sent as a
        ''' request of its own and the answers are merged; Nothing sends one request without any.
        ''' </summary>
        Protected Overridable Function ListFilterVariants() As List(Of XElement)
            ' The base adds no extra filter, so QueryList sends a single request.
            Return Nothing
        End Function

        ''' <summary>Every match; an empty list (never Nothing) when nothing matches or on error.</summary>
        Public Function QueryList(conn As QBConnection, ByRef response As QBResponse) As List(Of T)
            Dim result As New List(Of T)
            Dim requests As New List(Of XElement)

            If ListIDList IsNot Nothing AndAlso ListIDList.Count > 0 Then
                Dim ids As List(Of String) = NonEmpty(ListIDList)
                If ids.Count = 0 Then
                    ' Returning before any request keeps an all-empty list from falling through to
                    ' the last branch, which would ask for the whole list.
                    response = QBResponse.NotFound()
                    Return result
                End If
                ' All IDs go into one request as repeated ListID elements, so a single answer
                ' carries every match.
                requests.Add(New XElement(_listName & "QueryRq", ids.Select(Function(id) New XElement("ListID", id))))
            ElseIf FullNameList IsNot Nothing AndAlso FullNameList.Count > 0 Then
                Dim names As List(Of String) = NonEmpty(FullNameList)
                If names.Count = 0 Then
                    response = QBResponse.NotFound()
                    Return result
                End If
                ' Same as the ID branch: one request with one FullName element per non-empty name.
                requests.Add(New XElement(_listName & "QueryRq", names.Select(Function(n) New XElement("FullName", n))))
            Else
                Dim variants As List(Of XElement) = ListFilterVariants()
                ' A list holding one Nothing runs the loop once; XElement skips Nothing content,
                ' so that request carries no extra filter element.
                If variants Is Nothing OrElse variants.Count = 0 Then variants = New List(Of XElement) From {Nothing}
                For Each filterExtra As XElement In variants
                    ' Every request repeats ActiveStatus and FromModifiedDate; only the extra
                    ' filter element differs between them.
                    requests.Add(New XElement(_listName & "QueryRq",
                                              New XElement("ActiveStatus", ActiveStatus.ToString()),
                                              If(ModifiedFrom.HasValue,
                                                 New XElement("FromModifiedDate", ModifiedFrom.Value.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)),
                                                 Nothing),
                                              filterExtra))
                Next
            End If

            ' With several requests: any error wins, else any success, else "not found".
            Dim merged As QBResponse = Nothing
            For Each request As XElement In requests
                Dim answer As QBResponse = Nothing
                ' answer starts as Nothing and is filled by Send through ByRef; the checks below
                ' read it directly.
                Dim rs As XElement = Send(conn, request, answer)
                If answer.isValidResponse Then
                    ' Each answer element is converted by the subclass's reader and appended in
                    ' request order.
                    result.AddRange(rs.Elements(_listName & "Ret").Select(_read))
                    ' A success replaces an earlier "not found": with two requests where the first
                    ' finds nothing (1) and the second succeeds, merged ends as the second answer.
                    If merged Is Nothing OrElse merged.StatusCode = 1 Then merged = answer
                ElseIf answer.StatusCode = 1 Then
                    ' "Not found" is kept only when nothing came before, so it never hides an
                    ' earlier success.
                    If merged Is Nothing Then merged = answer
                Else
                    ' Any other status is an error: it becomes the response, results from earlier
                    ' requests are dropped and the remaining requests are not sent.
                    merged = answer
                    result.Clear()
                    Exit For
                End If
            Next
            ' Every branch above adds at least one request, so merged is always set here.
            response = merged
            Return result
        End Function

        ''' <summary>The first match, or a new empty instance (never Nothing) when nothing is found.</summary>
        Public Function QuerySingle(conn As QBConnection, ByRef response As QBResponse) As T
            Dim found As List(Of T) = QueryList(conn, response)
            ' New T() is why T carries the New constraint; callers tell an empty result from a
            ' real one by response, not by the returned object.
            Return If(found.Count > 0, found(0), New T())
        End Function
    End Class
#End Region

#Region "List entities"
    Public Class Account
        Public Property ListID As String
        Public Property Name As String
        Public Property FullName As String
        Public Property AccountNumber As String

        ''' <summary>"number · full name", or the full name alone when there is no number; never Nothing.</summary>
        Public ReadOnly Property AccountNumberName As String
            Get
                ' If(FullName, "") keeps the result from being Nothing when both the number and
                ' the full name are missing.
                If String.IsNullOrEmpty(AccountNumber) Then Return If(FullName, "")
                ' e.g. number 4000 and full name Sales give "4000 · Sales".
                Return AccountNumber & " " & ChrW(&HB7) & " " & FullName
            End Get
        End Property

        ''' <summary>
        ''' Reads the four fields of one AccountRet; AccountQuery uses it as its reader.
        ''' </summary>
        Friend Shared Function FromRet(ret As XElement) As Account
            Return New Account With {.ListID = ReadText(ret, "ListID"), .Name = ReadText(ret, "Name"),
                                     .FullName = ReadText(ret, "FullName"), .AccountNumber = ReadText(ret, "AccountNumber")}
        End Function
    End Class

    Public Class [Class]
        Public Property ListID As String
        Public Property Name As String
        ''' <summary>"Parent:Child" for a sub-class.</summary>
        Public Property FullName As String

        ''' <summary>
        ''' A sub-class's FullName holds the whole path while Name holds only its own part.
        ''' </summary>
        Friend Shared Function FromRet(ret As XElement) As [Class]
            Return New [Class] With {.ListID = ReadText(ret, "ListID"), .Name = ReadText(ret, "Name"), .FullName = ReadText(ret, "FullName")}
        End Function
    End Class

    Public Class Customer
        Public Property ListID As String
        Public Property Name As String
        Public Property FullName As String

        Friend Shared Function FromRet(ret As XElement) As Customer
            Return New Customer With {.ListID = ReadText(ret, "ListID"), .Name = ReadText(ret, "Name"), .FullName = ReadText(ret, "FullName")}
        End Function
    End Class

    Public Class QBAdditionalNote
        Public Property Note As String
    End Class

    Public Class Vendor
        Public Property ListID As String
        Public Property Name As String
        Public Property IsActive As Boolean?
        Public Property AdditionalNotesList As New List(Of QBAdditionalNote)

        Friend Shared Function FromRet(ret As XElement) As Vendor
            ' IsActive is Boolean?, so the value ReadBool gives can stay Nothing rather than
            ' becoming False.
            Dim vendor As New Vendor With {.ListID = ReadText(ret, "ListID"), .Name = ReadText(ret, "Name"), .IsActive = ReadBool(ret, "IsActive")}
            ' Each AdditionalNotesRet adds one note, in the order QuickBooks sent them.
            For Each note As XElement In ret.Elements("AdditionalNotesRet")
                vendor.AdditionalNotesList.Add(New QBAdditionalNote With {.Note = ReadText(note, "Note")})
            Next
            Return vendor
        End Function

        ''' <summary>VendorAddRq (Name, IsActive, AdditionalNotes); fills in ListID on success.</summary>
        Public Sub Add(conn As QBConnection, ByRef response As QBResponse)
            ' Nothing entries and empty notes are dropped, so no empty AdditionalNotes element is
            ' sent; a Nothing list sends none.
            Dim notes = If(AdditionalNotesList, New List(Of QBAdditionalNote)).
                Where(Function(n) n IsNot Nothing AndAlso Not String.IsNullOrEmpty(n.Note)).
                Select(Function(n) New XElement("AdditionalNotes", New XElement("Note", n.Note)))
            ' Name, IsActive and the notes go in the element order of qbXML's VendorAdd, which
            ' QuickBooks validates; a Nothing Name is sent as an empty element.
            Dim rs As XElement = Send(conn, New XElement("VendorAddRq",
                                                         New XElement("VendorAdd",
                                                                      New XElement("Name", If(Name, "")),
                                                                      BoolElement("IsActive", IsActive),
                                                                      notes)), response)
            Dim ret As XElement = rs.Element("VendorRet")
            If response.isValidResponse AndAlso ret IsNot Nothing Then
                ' ListID and Name are overwritten with the values QuickBooks stored only on
                ' success; after an error the object keeps what the caller set.
                ListID = ReadText(ret, "ListID")
                Name = ReadText(ret, "Name")
            End If
        End Sub
    End Class

    Public Class ItemOtherCharge
        Public Property ListID As String
        Public Property Name As String
        Public Property FullName As String

        Friend Shared Function FromRet(ret As XElement) As ItemOtherCharge
            Return New ItemOtherCharge With {.ListID = ReadText(ret, "ListID"), .Name = ReadText(ret, "Name"), .FullName = ReadText(ret, "FullName")}
        End Function
    End Class

    Public Class ItemNonInventory
        Public Property ListID As String
        Public Property Name As String
        Public Property FullName As String

        Friend Shared Function FromRet(ret As XElement) As ItemNonInventory
            Return New ItemNonInventory With {.ListID = ReadText(ret, "ListID"), .Name = ReadText(ret, "Name"), .FullName = ReadText(ret, "FullName")}
        End Function
    End Class

    ''' <summary>Payment items have no FullName in qbXML.</summary>
    Public Class ItemPayment
        Public Property ListID As String
        Public Property Name As String

        Friend Shared Function FromRet(ret As XElement) As ItemPayment
            ' Only ListID and Name are read, since payment items carry no FullName.
            Return New ItemPayment With {.ListID = ReadText(ret, "ListID"), .Name = ReadText(ret, "Name")}
        End Function
    End Class

    Public Class ItemSubtotal
        Public Property ListID As String
        Public Property Name As String

        Friend Shared Function FromRet(ret As XElement) As ItemSubtotal
            Return New ItemSubtotal With {.ListID = ReadText(ret, "ListID"), .Name = ReadText(ret, "Name")}
        End Function
    End Class

    Public Class ItemDiscount
        Public Property ListID As String
        Public Property Name As String
        Public Property FullName As String

        Friend Shared Function FromRet(ret As XElement) As ItemDiscount
            Return New ItemDiscount With {.ListID = ReadText(ret, "ListID"), .Name = ReadText(ret, "Name"), .FullName = ReadText(ret, "FullName")}
        End Function
    End Class
#End Region

#Region "List queries"
    ''' <summary>
    ''' AccountQueryRq. qbXML takes one AccountType per request, so AccountTypeList sends one
    ''' request per type and merges the answers.
    ''' </summary>
    Public Class AccountQuery
        Inherits QBListQuery(Of Account)

        ''' <summary>
        ''' Empty sends one request without any AccountType element; otherwise one request per
        ''' distinct type.
        ''' </summary>
        Public Property AccountTypeList As New List(Of AccountType)

        Public Sub New()
            ' "Account" gives AccountQueryRq and AccountRet; FromRet reads each AccountRet.
            MyBase.New("Account", AddressOf Account.FromRet)
        End Sub

        Protected Overrides Function ListFilterVariants() As List(Of XElement)
            ' Nothing falls back in the base to one request without an AccountType.
            If AccountTypeList Is Nothing Then Return Nothing
            ' Distinct keeps a type listed twice from being queried twice.
            Return AccountTypeList.Distinct().Select(Function(t) New XElement("AccountType", t.ToString())).ToList()
        End Function
    End Class

    Public Class ClassQuery
        Inherits QBListQuery(Of [Class])

        Public Sub New()
            MyBase.New("Class", AddressOf [Class].FromRet)
        End Sub
    End Class

    Public Class CustomerQuery
        Inherits QBListQuery(Of Customer)

        Public Sub New()
            MyBase.New("Customer", AddressOf Customer.FromRet)
        End Sub

        ''' <summary>Only records modified from this moment on; Nothing asks for the whole list.</summary>
        Public Property FromModifiedDate As Date?
            Get
                ' Exposes the base's protected ModifiedFrom, which QueryList sends only when
                ' ListIDList and FullNameList are empty.
                Return ModifiedFrom
            End Get
            Set(value As Date?)
                ModifiedFrom = value
            End Set
        End Property
    End Class

    Public Class VendorQuery
        Inherits QBListQuery(Of Vendor)

        Public Sub New()
            MyBase.New("Vendor", AddressOf Vendor.FromRet)
        End Sub

        ''' <summary>Only records modified from this moment on; Nothing asks for the whole list.</summary>
        Public Property FromModifiedDate As Date?
            Get
                Return ModifiedFrom
            End Get
            Set(value As Date?)
                ' Same as CustomerQuery: the value is ignored while ListIDList or FullNameList has
                ' entries.
                ModifiedFrom = value
            End Set
        End Property
    End Class

    Public Class ItemOtherChargeQuery
        Inherits QBListQuery(Of ItemOtherCharge)

        Public Sub New()
            MyBase.New("ItemOtherCharge", AddressOf ItemOtherCharge.FromRet)
        End Sub
    End Class

    Public Class ItemNonInventoryQuery
        Inherits QBListQuery(Of ItemNonInventory)

        Public Sub New()
            MyBase.New("ItemNonInventory", AddressOf ItemNonInventory.FromRet)
        End Sub
    End Class

    Public Class ItemPaymentQuery
        Inherits QBListQuery(Of ItemPayment)

        Public Sub New()
            MyBase.New("ItemPayment", AddressOf ItemPayment.FromRet)
        End Sub
    End Class

    Public Class ItemSubtotalQuery
        Inherits QBListQuery(Of ItemSubtotal)

        Public Sub New()
            MyBase.New("ItemSubtotal", AddressOf ItemSubtotal.FromRet)
        End Sub
    End Class

    Public Class ItemDiscountQuery
        Inherits QBListQuery(Of ItemDiscount)

        Public Sub New()
            MyBase.New("ItemDiscount", AddressOf ItemDiscount.FromRet)
        End Sub
    End Class
#End Region

End Class

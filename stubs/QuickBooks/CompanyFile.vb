' STAND-IN, not QuickBooks: the "company file" of the QuickBooks stand-in is a plain XML file of its own
' (see Sample/SampleCompany.QBW), not a QuickBooks data file.
'
' Layout of the file:
'   <CompanyFile Created="date-time" NextID="n">
'     <Company>CompanyName, optional ClosingDate (yyyy-MM-dd), optional DataExt elements</Company>
'     <Lists>Account, Class, Customer, Vendor, ItemNonInventory, ItemOtherCharge, ItemPayment, ItemSubtotal and
'            ItemDiscount elements: attributes ListID, Name, Parent (the parent's full name), IsActive, kind-specific
'            ones (AccountType, AccountNumber, Account, DepositTo, Desc) and, once changed, TimeCreated,
'            TimeModified and EditSequence (otherwise Created applies)</Lists>
'     <Transactions>each transaction as the qbXML *Ret element QuickBooks returns for it</Transactions>
'   </CompanyFile>

''' <summary>
''' One company file, read from disk. Finds list elements by ListID or full name, numbers new ones and writes the
''' file back.
''' </summary>
Friend Class CompanyFile

#Region " Fields and loading "

    ''' <summary>The element names of every item kind, in the order ItemQueryRq returns them.</summary>
    Public Shared ReadOnly ItemKinds As String() = {"ItemNonInventory", "ItemOtherCharge", "ItemPayment", "ItemSubtotal", "ItemDiscount"}

    Public ReadOnly FilePath As String
    Public ReadOnly Doc As XDocument

    Private Sub New(path As String, doc As XDocument)
        FilePath = path
        Me.Doc = doc
    End Sub

    ''' <summary>Reads the file; Nothing when it is missing or not a company file of this stand-in.</summary>
    Public Shared Function Load(path As String) As CompanyFile
        Try
            Dim doc = XDocument.Load(path)
            If doc.Root Is Nothing OrElse doc.Root.Name.LocalName <> "CompanyFile" Then Return Nothing
            If doc.Root.Element("Lists") Is Nothing Then doc.Root.Add(New XElement("Lists"))
            If doc.Root.Element("Transactions") Is Nothing Then doc.Root.Add(New XElement("Transactions"))
            Return New CompanyFile(path, doc)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Writes the file back (UTF-8 without BOM, indented), as QuickBooks saves each change at once.</summary>
    Public Sub Save()
        Dim settings As New Xml.XmlWriterSettings With {.Indent = True, .Encoding = New Text.UTF8Encoding(False)}
        Using writer = Xml.XmlWriter.Create(FilePath, settings)
            Doc.Save(writer)
        End Using
    End Sub

    Public ReadOnly Property Company As XElement
        Get
            Return Doc.Root.Element("Company")
        End Get
    End Property

    Public ReadOnly Property Lists As XElement
        Get
            Return Doc.Root.Element("Lists")
        End Get
    End Property

    Public ReadOnly Property Transactions As XElement
        Get
            Return Doc.Root.Element("Transactions")
        End Get
    End Property

#End Region

#Region " List elements "

    ''' <summary>The list elements of the given kinds, in file order.</summary>
    Public Function ListOf(kinds As String()) As IEnumerable(Of XElement)
        Return Lists.Elements().Where(Function(e) kinds.Contains(e.Name.LocalName))
    End Function

    ''' <summary>"Parent:Child" for a sub-element, else the name.</summary>
    Public Shared Function FullName(el As XElement) As String
        Dim parent = CStr(el.Attribute("Parent"))
        Return If(String.IsNullOrEmpty(parent), CStr(el.Attribute("Name")), parent & ":" & CStr(el.Attribute("Name")))
    End Function

    Public Shared Function IsActive(el As XElement) As Boolean
        Return CStr(el.Attribute("IsActive")) <> "false"
    End Function

    Public Function FindByListID(kinds As String(), listID As String) As XElement
        Return ListOf(kinds).FirstOrDefault(Function(e) String.Equals(CStr(e.Attribute("ListID")), listID, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Full names are matched without regard to case, as QuickBooks does.</summary>
    Public Function FindByFullName(kinds As String(), name As String) As XElement
        Return ListOf(kinds).FirstOrDefault(Function(e) String.Equals(FullName(e), name, StringComparison.OrdinalIgnoreCase))
    End Function

#End Region

#Region " Identifiers and time stamps "

    ''' <summary>
    ''' A new ListID ("8000002A-1793712345") or TxnID/TxnLineID ("2A-1793712345"): a counter kept in the file,
    ''' a dash and the time in seconds, in QuickBooks' form.
    ''' </summary>
    Public Function NewID(forList As Boolean) As String
        Dim n = CLng(If(CStr(Doc.Root.Attribute("NextID")), "1"))
        Doc.Root.SetAttributeValue("NextID", n + 1)
        Dim counter = If(forList, (&H80000000L + n).ToString("X8"), n.ToString("X"))
        Return counter & "-" & DateTimeOffset.Now.ToUnixTimeSeconds().ToString()
    End Function

    ''' <summary>The current time as qbXML DATETIMETYPE.</summary>
    Public Shared Function TimeStamp() As String
        Return DateTimeOffset.Now.ToString("yyyy-MM-dd'T'HH:mm:sszzz", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>An EditSequence for a time stamp: its seconds since 1970, as QuickBooks numbers them.</summary>
    Public Shared Function EditSequenceOf(stamp As String) As String
        Return DateTimeOffset.Parse(stamp, CultureInfo.InvariantCulture).ToUnixTimeSeconds().ToString()
    End Function

    ''' <summary>The element's own time attribute, else the file's creation time.</summary>
    Public Function TimeOf(el As XElement, attributeName As String) As String
        Return If(CStr(el.Attribute(attributeName)), CStr(Doc.Root.Attribute("Created")))
    End Function

#End Region

End Class

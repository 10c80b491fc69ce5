' Holds the program's settings, which are stored as one XML file in a shared folder, together with
' the record types those settings contain. AppSettings loads itself in its folder constructor by
' reading the file named after QBApp with XmlSerializer. It writes itself back through Save, which
' writes a ".new" file first and then swaps it in place of the old one. The settings hold a list
' of QBFileInfo records, looked up by Guid through GetQBFile, and a list of TreezEntity records;
' each TreezEntity carries QuickBooks list IDs, last-processed dates, flags, and cross-reference
' lists built from ProductXref, PaymentXref and TreezXref. XmlSerializer writes only public
' read/write members and needs a parameterless constructor, so a private field without a public
' property never reaches the file. ComboBoxItem, InvoiceItemTypeSummary and CashDropSummaryItem
' are plain holders that the settings types never reference.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Acts only as a container, since every type is nested inside it; outside code names them as
''' TreezToQBClassHelper.AppSettings and so on, while XmlSerializer still uses the bare nested name
''' AppSettings for the root element.
''' </summary>
Public Class TreezToQBClassHelper

    ''' <summary>
    ''' Root of the saved settings. One instance is read from the shared folder, changed in memory
    ''' through its list properties, and written back with Save; the same type is used both to load
    ''' and to save, so its public properties define the file layout.
    ''' </summary>
    Public Class AppSettings
#Region "AppSettings Properties"
        ''' <summary>
        ''' Backing fields for the three saved values; only the public properties below reach the
        ''' XML, so a rename there changes the element names and older files stop filling that
        ''' value.
        ''' </summary>
        Private _qbFileInfoList As List(Of QBFileInfo)
        Private _logFileRetention As Integer
        Private _treezEntitySettings As List(Of TreezEntity)
#End Region

#Region "AppSettings Constructors"
        ''' <summary>
        ''' Parameterless constructor that XmlSerializer calls before it fills in values read from
        ''' the file. It starts both lists empty rather than Nothing, so an instance built here is
        ''' never Nothing-listed, though isEmpty still reports it as empty.
        ''' </summary>
        Public Sub New()
            QBFileInfoList = New List(Of QBFileInfo)
            LogFileRetention = 0
            TreezEntitySettings = New List(Of TreezEntity)
        End Sub

        ''' <summary>
        ''' Loads settings from the folder's XML file and copies its three values into this
        ''' instance. This constructor does not call New(), so its fields start as Nothing and 0 and
        ''' only get values from the copy step below.
        ''' </summary>
        Public Sub New(ByVal sharedFolder As String)
            ' Starting from a default instance means a missing file still yields empty lists and a
            ' LogFileRetention of 0 through the copy below, instead of leaving the lists Nothing.
            Dim appSettingsFromFile As New AppSettings

            ' The combined path is also stored in strXMLAppSettingsFullFileName, which is declared
            ' outside AppSettings, so the value outlives this constructor. Example: folder "S" and
            ' QBApp "App" give "S\App.XML".
            strXMLAppSettingsFullFileName = Path.Combine(sharedFolder, QBApp & ".XML")
            ' Without the file the default instance is kept; an existing file that holds malformed
            ' XML or a DTD makes Deserialize throw, and this constructor does not catch it, so the
            ' exception reaches whoever creates the settings.
            If File.Exists(strXMLAppSettingsFullFileName) Then
                appSettingsFromFile = Deserialize(Of AppSettings)(strXMLAppSettingsFullFileName)
            End If

            ' Deserialize returns Nothing when the file's root element is not one AppSettings can
            ' read. The copy is then skipped, the lists stay Nothing, and isEmpty reports True.
            If appSettingsFromFile IsNot Nothing Then
                ' The lists are taken over by reference from the loaded instance, not copied entry
                ' by entry; that instance is not used again afterwards.
                QBFileInfoList = appSettingsFromFile.QBFileInfoList
                LogFileRetention = appSettingsFromFile.LogFileRetention

                TreezEntitySettings = appSettingsFromFile.TreezEntitySettings

            End If
        End Sub
#End Region

#Region "AppSettings Methods"
        ''' <summary>
        ''' Returns True when either list is missing or has no entries, so settings count as usable
        ''' only when both lists have at least one entry. Example: one QB file and zero entities
        ''' gives True.
        ''' </summary>
        Public Function isEmpty() As Boolean
            ' Each bracketed half guards its own Nothing check with OrElse, so Count is never read
            ' on a Nothing list even though the plain Or evaluates both halves.
            If (_qbFileInfoList Is Nothing OrElse _qbFileInfoList.Count = 0) Or (_treezEntitySettings Is Nothing OrElse TreezEntitySettings.Count = 0) Then
                isEmpty = True
            Else
                isEmpty = False
            End If
        End Function
        ''' <summary>
        ''' Writes the whole instance as XML to FullFileName. The caller supplies the path; this
        ''' method does not reuse the path the folder constructor built.
        ''' </summary>
        Public Sub Save(ByVal FullFileName As String)
            Dim errorMessage As String
            Try
                ' The new version is written beside the old one, which is replaced only once the
                ' write has succeeded; a failed write leaves the old file as it was.
                Serialize(Of AppSettings)(Me, FullFileName & ".new")
                ' File.Move throws when the destination already exists, so the old file must be
                ' deleted first. Between the Delete and the Move, only the ".new" file holds the
                ' settings.
                If File.Exists(FullFileName) Then
                    File.Delete(FullFileName)
                End If
                ' If Serialize threw, this line is never reached. A leftover ".new" file is simply
                ' overwritten by the next Save, because XmlWriter.Create replaces an existing
                ' file.
                File.Move(FullFileName & ".new", FullFileName)

            Catch ex As Exception
                ' Every failure in the three steps is rethrown as a plain Exception with this
                ' prefix and the original message, so callers can only tell failures apart by that
                ' text.
                errorMessage = "Error saving the updated Settings data: " + ex.Message
                Throw New Exception(errorMessage)
            End Try
        End Sub
        ''' <summary>
        ''' Generic writer used by Save. XmlSerializer builds its mapping from the public read/write
        ''' properties of T, so every nested type reached from AppSettings must be serializable the
        ''' same way.
        ''' </summary>
        Private Sub Serialize(Of T)(ByVal obj As T, ByVal sConfigFilePath As String)
            Dim xs As New XmlSerializer(GetType(T))

            ' Indent puts each element on its own line, which keeps the file readable if it is
            ' edited by hand. CloseOutput tells the writer to close the stream underneath it when
            ' it is disposed.
            Dim xws As New XmlWriterSettings
            xws.Indent = True
            xws.CloseOutput = True

            ' Using closes the file also when the write fails, so a later save can write it again.
            Using xw As XmlWriter = XmlWriter.Create(sConfigFilePath, xws)
                xs.Serialize(xw, obj)
                xw.Flush()
            End Using
        End Sub
        ''' <summary>
        ''' Generic reader used by the folder constructor. It returns the object read from the file,
        ''' or Nothing when the root element does not match T. Malformed XML still throws, because
        ''' CanDeserialize and Deserialize both read the document.
        ''' </summary>
        Private Function Deserialize(Of T)(ByVal filePath As String) As T

            Dim xs As New XmlSerializer(GetType(T))
            ' FileMode.Open throws if the file is missing. The settings constructor checks
            ' File.Exists before calling this. The file is only read, and Using closes it also
            ' when the content throws.
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
                Dim xtr As New XmlTextReader(fs)
                ' With Prohibit, a file that contains a DTD makes the reader throw, rather than
                ' having its entity declarations expanded.
                xtr.DtdProcessing = DtdProcessing.Prohibit

                ' CanDeserialize moves to the root element and checks that its name and namespace
                ' match what the serializer for T expects. Example: a file whose root is some
                ' other element returns Nothing instead of throwing.
                If xs.CanDeserialize(xtr) Then
                    Deserialize = CType(xs.Deserialize(xtr), T)
                    xtr.Close()
                Else
                    xtr.Close()
                    ' For the reference type AppSettings this is a null result, which the
                    ' constructor's IsNot Nothing check turns into "keep the defaults".
                    Deserialize = Nothing
                End If
            End Using

        End Function
#End Region

#Region "QBFileInfoList"
        ''' <summary>
        ''' Finds the QBFileInfo whose Id equals qbID. A miss returns a new default record whose Id
        ''' is Nothing, so callers can tell a miss by that Nothing Id rather than by a Nothing
        ''' result.
        ''' </summary>
        Public Function GetQBFile(ByVal qbID As Guid) As QBFileInfo
            ' Preset so that every path out of the function returns an object: an empty Guid, no
            ' match, or more than one match all yield this blank record.
            GetQBFile = New QBFileInfo
            ' For a non-nullable Guid, Nothing means Guid.Empty, so an all-zero Guid skips the
            ' search entirely.
            If qbID <> Nothing Then
                ' The query runs over the live list, and a Nothing list makes it throw; the
                ' parameterless and loaded paths both supply a list. Entries whose Id is Nothing
                ' compare as Nothing and never match.
                Dim idMatchQ = From y In _qbFileInfoList
                               Where y.Id = qbID
                ' Only an exact single match is returned. Example: two entries that share the Id G
                ' give a Count of 2, so the blank record comes back. The query is enumerated
                ' twice, once by Count and once by Single.
                If idMatchQ.Count = 1 Then
                    GetQBFile = idMatchQ.Single
                End If
            End If
        End Function
#End Region

#Region "AppSettings Public Properties"
        ''' <summary>
        ''' The getter returns the stored list itself, so callers that add or remove entries change
        ''' these settings directly, and the change reaches the file at the next Save.
        ''' </summary>
        Public Property QBFileInfoList As List(Of QBFileInfo)
            Get
                Return _qbFileInfoList
            End Get
            Set(value As List(Of QBFileInfo))
                _qbFileInfoList = value
            End Set
        End Property

        ''' <summary>
        ''' A bare Integer with no range check here; New() and a missing file both give 0.
        ''' </summary>
        Public Property LogFileRetention As Integer
            Get
                Return _logFileRetention
            End Get
            Set(value As Integer)
                _logFileRetention = value
            End Set
        End Property

        ''' <summary>
        ''' Like QBFileInfoList, this returns the live list, so edits made through it are saved by
        ''' the next Save.
        ''' </summary>
        Public Property TreezEntitySettings As List(Of TreezEntity)
            Get
                Return _treezEntitySettings
            End Get
            Set(value As List(Of TreezEntity))
                _treezEntitySettings = value
            End Set
        End Property


#End Region

    End Class

    ''' <summary>
    ''' One QuickBooks company file entry, identified by Id for GetQBFile. All members are plain
    ''' properties so that XmlSerializer can round-trip them.
    ''' </summary>
    Public Class QBFileInfo

#Region "QuickBooksFileInfo Properties"
        ''' <summary>
        ''' Nullable so that a record without an identity can exist; GetQBFile uses such a record as
        ''' its "not found" result.
        ''' </summary>
        Private _id As Guid?
        Private _qbCompanyname As String
        Private _qbPathOrRealm As String
        Private _qbVersion As String

        Private _active As Boolean
        Private _reportingUser As String
        Private _reportingPassword As String
        Private _authTicket As String
        Private _refreshToken As String
#End Region

#Region "QBFileInfo Constructors"
        ''' <summary>
        ''' Gives every string an empty value instead of Nothing, so string members are non-Nothing
        ''' on a new record, and a new entry starts with Active set to True.
        ''' </summary>
        Public Sub New()
            Id = Nothing
            QBCompanyname = ""
            QBPathOrRealm = ""
            QBVersion = ""
            Active = True
            ReportingUser = ""
            ReportingPassword = ""
            AuthTicket = ""
            RefreshToken = ""
        End Sub
#End Region
#Region "QBFileInfo Public Properties"
        ''' <summary>
        ''' Compared against a plain Guid in GetQBFile; a record whose Id is Nothing never matches
        ''' any lookup.
        ''' </summary>
        Public Property Id As Guid?
            Get
                Return _id
            End Get
            Set(value As Guid?)
                _id = value
            End Set
        End Property

        Public Property QBCompanyname As String
            Get
                Return _qbCompanyname
            End Get
            Set(value As String)
                _qbCompanyname = value
            End Set
        End Property

        Public Property QBPathOrRealm As String
            Get
                Return _qbPathOrRealm
            End Get
            Set(value As String)
                _qbPathOrRealm = value
            End Set
        End Property

        Public Property QBVersion As String
            Get
                Return _qbVersion
            End Get
            Set(value As String)
                _qbVersion = value
            End Set
        End Property

        Public Property Active As Boolean
            Get
                Return _active
            End Get
            Set(value As Boolean)
                _active = value
            End Set
        End Property

        Public Property ReportingUser As String
            Get
                Return _reportingUser
            End Get
            Set(value As String)
                _reportingUser = value
            End Set
        End Property

        Public Property ReportingPassword As String
            Get
                Return _reportingPassword
            End Get
            Set(value As String)
                _reportingPassword = value
            End Set
        End Property

        Public Property AuthTicket As String
            Get
                Return _authTicket
            End Get
            Set(value As String)
                _authTicket = value
            End Set
        End Property

        Public Property RefreshToken As String
            Get
                Return _refreshToken
            End Get
            Set(value As String)
                _refreshToken = value
            End Set
        End Property
#End Region

    End Class

    ''' <summary>
    ''' Per-entity settings with no constructor, so a new instance starts with every String and
    ''' nullable member Nothing, every Date at DateTime.MinValue, and AllowAutomatedProcess False.
    ''' XmlSerializer uses the implicit parameterless constructor.
    ''' </summary>
    Public Class TreezEntity
        Private _id As Guid?
        Private _entityName As String
        Private _partialEntityData As Boolean?
        Private _entityType As String
        Private _processBuffer As Integer?

        Private _treezAPIClientID As String
        Private _treezAPIClientSecret As String
        Private _treezAPIStoreID As Long?

        Private _treezDSNName As String
        Private _treezLocation As String
        Private _qbFullFileName As String

        Private _qbClassID As String
        Private _exciseInCOGS As Boolean?
        Private _qbReceiptCustomerItemID As String
        Private _qbDepositToAccountID As String

        Private _qbSubtotalItemID As String
        Private _qbPointsItemID As String
        Private _qbNonInvFeesItemID As String

        ''' <summary>
        ''' The five cross-reference lists start as Nothing, and nothing in this class creates them,
        ''' so code that reads them must handle Nothing before iterating.
        ''' </summary>
        Private _productXref As List(Of ProductXref)
        Private _paymentItemXref As List(Of PaymentXref)
        Private _taxItemXref As List(Of TreezXref)

        Private _qbExciseALTaxItemID As String
        Private _qbExciseNotALTaxItemID As String
        Private _qbSalesTaxItemID As String
        Private _qbCustomTaxItemID As String
        Private _qbDynamicTaxItemID As String
        Private _qbTotalSalesOffsetItemID As String

        Private _showDiscount As Boolean?
        Private _qbDiscountItemID As String
        Private _showReturn As Boolean?
        Private _qbReturnItemID As String
        Private _qbTipItemID As String

        Private _breakoutAdultMedical As Boolean?
        Private _groupAdultMedicalBy As String
        Private _groupMedicalThirdPartyBy As String
        ''' <summary>
        ''' The last-processed values are non-nullable, so an entity never processed holds
        ''' DateTime.MinValue rather than Nothing; code can compare against that value to spot a
        ''' first run.
        ''' </summary>
        Private _receiptLastProcessed As DateTime
        Private _qbBillAPAccountID As String
        Private _qbBillExciseCOGSAccountID As String
        Private _qbBillNonProductOffsetAccountID As String
        Private _qbBillOverrideAccountID As String
        Private _billTreezPORefNum As Boolean?
        Private _billReducedFilter As Boolean?
        Private _billUseVendorMap As Boolean?
        Private _vendorCreditReducedFilter As Boolean?
        Private _qbVendorUsageID As Integer?
        Private _billLastProcessed As DateTime
        Private _billCreditLastProcessed As DateTime
        Private _qbDropClearingAccountID As String

        Private _cashDropXref As List(Of TreezXref)
        Private _cashDropSummary As Boolean?
        Private _dropLastProcessed As DateTime
        ''' <summary>
        ''' The only plain Boolean among the entity flags: it is False until set, while the other
        ''' flags can also be Nothing.
        ''' </summary>
        Private _allowAutomatedProcess As Boolean

        Private _qbInvAdjustInvAssetAccountID As String
        Private _qbInvAdjustCOGSAccountID As String
        Private _qbInvAdjustExciseTaxAdjustAccountID As String
        Private _invAdjustLastProcessed As DateTime
        Private _excludeBillProcessing As Boolean?
        Private _excludeCashMovementProcessing As Boolean?
        Private _excludeInvAdjustProcessing As Boolean?

        Private _invAdjustXref As List(Of TreezXref)
        Private _vendorXref As List(Of TreezXref)
        ''' <summary>
        ''' Nullable, unlike the last-processed dates, so "no date" is Nothing rather than
        ''' DateTime.MinValue.
        ''' </summary>
        Private _deactiveDate As Date?

#Region "TreezEntity Public Properties"

        Public Property Id As Guid?
            Get
                Return _id
            End Get
            Set(value As Guid?)
                _id = value
            End Set
        End Property

        Public Property EntityName As String
            Get
                Return _entityName
            End Get
            Set(value As String)
                _entityName = value
            End Set
        End Property

        ''' <summary>
        ''' Like the other Boolean? flags, this has three states: True, False and Nothing; a test
        ''' such as "= True" treats Nothing as not set.
        ''' </summary>
        Public Property PartialEntityData As Boolean?
            Get
                Return _partialEntityData
            End Get
            Set(value As Boolean?)
                _partialEntityData = value
            End Set
        End Property

        Public Property EntityType As String
            Get
                Return _entityType
            End Get
            Set(value As String)
                _entityType = value
            End Set
        End Property

        Public Property ProcessBuffer As Integer?
            Get
                Return _processBuffer
            End Get
            Set(value As Integer?)
                _processBuffer = value
            End Set
        End Property

        Public Property TreezAPIClientID As String
            Get
                Return _treezAPIClientID
            End Get
            Set(value As String)
                _treezAPIClientID = value
            End Set
        End Property

        Public Property TreezAPIClientSecret As String
            Get
                Return _treezAPIClientSecret
            End Get
            Set(value As String)
                _treezAPIClientSecret = value
            End Set
        End Property

        ''' <summary>
        ''' Held as Long?, so a missing store ID is Nothing rather than 0.
        ''' </summary>
        Public Property TreezAPIStoreID As Long?
            Get
                Return _treezAPIStoreID
            End Get
            Set(value As Long?)
                _treezAPIStoreID = value
            End Set
        End Property

        Public Property TreezDSNName As String
            Get
                Return _treezDSNName
            End Get
            Set(value As String)
                _treezDSNName = value
            End Set
        End Property

        Public Property TreezLocation As String
            Get
                Return _treezLocation
            End Get
            Set(value As String)
                _treezLocation = value
            End Set
        End Property

        Public Property QBFullFileName As String
            Get
                Return _qbFullFileName
            End Get
            Set(value As String)
                _qbFullFileName = value
            End Set
        End Property

        Public Property QBClassID As String
            Get
                Return _qbClassID
            End Get
            Set(value As String)
                _qbClassID = value
            End Set
        End Property

        Public Property ExciseInCOGS As Boolean?
            Get
                Return _exciseInCOGS
            End Get
            Set(value As Boolean?)
                _exciseInCOGS = value
            End Set
        End Property

        Public Property QBReceiptCustomerItemID As String
            Get
                Return _qbReceiptCustomerItemID
            End Get
            Set(value As String)
                _qbReceiptCustomerItemID = value
            End Set
        End Property

        Public Property QBDepositToAccountID As String
            Get
                Return _qbDepositToAccountID
            End Get
            Set(value As String)
                _qbDepositToAccountID = value
            End Set
        End Property

        Public Property QBSubtotalItemID As String
            Get
                Return _qbSubtotalItemID
            End Get
            Set(value As String)
                _qbSubtotalItemID = value
            End Set
        End Property

        Public Property QBPointsItemID As String
            Get
                Return _qbPointsItemID
            End Get
            Set(value As String)
                _qbPointsItemID = value
            End Set
        End Property

        Public Property QBNonInvFeesItemID As String
            Get
                Return _qbNonInvFeesItemID
            End Get
            Set(value As String)
                _qbNonInvFeesItemID = value
            End Set
        End Property

        Public Property ProductXref As List(Of ProductXref)
            Get
                Return _productXref
            End Get
            Set(value As List(Of ProductXref))
                _productXref = value
            End Set
        End Property

        Public Property PaymentItemXref As List(Of PaymentXref)
            Get
                Return _paymentItemXref
            End Get
            Set(value As List(Of PaymentXref))
                _paymentItemXref = value
            End Set
        End Property

        Public Property TaxItemXref As List(Of TreezXref)
            Get
                Return _taxItemXref
            End Get
            Set(value As List(Of TreezXref))
                _taxItemXref = value
            End Set
        End Property

        Public Property QBExciseALTaxItemID As String
            Get
                Return _qbExciseALTaxItemID
            End Get
            Set(value As String)
                _qbExciseALTaxItemID = value
            End Set
        End Property

        Public Property QBExciseNotALTaxItemID As String
            Get
                Return _qbExciseNotALTaxItemID
            End Get
            Set(value As String)
                _qbExciseNotALTaxItemID = value
            End Set
        End Property

        Public Property QBSalesTaxItemID As String
            Get
                Return _qbSalesTaxItemID
            End Get
            Set(value As String)
                _qbSalesTaxItemID = value
            End Set
        End Property

        Public Property QBCustomTaxItemID As String
            Get
                Return _qbCustomTaxItemID
            End Get
            Set(value As String)
                _qbCustomTaxItemID = value
            End Set
        End Property

        Public Property QBDynamicTaxItemID As String
            Get
                Return _qbDynamicTaxItemID
            End Get
            Set(value As String)
                _qbDynamicTaxItemID = value
            End Set
        End Property

        Public Property QBTotalSalesOffsetItemID As String
            Get
                Return _qbTotalSalesOffsetItemID
            End Get
            Set(value As String)
                _qbTotalSalesOffsetItemID = value
            End Set
        End Property

        Public Property ShowDiscount As Boolean?
            Get
                Return _showDiscount
            End Get
            Set(value As Boolean?)
                _showDiscount = value
            End Set
        End Property

        Public Property QBDiscountItemID As String
            Get
                Return _qbDiscountItemID
            End Get
            Set(value As String)
                _qbDiscountItemID = value
            End Set
        End Property

        Public Property ShowReturn As Boolean?
            Get
                Return _showReturn
            End Get
            Set(value As Boolean?)
                _showReturn = value
            End Set
        End Property

        Public Property QBReturnItemID As String
            Get
                Return _qbReturnItemID
            End Get
            Set(value As String)
                _qbReturnItemID = value
            End Set
        End Property

        Public Property QBTipItemID As String
            Get
                Return _qbTipItemID
            End Get
            Set(value As String)
                _qbTipItemID = value
            End Set
        End Property

        Public Property BreakoutAdultMedical As Boolean?
            Get
                Return _breakoutAdultMedical
            End Get
            Set(value As Boolean?)
                _breakoutAdultMedical = value
            End Set
        End Property

        Public Property GroupAdultMedicalBy As String
            Get
                Return _groupAdultMedicalBy
            End Get
            Set(value As String)
                _groupAdultMedicalBy = value
            End Set
        End Property

        Public Property GroupMedicalThirdPartyBy As String
            Get
                Return _groupMedicalThirdPartyBy
            End Get
            Set(value As String)
                _groupMedicalThirdPartyBy = value
            End Set
        End Property

        ''' <summary>
        ''' Date in the property and DateTime in the field are the same type, so nothing is
        ''' converted on get or set.
        ''' </summary>
        Public Property ReceiptLastProcessed As Date
            Get
                Return _receiptLastProcessed
            End Get
            Set(value As Date)
                _receiptLastProcessed = value
            End Set
        End Property

        Public Property QBBillAPAccountID As String
            Get
                Return _qbBillAPAccountID
            End Get
            Set(value As String)
                _qbBillAPAccountID = value
            End Set
        End Property

        Public Property QBBillExciseCOGSAccountID As String
            Get
                Return _qbBillExciseCOGSAccountID
            End Get
            Set(value As String)
                _qbBillExciseCOGSAccountID = value
            End Set
        End Property

        Public Property QBBillOverrideAccountID As String
            Get
                Return _qbBillOverrideAccountID
            End Get
            Set(value As String)
                _qbBillOverrideAccountID = value
            End Set
        End Property

        Public Property QBBillNonProductOffsetAccountID As String
            Get
                Return _qbBillNonProductOffsetAccountID
            End Get
            Set(value As String)
                _qbBillNonProductOffsetAccountID = value
            End Set
        End Property

        Public Property BillTreezPORefNum As Boolean?
            Get
                Return _billTreezPORefNum
            End Get
            Set(value As Boolean?)
                _billTreezPORefNum = value
            End Set
        End Property

        Public Property BillReducedFilter As Boolean?
            Get
                Return _billReducedFilter
            End Get
            Set(value As Boolean?)
                _billReducedFilter = value
            End Set
        End Property

        Public Property BillUseVendorMap As Boolean?
            Get
                Return _billUseVendorMap
            End Get
            Set(value As Boolean?)
                _billUseVendorMap = value
            End Set
        End Property

        Public Property VendorCreditReducedFilter As Boolean?
            Get
                Return _vendorCreditReducedFilter
            End Get
            Set(value As Boolean?)
                _vendorCreditReducedFilter = value
            End Set
        End Property

        ''' <summary>
        ''' Integer? like ProcessBuffer, so Nothing and 0 remain different values in the saved XML.
        ''' </summary>
        Public Property QBVendorUsageID As Integer?
            Get
                Return _qbVendorUsageID
            End Get
            Set(value As Integer?)
                _qbVendorUsageID = value
            End Set
        End Property

        Public Property BillLastProcessed As Date
            Get
                Return _billLastProcessed
            End Get
            Set(value As Date)
                _billLastProcessed = value
            End Set
        End Property

        Public Property BillCreditLastProcessed As Date
            Get
                Return _billCreditLastProcessed
            End Get
            Set(value As Date)
                _billCreditLastProcessed = value
            End Set
        End Property

        Public Property QBDropClearingAccountID As String
            Get
                Return _qbDropClearingAccountID
            End Get
            Set(value As String)
                _qbDropClearingAccountID = value
            End Set
        End Property

        Public Property CashDropXref As List(Of TreezXref)
            Get
                Return _cashDropXref
            End Get
            Set(value As List(Of TreezXref))
                _cashDropXref = value
            End Set
        End Property

        Public Property CashDropSummary As Boolean?
            Get
                Return _cashDropSummary
            End Get
            Set(value As Boolean?)
                _cashDropSummary = value
            End Set
        End Property

        Public Property DropLastProcessed As Date
            Get
                Return _dropLastProcessed
            End Get
            Set(value As Date)
                _dropLastProcessed = value
            End Set
        End Property

        Public Property AllowAutomatedProcess As Boolean
            Get
                Return _allowAutomatedProcess
            End Get
            Set(value As Boolean)
                _allowAutomatedProcess = value
            End Set
        End Property

        Public Property QBInvAdjustInvAssetAccountID As String
            Get
                Return _qbInvAdjustInvAssetAccountID
            End Get
            Set(value As String)
                _qbInvAdjustInvAssetAccountID = value
            End Set
        End Property

        Public Property QBInvAdjustCOGSAccountID As String
            Get
                Return _qbInvAdjustCOGSAccountID
            End Get
            Set(value As String)
                _qbInvAdjustCOGSAccountID = value
            End Set
        End Property

        Public Property QBInvAdjustExciseTaxAdjustAccountID As String
            Get
                Return _qbInvAdjustExciseTaxAdjustAccountID
            End Get
            Set(value As String)
                _qbInvAdjustExciseTaxAdjustAccountID = value
            End Set
        End Property

        Public Property InvAdjustLastProcessed As Date
            Get
                Return _invAdjustLastProcessed
            End Get
            Set(value As Date)
                _invAdjustLastProcessed = value
            End Set
        End Property

        Public Property ExcludeBillProcessing As Boolean?
            Get
                Return _excludeBillProcessing
            End Get
            Set(value As Boolean?)
                _excludeBillProcessing = value
            End Set
        End Property

        Public Property ExcludeCashMovementProcessing As Boolean?
            Get
                Return _excludeCashMovementProcessing
            End Get
            Set(value As Boolean?)
                _excludeCashMovementProcessing = value
            End Set
        End Property

        Public Property ExcludeInvAdjustProcessing As Boolean?
            Get
                Return _excludeInvAdjustProcessing
            End Get
            Set(value As Boolean?)
                _excludeInvAdjustProcessing = value
            End Set
        End Property

        Public Property InvAdjustXref As List(Of TreezXref)
            Get
                Return _invAdjustXref
            End Get
            Set(value As List(Of TreezXref))
                _invAdjustXref = value
            End Set
        End Property

        Public Property VendorXref As List(Of TreezXref)
            Get
                Return _vendorXref
            End Get
            Set(value As List(Of TreezXref))
                _vendorXref = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing means the store is active. Nothing writes a date, so every store is active.
        ''' </summary>
        Public Property DeactiveDate As Date?
            Get
                Return _deactiveDate
            End Get
            Set(value As Date?)
                _deactiveDate = value
            End Set
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Maps one value to the QuickBooks item and account list IDs used for it, including three
    ''' separate COGS IDs alongside the general one.
    ''' </summary>
    Public Class ProductXref
        Private _treezValue As String
        Private _qbItemListID As String
        Private _qbInventoryAssetListID As String
        Private _qbCostOfGoodsSoldListID As String
        Private _qbCOGSAdultListID As String
        Private _qbCOGSMedicalListID As String
        Private _qbCOGS3rdPartyListID As String

#Region "NewXref Constructor"
        ''' <summary>
        ''' All seven strings start empty rather than Nothing, so a new mapping can be compared or
        ''' written without Nothing checks.
        ''' </summary>
        Public Sub New()
            TreezValue = ""
            QBItemListID = ""
            QBInventoryAssetListID = ""
            QBCostOfGoodsSoldListID = ""
            QBCOGSAdultListID = ""
            QBCOGSMedicalListID = ""
            QBCOGS3rdPartyListID = ""
        End Sub
#End Region

#Region "XRef Public Properties"
        Public Property TreezValue As String
            Get
                Return _treezValue
            End Get
            Set(value As String)
                _treezValue = value
            End Set
        End Property

        Public Property QBItemListID As String
            Get
                Return _qbItemListID
            End Get
            Set(value As String)
                _qbItemListID = value
            End Set
        End Property

        Public Property QBInventoryAssetListID As String
            Get
                Return _qbInventoryAssetListID
            End Get
            Set(value As String)
                _qbInventoryAssetListID = value
            End Set
        End Property

        Public Property QBCostOfGoodsSoldListID As String
            Get
                Return _qbCostOfGoodsSoldListID
            End Get
            Set(value As String)
                _qbCostOfGoodsSoldListID = value
            End Set
        End Property

        Public Property QBCOGSAdultListID As String
            Get
                Return _qbCOGSAdultListID
            End Get
            Set(value As String)
                _qbCOGSAdultListID = value
            End Set
        End Property

        Public Property QBCOGSMedicalListID As String
            Get
                Return _qbCOGSMedicalListID
            End Get
            Set(value As String)
                _qbCOGSMedicalListID = value
            End Set
        End Property

        Public Property QBCOGS3rdPartyListID As String
            Get
                Return _qbCOGS3rdPartyListID
            End Get
            Set(value As String)
                _qbCOGS3rdPartyListID = value
            End Set
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Maps one value to payment item, offset and processor fee IDs, along with fee and round-up
    ''' amounts and deposit options.
    ''' </summary>
    Public Class PaymentXref
        Private _treezValue As String
        Private _qbPaymentItemListID As String
        Private _qbPaymentOffsetListID As String
        Private _feeAmount As Decimal?
        Private _qbProcessorFeeItemListID As String
        Private _depositCutoff As String '01/01/2017 Added
        Private _debitRoundUpAmount As Decimal?
        Private _separateFeesDeposit As Boolean? '09/23/2020 Added to handle EDs that want Clover Fees deposit combined with Clover Sales deposit (QB doesn't handle adding Custom fees when the Category = Bank)

#Region "NewXref Constructor"
        ''' <summary>
        ''' Fills every member, so a new payment mapping has no Nothing values even though the
        ''' amounts and the flag are nullable types.
        ''' </summary>
        Public Sub New()
            TreezValue = ""
            QBPaymentItemListID = ""
            QBPaymentOffsetListID = ""
            ' The amounts are set to 0, not Nothing, so a mapping created in code carries an
            ' explicit zero; a value read from XML can still be Nothing.
            FeeAmount = 0
            QBProcessorFeeItemListID = ""
            DepositCutoff = "" '01/01/2017 Added
            DebitRoundUpAmount = 0
            SeparateFeesDeposit = False '09/23/2020 Set to Default = False

        End Sub
#End Region

#Region "XRef Public Properties"

        Public Property TreezValue As String
            Get
                Return _treezValue
            End Get
            Set(value As String)
                _treezValue = value
            End Set
        End Property

        Public Property QBPaymentItemListID As String
            Get
                Return _qbPaymentItemListID
            End Get
            Set(value As String)
                _qbPaymentItemListID = value
            End Set
        End Property

        Public Property QBPaymentOffsetListID As String
            Get
                Return _qbPaymentOffsetListID
            End Get
            Set(value As String)
                _qbPaymentOffsetListID = value
            End Set
        End Property

        Public Property FeeAmount As Decimal?
            Get
                Return _feeAmount
            End Get
            Set(value As Decimal?)
                _feeAmount = value
            End Set
        End Property

        Public Property QBProcessorFeeItemListID As String
            Get
                Return _qbProcessorFeeItemListID
            End Get
            Set(value As String)
                _qbProcessorFeeItemListID = value
            End Set
        End Property

        Public Property DepositCutoff As String '01/01/2017 Added
            Get
                Return _depositCutoff
            End Get
            Set(value As String)
                _depositCutoff = value
            End Set
        End Property

        Public Property DebitRoundUpAmount As Decimal?
            Get
                Return _debitRoundUpAmount
            End Get
            Set(value As Decimal?)
                _debitRoundUpAmount = value
            End Set
        End Property

        Public Property SeparateFeesDeposit As Boolean?
            Get
                Return _separateFeesDeposit
            End Get
            Set(value As Boolean?)
                _separateFeesDeposit = value
            End Set
        End Property

#End Region

    End Class

    ''' <summary>
    ''' General mapping from a value and rate to one QuickBooks list ID and amount. TreezEntity
    ''' reuses it for its tax, cash drop, inventory adjustment and vendor lists.
    ''' </summary>
    Public Class TreezXref
#Region "NewXref Constructor"
        ''' <summary>
        ''' Sets defaults through the auto-properties, so the nullable rate, amount and flag start
        ''' as 0 and False rather than Nothing.
        ''' </summary>
        Public Sub New()
            TreezValue = ""
            TreezRate = 0
            QBListID = ""
            Amount = 0
            IsALExciseTax = False
        End Sub
#End Region

#Region "XRef Public Properties"

        Public Property TreezValue As String
        ''' <summary>
        ''' Decimal? allows a rate to be absent in a loaded file, while the constructor always sets
        ''' 0.
        ''' </summary>
        Public Property TreezRate As Decimal?
        Public Property QBListID As String
        Public Property Amount As Decimal?
        Public Property IsALExciseTax As Boolean?
#End Region

    End Class

    ''' <summary>
    ''' A value and display text pair with no constructor, so both strings start as Nothing until
    ''' they are assigned.
    ''' </summary>
    Public Class ComboBoxItem
        Public Property ValueMember As String
        Public Property DisplayMember As String
    End Class

    ''' <summary>
    ''' A summary line with no constructor. Its strings start as Nothing and Amount starts at 0.
    ''' </summary>
    Public Class InvoiceItemTypeSummary
        Public Property CustType As String
        Public Property ItemType As String
        Public Property ItemTypeID As String
        Public Property ItemDescription As String
        ''' <summary>
        ''' Double, unlike the Decimal amounts in the other types here, so adding it to those
        ''' amounts needs an explicit conversion.
        ''' </summary>
        Public Property Amount As Double
    End Class

    ''' <summary>
    ''' One summary line with a source, an account and an amount. The two constructors allow either
    ''' a blank line to be filled in later or a fully built line.
    ''' </summary>
    Public Class CashDropSummaryItem
        Public Property TreezSource As String
        Public Property AccountID As String
        Public Property Account As String
        Public Property LineAmount As Decimal

        ''' <summary>
        ''' Blank line with empty strings and a zero amount, so it can be filled member by member
        ''' without Nothing checks.
        ''' </summary>
        Public Sub New()
            TreezSource = ""
            AccountID = ""
            Account = ""
            LineAmount = 0
        End Sub

        ''' <summary>
        ''' Sets all four members at once from the arguments in declaration order, without checking
        ''' them; a Nothing argument is stored as Nothing.
        ''' </summary>
        Public Sub New(newSource As String, newID As String, newAccount As String, newAmount As Decimal)
            TreezSource = newSource
            AccountID = newID
            Account = newAccount
            LineAmount = newAmount
        End Sub
    End Class

End Class

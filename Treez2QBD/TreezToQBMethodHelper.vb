' Shared module state and helper routines for moving data into a QB company file through the
' QBSDKHelper library. Public fields hold the session: the connection and response objects that
' every Get...List query passes to QueryList, the login result, folder and log paths, and loaded
' settings, so any routine can read them without passing them along. EstablishFoldersAndFiles must
' run before DeleteOldLogs, because it sets logFolder, logFile and logErrorFile. Each query helper
' wraps one QBSDKHelper query type, applies optional filters and rethrows failures prefixed with
' its own name; the other functions convert mapped paths, compare objects by reflection, truncate
' fields and look up data-extension values.
Option Explicit On
Option Infer On
Imports System.IO
Imports System.Management
Imports System.Xml.Serialization
Imports APIHelper.CheckinClass
Imports QBSDKHelperV2.QBSDKHelper


Module TreezToQBMethodHelper
    Public ESE_URL As String
    Public Const PRODID As String = "42" 'ESE
#Region "Treez to Quickbooks Glabals"

    Public isTestWebAPI As Boolean = False
    Public allowAllEntity As Boolean = False
    Public isTreez3Sandbox As Boolean = False
    Public webServiceDomain As String = "https://dispensaryhub.example"
    Public demoLocation As String = ""
    Public releaseNotesURL As String = ""
    Public ApplicationEncryptKey As String = "42"

    Public zalrovioLogin As APIHelper.CheckinClass.ZALROVIOLoginResponse
    Public maxDatabaseLicense As Integer
    Public assignedEntityList As List(Of APIHelper.CheckinClass.AssignedEntity)

    ''' <summary>
    ''' Connection handed to every QueryList call below, so it must be open before any Get...List
    ''' helper runs.
    ''' </summary>
    Public qbconn As QBSDKHelperV2.QBSDKHelper.QBConnection
    Public connInfo As QBSDKHelperV2.QBSDKHelper.QBConnectionInfo
    Public qbComp As QBSDKHelperV2.QBSDKHelper.Company
    Public qbCompName As String
    ''' <summary>
    ''' Shared response object passed into every query, so each query call is given the same
    ''' instance rather than a fresh one.
    ''' </summary>
    Public qbResponse As QBSDKHelperV2.QBSDKHelper.QBResponse
    Public QBFileAndPath As String
    Public ActiveQBFileAndPath As String
    Public QBApp As String = "TreezToQuickBooks"
    ''' <summary>
    ''' Built at module load from the common application data folder plus the company name, which is
    ''' the same base folder EstablishFoldersAndFiles picks when no folder is saved in settings.
    ''' </summary>
    Public qbPathAndFileName As String = Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), My.Application.Info.CompanyName)

    Public baseFolder As String
    Public appFolder As String
    Public logFolder As String
    Public logFile As String
    Public logErrorFile As String
    Public TreezProductList As List(Of String)
    Public TreezAdultMedicalGroupByList As List(Of String)
    Public TreezAdultMedicalTypesList As List(Of String)

    Public TreezAPI As Treez_3_API_Helper.TreezAPI
    Public appSharedUNCLocation As String   'location of common data folder

    Public strXMLAppSettingsFullFileName As String

    Public appSettings As TreezToQBClassHelper.AppSettings
    Public Const QBCustomDataLocationName As String = "Treez2QBCommonLocation"
    ''' <summary>
    ''' Name and GUID are declared in pairs, one pair for the local common location and one for the
    ''' UNC location.
    ''' </summary>
    Public Const QBCustomDataLocationGUID As String = "{3C76AE7B-0F20-49CF-85C4-B50D087CF78E}"
    Public Const QBCustomDataLocationUNCName As String = "Treez2QBCommonUNCLocation"
    Public Const QBCustomDataLocationUNCGUID As String = "{62E520A8-DBA8-4AC6-8FF5-17F060B7E0CF}"

#End Region
    Public useCurrentOpenQBFile As Boolean = False

    ''' <summary>
    ''' Explicit values 0 to 2 let the entity type round-trip as a plain integer.
    ''' </summary>
    Enum TreezEntityType
        Retail = 0
        Distribution = 1
        Cultivation = 2
    End Enum

    'Retail Items
    Public Function ConvertToUncPath(ByVal filePath As String) As [String]
        'this converts a path on a mapped drive to its corresponding unc network path
        'Example c:\public\files.txt will be converted
        'to \\{my computer}\public\files.txt
        Dim driveLetter As String = Path.GetPathRoot(filePath).Replace("\", Nothing)
        ' Starts as the drive letter itself, so if no mapped network drive matches, the Replace
        ' below swaps the letter for itself and the path comes back unchanged.
        Dim returnValue As String = driveLetter
        ' Queries WMI for every logical disk; DriveType 4 is a network drive, so local drives such
        ' as C: never match and keep their drive-letter path.
        Dim diskQuery As ObjectQuery = New ObjectQuery("select * from Win32_LogicalDisk")
        'this section compares writes the actual path and file  not network path
        Using query As ManagementObjectSearcher = New ManagementObjectSearcher(diskQuery)
            ' Caption holds the drive letter with its colon (for example "Z:"), matching
            ' driveLetter once the backslash is stripped from "Z:\" above.
            For Each share As ManagementObject In query.Get()
                If (share("DriveType").ToString() = "4") Then
                    If driveLetter = share("Caption").ToString() Then
                        'this is for writing the actual path and file to the 
                        'control set Client/Common
                        'note share name represents actual shared name of device on network
                        returnValue = share("ProviderName").ToString()
                        Exit For
                    End If
                End If
            Next
        End Using
        ' Replace changes every occurrence of the drive text in the string, not only the leading
        ' root.
        Return filePath.Replace(driveLetter, returnValue)
    End Function

   
    ''' <summary>
    ''' Returns True when either argument is Nothing, because the comparison is skipped entirely and
    ''' the result stays at its initial True.
    ''' </summary>
    Public Function CompareObjects(ByVal source1 As Object, ByVal source2 As Object, Optional ByVal excludeList As List(Of String) = Nothing) As Boolean
        CompareObjects = True
        Try
            If Not source1 Is Nothing AndAlso Not source2 Is Nothing Then
                If excludeList Is Nothing Then
                    excludeList = New List(Of String)
                End If
                With source1
                    ' Get type data.
                    Dim type As Type = source1.GetType()
                    ' Properties are read from source1's type only, so source2 must expose the
                    ' same properties; if it does not, GetValue throws and the Catch turns that
                    ' into False.
                    Dim props As System.Reflection.PropertyInfo() = type.GetProperties()
                    For Each currProp As System.Reflection.PropertyInfo In props
                        Dim propName As String = currProp.Name
                        ' Exclusion matches exact property names with the list's default string
                        ' comparison, so letter case must match.
                        If Not excludeList.Contains(propName) Then
                            'See if this is a KVP
                            If currProp.PropertyType.Name.Contains("KeyValuePair") Then
                                If currProp.GetValue(source1).Key <> currProp.GetValue(source2).Key Or
                                    currProp.GetValue(source1).Value <> currProp.GetValue(source2).Value Then
                                    CompareObjects = False
                                    Exit For
                                End If
                            ElseIf currProp.PropertyType.Name = "KVP" Then
                                If currProp.GetValue(source1).Key <> currProp.GetValue(source2).Key Or
                                    currProp.GetValue(source1).Value <> currProp.GetValue(source2).Value Then
                                    CompareObjects = False
                                    Exit For
                                End If
                            Else
                                ' The comparison is late-bound on Object values, and the loop
                                ' stops at the first property that differs.
                                If currProp.GetValue(source1) <> currProp.GetValue(source2) Then
                                    CompareObjects = False
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End With
            End If
        Catch ex As Exception
            ' Any failure while reading or comparing a property, such as an indexed property or a
            ' mismatched type, reports the objects as different.
            CompareObjects = False
        End Try
    End Function

    Public Sub DeleteOldLogs(logFileName As String, baseFileName As String, LogFileRetention As Integer)
        Dim fileDate As DateTime = Now()
        ' Cutoff is midnight LogFileRetention days ago; with a retention of 7, files created on
        ' the cutoff day are kept and only earlier ones are deleted.
        fileDate = fileDate.AddDays(-LogFileRetention)
        Dim deleteOlderThan As DateTime = fileDate.Date
        ' Reads the module-level logFolder, so EstablishFoldersAndFiles must already have run.
        Dim dirInfo As New IO.DirectoryInfo(logFolder)
        CommonMethod.LogEntry(logFileName, "Deleting " & baseFileName & " files older than " & deleteOlderThan.ToShortDateString, False)
        ' baseFileName is used as a GetFiles search pattern, so wildcards such as
        ' "Processing_*.Log" select a whole family of dated logs.
        For Each fi As IO.FileInfo In dirInfo.GetFiles(baseFileName)
            fileDate = fi.CreationTime
            ' Age is judged by file creation date, not last write time; a retention of 0 deletes
            ' every matching file created before today.
            If fileDate.Date < deleteOlderThan Then
                CommonMethod.LogEntry(logFileName, "   " & fi.Name & " deleted", False)
                File.Delete(fi.FullName)
            End If
        Next
    End Sub

    'Truncates field and returns warn message
    Public Function TrimQBField(ByVal fieldName As String, ByVal fieldData As String, ByVal maxLength As Integer, ByRef msg As String) As String
        ' msg is always cleared first, so an empty msg tells the caller no truncation happened.
        TrimQBField = fieldData
        msg = ""
        If fieldData.Length > maxLength Then
            ' Keeps the first maxLength characters; "Blue Dream Pre-Roll" with maxLength 10
            ' becomes "Blue Dream" and msg reports the new value.
            TrimQBField = TrimQBField.Substring(0, maxLength)
            msg = ("QB Field " & fieldName & " max Length is " & maxLength.ToString & ". Truncated to """ & TrimQBField & """")
        End If
    End Function

    Public Sub EstablishFoldersAndFiles()
        'get base folders to store current and historical records. Stored under Common App Data folder 

        'Get shared folder path
        If My.Settings.CommonDataFolder Is Nothing OrElse String.IsNullOrEmpty(My.Settings.CommonDataFolder) Then
            baseFolder = Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), My.Application.Info.CompanyName)
            appFolder = Path.Combine(baseFolder, My.Application.Info.ProductName)
            My.Settings.CommonDataFolder = appFolder
            My.Settings.Save()
        Else
            baseFolder = My.Settings.CommonDataFolder
            ' A saved folder is used as both base and app folder, so logs then sit directly under
            ' that folder's Logs subfolder.
            appFolder = My.Settings.CommonDataFolder
        End If
        logFolder = Path.Combine(appFolder, "Logs")
        ' Each level is created separately so a missing parent is made before its child.
        If Not String.IsNullOrEmpty(My.Settings.CommonDataFolder) Then
            If Not My.Computer.FileSystem.DirectoryExists(baseFolder) Then
                My.Computer.FileSystem.CreateDirectory(baseFolder)
            End If
            If Not My.Computer.FileSystem.DirectoryExists(appFolder) Then
                My.Computer.FileSystem.CreateDirectory(appFolder)
            End If
            If Not My.Computer.FileSystem.DirectoryExists(logFolder) Then
                My.Computer.FileSystem.CreateDirectory(logFolder)
            End If
        End If

        ' The date is captured once per call, so a run that crosses midnight keeps writing to the
        ' file named for the day this method ran.
        logFile = logFolder & "\Processing_" & Date.Now.ToString("yyyyMMdd") & ".Log"
        logErrorFile = logFolder & "\Processing_Error_" & Date.Now.ToString("yyyyMMdd") & ".Log"
    End Sub

    Public Function GetDataExtValue(ByVal comp As QBSDKHelperV2.QBSDKHelper.Company, ByVal ownerID As String) As String
        GetDataExtValue = ""
        Try
            ' Filters the company's data-extension list by owner ID.
            Dim dataExtMatchList As IEnumerable(Of QBSDKHelperV2.QBSDKHelper.QBDataExt) = From x In comp.DataExtRetList Where x.OwnerID = ownerID
            ' Only an exact single match yields a value; zero or several matches leave the
            ' empty-string default.
            If dataExtMatchList.Count = 1 Then
                GetDataExtValue = dataExtMatchList.Single.DataExtValue
            End If
        Catch ex As Exception

        End Try

    End Function

    Public Function GetItemOtherChargeList(Optional ByVal activeStatus As QBSDKHelperV2.QBSDKHelper.ActiveStatus = QBSDKHelperV2.QBSDKHelper.ActiveStatus.ActiveOnly, Optional ByVal fullNameList As List(Of String) = Nothing) As List(Of QBSDKHelperV2.QBSDKHelper.ItemOtherCharge)
        Dim itemOtherCharges As New List(Of QBSDKHelperV2.QBSDKHelper.ItemOtherCharge)
        Dim query As New QBSDKHelperV2.QBSDKHelper.ItemOtherChargeQuery
        Try
            query.ActiveStatus = activeStatus
            ' A null or empty name list leaves FullNameList unset, so the query returns every item
            ' with the requested active status.
            If fullNameList IsNot Nothing AndAlso fullNameList.Count > 0 Then query.FullNameList = fullNameList
            itemOtherCharges = query.QueryList(qbconn, qbResponse)
        Catch ex As Exception
            ' The rethrown exception carries the original message and stack trace as text but not
            ' the original as InnerException.
            Throw New Exception("GetItemOtherChargeList Error: " & ex.Message & " Stack Trace: " & ex.StackTrace)
        End Try
        Return itemOtherCharges
    End Function

    Public Function GetItemNonInventoryList(Optional ByVal activeStatus As QBSDKHelperV2.QBSDKHelper.ActiveStatus = QBSDKHelperV2.QBSDKHelper.ActiveStatus.ActiveOnly, Optional ByVal fullNameList As List(Of String) = Nothing) As List(Of QBSDKHelperV2.QBSDKHelper.ItemNonInventory)
        Dim itemNonInventoryList As New List(Of QBSDKHelperV2.QBSDKHelper.ItemNonInventory)
        Dim query As New QBSDKHelperV2.QBSDKHelper.ItemNonInventoryQuery
        Try
            query.ActiveStatus = activeStatus
            If fullNameList IsNot Nothing AndAlso fullNameList.Count > 0 Then query.FullNameList = fullNameList
            itemNonInventoryList = query.QueryList(qbconn, qbResponse)
        Catch ex As Exception
            Throw New Exception("GetItemNonInventoryList Error: " & ex.Message & " Stack Trace: " & ex.StackTrace)
        End Try
        Return itemNonInventoryList
    End Function

    Public Function GetItemPaymentList(Optional ByVal activeStatus As QBSDKHelperV2.QBSDKHelper.ActiveStatus = QBSDKHelperV2.QBSDKHelper.ActiveStatus.ActiveOnly, Optional ByVal fullNameList As List(Of String) = Nothing) As List(Of QBSDKHelperV2.QBSDKHelper.ItemPayment)
        Dim itemPaymentList As New List(Of QBSDKHelperV2.QBSDKHelper.ItemPayment)
        Dim query As New QBSDKHelperV2.QBSDKHelper.ItemPaymentQuery
        Try
            query.ActiveStatus = activeStatus
            If fullNameList IsNot Nothing AndAlso fullNameList.Count > 0 Then query.FullNameList = fullNameList
            itemPaymentList = query.QueryList(qbconn, qbResponse)
        Catch ex As Exception
            Throw New Exception("GetItemPaymentList Error: " & ex.Message & " Stack Trace: " & ex.StackTrace)
        End Try
        Return itemPaymentList
    End Function

    Public Function GetItemSubtotalList(Optional ByVal activeStatus As QBSDKHelperV2.QBSDKHelper.ActiveStatus = QBSDKHelperV2.QBSDKHelper.ActiveStatus.ActiveOnly, Optional ByVal fullNameList As List(Of String) = Nothing) As List(Of QBSDKHelperV2.QBSDKHelper.ItemSubtotal)
        Dim itemSubtotalList As New List(Of QBSDKHelperV2.QBSDKHelper.ItemSubtotal)
        Dim query As New QBSDKHelperV2.QBSDKHelper.ItemSubtotalQuery
        Try
            query.ActiveStatus = activeStatus
            ' Here only Nothing is filtered out, so an empty list is still assigned to
            ' FullNameList, unlike the other-charge, non-inventory and payment helpers.
            If fullNameList IsNot Nothing Then query.FullNameList = fullNameList
            itemSubtotalList = query.QueryList(qbconn, qbResponse)
        Catch ex As Exception
            Throw New Exception("GetItemSubtotalList Error: " & ex.Message & " Stack Trace: " & ex.StackTrace)
        End Try
        Return itemSubtotalList
    End Function

    Public Function GetItemDiscountList(Optional ByVal activeStatus As QBSDKHelperV2.QBSDKHelper.ActiveStatus = QBSDKHelperV2.QBSDKHelper.ActiveStatus.ActiveOnly, Optional ByVal fullNameList As List(Of String) = Nothing) As List(Of QBSDKHelperV2.QBSDKHelper.ItemDiscount)
        Dim itemDiscountList As New List(Of QBSDKHelperV2.QBSDKHelper.ItemDiscount)
        Dim query As New QBSDKHelperV2.QBSDKHelper.ItemDiscountQuery
        Try
            query.ActiveStatus = activeStatus
            ' Same null-only check as the subtotal helper: an empty list is still passed to the
            ' query.
            If fullNameList IsNot Nothing Then query.FullNameList = fullNameList
            itemDiscountList = query.QueryList(qbconn, qbResponse)
        Catch ex As Exception
            Throw New Exception("GetItemDiscountList Error: " & ex.Message & " Stack Trace: " & ex.StackTrace)
        End Try
        Return itemDiscountList
    End Function

    ''' <summary>
    ''' Defaults to all statuses, unlike the item helpers, so inactive customers are included unless
    ''' the caller narrows it.
    ''' </summary>
    Public Function GetCustomerList(Optional ByVal activeStatus As QBSDKHelperV2.QBSDKHelper.ActiveStatus = QBSDKHelperV2.QBSDKHelper.ActiveStatus.All, Optional ByVal syncDate As Date? = Nothing) As List(Of QBSDKHelperV2.QBSDKHelper.Customer)
        GetCustomerList = New List(Of QBSDKHelperV2.QBSDKHelper.Customer)
        Dim query As New QBSDKHelperV2.QBSDKHelper.CustomerQuery
        Try
            query.ActiveStatus = activeStatus
            ' When syncDate is given, only customers modified since then are returned, which lets
            ' a caller fetch changes incrementally.
            If syncDate.HasValue Then query.FromModifiedDate = syncDate
            GetCustomerList = query.QueryList(qbconn, qbResponse)
        Catch ex As Exception
            Throw New Exception("GetCustomerList Error: " & ex.Message & " Stack Trace: " & ex.StackTrace)
        End Try
    End Function

    Public Function GetVendorList(Optional ByVal activeStatus As QBSDKHelperV2.QBSDKHelper.ActiveStatus = QBSDKHelperV2.QBSDKHelper.ActiveStatus.All, Optional ByVal syncDate As Date? = Nothing) As List(Of QBSDKHelperV2.QBSDKHelper.Vendor)
        GetVendorList = New List(Of QBSDKHelperV2.QBSDKHelper.Vendor)
        Dim query As New QBSDKHelperV2.QBSDKHelper.VendorQuery
        Try
            query.ActiveStatus = activeStatus
            ' Same incremental filter as GetCustomerList, applied to vendors.
            If syncDate.HasValue Then query.FromModifiedDate = syncDate
            GetVendorList = query.QueryList(qbconn, qbResponse)
        Catch ex As Exception
            Throw New Exception("GetVendorList Error: " & ex.Message & " Stack Trace: " & ex.StackTrace)
        End Try
    End Function

    Public Function GetAccountList(Optional ByVal activeStatus As QBSDKHelperV2.QBSDKHelper.ActiveStatus = QBSDKHelperV2.QBSDKHelper.ActiveStatus.ActiveOnly, Optional ByVal accountTypeList As List(Of QBSDKHelperV2.QBSDKHelper.AccountType) = Nothing, Optional ByVal accountIdList As List(Of String) = Nothing, Optional ByVal accountNameList As List(Of String) = Nothing) As List(Of QBSDKHelperV2.QBSDKHelper.Account)
        GetAccountList = New List(Of QBSDKHelperV2.QBSDKHelper.Account)
        Dim query As New QBSDKHelperV2.QBSDKHelper.AccountQuery
        Try
            ' Filters are exclusive and checked in order: IDs win over names, and names win over
            ' status and type; when IDs or names are given, activeStatus and accountTypeList are
            ' ignored.
            If accountIdList IsNot Nothing AndAlso accountIdList.Count > 0 Then
                query.ListIDList = accountIdList
            ElseIf accountNameList IsNot Nothing AndAlso accountNameList.Count > 0 Then
                query.FullNameList = accountNameList
            Else
                query.ActiveStatus = activeStatus
                ' An empty type list is treated like Nothing and leaves the type filter unset.
                If accountTypeList IsNot Nothing AndAlso accountTypeList.Count > 0 Then query.AccountTypeList = accountTypeList
            End If
            ' The function name is assigned so the query result is returned; if QueryList throws,
            ' the wrapped exception is raised instead.
            GetAccountList = query.QueryList(qbconn, qbResponse)
        Catch ex As Exception
            Throw New Exception("GetAccountList Error: " & ex.Message & " Stack Trace: " & ex.StackTrace)
        End Try
    End Function

    Public Function GetClassList(Optional ByVal activeStatus As QBSDKHelperV2.QBSDKHelper.ActiveStatus = QBSDKHelperV2.QBSDKHelper.ActiveStatus.ActiveOnly, Optional ByVal fullNameList As List(Of String) = Nothing) As List(Of QBSDKHelperV2.QBSDKHelper.[Class])
        GetClassList = New List(Of QBSDKHelperV2.QBSDKHelper.[Class])
        Dim query As New QBSDKHelperV2.QBSDKHelper.ClassQuery
        Try
            query.ActiveStatus = activeStatus
            ' As in the subtotal and discount helpers, an empty but non-null list is still
            ' assigned to FullNameList.
            If fullNameList IsNot Nothing Then query.FullNameList = fullNameList
            GetClassList = query.QueryList(qbconn, qbResponse)
        Catch ex As Exception
            Throw New Exception("GetClassList Error: " & ex.Message & " Stack Trace: " & ex.StackTrace)
        End Try
    End Function

End Module

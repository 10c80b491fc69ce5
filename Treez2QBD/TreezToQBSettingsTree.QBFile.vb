' Detects which QuickBooks company file is open, fills the desktop entry fields from it, selects
' the matching saved entry in lbQBFiles, and turns those fields back into a QBFileInfo record.
' CheckOpenQBFile drives the flow. It opens the shared qbconn and sets qbComp, then calls
' UpdateDeskTopScreenFields, which reads both fields and so must run while the connection is open.
' UpdateCurrentLBQBFile relies on SetQBFileFromEntry to fill currentQBFileInfo before it appends
' it to qbFileInfoList.
Imports Treez2QBD.TreezToQBClassHelper
Imports Treez2QBD.TreezToQBMethodHelper

Partial Public Class TreezToQBSettingsTree
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Tries the file currently open in QuickBooks first. If that throws and a list entry is
    ''' selected, it retries with the path in txtQBPathOrRealm. The Finally block closes qbconn on
    ''' every path, so callers never get an open connection back.
    ''' </summary>
    Private Sub CheckOpenQBFile()

        connInfo.UseCurrentOpenQBFile = True

        qbconn = New QBSDKHelperV2.QBSDKHelper.QBConnection

        Try
            qbconn.Open(connInfo)
            If qbconn.isValidQBConnection(connInfo) Then
                Dim qbCompQuery As New QBSDKHelperV2.QBSDKHelper.CompanyQuery
                qbComp = qbCompQuery.GetCompany(qbconn, qbResponse)

            End If

            ' No company file name means no file is open; with a saved entry selected, the
            ' current-open-file setting is switched off.
            If IsNothing(qbconn.CurrentQBCompanyFileName) Then
                If lbQBFiles.SelectedIndex >= 0 Then
                    connInfo.UseCurrentOpenQBFile = False
                    qbconn.Close()
                    qbconn = New QBSDKHelperV2.QBSDKHelper.QBConnection
                    Dim qbCompQuery2 As New QBSDKHelperV2.QBSDKHelper.CompanyQuery
                    qbComp = qbCompQuery2.GetCompany(qbconn, qbResponse)
                End If
            Else
                ' A file is open, so the form offers to add it as a new entry, and Delete stays
                ' off until the open file matches a saved entry.
                btnQBDesktop.Text = "New"
                btnQBDelete.Enabled = False
                If Not IsNothing(qbFileInfoList) Then
                    Try
                        Dim qbCompQuery2 As New QBSDKHelperV2.QBSDKHelper.CompanyQuery
                        qbComp = qbCompQuery2.GetCompany(qbconn, qbResponse)
                        UpdateDeskTopScreenFields()
                        ' The list is searched only when the selected item's text differs from the
                        ' open company's name.
                        If lbQBFiles.Text <> qbComp.CompanyName Then
                            If qbFileInfoList IsNot Nothing Then

                                Dim itemIndex As Integer = 0

                                ' Match on path, not name. If nothing matches, itemIndex ends equal to
                                ' the item count and the selection is cleared. An empty list also
                                ' ends with no selection.
                                For Each qbFileInfo As QBFileInfo In lbQBFiles.Items
                                    If qbFileInfo.QBPathOrRealm = qbconn.CurrentQBCompanyFileName Then
                                        lbQBFiles.SelectedIndex = itemIndex
                                        btnQBDelete.Enabled = True
                                        btnQBSaveFiles.Enabled = True
                                        Exit For
                                    End If
                                    itemIndex += 1
                                    If itemIndex = lbQBFiles.Items.Count Then
                                        btnQBSaveFiles.Enabled = True
                                    End If
                                Next
                                If itemIndex >= lbQBFiles.Items.Count Then
                                    lbQBFiles.SelectedIndex = -1
                                    ' An empty list never reaches the check in the loop.
                                    btnQBSaveFiles.Enabled = True
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        MessageBox.Show("Cannot read the open QuickBooks file." & vbLf & vbLf & ex.Message, "File Open Error")
                    End Try
                Else
                    UpdateDeskTopScreenFields()
                    btnQBSaveFiles.Enabled = True

                End If
            End If
        Catch ex As Exception
            ' The first attempt failed, so the selected entry's path is tried instead. Refresh
            ' repaints the label at once, so the message shows before the blocking Open call.
            If lbQBFiles.SelectedIndex >= 0 Then
                lblQBFileStatus.ForeColor = Color.Red
                lblQBFileStatus.Text = "Connecting to " & txtQBPathOrRealm.Text
                lblQBFileStatus.Refresh()
                ' The retry mode comes from the form's useCurrentOpenQBFile field, not from the
                ' True set at the start of this method.
                connInfo.UseCurrentOpenQBFile = useCurrentOpenQBFile
                connInfo.QbFileAndPath = txtQBPathOrRealm.Text
                qbconn.Close()
                qbconn = New QBSDKHelperV2.QBSDKHelper.QBConnection
                Try
                    qbconn.Open(connInfo)
                    If qbconn.isValidQBConnection(connInfo) Then
                        Dim qbCompQuery As New QBSDKHelperV2.QBSDKHelper.CompanyQuery
                        qbComp = qbCompQuery.GetCompany(qbconn, qbResponse)
                        UpdateDeskTopScreenFields()
                        If qbFileInfoList IsNot Nothing Then

                            Dim itemIndex As Integer = 0

                            ' This is the same path match as above, but an unmatched file leaves
                            ' the previous selection in place instead of clearing it.
                            For Each qbFileInfo As QBFileInfo In lbQBFiles.Items
                                If qbFileInfo.QBPathOrRealm = qbconn.CurrentQBCompanyFileName Then
                                    lbQBFiles.SelectedIndex = itemIndex
                                    btnQBDesktop.Text = "New"
                                    btnQBDelete.Enabled = True
                                    btnQBSaveFiles.Enabled = True
                                    Exit For
                                End If
                                itemIndex += 1
                                If itemIndex = lbQBFiles.Items.Count Then
                                    btnQBSaveFiles.Enabled = True
                                End If
                            Next
                        End If
                    End If
                Catch ex2 As Exception
                    MessageBox.Show("Cannot open the selected QuickBooks file." & vbLf & vbLf & ex2.Message, "File Open Error")
                End Try
                ' The status label is reset whether or not the retry succeeded.
                lblQBFileStatus.ForeColor = Color.Empty
                lblQBFileStatus.Text = ""
                lblQBFileStatus.Refresh()
            Else
                ' The prompt shows only for these two messages, compared case-insensitively
                ' through ToUpper; other failures with no selection show nothing.
                If ex.Message.ToUpper.Contains("COULD NOT START QUICKBOOKS") Or ex.Message.ToUpper.Contains("QUICKBOOKS COMPANY DATA FILE IS NOT OPEN") Then
                    MessageBox.Show("The QuickBooks file you want to add must be open." & vbLf & vbLf & "Please open QuickBooks as Admin and try again", "File Open Error")
                End If
                btnQBDelete.Enabled = False

            End If

        Finally
            If qbconn IsNot Nothing Then qbconn.Close()
        End Try
    End Sub

    Private Sub UpdateCurrentLBQBFile()
        SetQBFileFromEntry()
        ' The list holds the same object as currentQBFileInfo, so later calls to
        ' SetQBFileFromEntry also change the added entry.
        qbFileInfoList.Add(currentQBFileInfo)
    End Sub
    Private Sub SetQBFileFromEntry()
        If currentQBFileInfo Is Nothing Then
            currentQBFileInfo = New QBFileInfo
        End If
        Dim fileId As Guid = Guid.Empty
        ' On failure TryParse leaves fileId at Guid.Empty, so text like "abc" gets a new Guid just
        ' as an empty box does, while a valid Guid string keeps its value.
        Guid.TryParse(txtQBFileID.Text, fileId)
        If String.IsNullOrEmpty(txtQBFileID.Text) Or fileId = Guid.Empty Then
            currentQBFileInfo.Id = Guid.NewGuid
        Else
            currentQBFileInfo.Id = fileId
        End If
        currentQBFileInfo.QBCompanyname = txtQBCompanyName.Text
        currentQBFileInfo.QBPathOrRealm = txtQBPathOrRealm.Text
        currentQBFileInfo.QBVersion = txtQBVersion.Text
        currentQBFileInfo.ReportingUser = txtQBReportUser.Text
        currentQBFileInfo.ReportingPassword = txtQBReportPassword.Text

        ' The checkbox records inactivity, so Active is its inverse: checked gives False.
        If cbInactive.Checked Then
            currentQBFileInfo.Active = False
        Else
            currentQBFileInfo.Active = True
        End If


    End Sub
    ''' <summary>
    ''' Reads the shared qbComp and qbconn, so GetCompany must have run and the connection must
    ''' still be open. The host query uses that same connection to fetch the product name shown as
    ''' the version.
    ''' </summary>
    Private Sub UpdateDeskTopScreenFields()

        Dim qbHostQuery As New QBSDKHelperV2.QBSDKHelper.HostQuery


        txtQBCompanyName.Text = qbComp.CompanyName
        txtQBPathOrRealm.Text = qbconn.CurrentQBCompanyFileName
        Dim qbHostResponse = qbHostQuery.GetHostQuery(qbconn, qbResponse)
        txtQBVersion.Text = qbHostResponse.ProductName

    End Sub
End Class

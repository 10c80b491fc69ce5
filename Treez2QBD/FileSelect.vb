' Lets the user pick a folder, lists every .QBW file under it and its subfolders, and reports
' which one was chosen. LoadSettings must be called first: it resets the selection, opens a folder
' browser at the remembered folder, fills the list, saves the folder to My.Settings and titles the
' window. Choosing a list entry shows its path in the label and enables Continue. Continue returns
' the label's text as SelectedFile with isCancelled False, while Cancel or closing the window
' leaves isCancelled True. Callers read both properties after the form closes.
Partial Public Class FileSelect

    Private _selectedFile As String

    Private _isCancelled As Boolean

    Public Sub New()

        InitializeComponent()

    End Sub

    Public Property isCancelled As Boolean
        Get
            Return _isCancelled
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Property SelectedFile As String
        Get
            Return _selectedFile
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' compName only affects the window title; Nothing or an empty string leaves the plain title.
    ''' </summary>
    Friend Sub LoadSettings(ByVal compName As String)
        Try
            Dim folderPath As String

            Dim blnErr As Boolean = False

            _isCancelled = False

            'Clear out existing file in the box
            lblSelectedFileDisplay.Text = ""
            _selectedFile = ""


            'Create the folder browser dialog.
            Dim folderBrowserDlg As New FolderBrowserDialog

            ' Continue stays disabled until a list entry is selected, so the label, just emptied
            ' above, can't be returned as the chosen file.
            btnContinue.Enabled = False

            Try
                Dim openResult As DialogResult

                'If a folder was browsed before, use it as the default
                If My.Settings.LastBrowsedFolder <> "" Then
                    folderBrowserDlg.SelectedPath = My.Settings.LastBrowsedFolder
                End If

                folderBrowserDlg.ShowNewFolderButton = False

                'Display the folder browser dialog box.
                openResult = folderBrowserDlg.ShowDialog()

                'If DialogResult.OK, list the files in the folder.
                If openResult = DialogResult.OK Then
                    folderPath = folderBrowserDlg.SelectedPath

                    ListFiles(folderPath)

                    ' The folder is remembered only after OK, so cancelling the browser keeps the
                    ' previous default.
                    My.Settings.LastBrowsedFolder = folderPath
                    My.Settings.Save()

                    ' Until Continue is clicked the selection counts as cancelled, so closing the
                    ' window with its close box cancels it too.
                    _isCancelled = True

                Else
                    'If the Cancel button was clicked, set the return
                    _selectedFile = ""
                    _isCancelled = True

                End If

            Catch ex As System.AccessViolationException
                MsgBox(ex.StackTrace, vbApplicationModal)
                blnErr = True


            Catch ex As Exception
                MsgBox(ex.StackTrace, vbApplicationModal)
                blnErr = True

            Finally
                ' Either catch sets blnErr, so the summary message follows the stack trace shown
                ' there.
                If blnErr Then
                    MsgBox("Program executed with some errors!!!", vbApplicationModal)
                End If
            End Try

            'put name of retail location on window bar
            Me.Text = "Treez To QuickBooks File Selection"

            ' Example: compName "Main St" gives "Treez To QuickBooks File Selection (Main St)".
            If String.IsNullOrEmpty(compName) = False Then
                Me.Text &= " (" & compName & ")"
            End If

            folderPath = ""

        Catch ex As Exception
            MsgBox("Error: " & ex.Message, vbApplicationModal)
        End Try

    End Sub

    Private Sub FileSelect_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        AdjustControlPositions()
    End Sub

    Private Sub AdjustControlPositions()

    End Sub

    Private Sub ListFiles(ByVal folderPath As String)

        Dim myFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Dim filtertype(0) As String

        Try
            filtertype(0) = "*.QBW"

            ' With SearchAllSubDirectories, choosing Books also lists Books\Old\shop.QBW. The
            ' whole collection comes back from one call, so if it throws, nothing is added to the
            ' list.
            myFiles = My.Computer.FileSystem.GetFiles(folderPath, FileIO.SearchOption.SearchAllSubDirectories, filtertype)

            For Each sFile As String In myFiles
                lstFileList.Items.Add(sFile)
            Next

        Catch ex As Exception
            MessageBox.Show("An error occured for this folder. Try another folder.")
        End Try

    End Sub

    Private Sub lstFileList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstFileList.SelectedIndexChanged
        ' The label, not the list, holds the path that Continue returns.
        lblSelectedFileDisplay.Text = CStr(lstFileList.SelectedItem)
        btnContinue.Enabled = True
    End Sub
    Private Sub btnContinue_Click(sender As Object, e As EventArgs) Handles btnContinue.Click

        _selectedFile = lblSelectedFileDisplay.Text
        _isCancelled = False

        MyBase.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        ' Clearing SelectedFile means a caller sees an empty path whenever isCancelled is True
        ' after Cancel.
        _selectedFile = ""
        _isCancelled = True

        MyBase.Close()
    End Sub

End Class

' Saves or deletes QuickBooks file entries in qbFileInfoList, persists the list, then refreshes
' the list box and clears the entry fields.
Imports Treez2QBD.TreezToQBClassHelper

Partial Public Class TreezToQBSettingsTree
    Inherits System.Windows.Forms.Form

    Private Sub btnQBSaveFiles_Click(sender As Object, e As EventArgs) Handles btnQBSaveFiles.Click

        If txtQBCompanyName.Text <> "" Then
            ' Editing replaces the selected entry, which assumes list box indexes match
            ' qbFileInfoList positions.
            If lbQBFiles.SelectedIndex >= 0 Then
                qbFileInfoList.RemoveAt(lbQBFiles.SelectedIndex)
            End If
            SetQBFileFromEntry()
            qbFileInfoList.Add(currentQBFileInfo)
            ' Keeps entries ordered by company name.
            qbFileInfoList.Sort(Function(x, y) x.QBCompanyname.CompareTo(y.QBCompanyname))
        End If

        ' Runs even with an empty company name, adding nothing.
        SaveSettings()
        ResetQBFilesListbox()
        ClearQBInfoFields()
        btnQBDelete.Enabled = False
    End Sub

    Private Sub btnQBDelete_Click(sender As Object, e As EventArgs) Handles btnQBDelete.Click
        If lbQBFiles.SelectedIndex >= 0 Then
            qbFileInfoList.RemoveAt(lbQBFiles.SelectedIndex)
            SaveSettings()
            ResetQBFilesListbox()
            ClearQBInfoFields()
            btnQBDelete.Enabled = False
        End If
    End Sub
End Class

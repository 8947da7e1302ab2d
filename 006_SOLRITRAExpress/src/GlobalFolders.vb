' Dialog for adding one global folder and removing one, closing once Update finishes. On load the
' removal combo is filled from the main window's global folder list, with RemoveFolderCount
' applied to each entry. An added name is validated, appended to the main list and written to the
' INI file; a removal is confirmed, dropped from the INI list and its entries removed from the
' global database. After each change, Main.InitializeFolderLists rebuilds the main window's folder
' lists.
Option Compare Text

Public Class GlobalFolders
    Private Sub GlobalFolders_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim strFolder As String

        lstGlobalFolders = objINIFile.GetGlobalFolders

        For Each strFolder In Main.lstGlobalFoldersMain.Items
            cmbRemove.Items.Add(RemoveFolderCount(strFolder))
        Next
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        Dim lstGlobals As List(Of String)
        Dim strRemoveFolder As String
        Dim strAddFolder As String

        ' Trimmed text is written back so a whitespace-only entry counts as empty and no folder is
        ' added.
        txtAdd.Text = txtAdd.Text.Trim

        'if one is entered add it to the list of global folders
        If txtAdd.Text <> "" Then
            strAddFolder = txtAdd.Text.Trim

            'limit folder name to 24 chars
            If strAddFolder.Length > 24 Then strAddFolder = strAddFolder.Substring(0, 24)

            ' can't support reserved folders
            If objExpressDatabase.IsFixedFolder(strAddFolder) Then
                MsgBox("Error: Cannot use the name of a fixed folder")
                Exit Sub
            End If

            ' can't contain any of "()|;"

            If strAddFolder.Contains("(") Or strAddFolder.Contains(")") Or strAddFolder.Contains("|") Or strAddFolder.Contains(";") Then 'invalid name
                MessageBox.Show("Folder names may not contain '(', ')', '|' or ';' characters.", "Invalid folder name")
                Exit Sub
            End If

            For Each strFolder As String In Main.lstGlobalFoldersMain.Items
                ' Both sides are upper-cased after RemoveFolderCount, so "Work" conflicts with an
                ' existing "WORK".
                If strAddFolder.ToUpper = (RemoveFolderCount(strFolder)).ToUpper Then
                    System.Windows.Forms.MessageBox.Show("This folder name conflicts with the name of an existing folder: " + RemoveFolderCount(strFolder), "Duplicate folder name")
                    Exit Sub
                End If
            Next

            Main.lstGlobalFoldersMain.Items.Add(strAddFolder)

            ' The INI list is re-read, not rebuilt from the main window list, so folders stored
            ' only in the file are kept.
            lstGlobalFolders = objINIFile.GetGlobalFolders
            If Not lstGlobalFolders.Contains(strAddFolder) Then 'just in case it is only in memory
                lstGlobalFolders.Add(strAddFolder)
            End If

            objINIFile.SetGlobalFolders(lstGlobalFolders)
            ' Flushing before InitializeFolderLists writes the new list out first.
            objINIFile.Flush()

            Main.InitializeFolderLists()
            Main.cmbFolders.Text = strAddFolder
        End If

        Dim strFolderName As String = cmbRemove.Text.Trim
        ' if one selected to be removed from folders list do it but first confirm
        If cmbRemove.Text.Trim <> "" Then
            If MsgBox("Are you sure you want to remove the " & ControlChars.Quote & strFolderName & ControlChars.Quote & " folder and" & vbCrLf & "move its contents to the " & ControlChars.Quote & "Deleted Items" & ControlChars.Quote & " folder?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                lstGlobals = objINIFile.GetGlobalFolders
                ' List.Contains matches exact case, but RemoveFolderEntries runs for the typed
                ' name even when the INI list lacks it.
                If lstGlobals.Contains(strFolderName) Then
                    lstGlobals.Remove(strFolderName)
                    objINIFile.SetGlobalFolders(lstGlobals)
                End If

                objINIFile.Flush()
                objGlobalDatabase.RemoveFolderEntries(strFolderName)

                Main.InitializeFolderLists()
            End If
        End If
        ' Add runs before remove, so one click can do both; the dialog closes unless a validation
        ' check exits first.
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub


End Class

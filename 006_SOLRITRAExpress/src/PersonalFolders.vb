Option Compare Text

Public Class PersonalFolders

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        'canceling
        Me.Close()
    End Sub

    ''' <summary>
    ''' Applies the add, then the remove, then closes; a failed add check exits without removing or
    ''' closing.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        Dim wfid As String
        Dim pfl As String   'personal folder list is a semicolon delimited list of personal folder names

        txtAdd.Text = txtAdd.Text.Trim()                    ' Make sure that the surrounding characters are not white space

        If txtAdd.Text = "" Then
            GoTo HaveAddedOrNot : ' User may have not wanted to add a Personal Folder but just delete an existing one.
        End If

        wfid = txtAdd.Text.Trim()
        ' Truncation happens before the checks, so they test the name exactly as it will be
        ' stored.
        If (wfid.Length > 24) Then wfid = wfid.Substring(0, 24)

        If objExpressDatabase.IsFixedFolder(wfid) Then
            MsgBox("Error: Cannot use the name of a fixed folder")
            Exit Sub
        End If

        ' Check for (, ), | and ; characters in name.
        If wfid.Contains("(") Or wfid.Contains(")") Or wfid.Contains("|") Or wfid.Contains(";") Then
            MessageBox.Show("Folder names may not contain '(', ')', '|' or ';' characters.", "Invalid folder name")
            Exit Sub
        End If

        ' If an existing folder (without counters) has the same name, then warn and stop.
        For Each tp As String In Main.lstPersonalFolders.Items
            ' Counters are stripped before comparing, so only the bare names are checked for a
            ' clash.
            If wfid.ToUpper = RemoveFolderCount(tp).ToUpper Then
                ' This folder name already exists
                MessageBox.Show("This folder name conflicts with the name of an existing folder: " + RemoveFolderCount(tp), "Duplicate folder name")
                Exit Sub
            End If
        Next
        Main.lstPersonalFolders.Items.Add(wfid)

        pfl = objINIFile.GetPersonalFolders()
        ' Every stored name keeps a trailing ";", which the removal replace below depends on.
        pfl = pfl & wfid & ";"
        objINIFile.WriteString(CallsignAndQualifier(), "Personal Folders", pfl)
        objINIFile.Flush()

        Main.InitializeFolderLists()                 ' refresh lists

        'update combobox to choose the new added value
        Main.cmbFolders.Text = wfid
HaveAddedOrNot:
        If (cmbRemove.Text.Trim() <> "" AndAlso (MsgBox("Are you sure you want to remove the """ & cmbRemove.Text & """ folder and" & vbCrLf & _
                              "move its contents to the ""Deleted Items"" folder?", vbQuestion + vbYesNo) = vbYes)) Then
            pfl = objINIFile.GetPersonalFolders()
            ' Prefixing ";" lets the first name match ";name;" as well, and Substring(1) drops
            ' that prefix again: "A;B;" without B becomes ";A;" and then "A;".
            pfl = (";" & pfl).Replace(";" & cmbRemove.Text & ";", ";").Substring(1)
            objINIFile.WriteString(CallsignAndQualifier(), "Personal Folders", pfl)
            objINIFile.Flush()

            objExpressDatabase.RemoveFolderEntries(cmbRemove.Text.Trim())       ' Change all of the messages in these folders to the Deleted Items folder
            Main.InitializeFolderLists()
        End If

        'finished
        Me.Close()
    End Sub

    Private Sub PersonalFolders_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim pfl As String
        objINIFile.GetPersonalFolders().Split(";"c) ' Jun 20, 2016 - This line of code is not used in this sub, so why is it here??!!!

        For Each pfl In Main.lstPersonalFolders.Items
            ' Counters are stripped so the selected text matches the name kept in the settings
            ' file.
            cmbRemove.Items.Add(RemoveFolderCount(pfl))
        Next
    End Sub
End Class

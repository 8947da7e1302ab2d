' Edits the group address list kept in Group Addresses.txt in the data directory, where each line
' pairs a group name with the addresses it stands for. Loading parses the file into a
' case-insensitive sorted dictionary, FillList mirrors that dictionary into the list box as "NAME
' = list" lines, and the add, edit and delete handlers change the dictionary and then refresh the
' list. Every change sets blnFileUpdated; only the Close button writes the file back and has the
' database reload the groups, while Cancel and the closing event ask before unsaved changes are
' dropped. Option Compare Text makes the = and <> string tests here ignore case.
Option Compare Text

Public Class GroupAddresses

    ''' <summary>
    ''' Holds -1 whenever the list box has no selection.
    ''' </summary>
    Private intSelectedIndex As Integer = -1
    Private strFileContent As String
    ''' <summary>
    ''' True while the dictionary holds edits that are not yet written to the file.
    ''' </summary>
    Private blnFileUpdated As Boolean
    ''' <summary>
    ''' Maps group name to its space-separated address list; keys sort and match without regard to
    ''' case, so "net" and "NET" are the same group.
    ''' </summary>
    Private dicGroupAddresses As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private Sub GroupAddresses_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ReadGroupAddressFile()
        ' The load only mirrors the file, so nothing is unsaved yet.
        blnFileUpdated = False
        FillList()

    End Sub

    Private Sub ReadGroupAddressFile()
        dicGroupAddresses.Clear()

        If My.Computer.FileSystem.FileExists(strDataDirectory & "Group Addresses.txt") Then
            strFileContent = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Group Addresses.txt")
            If strFileContent <> "" Then
                Dim sr As New System.IO.StringReader(strFileContent)
                While sr IsNot Nothing
                    Dim strLine As String
                    Try
                        ' At the end of the text ReadLine returns Nothing and Trim throws; the
                        ' Catch turns that into the loop exit.
                        strLine = sr.ReadLine.Trim
                    Catch
                        Exit While
                    End Try
                    If strLine Is Nothing Then Exit While
                    '
                    '   Look for an equals sign.  The tactical address
                    '   comes first, followed by the address list.
                    '
                    strLine = strLine.Replace("=", " ")
                    strLine = CleanSpaces(strLine.Replace(";", " "), False)
                    ' The first space splits the name from the list, e.g. "NET K1ABC W2XYZ" gives
                    ' Pos 3, key "NET" and list "K1ABC W2XYZ". A line without a space, or one that
                    ' starts with a space, is skipped.
                    Dim Pos As Integer = strLine.IndexOf(" ")
                    If Pos > 0 Then
                        Dim strGroupName As String = strLine.Substring(0, Pos)
                        Dim strGroupList As String = strLine.Substring(Pos + 1)
                        ' On a duplicate name, ignoring case, the first line in the file wins.
                        If Not dicGroupAddresses.ContainsKey(strGroupName) Then
                            dicGroupAddresses.Add(strGroupName, strGroupList)
                        End If
                    End If
                End While

            End If
        End If

    End Sub

    Private Sub WriteGroupAddressFile()
        Dim strContent As String = ""
        For Each kvp As KeyValuePair(Of String, String) In dicGroupAddresses
            ' Writes the same "name list" form that ReadGroupAddressFile splits at the first
            ' space, so a saved file reads back into the same entries.
            strContent &= kvp.Key & " " & kvp.Value & vbCrLf
        Next

        Try
            My.Computer.FileSystem.WriteAllText(strDataDirectory & "Group Addresses.txt", strContent, False)
            ' When the write fails the flag stays set, so the closing event still offers to
            ' discard the changes.
            blnFileUpdated = False
        Catch
            MsgBox("Unable to create Group Address.txt: " & Err.Description)
        End Try

        ' The database reload runs even after a failed write.
        objExpressDatabase.LoadGroupAddresses()
        objExpressDatabase.RefreshContactsTableEntries()

    End Sub

    Private Sub FillList()
        lstGroupEntries.Items.Clear()
        For Each kvp As KeyValuePair(Of String, String) In dicGroupAddresses
            ' Delete and edit get the key back as the first space-separated token of this text,
            ' which works because keys read from the file hold no spaces.
            lstGroupEntries.Items.Add(kvp.Key & " = " & kvp.Value)
        Next

    End Sub

    Private Sub btnClearEdits_Click(sender As Object, e As EventArgs) Handles btnClearEdits.Click
        EditGroupEntry()

    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        intSelectedIndex = lstGroupEntries.SelectedIndex

        If intSelectedIndex <> -1 Then
            Dim strTokens() As String = lstGroupEntries.Items.Item(intSelectedIndex).ToString.Split(" "c)
            If strTokens.Length > 0 Then
                ' The key is upper-cased before the lookup. The dictionary ignores case, so a key
                ' stored in any other case is still found.
                Dim strGroupName As String = strTokens(0).Trim.ToUpper
                If MessageBox.Show("Remove " & strGroupName & "?", "Confirm removing group address",
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                    ' Cancelling the prompt leaves the list untouched; confirming always refreshes
                    ' it.
                    If dicGroupAddresses.ContainsKey(strGroupName) Then
                        dicGroupAddresses.Remove(strGroupName)
                        blnFileUpdated = True
                    End If
                Else
                    Exit Sub
                End If
                FillList()
            End If
        Else
            MsgBox("No group selected.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
            Exit Sub
        End If

    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        ' An empty dialog adds a group; if the name already exists, UpdateEntry replaces its list.
        Dim f As New AddGroupAddress("", "")
        If f.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim strGroupName As String = CleanGroupName(f.GetGroupName)
            Dim strGroupList As String = CleanSpaces(f.GetGroupList.Replace(";", " "), False)
            UpdateEntry(strGroupName, strGroupList)
        End If

    End Sub

    Private Sub UpdateEntry(strGroupName As String, strGroupList As String)

        ' An empty name leaves the dictionary unchanged.
        If strGroupName = "" Then Exit Sub

        '
        '	If the entry is already in the list, replace the data.  
        '
        If dicGroupAddresses.ContainsKey(strGroupName) Then
            dicGroupAddresses.Item(strGroupName) = strGroupList
        Else
            dicGroupAddresses.Add(strGroupName, strGroupList)
        End If

        ' Marked as changed even if the new list equals the old one.
        blnFileUpdated = True
        FillList()

    End Sub

    Private Function IsValidGroupName(strName As String) As Boolean
        ' Or evaluates both tests every time, since it does not short-circuit.
        Return IsValidCallsign(strName) Or IsValidTacticalAddress(strName, False, 24)
    End Function
    Private Function IsValidAddress(strAddress As String) As Boolean
        Return IsValidCallsign(strAddress) Or
            IsValidTacticalAddress(strAddress, False, 24) Or
            IsValidInternetAddress(strAddress)
    End Function

    Private Function IsValidInternetAddress(strAddress As String) As Boolean
        Dim strParts() As String = strAddress.Split("@"c)
        If strParts.Length <> 2 Then
            Return False
        ElseIf strParts(1).IndexOf(".") = -1 Then
            Return False
        Else
            Return True
        End If

    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        If blnFileUpdated Then
            If MessageBox.Show("Cancel and discard changes?", "Confirm discarding changes",
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                ' Clearing the flag keeps the closing event from asking a second time.
                blnFileUpdated = False
            Else
                Exit Sub
            End If
        End If
        Me.Close()

    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        If blnFileUpdated Then
            ' A successful write clears the flag, so the closing event lets the form close without
            ' a prompt.
            WriteGroupAddressFile()
        End If
        Me.Close()

    End Sub

    Private Sub lstGroupEntries_DoubleClick(sender As Object, e As EventArgs) Handles lstGroupEntries.DoubleClick
        EditGroupEntry()

    End Sub

    Private Sub EditGroupEntry()
        intSelectedIndex = lstGroupEntries.SelectedIndex

        If intSelectedIndex <> -1 Then
            Dim strTokens() As String = lstGroupEntries.Items.Item(intSelectedIndex).ToString.Split(" "c)
            If strTokens.Length > 0 Then
                Dim strGroupName As String = strTokens(0).Trim.ToUpper
                Dim strGroupList As String = ""
                If dicGroupAddresses.ContainsKey(strGroupName) Then
                    strGroupList = dicGroupAddresses.Item(strGroupName)
                End If
                Dim f As New AddGroupAddress(strGroupName, strGroupList)
                If f.ShowDialog = Windows.Forms.DialogResult.OK Then
                    Dim strNewGroupName As String = CleanGroupName(f.GetGroupName)
                    ' Line breaks and semicolons become spaces, so the list stays on one line of
                    ' the file.
                    strGroupList = CleanSpaces(f.GetGroupList.Replace(";", " ").Replace(vbCrLf, " "), False)
                    ' Under Option Compare Text a change only in letter case is not a rename, so
                    ' the old key stays and only its list is replaced.
                    If strNewGroupName <> strGroupName Then
                        If dicGroupAddresses.ContainsKey(strGroupName) Then
                            dicGroupAddresses.Remove(strGroupName)
                        End If
                    End If
                    ' A new name that matches another group overwrites that group's list.
                    UpdateEntry(strNewGroupName, strGroupList)

                End If
            End If
        End If

    End Sub

    Private Sub GroupAddresses_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Also runs after the Cancel and Close buttons, whose cleared flag skips this prompt;
        ' answering No keeps the form open with its edits.
        If blnFileUpdated Then
            If MessageBox.Show("Cancel and discard changes?", "Confirm discarding changes",
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                e.Cancel = True
            Else
                blnFileUpdated = False
            End If
        End If
    End Sub
End Class

' Keeps a ListView of contacts in step with the shared express database. Users can add, edit,
' remove, import and export contacts. Each change goes to objExpressDatabase first. The ListView
' is then updated one item at a time through MakeContactListEntry, or redrawn in full by
' DisplayContacts. The blnUpdated flag records that something changed, so SaveContacts runs when
' the form closes. Import is a loop over FileImportState that moves between the file, column and
' review dialogs until it finishes or is cancelled. Option Compare Text makes = and <> on strings
' ignore case, but String methods such as Replace and IndexOf still match case.
Option Compare Text

Imports System.Text

Public Class Contacts
    ''' <summary>
    ''' Set by add, remove, edit and import. mnuClose_Click and Contacts_FormClosing read it to
    ''' decide whether to call SaveContacts.
    ''' </summary>
    Dim blnUpdated As Boolean = False
    ''' <summary>
    ''' Steps of the import loop in mnuImportContacts_Click. The loop runs until the state is
    ''' ImportFinish or Cancel, and only ImportFinish leads to contacts being added.
    ''' </summary>
    Private Enum FileImportState
        GetFileName
        GetEmailColumn
        ReviewImportList
        ImportFinish
        Cancel
    End Enum


    Private Sub Contacts_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

    End Sub

    Private Sub Contacts_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Places the form at a fixed offset from the main window.
        Me.Top = Globals.objMain.Top + 204
        Me.Left = Globals.objMain.Left + 4

        ' Column order must match the subitem order built in MakeContactListEntry and read back in
        ' GetSelectedContactList and GetSelectedContact.
        lstContacts.Columns.Add("Name", 250)
        lstContacts.Columns.Add("E-mail", 250)
        lstContacts.Columns.Add("Notes", 250)
        lstContacts.Columns.Add("Server", 100)

        DisplayContacts()
    End Sub


    Private Sub DisplayContacts()
        Dim objContact As ContactEntry
        Dim objNewListEntry As ListViewItem


        ' Rebuilds the list from scratch, so any earlier selection is lost; the first row is
        ' reselected below.
        lstContacts.Items.Clear()
        ' The database lock is held while enumerating GetContacts so the collection is read as one
        ' consistent pass.
        SyncLock (Globals.objDatabaseLock)
            For Each SearchKey As KeyValuePair(Of String, ContactEntry) In Globals.objExpressDatabase.GetContacts ' Step through the sorted list
                objContact = SearchKey.Value
                objNewListEntry = MakeContactListEntry(objContact)

                lstContacts.Items.Add(objNewListEntry)
            Next
            ' The Integer count converts to Boolean, so any nonzero count selects the first row
            ' and an empty list selects nothing.
            If lstContacts.Items.Count Then lstContacts.Items(0).Selected = True
        End SyncLock
    End Sub

    Private Sub mnuAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAdd.Click
        Dim objDlg As ContactEdit = New ContactEdit
        ' The dialog edits this new object in place, and this same object is what gets stored.
        ' strCall below is only a cleaned copy used for validation and messages; the stored
        ' strContact keeps what the user typed.
        Dim objNewContact As ContactEntry = New ContactEntry
        Dim strCall As String

        objDlg.objContact = objNewContact
        objDlg.Text = "Add contact"
        If objDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            strCall = objNewContact.strContact.Trim
            If strCall <> "" Then
                ' String.Replace matches case, so the three casings of the prefix are removed one
                ' by one. For example, "smtp:abc;" becomes "abc", then "ABC" below because it has
                ' no "@".
                strCall = strCall.Replace("smtp:", "")
                strCall = strCall.Replace("SMTP:", "")
                strCall = strCall.Replace("Smtp:", "")
                strCall = strCall.Replace(",", "")
                strCall = strCall.Replace(";", "")
                ' Removing the domain upper-cases the whole address and leaves a bare name, which
                ' is then checked as a callsign. Export adds "@tortatra.org" back to any address
                ' without "@".
                If strCall.ToUpper.IndexOf("@TORTATRA.ORG") <> -1 Then
                    strCall = strCall.ToUpper.Replace("@TORTATRA.ORG", "")
                End If
                ' Text without "@" is treated as a radio address and upper-cased; anything with
                ' "@" is treated as e-mail and lower-cased.
                If strCall.IndexOf("@") = -1 Then
                    strCall = strCall.ToUpper.Trim
                Else
                    strCall = strCall.ToLower.Trim
                End If
                If strCall <> "" Then

                    ' Anything that passes as a callsign, tactical address or group address is
                    ' accepted. If AddContact returns False, the list row is not added.
                    If Globals.objSELSALORInterop.IsValidCallsign(strCall) Or IsValidTacticalAddress(strCall, False, 24) Or Globals.objExpressDatabase.IsGroupAddress(strCall) Then
                        If objExpressDatabase.AddContact(objNewContact) Then
                            Dim objNewListEntry As ListViewItem = MakeContactListEntry(objNewContact)
                            lstContacts.Items.Add(objNewListEntry)
                        End If
                    Else
                        ' Text with no "@" that fails all three checks is rejected with a message.
                        ' Text with "@" is accepted as an e-mail address without further checks.
                        If strCall.IndexOf("@") = -1 Then
                            MsgBox(strCall & " is not a valid radio callsign, tactical address or group address", MsgBoxStyle.Information)
                        Else
                            If objExpressDatabase.AddContact(objNewContact) Then
                                Dim objNewListEntry As ListViewItem = MakeContactListEntry(objNewContact)
                                lstContacts.Items.Add(objNewListEntry)
                            End If
                            ' The whitelist hint is shown once per run, guarded by a shared global
                            ' flag.
                            If Globals.blnGaveContactAddConfirmation = False Then
                                Globals.blnGaveContactAddConfirmation = True
                                MsgBox("E-mail address '" & strCall & "' added to contact list." & vbCr & "Send to this address to add it to whitelist.", MsgBoxStyle.Information)
                            End If
                        End If
                    End If
                    ' Set for any non-empty cleaned address, including one rejected above.
                    blnUpdated = True
                End If
            End If
        End If
    End Sub

    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        If blnUpdated Then Call objExpressDatabase.SaveContacts()

        Me.Close()
    End Sub

    Private Sub mnuRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemove.Click
        RemoveContact()
    End Sub

    Private Sub RemoveContact()
        Dim objDialogResult As DialogResult
        ' Entries are rebuilt from the displayed row text. If a contact's name was blank, its name
        ' column shows the address, so that is the name used as the removal key.
        Dim lstContacts2Remove As List(Of ContactEntry) = GetSelectedContactList()

        ' Pressing Delete or using the menu with no selection does nothing. One contact gets a
        ' prompt naming it; several get a prompt with the count.
        If lstContacts2Remove.Count = 0 Then Exit Sub
        If lstContacts2Remove.Count = 1 Then
            objDialogResult = MessageBox.Show("Remove " & lstContacts2Remove(0).strName & "?", "Confirm removing contact", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
        Else
            objDialogResult = MessageBox.Show("Remove " & lstContacts2Remove.Count & " contacts?", "Confirm removing contacts", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
        End If
        If objDialogResult = DialogResult.OK Then
            For Each objContact As ContactEntry In lstContacts2Remove
                Call objExpressDatabase.RemoveContact(objContact.strName)
            Next
            ' The list is redrawn from the database rather than removing rows one by one, which
            ' also resets the selection to the first row.
            DisplayContacts()
            blnUpdated = True
        End If
    End Sub

    Private Function GetSelectedContactList() As List(Of ContactEntry)
        Dim objSelectedItems As ListView.SelectedListViewItemCollection = lstContacts.SelectedItems

        Dim lstContactEntry As List(Of ContactEntry) = New List(Of ContactEntry)
        ' Builds fresh ContactEntry objects from the four subitems rather than fetching the
        ' database objects.
        For Each listItem As ListViewItem In objSelectedItems
            Dim objContact = New ContactEntry()
            objContact.strName = listItem.SubItems(0).Text
            objContact.strContact = listItem.SubItems(1).Text
            objContact.strNotes = listItem.SubItems(2).Text
            objContact.strPostOfficeServer = listItem.SubItems(3).Text
            lstContactEntry.Add(objContact)
        Next
        Return lstContactEntry
    End Function

    Private Function GetSelectedContact(intIndex As Integer) As ContactEntry
        ' A negative index means no selection, and Nothing lets EditContact stop early.
        If intIndex < 0 Then Return Nothing

        Dim listItem As ListViewItem = lstContacts.Items(intIndex)
        Dim objContact = New ContactEntry()
        objContact.strName = listItem.SubItems(0).Text
        objContact.strContact = listItem.SubItems(1).Text
        objContact.strNotes = listItem.SubItems(2).Text
        objContact.strPostOfficeServer = listItem.SubItems(3).Text
        Return objContact
    End Function

    Private Function GetSelectedIndex() As Integer
        Dim objSelectedIndices = lstContacts.SelectedIndices
        Dim intSelectedIndex As Integer = -1
        ' Only the first selected row is used when several are selected; the result is -1 when
        ' none is selected.
        If objSelectedIndices.Count > 0 Then intSelectedIndex = objSelectedIndices.Item(0)
        Return intSelectedIndex
    End Function

    Private Sub mnuImportContacts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImportContacts.Click
        Dim objImportList As List(Of ContactEntry) = New List(Of ContactEntry)
        Dim strFileName As String
        Dim intCol As Integer
        Dim dialresult As DialogResult
        Dim objImportState As FileImportState
        Dim strColumnDelimiter As String
        Dim intNumImportInvalid As Integer
        Dim intNameColumn As Integer
        Dim intEmailColumn As Integer
        Dim intNotesColumn As Integer
        Dim intServerColumn As Integer
        Dim objGetFileName As GetFileName = New GetFileName
        Dim objCsvFile As CSVparse = New CSVparse
        Dim objSelectCsvColumns As SelectCsvColumns = New SelectCsvColumns
        Dim objContactsImportReview As ContactsImportReview = New ContactsImportReview

        ' These dialogs are created once and reused on each pass of the loop, so a Retry reopens
        ' them with their previous values.
        objGetFileName.CurrentFileName = "C:\"
        objGetFileName.ColumnDelimiter = "*"

        objImportState = FileImportState.GetFileName
        Do While (objImportState <> FileImportState.ImportFinish) And _
                (objImportState <> FileImportState.Cancel)

            Select Case objImportState
                Case FileImportState.GetFileName
                    ' Now read the CSV file...

                    dialresult = objGetFileName.ShowDialog
                    ' Cancelling the file dialog ends the import. A failed read keeps the state at
                    ' GetFileName, so the dialog opens again.
                    If dialresult = Windows.Forms.DialogResult.OK Then
                        strFileName = objGetFileName.CurrentFileName
                        Dim objFileType As GetFileName.ImportFileType = objGetFileName.CurrentFileType
                        strColumnDelimiter = objGetFileName.ColumnDelimiter
                        Select Case objFileType
                            Case GetFileName.ImportFileType.CSVfile
                                ' A file is accepted only if it reads and has at least one column.
                                ' The delimiter is then taken back from the parser and used from
                                ' there on.
                                If objCsvFile.ReadFile(strFileName, strColumnDelimiter) AndAlso objCsvFile.NumberOfColumns > 0 Then
                                    strColumnDelimiter = objCsvFile.ColumnDelimiter
                                    objImportState = FileImportState.GetEmailColumn
                                Else
                                    MsgBox("Unable to open the file: " & strFileName, MsgBoxStyle.Exclamation)
                                End If
                            Case Else
                                ' Any other file type is read as one column, so both name and
                                ' contact come from column 0 and notes and server are switched off
                                ' with -1.
                                If objCsvFile.ReadSingleColumnFile(strFileName) Then
                                    intNameColumn = 0
                                    intEmailColumn = 0
                                    intNotesColumn = -1
                                    intServerColumn = -1
                                    objImportState = FileImportState.ReviewImportList
                                Else
                                    MsgBox("Unable to open the file: " & strFileName, MsgBoxStyle.Exclamation)
                                End If
                        End Select
                    Else
                        objImportState = FileImportState.Cancel
                    End If

                Case FileImportState.GetEmailColumn
                    objSelectCsvColumns.SetNumColumns(objCsvFile.NumberOfColumns)
                    For intCol = 0 To objCsvFile.NumberOfColumns - 1
                        ' Row 0 supplies the column titles, which is why ContactsCleanEmail starts
                        ' at row 1.
                        objSelectCsvColumns.SetColumnName(intCol, objCsvFile.CellValue(0, intCol))
                    Next
                    dialresult = objSelectCsvColumns.ShowDialog
                    If dialresult = Windows.Forms.DialogResult.OK Then
                        intNameColumn = objSelectCsvColumns.SelectedNameColumn
                        intEmailColumn = objSelectCsvColumns.SelectedContactColumn
                        intNotesColumn = objSelectCsvColumns.SelectedNotesColumn
                        intServerColumn = objSelectCsvColumns.SelectedServerColumn
                        objImportState = FileImportState.ReviewImportList
                    ElseIf dialresult = Windows.Forms.DialogResult.Retry Then
                        objImportState = FileImportState.GetFileName
                    Else
                        objImportState = FileImportState.Cancel
                    End If

                Case FileImportState.ReviewImportList
                    ' The list is rebuilt from the parsed array on every review pass, so new
                    ' column choices take effect and intNumImportInvalid is recounted.
                    objImportList = ContactsCleanEmail(objCsvFile.CSVarray, intNameColumn, intEmailColumn, intNotesColumn, intServerColumn, intNumImportInvalid)
                    objContactsImportReview.SetContactsList(objImportList)
                    dialresult = objContactsImportReview.ShowDialog
                    If dialresult = Windows.Forms.DialogResult.OK Then
                        objImportState = FileImportState.ImportFinish
                    ElseIf dialresult = Windows.Forms.DialogResult.Retry Then
                        objImportState = FileImportState.GetEmailColumn
                    Else
                        objImportState = FileImportState.Cancel
                    End If
            End Select
        Loop


        If objImportState <> FileImportState.Cancel Then
            Dim intNumAdded As Integer = 0
            Dim intNumDuplicates As Integer = 0
            For Each objNewContact As ContactEntry In objImportList
                ' Imported addresses get the same domain stripping as mnuAdd_Click, which
                ' upper-cases the whole contact. They are not checked as callsigns.
                If objNewContact.strContact.ToUpper.IndexOf("@TORTATRA.ORG") <> -1 Then
                    objNewContact.strContact = objNewContact.strContact.ToUpper.Replace("@TORTATRA.ORG", "")
                End If

                ' A False return from AddContact is counted as a duplicate.
                If objExpressDatabase.AddContact(objNewContact) Then
                    Dim objNewListEntry As ListViewItem = MakeContactListEntry(objNewContact)
                    lstContacts.Items.Add(objNewListEntry)
                    intNumAdded += 1
                Else
                    intNumDuplicates += 1
                End If
            Next
            blnUpdated = True

            ' The "###0" format prints a plain whole number with no group separators, and zero
            ' prints as "0".
            MsgBox(Format(intNumAdded, "###0") & " new contacts were added." & vbCrLf _
                 & Format(intNumDuplicates, "###0") & " duplicate entries were ignored." & vbCrLf _
                 & Format(intNumImportInvalid, "###0") & " invalid entries were discarded.", MsgBoxStyle.Information)
        End If

    End Sub

    ''' <summary>
    ''' Turns parsed rows into ContactEntry objects using the chosen column indexes; a notes or
    ''' server index below 0 means that field is left empty. intNumInvalid counts rows dropped for a
    ''' bad contact value.
    ''' </summary>
    Private Function ContactsCleanEmail(strContactsArray(,) As String,
                                        intNameColumn As Integer,
                                        intEmailColumn As Integer,
                                        intNotesColumn As Integer,
                                        intServerColumn As Integer,
                                        ByRef intNumInvalid As Integer) As List(Of ContactEntry)
        Dim lstContacts As List(Of ContactEntry) = New List(Of ContactEntry)
        Dim strName As String
        Dim strContact As String
        Dim strNotes As String
        Dim strServer As String
        Dim intSpaceChar As Integer
        Dim objContact As ContactEntry

        intNumInvalid = 0

        ' Row 0 is treated as the header. The loop ends at one below the upper bound, so with rows
        ' 0 to 5 it reads rows 1 to 4.
        For intLine As Integer = 1 To strContactsArray.GetUpperBound(0) - 1
            Try
                strName = strContactsArray(intLine, intNameColumn).Trim()
                strContact = strContactsArray(intLine, intEmailColumn).Trim()
                If intNotesColumn >= 0 Then
                    strNotes = strContactsArray(intLine, intNotesColumn).Trim()
                Else
                    strNotes = ""
                End If

                If intServerColumn >= 0 Then
                    strServer = strContactsArray(intLine, intServerColumn).Trim()
                Else
                    strServer = ""
                End If

                ' Only the first word is kept, so "abc xyz" becomes "abc". The value is already
                ' trimmed, so a space can't be at position 0.
                intSpaceChar = strContact.IndexOf(" ")
                If intSpaceChar > 0 Then
                    strContact = strContact.Substring(0, intSpaceChar)
                End If

                ' Empty values and cells holding "SMTP" or "false" in any case are rejected. When
                ' the name cell is blank, the address is used as the name.
                If (strContact <> "") And
                   (strContact.ToUpper <> "SMTP") And
                   (strContact.ToLower <> "false") Then
                    If strName = "" Then strName = strContact
                    objContact = New ContactEntry
                    objContact.strName = strName
                    objContact.strContact = strContact
                    objContact.strNotes = strNotes
                    objContact.strPostOfficeServer = strServer
                    lstContacts.Add(objContact)
                Else
                    intNumInvalid += 1
                End If

            Catch ex As Exception
                ' A row that throws is logged and skipped, for example when a column index is past
                ' the row's width or a cell is Nothing. Such a row is not counted in
                ' intNumInvalid.
                Exceptions("Contacts.ContactsCleanEmail exception: " & Err.Description, True)
            End Try
        Next

        Return lstContacts
    End Function

    Private Sub mnuExportContacts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExportContacts.Click
        Dim objDlg As ContactsExportFileName = New ContactsExportFileName
        Dim objExportEntry As ContactEntry
        Dim strContactAddress As String
        Dim strBuffer As New StringBuilder
        Dim strFileName As String
        Dim intNumExported As Integer
        Dim blnVerifyWrite As Boolean = True

        If objDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            strFileName = objDlg.ExportFileName.Trim
            If strFileName <> "" Then
                SyncLock (Globals.objDatabaseLock)
                    ' Writes tab-separated lines with a header row whose field order matches the
                    ' import columns.
                    strBuffer.AppendLine("Name" + vbTab + "Address" + vbTab + "Notes" + vbTab + "Server")

                    intNumExported = 0
                    ' The lock stays held through the file write. Exit Sub in the Catch still
                    ' releases it, because SyncLock releases the lock on any exit.
                    For Each RadioAddress As KeyValuePair(Of String, ContactEntry) In Globals.objExpressDatabase.GetContacts
                        objExportEntry = RadioAddress.Value
                        strContactAddress = objExportEntry.strContact
                        ' The count in the final message excludes entries skipped here.
                        If strContactAddress.ToUpper = "INQUIRY" Then Continue For ' Don't export WLE-only contact.
                        ' Callsigns and tactical addresses are stored without a domain and get
                        ' "@tortatra.org" on export.
                        If strContactAddress.IndexOf("@") = -1 Then strContactAddress &= "@tortatra.org"
                        strBuffer.AppendLine(objExportEntry.strName & vbTab & strContactAddress & vbTab & objExportEntry.strNotes & vbTab & objExportEntry.strPostOfficeServer)
                        intNumExported += 1
                    Next

                    Try
                        ' WriteAllText replaces any existing file at that path.
                        System.IO.File.WriteAllText(strFileName, strBuffer.ToString)
                    Catch
                        MsgBox("Unable to create the CSV file: " & strFileName, MsgBoxStyle.Exclamation)
                        blnVerifyWrite = False
                        Exit Sub
                    End Try
                End SyncLock

                If blnVerifyWrite Then
                    MsgBox(Format(intNumExported, "###0") & " contacts were exported to " & strFileName, MsgBoxStyle.Information)
                End If
            End If
        End If

    End Sub

    Private Sub lstContacts_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstContacts.DoubleClick
        ' A double-click that lands on empty space leaves no selection, so nothing is edited.
        If GetSelectedIndex() < 0 Then Exit Sub
        EditContact()
    End Sub

    Private Sub mnuEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEdit.Click
        EditContact()
    End Sub

    Private Sub EditContact()
        Dim intSelectedIndex As Integer = GetSelectedIndex()
        Dim objEditContact As ContactEntry = GetSelectedContact(intSelectedIndex)
        If objEditContact Is Nothing Then Exit Sub
        ' The original name is saved before editing because it is the key to remove. The dialog
        ' may change strName on the same object.
        Dim strOriginalEntryName As String = objEditContact.strName

        Dim objDlg As ContactEdit = New ContactEdit
        objDlg.objContact = objEditContact
        objDlg.Text = "Edit contact"
        If objDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Replace the contact with the updated values
            Call objExpressDatabase.RemoveContact(strOriginalEntryName)

            'Replace the right entry in the contact list
            objEditContact = objDlg.objContact
            Dim objNewListEntry As ListViewItem = MakeContactListEntry(objEditContact)
            lstContacts.Items(intSelectedIndex) = objNewListEntry

            Call objExpressDatabase.AddContact(objEditContact)
        End If
        ' Set even when the dialog is cancelled, so closing the form still triggers SaveContacts.
        blnUpdated = True
    End Sub

    ''' <summary>
    ''' Maps a contact to the four columns set up in Contacts_Load.
    ''' </summary>
    Public Function MakeContactListEntry(objContact As ContactEntry) As ListViewItem
        Dim strParams() As String = New String() {}
        ReDim strParams(3)
        strParams(0) = objContact.strName
        strParams(1) = objContact.strContact
        strParams(2) = objContact.strNotes
        strParams(3) = objContact.strPostOfficeServer
        ' A blank name is shown as the address. Rows read back from the list then carry the
        ' address as their name.
        If strParams(0) = "" Then strParams(0) = strParams(1)

        Return New ListViewItem(strParams)
    End Function
    Private Sub lstContacts_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lstContacts.KeyDown
        ' Delete goes through the same confirmation as the Remove menu.
        If e.KeyCode = Keys.Delete Then RemoveContact()
    End Sub

    Private Sub Contacts_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closing by any route, including the window's close box, saves pending changes.
        If blnUpdated Then Call objExpressDatabase.SaveContacts()
    End Sub
End Class

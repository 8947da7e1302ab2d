' Shows a modal picker of contacts and group addresses and appends the chosen names to a message
' editor's To or Cc box. Add stores the editor and mode flags, then opens the dialog. Load builds
' the list columns, reads the group address file and fills the list while holding the shared
' database lock. Double-clicking or the Add menu appends every selected entry, using CheckDupDest
' to skip names already present, and in peer-to-peer mode refuses to add to a box that already has
' text.
Option Compare Text
Option Strict On
Option Explicit On
Imports System.Text.RegularExpressions

Public Class DestinationSelector
    Dim objMessageEditor As MessageEditor
    Dim blnCc As Boolean
    Dim blnP2P As Boolean
    Dim dicGroupAddresses As New SortedDictionary(Of String, String)

    Public Sub Add(objMessageEditor As MessageEditor, blnCcSelection As Boolean, blnP2P As Boolean)

        Me.objMessageEditor = objMessageEditor
        blnCc = blnCcSelection
        Me.blnP2P = blnP2P

        ' ShowDialog blocks until the form closes, so the editor and both flags must be set first
        ' because Load reads blnP2P.
        ShowDialog()

    End Sub

    Private Sub DestinationSelector_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' DisplayContacts takes the same lock again on this thread, which SyncLock allows because
        ' it is reentrant.
        SyncLock Globals.objDatabaseLock
            lstContacts.Columns.Add("Type", 50)
            lstContacts.Columns.Add("Name", 250)
            lstContacts.Columns.Add("E-mail", 250)
            lstContacts.Columns.Add("Notes", 460)
            ReadGroupAddressFile()
            DisplayContacts()

        End SyncLock
    End Sub

    ''' <summary>
    ''' Each line is split at its first space into a group name and an address. Lines with no space,
    ''' or with a space at position 0, are ignored, and for a repeated group name the first line is
    ''' kept.
    ''' </summary>
    Private Sub ReadGroupAddressFile()
        dicGroupAddresses.Clear()
        If My.Computer.FileSystem.FileExists(Globals.strDataDirectory & "Group Addresses.txt") Then
            Dim strFile As String = My.Computer.FileSystem.ReadAllText(Globals.strDataDirectory & "Group Addresses.txt")
            If strFile = "" Then Exit Sub

            Dim objRead As New System.IO.StringReader(strFile)
            Do
                Dim strLine As String
                Try
                    ' At end of text ReadLine returns Nothing, and calling Trim on it throws, so
                    ' the Catch is what ends the loop.
                    strLine = objRead.ReadLine.Trim
                Catch
                    Exit Do
                End Try

                If strLine Is Nothing Then Exit Do
                ' Both "=" and ";" become separators. After space cleanup, "ALL=W1AW;K2XYZ" gives
                ' group "ALL" and address "W1AW K2XYZ".
                strLine = strLine.Replace("=", " ")
                strLine = Globals.CleanSpaces(strLine.Replace(";", " "), False)

                Dim intSpace As Integer = strLine.IndexOf(" ")
                If intSpace > 0 Then
                    Dim strGroup As String = strLine.Substring(0, intSpace)
                    Dim strAddress As String = strLine.Substring(intSpace + 1)

                    If Not dicGroupAddresses.ContainsKey(strGroup) Then
                        dicGroupAddresses.Add(strGroup, strAddress)
                    End If
                End If
            Loop
        End If
    End Sub


    Private Sub DisplayContacts()
        ' This method displays the contact list in the ListView object.

        lstContacts.Items.Clear()
        SyncLock Globals.objDatabaseLock
            Dim objContactEntries As SortedDictionary(Of String, ContactEntry) = Globals.objExpressDatabase.GetContacts
            Dim strSort(-1) As String
            Dim strFields(2) As String
            Dim objContact As ContactEntry
            Dim liItem As ListViewItem


            For Each kvp As KeyValuePair(Of String, ContactEntry) In objContactEntries
                objContact = kvp.Value
                ' An entry whose text contains "@" passes only when blnP2P is False. For example,
                ' "a@b" is shown in normal mode but hidden in peer-to-peer mode, while "W1AW" is
                ' always shown.
                If objContact.strContact.IndexOf("@") = -1 Or (Not blnP2P And (objContact.strContact.IndexOf("@") <> -1)) Then ' Only display callsigns in peer-to-peer mode
                    liItem = MakeContactListEntry(objContact)
                    lstContacts.Items.Add(liItem)
                End If
            Next

            'add any defined group addresses
            For Each kvp As KeyValuePair(Of String, String) In dicGroupAddresses
                ' Group addresses are listed in both modes, after all contacts.
                liItem = MakeGroupAddressListEntry(kvp.Key, kvp.Value)
                lstContacts.Items.Add(liItem)
            Next

            ' Preselecting the first row lets the Add menu work at once without a click.
            If lstContacts.Items.Count > 0 Then
                lstContacts.Items(0).Selected = True
            End If
        End SyncLock
    End Sub

    Private Sub mnuAdd_Click(sender As Object, e As EventArgs) Handles mnuAdd.Click
        AddDestination()
        Close()
    End Sub

    Private Sub mnuCancel_Click(sender As Object, e As EventArgs)

        Close()
    End Sub

    Private Sub lstContacts_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lstContacts.MouseDoubleClick
        AddDestination()
        Close()
    End Sub

    ''' <summary>
    ''' Appends the Name column text of each selected row, not the E-mail column. When the box is
    ''' empty the first name is added without a duplicate check. In peer-to-peer mode, any later
    ''' name that is not a duplicate triggers the one-callsign warning instead of being added.
    ''' </summary>
    Private Sub AddDestination()
        Dim intCount As Integer = 0
        Dim strContact As String = ""

        If Not blnCc Then
            For Each liSelected As ListViewItem In lstContacts.SelectedItems
                strContact = liSelected.SubItems(1).Text
                Dim strDestinations = objMessageEditor.txtToAddresses.Text.Trim

                If strDestinations = "" Then
                    objMessageEditor.txtToAddresses.AppendText(strContact & ";")
                    intCount += 1
                ElseIf Not CheckDupDest(strDestinations, strContact) Then
                    If Not blnP2P Then
                        ' A separator is added only when the existing text lacks a trailing ";",
                        ' so each name ends up followed by exactly one ";".
                        If Not objMessageEditor.txtToAddresses.Text.Trim.EndsWith(";") Then
                            objMessageEditor.txtToAddresses.AppendText(";")
                        End If
                        objMessageEditor.txtToAddresses.AppendText(strContact & ";")
                        intCount += 1
                    Else
                        MsgBox("Only one callsign destination can be entered in peer-to-peer mode.", MsgBoxStyle.Information)
                    End If
                End If
            Next
        Else
            For Each liSelected As ListViewItem In lstContacts.SelectedItems
                strContact = liSelected.SubItems(1).Text
                Dim strDestinations = objMessageEditor.txtCcAddresses.Text.Trim

                If strDestinations = "" Then
                    objMessageEditor.txtCcAddresses.AppendText(strContact & ";")
                    intCount += 1
                ElseIf Not CheckDupDest(strDestinations, strContact) Then
                    If Not blnP2P Then
                        If Not objMessageEditor.txtCcAddresses.Text.Trim.EndsWith(";") Then
                            objMessageEditor.txtCcAddresses.AppendText(";")
                        End If
                        objMessageEditor.txtCcAddresses.AppendText(strContact & ";")
                        intCount += 1
                    Else
                        MsgBox("Only one callsign destination can be entered in peer-to-peer mode.", MsgBoxStyle.Information)
                    End If
                End If
            Next

        End If

        ' Only the last selected contact is checked here. The message appears when nothing was
        ' appended and that contact is already in the box.
        If intCount = 0 AndAlso strContact <> "" AndAlso CheckDupDest(If(blnCc, objMessageEditor.txtCcAddresses.Text, objMessageEditor.txtToAddresses.Text), strContact) Then
            MessageBox.Show(strContact & " is already in the destination list.")
        End If
    End Sub

    ''' <summary>
    ''' Treats ";" and spaces as separators and compares each word case-insensitively. For example,
    ''' "W1AW;K2XYZ;" with "k2xyz" splits into "W1AW", "K2XYZ" and "", so the function returns True.
    ''' </summary>
    Private Function CheckDupDest(strEntries As String, strContact As String) As Boolean
        Dim strWords() As String = strEntries.Replace(";"c, " "c).Split(" "c)

        For i As Integer = 0 To strWords.Length - 1
            If strWords(i).Trim.ToLower = strContact.Trim.ToLower Then Return True
        Next

        Return False

    End Function

    Private Sub mnuComplete_Click(sender As Object, e As EventArgs) Handles mnuComplete.Click

        Close()
    End Sub

    ''' <summary>
    ''' The four values line up with the Type, Name, E-mail and Notes columns created in Load.
    ''' </summary>
    Private Function MakeContactListEntry(objContact As ContactEntry) As ListViewItem
        'This method takes a ContactEntry object and returns a ListView object.

        Dim strData(-1) As String
        ReDim strData(3)

        strData(0) = "Contact"
        strData(1) = objContact.strName
        strData(2) = objContact.strContact
        strData(3) = objContact.strNotes
        ' A contact with no name shows its address in the Name column, so AddDestination appends
        ' the address instead.
        If strData(1) = "" Then strData(1) = strData(2)
        Return New ListViewItem(strData)

    End Function

    ''' <summary>
    ''' The Name column holds the group name, so adding a group appends the name rather than its
    ''' member addresses.
    ''' </summary>
    Private Function MakeGroupAddressListEntry(strGroupName As String, strAddress As String) As ListViewItem
        'This method takes a group name and address and returns a ListView object.

        Dim strData(-1) As String
        ReDim strData(3)

        strData(0) = "Group"
        strData(1) = strGroupName
        strData(2) = strAddress
        strData(3) = "(Group address)"
        Return New ListViewItem(strData)

    End Function

End Class

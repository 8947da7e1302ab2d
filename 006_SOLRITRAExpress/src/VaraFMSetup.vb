' Edits the settings for the Vara FM TNC and saves them to shared variables and the INI file. On
' load, the controls are filled from shared variables, and a favorites list of TNC host addresses
' is read from a text file in the data directory. Add, edit and remove act on that list, which is
' kept sorted, and the combo box items are added in the list's order, so an index into one is an
' index into the other. Update checks the program path, writes the favorites file, copies the
' control values into the shared variables and writes them to the INI file. Option Compare Text
' makes = and <> on strings ignore case.
Option Compare Text

Imports System.IO

Public Class VaraFMSetup

    ''' <summary>
    ''' Set once by the constructor; it selects which pair of per-callsign auto-connect keys Update
    ''' writes.
    ''' </summary>
    Private blnPeerToPeer As Boolean
    ''' <summary>
    ''' Holds at most one entry per host address, ignoring case. Its order matches the order of
    ''' txtTNCAddress.Items after each SortAndDisplayFavoriteTNCAddresses call.
    ''' </summary>
    Private lstFavoriteTNCAddresses As New List(Of VaraFMTNCFavorite)

    Public Sub New(blnP2P As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        blnPeerToPeer = blnP2P

    End Sub

    Private Sub VaraFMSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The program path is read straight from the INI file, with a default, while the other
        ' controls are filled from values already in memory.
        strVaraProgramFile = objINIFile.GetString("Vara FM TNC", "Vara Program File", "C:\VARA FM\VaraFM.exe")
        nudCommandPort.Value = intVaraCommandPort
        txtDataPort.Text = (intVaraCommandPort + 1).ToString() ' Data port  = command port + 1
        LoadFavoriteTNCAddresses()

        txtVaraProgram.Text = strVaraProgramFile
        chkAutoLaunchVaraFM.Checked = blnAutoLaunchVaraFM
        chkShowVaraTNC.Checked = blnLaunchVaraFMShowTNC

        cmbAutoConnect.Text = strAutoConnectVaraFM
        chkCallIfPending.Checked = blnCallIfPendingVaraFM

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Close form without saving changes
        Close()
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click

        ' Outer spaces and then surrounding double quotes are removed. For example, ' "C:\VARA
        ' FM\VaraFM.exe" ' becomes C:\VARA FM\VaraFM.exe.
        Dim strRequestedPath As String = txtVaraProgram.Text.Trim().Trim(""""c)
        If String.IsNullOrWhiteSpace(strRequestedPath) Then
            MessageBox.Show("Vara FM program file specification missing", "Missing program path",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtVaraProgram.Focus()
            Exit Sub
        End If
        If strRequestedPath.IndexOfAny(Path.GetInvalidPathChars()) >= 0 Then
            MessageBox.Show("Vara FM program path contains invalid characters: " & strRequestedPath, "Invalid program path",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtVaraProgram.Focus()
            Exit Sub
        End If
        Dim strResolvedPath As String = Nothing
        Try
            ' GetFullPath resolves a relative entry against the current directory. It can throw on
            ' malformed input, which the Catch below reports as an invalid path.
            strResolvedPath = Path.GetFullPath(strRequestedPath)
            If Not File.Exists(strResolvedPath) Then
                MessageBox.Show("Vara FM program was not found: " & strResolvedPath, "Missing TNC program",
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                txtVaraProgram.Focus()
                Exit Sub
            End If
        Catch ex As Exception
            MessageBox.Show("Invalid Vara FM modem path: " & strRequestedPath, "Invalid TNC modem path",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtVaraProgram.Focus()
            Exit Sub
        End Try

        ' The favorites file is written before any shared variable changes. If the write fails,
        ' the form stays open with nothing applied. A later exit, such as on a bad port, leaves
        ' the favorites file already written.
        If Not SaveFavoriteTNCAddresses() Then
            Exit Sub
        End If

        ' What is stored is the trimmed, unquoted text, not strResolvedPath.
        strVaraProgramFile = strRequestedPath
        strVaraTNCAddress = GetCurrentTNCAddress()
        Try
            intVaraCommandPort = CInt(nudCommandPort.Value)
        Catch ex As Exception
            MessageBox.Show("Invalid value specified for Command Port")
            nudCommandPort.Focus()
            Exit Sub
        End Try

        blnAutoLaunchVaraFM = chkAutoLaunchVaraFM.Checked
        ' For example, a command port of 8300 gives a data port of 8301. Only the command port is
        ' written to the INI file.
        intVaraDataPort = intVaraCommandPort + 1 ' Data port is always command port + 1
        If blnAutoLaunchVaraFM And (strVaraProgramFile <> "") Then
            If System.IO.File.Exists(strVaraProgramFile) = False Then
                MsgBox("Cannot locate file: " & strVaraProgramFile)
                txtVaraProgram.Focus()
                Exit Sub
            End If
        End If
        blnLaunchVaraFMShowTNC = chkShowVaraTNC.Checked

        strAutoConnectVaraFM = cmbAutoConnect.Text
        blnCallIfPendingVaraFM = chkCallIfPending.Checked

        objINIFile.WriteString("Vara FM TNC", "Vara Program File", strVaraProgramFile)
        objINIFile.WriteString("Vara FM TNC", "TCP Port", nudCommandPort.Value.ToString)
        objINIFile.WriteString("Vara FM TNC", "TNC Address", strVaraTNCAddress)
        objINIFile.WriteBoolean("Vara FM TNC", "Auto Launch Vara FM", blnAutoLaunchVaraFM)
        objINIFile.WriteBoolean("Vara FM TNC", "Launch Vara FM Show TNC", blnLaunchVaraFMShowTNC)

        ' The same auto-connect values go to different keys under the callsign section, depending
        ' on whether the form was opened for peer-to-peer use.
        If blnPeerToPeer Then
            objINIFile.WriteString(CallsignAndQualifier(), "Vara FM P2P AutoConnect", strAutoConnectVaraFM)
            objINIFile.WriteBoolean(CallsignAndQualifier(), "Vara FM P2P Call If Pending", blnCallIfPendingVaraFM)
        Else
            objINIFile.WriteString(CallsignAndQualifier(), "Vara FM SELSALOR AutoConnect", strAutoConnectVaraFM)
            objINIFile.WriteBoolean(CallsignAndQualifier(), "Vara FM SELSALOR Call If Pending", blnCallIfPendingVaraFM)
        End If
        objINIFile.Flush()

        ' Setting DialogResult to OK lets the caller of ShowDialog tell a saved update from
        ' Cancel, which closes without setting it.
        DialogResult = DialogResult.OK
        Close()

    End Sub

    Private Sub nudCommandPort_ValueChanged(sender As Object, e As EventArgs) Handles nudCommandPort.ValueChanged
        ' This keeps the read-only data port display one above the command port as the user
        ' changes it.
        txtDataPort.Text = (nudCommandPort.Value + 1).ToString
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs)
        Try
            Help.ShowHelp(Me, strExecutionDirectory & "SOLRITRA Express.chm", HelpNavigator.Topic, "html\hs150.htm")
        Catch
            Exceptions("[VaraFMSetup.btnHelp_Click] " & Err.Description, True)
        End Try
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click

        Dim fd As New OpenFileDialog()
        fd.Title = "Please select the Vara FM program file"

        fd.DefaultExt = "exe"
        fd.Filter = "exe files (*.exe)|*.exe|All files (*.*)|*.*"
        fd.FilterIndex = 1 ' Start with exe files
        ' The chosen file only fills the text box. It is checked and saved only when Update is
        ' clicked.
        If fd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtVaraProgram.Text = fd.FileName
        End If
        fd.Dispose()

    End Sub

    Private Function FavoriteTNCAddressFileName() As String
        Return IO.Path.Combine(strDataDirectory, "Vara FM TNC Addresses")
    End Function

    ' Return the current Hostname or IP address, so changes can be detected. If it's from a favorite, consider
    ' it unchanged even if the description was updated.
    Private Function GetCurrentTNCAddress() As String
        ' The combo shows each favorite through its ToString text. If the box still shows exactly
        ' the selected favorite's text, that favorite's host address is returned. Once the user
        ' edits the text, the trimmed typed text is returned instead.
        Dim objSelectedFavorite As VaraFMTNCFavorite = TryCast(txtTNCAddress.SelectedItem, VaraFMTNCFavorite)
        If objSelectedFavorite IsNot Nothing AndAlso
                String.Equals(txtTNCAddress.Text, objSelectedFavorite.ToString(), StringComparison.Ordinal) Then
            Return objSelectedFavorite.strHostAddress
        End If
        Return txtTNCAddress.Text.Trim()
    End Function

    ' Find the list index for the given TNC hostname or IP address.
    Private Function FindFavoriteTNCAddressIndex(strAddress As String, Optional ByVal intExcludedIndex As Integer = -1) As Integer
        ' The comparison is ordinal and ignores case, and the first match wins. intExcludedIndex
        ' lets an edit skip the entry being edited, so it does not count as its own duplicate.
        For intIndex As Integer = 0 To lstFavoriteTNCAddresses.Count - 1
            If intIndex = intExcludedIndex Then
                Continue For
            End If
            If String.Equals(strAddress, lstFavoriteTNCAddresses(intIndex).strHostAddress, StringComparison.OrdinalIgnoreCase) Then
                Return intIndex
            End If
        Next

        Return -1
    End Function

    ' Find the list index for a favorite callsign.
    Private Function FindFavoriteTNCNameIndex(strName As String, Optional ByVal intExcludedIndex As Integer = -1) As Integer
        ' A null or blank name returns -1, so an empty callsign never counts as a duplicate.
        Dim strNameToFind As String = If(strName, "").Trim()
        If strNameToFind = "" Then
            Return -1
        End If

        For intIndex As Integer = 0 To lstFavoriteTNCAddresses.Count - 1
            If intIndex = intExcludedIndex Then
                Continue For
            End If
            If String.Equals(strNameToFind, lstFavoriteTNCAddresses(intIndex).strName, StringComparison.OrdinalIgnoreCase) Then
                Return intIndex
            End If
        Next

        Return -1
    End Function

    ' True if the name or address is already used by another favorite; also false if no favorite matched
    Private Function ReportDuplicateFavorite(objFavorite As VaraFMTNCFavorite, Optional ByVal intExcludedIndex As Integer = -1) As Boolean
        ' TrimValues is called on the passed object itself, so the object the caller later stores
        ' is the one touched here.
        objFavorite.TrimValues()
        Dim blnNameFound As Boolean = (FindFavoriteTNCNameIndex(objFavorite.strName, intExcludedIndex) >= 0)
        Dim blnAddressFound As Boolean = (FindFavoriteTNCAddressIndex(objFavorite.strHostAddress, intExcludedIndex) >= 0)
        ' Both lookups run before any message, so one message can report both clashes at once.
        If blnNameFound AndAlso blnAddressFound Then
            MessageBox.Show("The callsign " & objFavorite.strName & " and host address " & objFavorite.strHostAddress & " are already used by other favorites.",
                        "Duplicate entry", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return True
        ElseIf blnNameFound Then
            MessageBox.Show("The callsign " & objFavorite.strName & " is already used by another favorite.",
                        "Duplicate callsign", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return True
        ElseIf blnAddressFound Then
            MessageBox.Show("The host address " & objFavorite.strHostAddress & " is already used by another favorite.",
                        "Duplicate host address", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return True
        End If

        Return False
    End Function

    Private Sub SortFavoriteTNCAddresses()
        ' Entries are sorted by their display text, ordinal and ignoring case, which is the same
        ' text the combo box shows.
        lstFavoriteTNCAddresses.Sort(Function(objLeft As VaraFMTNCFavorite, objRight As VaraFMTNCFavorite) StringComparer.OrdinalIgnoreCase.Compare(objLeft.ToString(), objRight.ToString()))
    End Sub

    Private Sub DisplayFavoriteTNCAddresses(strCurrentAddress As String)

        txtTNCAddress.Items.Clear()
        For Each objFavorite In lstFavoriteTNCAddresses
            txtTNCAddress.Items.Add(objFavorite)
        Next

        ' Items were just added in list order, so a list index can be used directly as
        ' SelectedIndex.
        Dim intAddressIndex As Integer = FindFavoriteTNCAddressIndex(strCurrentAddress)
        If intAddressIndex >= 0 Then
            txtTNCAddress.SelectedIndex = intAddressIndex
        Else
            ' If no favorite matches, the selection is cleared first and then the address is put
            ' back as plain text. This keeps a typed address that is not a favorite.
            txtTNCAddress.SelectedIndex = -1
            txtTNCAddress.Text = strCurrentAddress
        End If

    End Sub

    Private Sub SortAndDisplayFavoriteTNCAddresses(strCurrentAddress As String)

        SortFavoriteTNCAddresses()
        DisplayFavoriteTNCAddresses(strCurrentAddress)

    End Sub

    Private Sub LoadFavoriteTNCAddresses()

        ' The saved address is captured before the list is rebuilt, so it can be reselected or
        ' shown as text afterwards.
        Dim strExistingAddress As String = If(strVaraTNCAddress, "").Trim()
        Dim strListFilePath As String = FavoriteTNCAddressFileName()
        lstFavoriteTNCAddresses.Clear()
        Try
            For Each strLine In File.ReadAllLines(strListFilePath)
                Dim objFavorite As VaraFMTNCFavorite = Nothing
                ' Lines that fail TryParse are skipped without a message. A later line whose host
                ' address matches an earlier entry, ignoring case, is dropped, and the first entry
                ' is kept.
                If VaraFMTNCFavorite.TryParse(strLine, objFavorite) Then
                    If FindFavoriteTNCAddressIndex(objFavorite.strHostAddress) < 0 Then
                        lstFavoriteTNCAddresses.Add(objFavorite)
                    End If
                End If
            Next
        Catch ex As FileNotFoundException
            ' File not created yet; nothing to load
        Catch ex As IOException
            MessageBox.Show("Unable to read favorite VARA FM TNC addresses from " & strListFilePath & ": " & ex.Message,
                            "Unable to read favorites", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch ex As UnauthorizedAccessException
            MessageBox.Show("Unable to read favorite VARA FM TNC addresses from " & strListFilePath & ": " & ex.Message,
                            "Unable to read favorites", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        SortAndDisplayFavoriteTNCAddresses(strExistingAddress)

    End Sub

    Private Function SaveFavoriteTNCAddresses() As Boolean

        ' The current address is read before the redisplay, which rebuilds the combo items and
        ' would otherwise lose the selection.
        Dim strCurrentAddress As String = GetCurrentTNCAddress()
        SortAndDisplayFavoriteTNCAddresses(strCurrentAddress)

        Dim lstRecords As New List(Of String)
        For Each objFavorite In lstFavoriteTNCAddresses
            ' Records are written in sorted order, one per line. An empty list writes an empty
            ' file.
            lstRecords.Add(objFavorite.ToFileRecord())
        Next

        Dim strListFilePath As String = FavoriteTNCAddressFileName()
        Try
            File.WriteAllLines(strListFilePath, lstRecords.ToArray())
            Return True
        Catch ex As IOException
            MessageBox.Show("Unable to write favorite VARA FM TNC addresses to " & strListFilePath & ": " & ex.Message,
                            "Unable to save favorites", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As UnauthorizedAccessException
            MessageBox.Show("Unable to write favorite VARA FM TNC addresses to " & strListFilePath & ": " & ex.Message,
                            "Unable to save favorites", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Reached only after a failed write has been reported, so the caller stops the update.
        Return False
    End Function

    Private Sub btnAddFavorite_Click(sender As Object, e As EventArgs) Handles btnAddFavorite.Click

        Dim objDialog As New DialogVaraFMTNCFavorite
        ' The dialog starts with an empty callsign and whatever address the combo box currently
        ' shows.
        objDialog.SetFavorite(New VaraFMTNCFavorite("", GetCurrentTNCAddress()), False)
        If objDialog.ShowDialog(Me) = DialogResult.OK Then
            Dim objFavorite As VaraFMTNCFavorite = objDialog.GetFavorite()
            If Not ReportDuplicateFavorite(objFavorite) Then
                lstFavoriteTNCAddresses.Add(objFavorite)
                ' After the re-sort, the new favorite is reselected by its address, because its
                ' list index may have changed.
                SortAndDisplayFavoriteTNCAddresses(objFavorite.strHostAddress)
            End If
        End If

    End Sub

    Private Sub btnEditFavorite_Click(sender As Object, e As EventArgs) Handles btnEditFavorite.Click

        Dim strOriginalAddress As String = GetCurrentTNCAddress()
        ' Editing works only when the current address matches a favorite, whether it was selected
        ' or typed.
        Dim intIndex As Integer = FindFavoriteTNCAddressIndex(strOriginalAddress)
        If intIndex < 0 Then
            MessageBox.Show("Select a favorite to edit.", "Favorite not found", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim objDialog As New DialogVaraFMTNCFavorite
        objDialog.SetFavorite(lstFavoriteTNCAddresses(intIndex), True)
        If objDialog.ShowDialog(Me) = DialogResult.OK Then
            Dim objFavorite As VaraFMTNCFavorite = objDialog.GetFavorite()
            ' The edited entry's own index is excluded, so a favorite can keep its own name and
            ' address. The entry is replaced in place, and the list is re-sorted because its
            ' display text may have changed.
            If Not ReportDuplicateFavorite(objFavorite, intIndex) Then
                lstFavoriteTNCAddresses(intIndex) = objFavorite
                SortAndDisplayFavoriteTNCAddresses(objFavorite.strHostAddress)
            End If
        End If

    End Sub

    Private Sub btnRemoveFavorite_Click(sender As Object, e As EventArgs) Handles btnRemoveFavorite.Click

        Dim strCurrentAddress As String = GetCurrentTNCAddress()
        Dim intIndex As Integer = FindFavoriteTNCAddressIndex(strCurrentAddress)
        If intIndex < 0 Then
            MessageBox.Show("Select a favorite to remove.", "Favorite not found", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim objFavorite As VaraFMTNCFavorite = lstFavoriteTNCAddresses(intIndex)
        ' Removal happens only when OK is chosen. Any other answer leaves the list unchanged.
        If MessageBox.Show("Confirm removing " & objFavorite.ToString() & " from favorites",
               "Confirm removal", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> DialogResult.OK Then
            Exit Sub
        End If

        lstFavoriteTNCAddresses.RemoveAt(intIndex)
        ' The removed address no longer matches any favorite, so it stays in the box as plain
        ' text.
        SortAndDisplayFavoriteTNCAddresses(strCurrentAddress)

    End Sub
End Class

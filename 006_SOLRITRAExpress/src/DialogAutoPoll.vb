' A dialog that lists the caller's auto-poll entries in a grid and lets the user add, edit, remove
' them or reset their counts. Each change that is confirmed with OK writes the whole array under
' strMode and then rebuilds the grid from it, so the grid rows always follow the array's order.
' Add and remove replace the array reference, so the caller reads the result back through
' GetAryPolling. The HF polling menu text is loaded from the INI file on Load and mapped back and
' saved, with the column widths, on FormClosing.
Option Compare Text
Option Explicit On
Public Class DialogAutoPoll

    Private aryPolling() As AutoPollEntry
    Private intModes() As Integer
    Private strMode As String

    Public Sub New(ByVal strModeArg As String, ByVal intModesArg() As Integer, ByVal aryPollingArg() As AutoPollEntry)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        strMode = strModeArg
        intModes = intModesArg
        aryPolling = aryPollingArg
    End Sub
    Private Sub DialogAutoPoll_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A stored value of 0 is used when the key is absent; a value matching none of the three
        ' cases leaves the menu text as designed. These strings must match the ones FormClosing
        ' maps back.
        Select Case CType(objINIFile.GetInteger(CallsignAndQualifier(), "EnableHFPolling", 0), HFAutoPolling)
            Case HFAutoPolling.Disabled
                mnuEnablePolling.Text = "Disable polling"
            Case HFAutoPolling.EnabledAlways
                mnuEnablePolling.Text = "Enable polling"
            Case HFAutoPolling.EnabledIfNoInternet
                mnuEnablePolling.Text = "Enable if no Internet"
        End Select
        SetupPollingList()
    End Sub
    Public Function GetAryPolling() As AutoPollEntry()

        ' Returns the current reference, which may differ from the array passed to New after an
        ' add or remove.
        Return aryPolling

    End Function
    Private Sub SetupPollingList()

        ' Set up our list of Polling entries.

        RestoreColumnWidths(dgvChannels, objINIFile.GetString("Session Form", "Auto poll column widths", ""))

        ' Clearing first lets every change rebuild the grid without duplicating rows. A Nothing or
        ' empty array leaves an empty grid.
        dgvChannels.Rows.Clear()
        If aryPolling Is Nothing Then Exit Sub
        If aryPolling.Count = 0 Then Exit Sub

        For Each entryPoll In aryPolling

            ' Set up a row in the dgv.

            Dim rowEntry As DataGridViewRow = New DataGridViewRow

            rowEntry.CreateCells(dgvChannels)

            rowEntry.Cells(colCallsign.Index).Value = entryPoll.strCallsign

            ' Option Compare Text makes "(auto)" match as well. Any other value is divided by 1000
            ' and given three decimals. For example, "14105" becomes "14.105", padded to "
            ' 14.105".
            If (entryPoll.strFrequency = "(Auto)") Or (entryPoll.strFrequency = "0") Then
                rowEntry.Cells(colFrequency.Index).Value = "(Auto)".PadLeft(9)   ' Keep the display nice with other columns.
            Else
                rowEntry.Cells(colFrequency.Index).Value = Format(ConvertStringToDouble(entryPoll.strFrequency, "Autopoll") / 1000, "0.000").PadLeft(9)
            End If

            rowEntry.Cells(colInterval.Index).Value = FormatIntervalText(entryPoll.intInterval)

            If entryPoll.blnRadioOnly Then
                rowEntry.Cells(colSessionType.Index).Value = "Radio-only"
            Else
                rowEntry.Cells(colSessionType.Index).Value = "Tortatra CMS"
            End If

            rowEntry.Cells(colLastTry.Index).Value = FormatDateDash(entryPoll.dttLastTry, False)
            rowEntry.Cells(colLastSuccess.Index).Value = FormatDateDash(entryPoll.dttLastSuccess, False)


            rowEntry.Cells(colNumTries.Index).Value = entryPoll.intNumTries.ToString
            rowEntry.Cells(colNumConnections.Index).Value = entryPoll.intNumConnections.ToString

            dgvChannels.Rows.Add(rowEntry)

        Next


    End Sub

    Private Sub mnuAddSession_Click(sender As Object, e As EventArgs) Handles mnuAddSession.Click

        Dim objEntry As New AutoPollEntry
        ' The dialog fills in objEntry. That entry is added to the array only if the dialog
        ' returns OK.
        Dim objAddSession As New DialogAddPollingSession(intModes, objEntry)

        If objAddSession.ShowDialog = DialogResult.OK Then

            ' Increase our array by 1 and add the new entry.

            Dim intCount As Integer

            If aryPolling Is Nothing Then
                intCount = 0
            Else
                intCount = aryPolling.Count
            End If

            ' The upper bound is the old count, so the array grows by one. With 3 entries, indices
            ' run 0..3 and the new entry goes in slot 3. A Nothing array becomes a single slot at
            ' 0.
            ReDim Preserve aryPolling(intCount)
            aryPolling(intCount) = objEntry

            WriteAutoPollingEntries(strMode, aryPolling)

            SetupPollingList()

        End If

    End Sub

    Private Sub mnuEditSession_Click(sender As Object, e As EventArgs) Handles mnuEditSession.Click

        ' Rows are built in array order, so a grid row index is also the array index.
        Dim intIndex = SelectedEntryIndex()

        If intIndex < 0 Then Exit Sub


        Dim objEntry As AutoPollEntry = aryPolling(intIndex)

        Dim objAddSession As New DialogAddPollingSession(intModes, objEntry)

        If objAddSession.ShowDialog = DialogResult.OK Then

            ' Nothing is copied back from the dialog here. The write saves whatever
            ' aryPolling(intIndex) holds after the dialog closes.
            WriteAutoPollingEntries(strMode, aryPolling)

            SetupPollingList()

        End If

    End Sub

    Private Sub mnuRemoveSession_Click(sender As Object, e As EventArgs) Handles mnuRemoveSession.Click

        Dim intIndex = SelectedEntryIndex()

        If intIndex < 0 Then Exit Sub

        Dim intResult = MessageBox.Show("Remove entry for " + aryPolling(intIndex).strCallsign + "?", "Confirm removal", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)

        If intResult = DialogResult.OK Then

            RemoveEntry(intIndex)
            WriteAutoPollingEntries(strMode, aryPolling)
            SetupPollingList()

        End If

    End Sub

    ''' <summary>
    ''' Same flow as the edit menu, but the index comes from a double-clicked row.
    ''' </summary>
    Private Sub EditEntry(intEntry As Integer)

        Dim objEntry As AutoPollEntry = aryPolling(intEntry)

        Dim objAddSession As New DialogAddPollingSession(intModes, objEntry)

        If objAddSession.ShowDialog = DialogResult.OK Then

            WriteAutoPollingEntries(strMode, aryPolling)

            SetupPollingList()

        End If


    End Sub

    Private Sub RemoveEntry(intEntry As Integer)

        If intEntry < 0 Then Exit Sub

        ' Remove an element from our array, which is 0-based.  Make a new array.

        Dim oldCount = aryPolling.Count

        ' The upper bound oldCount - 2 gives one slot fewer. With one entry the bound is -1, which
        ' gives a zero-length array, so removing the last entry leaves an empty array and not
        ' Nothing.
        Dim newArray((oldCount - 2)) As AutoPollEntry

        If oldCount <= 1 Then
            ' Empty list

        Else

            Dim j As Integer = 0

            ' Copies every entry except intEntry, and j tracks the next free slot. With 4 entries,
            ' removing index 1 moves 0, 2 and 3 into 0, 1 and 2.
            For x As Integer = 0 To oldCount - 1

                If x <> intEntry Then
                    newArray(j) = aryPolling(x)
                    j += 1
                End If

            Next
        End If

        aryPolling = newArray

    End Sub
    Private Function SelectedEntryIndex() As Integer

        ' Get the selected entry, return its index.  -1 on error.

        If dgvChannels.SelectedRows.Count < 1 Then Return -1

        ' Only SelectedRows(0) is used when several rows are selected.
        Return dgvChannels.SelectedRows(0).Index

    End Function

    ' Not wired to CellContentDoubleClick: a double-click on the content also raises CellDoubleClick,
    ' which opens the entry already.
    Private Sub dgvChannels_CellContentDoubleClick(sender As Object, e As DataGridViewCellEventArgs)

        Select Case e.RowIndex
            Case -1
                ' Nothing
            Case Else
                EditEntry(e.RowIndex)
        End Select

    End Sub

    Private Sub dgvChannels_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvChannels.CellDoubleClick

        ' RowIndex is -1 for the column header, which does not open an entry.
        Select Case e.RowIndex
            Case -1
                ' Nothing
            Case Else
                EditEntry(e.RowIndex)
        End Select

    End Sub

    Private Sub DialogAutoPoll_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

        ' Saves global setting.  It's here in case the user changes the combo.

        Dim objAllowHF As HFAutoPolling

        ' The text is trimmed and compared without regard to case. If nothing matches, objAllowHF
        ' keeps the enum's zero value, and that value is written.
        Select Case mnuEnablePolling.Text.Trim

            Case "Disable polling"
                objAllowHF = HFAutoPolling.Disabled

            Case "Enable polling"
                objAllowHF = HFAutoPolling.EnabledAlways

            Case "Enable if no Internet"
                objAllowHF = HFAutoPolling.EnabledIfNoInternet

        End Select

        objINIFile.WriteInteger(CallsignAndQualifier, "EnableHFPolling", CInt(objAllowHF))
        objINIFile.WriteString("Session Form", "Auto poll column widths", SaveColumnWidths(dgvChannels))
        ' Flush after both writes so the polling mode and the column widths are stored together.
        objINIFile.Flush()

    End Sub

    Private Sub mnuAutoChannelSettings_Click(sender As Object, e As EventArgs) Handles mnuAutoChannelSettings.Click

        ' The setup dialog's result is not used by this form.
        Dim objSetup As New BestChannelSetup(strMode)

        objSetup.ShowDialog()

    End Sub

    Private Sub mnuResetCounts_Click(sender As Object, e As EventArgs) Handles mnuResetCounts.Click

        Dim intResult = MessageBox.Show("Reset connection counts?", "Confirm reset counts", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)

        ' And evaluates both operands; only the loop depends on the Nothing check.
        If intResult = DialogResult.OK And Not aryPolling Is Nothing Then

            For Each entryPoll In aryPolling
                entryPoll.intNumConnections = 0
                entryPoll.intNumTries = 0
                ' Sets the last-try date to its default and leaves dttLastSuccess as it was. The
                ' changes stay in memory; unlike add, edit and remove, no write follows.
                entryPoll.dttLastTry = Nothing
            Next

            SetupPollingList()

        End If

    End Sub
End Class

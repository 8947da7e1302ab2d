''' <summary>
''' Lists message pickup stations; when opened with blnSelect True, the chosen callsign is read back
''' with GetSelectedSOLRITRA after DialogResult.OK.
''' </summary>
Public Class DialogMPSList
    ''' <summary>
    ''' These indexes must match the column order given to Columns.AddRange in the designer.
    ''' </summary>
    Private intColCallsign As Integer = 0
    Private intColNumUsers As Integer = 1
    Private intColModes As Integer = 2
    Private intColRange As Integer = 3
    Private intColBearing As Integer = 4

    Private dicMPSList As SortedDictionary(Of String, MPSinfo)  ' Message pickup stations to display
    Private strSelectedSOLRITRA As String = ""   ' Callsign of SOLRITRA user selected


    ''' <summary>
    ''' With blnSelect True, Select and Cancel are shown; otherwise only the middle Close button is
    ''' shown.
    ''' </summary>
    Public Sub New(blnSelect As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        btnSelect.Visible = blnSelect
        btnCancelMiddle.Visible = Not blnSelect
        btnClose.Visible = blnSelect

    End Sub

    ' Populate global list of info to be displayed
    Public Sub SetMPSList(dicMPS As SortedDictionary(Of String, MPSinfo))
        ' Must be called before the form loads, because Load enumerates this dictionary.
        dicMPSList = dicMPS

    End Sub

    ''' <summary>
    ''' Returns "" unless a row was chosen with Select or double-click.
    ''' </summary>
    Public Function GetSelectedSOLRITRA() As String
        Return strSelectedSOLRITRA

    End Function

    Private Sub DialogMPSList_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Restore the column widths from our program.ini file
        Call RestoreColumnWidths(grdMPSlist, objINIFile.GetString("Session Form", "MPS List column widths", ""))

        grdMPSlist.Rows.Clear()

        ' If our range variables are in miles, update the displayed column header
        If blnDistanceMiles Then
            grdMPSlist.Columns(intColRange).HeaderText = "Range (mi)"

        End If

        ' Column header alignment
        grdMPSlist.Columns(intColNumUsers).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

        With grdMPSlist
            .Columns(intColModes).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            .Columns(intColRange).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            .Columns(intColBearing).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

        End With

        ' Load the station list table
        For Each kvpEntry As KeyValuePair(Of String, MPSinfo) In dicMPSList
            Dim mpsinfo As MPSinfo = kvpEntry.Value

            Dim Row As New DataGridViewRow
            Row.CreateCells(grdMPSlist)
            Row.Cells(intColCallsign).Value = mpsinfo.strCallsign
            ' Padding to equal width lets the grid's text sort order match numeric order up to
            ' 9999, e.g. "  42" sorts before " 123".
            Row.Cells(intColNumUsers).Value = mpsinfo.intNumUsers.ToString.PadLeft(4)

            Dim strModes As String = ""
            If (mpsinfo.intModeFlags And bitModeARDOP) <> 0 Then
                strModes = "A "
            End If
            If (mpsinfo.intModeFlags And bitModePactor) <> 0 Then
                strModes &= "P "
            End If
            If (mpsinfo.intModeFlags And bitModeVara) <> 0 Then
                strModes &= "V "
            End If

            ' Trim drops the trailing space, so ARDOP plus Vara shows as "A V".
            Row.Cells(intColModes).Value = strModes.Trim

            ' Without a valid range and bearing, both cells stay empty.
            If mpsinfo.objRangeBearing IsNot Nothing AndAlso mpsinfo.objRangeBearing.blnValid Then
                Dim intRange As Integer = mpsinfo.objRangeBearing.intRange
                If blnDistanceMiles Then
                    ' Converts from the unrounded dblRange so the km value is rounded only once.
                    intRange = CInt(mpsinfo.objRangeBearing.dblRange * dblKmToMiles)
                End If
                Row.Cells(intColRange).Value = intRange.ToString.Trim.PadLeft(4)
                Row.Cells(intColBearing).Value = mpsinfo.objRangeBearing.intBearing.ToString.PadLeft(3)

            End If
            grdMPSlist.Rows.Add(Row)
        Next kvpEntry

    End Sub

    ''' <summary>
    ''' Fires only when the cell's text is double-clicked, not its empty area.
    ''' </summary>
    Private Sub grdMPSlist_CellContentDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdMPSlist.CellContentDoubleClick
        Call SelectRow()

    End Sub

    ''' <summary>
    ''' btnClose is the form's CancelButton, so Escape also ends here.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' Exit even if a row is selected with cursor
        DialogResult = DialogResult.Cancel
        Close()

    End Sub

    Private Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        Call SelectRow()

    End Sub

    Private Sub SelectRow()
        ' Double-click and Select button call this to select the currently selected row.
        If grdMPSlist.SelectedRows.Count = 0 Then Return
        Dim drow As DataGridViewRow = grdMPSlist.SelectedRows(0)
        If drow IsNot Nothing Then
            strSelectedSOLRITRA = drow.Cells(intColCallsign).Value.ToString()
            DialogResult = DialogResult.OK
            Close()

        End If
    End Sub

    Private Sub btnCancelMiddle_Click(sender As Object, e As EventArgs) Handles btnCancelMiddle.Click
        ' Middle cancel button is visible only on dialog when it is called to show results
        DialogResult = DialogResult.Cancel
        Close()

    End Sub

    ''' <summary>
    ''' Runs on every close path, so widths are saved whether or not a station was chosen.
    ''' </summary>
    Private Sub DialogMPSList_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Save column widths in our ini file
        objINIFile.WriteString("Session Form", "MPS List column widths", SaveColumnWidths(grdMPSlist))

    End Sub
End Class

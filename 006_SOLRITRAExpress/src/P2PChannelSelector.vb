' Shows the peer stations (callsign and frequency) stored for the current session mode, so the
' user can pick one for the active session. Load reads a per-mode file of CALL|frequency lines
' into the grid. Selecting a row passes the callsign and frequency to objSession. On close, the
' grid is written back to the same file and the column widths go to the INI file.
Option Compare Text

Public Class P2PChannelSelector
    Private Sub PeerSelector_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim strStations As String

        ' The session mode is chosen by the prefix of strCurrentSession, and each prefix has its
        ' own window title and data file. FormClosed repeats the same prefix-to-file mapping, so
        ' the two must stay in step.
        If strCurrentSession.StartsWith("Packet") Then
            Text = " Packet Peer Stations"
            If My.Computer.FileSystem.FileExists(strDataDirectory & "Packet Peer Stations.dat") Then
                strStations = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Packet Peer Stations.dat")
            End If
        ElseIf strCurrentSession.StartsWith("Pactor") Then
            Text = " Pactor Peer Stations"
            If My.Computer.FileSystem.FileExists(strDataDirectory & "Pactor Peer Stations.dat") Then
                strStations = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Pactor Peer Stations.dat")
            End If
        ElseIf strCurrentSession.StartsWith("Robust") Then
            Text = " Robust Packet Peer Stations"
            If My.Computer.FileSystem.FileExists(strDataDirectory & "Robust PR Peer Stations.dat") Then
                strStations = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Robust PR Peer Stations.dat")
            End If
        Else
            ' For an unrecognised mode the form closes before any file is read or the grid is
            ' filled.
            Me.Close()      'probably should never happen.
            Exit Sub
        End If

        Dim strTemp As String
        Dim strSplitVals() As String

        'Set the Column sizes 
        strTemp = objINIFile.GetString("Session Form", "P2P HF Channels column widths", "")
        ' The widths come from the INI key that FormClosed writes, and they are applied before any
        ' rows are added.
        RestoreColumnWidths(grdPeerStations, strTemp)

        'read the strings from the file and load 2 columns for callsign and frequency
        'the file is of form callsign|frequency
        If Not strStations Is Nothing AndAlso strStations <> "" Then
            Dim objStationReader As New IO.StringReader(strStations)
            Dim HFPeerStationRow As DataGridViewRow

            Do
                strTemp = objStationReader.ReadLine
                If strTemp Is Nothing Then
                    Exit Do
                End If
                If strTemp.Trim = "" Then Continue Do
                ' A line such as "W1AW|14105.5" splits into the callsign "W1AW" and the text
                ' "14105.5", which becomes the Double 14105.5.
                strSplitVals = strTemp.Split("|"c)

                HFPeerStationRow = New DataGridViewRow
                HFPeerStationRow.CreateCells(grdPeerStations)

                HFPeerStationRow.Cells(0).ValueType = GetType(String)
                HFPeerStationRow.Cells(0).Value = strSplitVals(0).Trim.ToUpper
                HFPeerStationRow.Cells(1).ValueType = GetType(Double)
                HFPeerStationRow.Cells(1).Value = ConvertStringToDouble(strSplitVals(1), "P2PChannelSelector")
                grdPeerStations.Rows.Add(HFPeerStationRow)

                ' Runs after each added row, so the grid stays in descending callsign order while
                ' it loads.
                grdPeerStations.Sort(Callsign, System.ComponentModel.ListSortDirection.Descending)
            Loop
        End If

        ' With no rows, Select is disabled. A double-click still calls SelectRow, which returns
        ' when no row is selected.
        If grdPeerStations.Rows.Count = 0 Then mnuSelect.Enabled = False
    End Sub

    Private Sub grdPeerStations_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles grdPeerStations.CellMouseDoubleClick
        SelectRow()
        Me.Close()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuRemove_Click(sender As Object, e As EventArgs) Handles mnuRemove.Click
        For Each dgrRow As DataGridViewRow In grdPeerStations.SelectedRows
            ' The selected rows are blanked, not deleted. FormClosed writes a row only if its
            ' trimmed callsign passes IsValidCallsign and its frequency is above 1800.
            dgrRow.Cells(0).Value = " "
            dgrRow.Cells(1).Value = " "
        Next
        Me.Close()
    End Sub

    Private Sub mnuSelect_Click(sender As Object, e As EventArgs) Handles mnuSelect.Click
        SelectRow()
        Me.Close()
    End Sub

    Private Sub SelectRow()
        ' Only the first selected row is used.
        If grdPeerStations.SelectedRows.Count < 1 Then Exit Sub

        If objSession IsNot Nothing Then
            Dim strCall As String = grdPeerStations.SelectedRows(0).Cells(0).Value.ToString
            If IsValidCallsign(strCall) AndAlso IsNumeric(grdPeerStations.SelectedRows(0).Cells(1).Value) Then
                Dim dblFrequency As Double = ConvertObjToDouble(grdPeerStations.SelectedRows(0).Cells(1).Value)
                ' Frequencies below 1800 leave the session unchanged. For example, 1799.5 is
                ' ignored, while 1800 is accepted.
                If dblFrequency < 1800 Then Exit Sub
                objSession.RemoteCallsign(strCall)
                ' The format "0.000###" gives three to six decimals, so 14105.5 becomes
                ' "14105.500".
                objSession.CenterFrequency(ConvertDoubleToString(dblFrequency, "0.000###"))
            End If
        Else
            If objSession IsNot Nothing Then
                Dim strCall As String = grdPeerStations.SelectedRows(0).Cells(0).Value.ToString
                If IsValidCallsign(strCall) AndAlso IsNumeric(grdPeerStations.SelectedRows(0).Cells(1).Value) Then
                    Dim dblFrequency As Double = ConvertObjToDouble(grdPeerStations.SelectedRows(0).Cells(1).Value)
                    If dblFrequency < 1800 Then Exit Sub
                    objSession.RemoteCallsign(strCall)
                    objSession.CenterFrequency(ConvertDoubleToString(dblFrequency, "0.000###"))
                End If
            End If
        End If
    End Sub

    Private Sub PeerSelector_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        'save the grid to file and the column widths to ini
        Dim sb As New System.Text.StringBuilder
        Dim strCall As String
        Dim dblFreq As Double

        ' Sorting ascending before the loop makes the file list the stations in ascending callsign
        ' order.
        grdPeerStations.Sort(Callsign, System.ComponentModel.ListSortDirection.Ascending)
        For Each dgrRow As DataGridViewRow In grdPeerStations.Rows
            ' Rows whose callsign cell holds no value are skipped, because ToString would fail on
            ' Nothing.
            If dgrRow.Cells(0).Value Is Nothing Then Continue For
            strCall = dgrRow.Cells(0).Value.ToString.Trim.ToUpper
            If IsValidCallsign(strCall) Then
                dblFreq = ConvertObjToDouble(dgrRow.Cells(1).Value)
                ' This test is stricter than SelectRow's, so a row at exactly 1800 can be selected
                ' but is not saved.
                If dblFreq <= 1800 Then Continue For
                ' Each line uses the same CALL|frequency form that Load reads back, ending with
                ' CRLF.
                sb.Append(strCall & "|" & ConvertDoubleToString(dblFreq, "0.000###") & vbCrLf)
            End If
        Next

        ' A failed write is reported, and the column widths below are still saved.
        Try
            If strCurrentSession.StartsWith("Packet") Then
                ' Passing False overwrites the file, so an empty grid leaves an empty file.
                My.Computer.FileSystem.WriteAllText(strDataDirectory & "Packet Peer Stations.dat", sb.ToString, False)
            ElseIf strCurrentSession.StartsWith("Pactor") Then
                My.Computer.FileSystem.WriteAllText(strDataDirectory & "Pactor Peer Stations.dat", sb.ToString, False)
            ElseIf strCurrentSession.StartsWith("Robust") Then
                My.Computer.FileSystem.WriteAllText(strDataDirectory & "Robust PR Peer Stations.dat", sb.ToString, False)
            End If
        Catch ex As Exception
            MessageBox.Show("Unable to save the peer station list: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        'Columns widths
        objINIFile.WriteString("Session Form", "P2P HF Channels column widths", SaveColumnWidths(grdPeerStations))
        ' Flush commits the widths written under the key that Load reads at the next opening.
        objINIFile.Flush()
    End Sub
End Class

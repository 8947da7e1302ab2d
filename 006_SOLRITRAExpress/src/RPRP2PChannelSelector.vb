' Lists the peer stations kept in the "Robust PR Peer Stations.dat" file in a modal dialog and
' lets the user pick one or delete one. Each line is read as callsign|relay|frequency, the lines
' are sorted, and each becomes one grid row. ShowSelector fills the grid, shows the dialog and
' then returns the station that SelectRow copied from the chosen row. Removing a station rewrites
' the file without it and reloads the grid. Option Compare Text makes this file's = and <> string
' tests ignore case.
Option Compare Text

Public Class RPRP2PChannelSelector
    ''' <summary>
    ''' Set only by SelectRow; if the dialog closes without a selection, ShowSelector returns this
    ''' field unchanged.
    ''' </summary>
    Private stcRPRStation As RPRStation
    Private Sub grdChannels_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles grdChannels.CellMouseDoubleClick
        ' The dialog closes only if SelectRow copied the row without error.
        If SelectRow() Then Me.Close()
    End Sub

    Private Sub InitializeDataGrid()
        Dim strStations, strLine As String
        Dim strarrLine() As String
        Dim objReqReader As System.IO.StringReader
        Dim alist As ArrayList
        Dim sorted As String

        grdChannels.Rows.Clear()

        ' Robust Packet Radio peer-to-peer stations file

        If My.Computer.FileSystem.FileExists(strDataDirectory & "Robust PR Peer Stations.dat") Then
            Dim row As DataGridViewRow

            strStations = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Robust PR Peer Stations.dat")
            objReqReader = New System.IO.StringReader(strStations)
            alist = New ArrayList()

            Do
                strLine = objReqReader.ReadLine()

                ' Reading ends only at the end of the text; blank lines are skipped so later
                ' entries are still listed.
                If strLine Is Nothing Then Exit Do
                If strLine <> "" Then alist.Add(strLine)          ' Load the array

            Loop

            ' Whole lines are sorted, so rows come out ordered by their leading callsign field.
            alist.Sort()

            For Each sorted In alist
                strarrLine = sorted.Split("|")
                row = New DataGridViewRow()
                row.CreateCells(grdChannels)
                row.Cells(0).Value = strarrLine(0)
                row.Cells(1).Value = strarrLine(1)
                ' The frequency is shown with three decimals, so a stored "7.1" appears as
                ' "7.100".
                row.Cells(2).Value = Format(ConvertStringToDouble(strarrLine(2), ""), "0.000")
                grdChannels.Rows.Add(row)
            Next

            ' The file exists but has no non-blank lines.
            If grdChannels.Rows.Count = 0 Then
                mnuSelect.Enabled = False
                lblDescription.Text = ("No stations entered.")
            End If
        Else
            mnuSelect.Enabled = False
            lblDescription.Text = ("No stations entered.")
        End If
    End Sub
    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuRemove_Click(sender As Object, e As EventArgs) Handles mnuRemove.Click
        If grdChannels.SelectedRows.Count < 1 Then Exit Sub
        If grdChannels.SelectedRows(0).Cells(0).Value IsNot Nothing Then
            If grdChannels.SelectedRows(0).Cells(0).Value.ToString = "" Then Exit Sub
            Dim strStations, strLine As String

            strStations = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Robust PR Peer Stations.dat")

            Dim objReqReader As New System.IO.StringReader(strStations)
            Dim strList As New System.Text.StringBuilder

            Do
                strLine = objReqReader.ReadLine()
                If strLine Is Nothing Then Exit Do
                ' The "|" suffix limits the match to the exact first field: removing "K2" drops
                ' "K2|..." lines, including duplicates, but keeps "K2AB|...".
                If Not (strLine.StartsWith(grdChannels.SelectedRows(0).Cells(0).Value.ToString() & "|")) Then
                    strList.Append(strLine & vbNewLine)
                End If
            Loop

            Try
                ' False overwrites the file instead of appending.
                My.Computer.FileSystem.WriteAllText(strDataDirectory & "Robust PR Peer Stations.dat", strList.ToString(), False)
            Catch
                MsgBox("Unable to create Robust PR Peer Stations.dat: " & Err.Description)
            End Try

            ' Reloading rebuilds the grid from the rewritten file.
            InitializeDataGrid()
        End If
    End Sub

    Private Sub mnuSelect_Click(sender As Object, e As EventArgs) Handles mnuSelect.Click
            If SelectRow() Then Me.Close()
    End Sub
    Private Function SelectRow() As Boolean
        ' With no selection the caller gets False and the dialog stays open.
        If grdChannels.SelectedRows.Count < 1 Then Return False

        Try
            With stcRPRStation
                .Callsign = grdChannels.SelectedRows(0).Cells(0).Value.ToString()
                .Relay = grdChannels.SelectedRows(0).Cells(1).Value.ToString()
                ' This is the formatted grid text, such as "7.100", not the raw file value.
                .Frequency = grdChannels.SelectedRows(0).Cells(2).Value.ToString()
            End With

            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The grid must be filled before ShowDialog, which blocks until the form closes.
    ''' </summary>
    Public Function ShowSelector() As RPRStation
        InitializeDataGrid()
        Me.ShowDialog()
        Return (stcRPRStation)
    End Function

    Private Sub RPRP2PChannelSelector_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub
End Class

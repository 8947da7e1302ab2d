' Shows a year of usage counts in a grid, one row per month, and can export the figures to a
' delimited text file. Both the display and the export loop over months 0 to 11 and find each
' column through intColIndex. Column widths are read from the INI file on load and saved when the
' form closes.
Option Compare Text

Imports System.IO
Imports System.Text

Public Class ViewUsageStats

    ''' <summary>
    ''' Indexed by month number minus one, so the January-to-December order must match the rows of
    ''' the stats table.
    ''' </summary>
    Private strMonthName() As String = {"JAN", "FEB", "MAR", "APR", "MAY", "JUN", "JUL", "AUG", "SEP", "OCT", "NOV", "DEC"}
    ''' <summary>
    ''' Maps each shown or exported column position to a stats column. Entry 0, the year, appears
    ''' only in the month label, so grid columns 1 to 12 match entries 1 to 12.
    ''' </summary>
    Private intColIndex() As Integer = {objUsageStats.intUsixYear,
        objUsageStats.intUsixConnectionCMS,
        objUsageStats.intUsixConnectionRadio,
        objUsageStats.intUsixConnectionP2P,
        objUsageStats.intUsixConnectionMESH,
        objUsageStats.intUsixIncomingCMS,
        objUsageStats.intUsixIncomingRadio,
        objUsageStats.intUsixIncomingP2P,
        objUsageStats.intUsixIncomingMESH,
        objUsageStats.intUsixOutgoingCMS,
        objUsageStats.intUsixOutgoingRadio,
        objUsageStats.intUsixOutgoingP2P,
        objUsageStats.intUsixOutgoingMESH}

    Private Sub ViewUsageStats_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RestoreColumnWidths(grdStats, objINIFile.GetString("Session Form", "Usage Stats column widths", ""))
        If (Not fntLists Is Nothing) Then
            grdStats.DefaultCellStyle.Font = fntLists
            grdStats.ColumnHeadersDefaultCellStyle.Font = fntLists
        End If
        grdStats.DefaultCellStyle.ForeColor = clrForeColorLists
        grdStats.DefaultCellStyle.BackColor = clrBackColorLists
        grdStats.ColumnHeadersDefaultCellStyle.ForeColor = clrForeColorLists
        grdStats.ColumnHeadersDefaultCellStyle.BackColor = clrBackColorLists

        DisplayCounts()
    End Sub

    Private Sub DisplayCounts()

        Dim intCurrentMonth As Integer

        ' Month runs from 1 to 12, so subtracting one gives the row index. In March this is 2, so
        ' the MAR row is highlighted.
        intCurrentMonth = DateTime.UtcNow.Month - 1

        For intRowNdx As Integer = 0 To 11
            Dim objRow As New DataGridViewRow

            ' Makes one cell per grid column, so the grid needs at least 13 columns for the loop
            ' below.
            objRow.CreateCells(grdStats)

            objRow.Cells(0).Value = strMonthName(intRowNdx) & " - " & objUsageStats.GetValue(intRowNdx, objUsageStats.intUsixYear).ToString

            If (intRowNdx = intCurrentMonth) Then
                objRow.Cells(0).Style.BackColor = System.Drawing.Color.LightYellow
            Else
                objRow.Cells(0).Style.BackColor = System.Drawing.Color.White
            End If

            ' GetUpperBound is 12. The format adds thousands separators and shows zero as 0, so
            ' 1234567 becomes 1,234,567.
            For intColNdx As Integer = 1 To intColIndex.GetUpperBound(0)
                objRow.Cells(intColNdx).Value = Format(objUsageStats.GetValue(intRowNdx, intColIndex(intColNdx)), "###,###,##0")
                If (intRowNdx = intCurrentMonth) Then
                    objRow.Cells(intColNdx).Style.BackColor = System.Drawing.Color.LightYellow
                Else
                    objRow.Cells(intColNdx).Style.BackColor = System.Drawing.Color.White
                End If
            Next

            grdStats.Rows.Add(objRow)
        Next

        grdStats.ClearSelection()
    End Sub

    Private Sub mnuExport_Click(sender As Object, e As EventArgs) Handles mnuExport.Click
        Dim strExportFile, strColumnDelimiter As String

        ' The last path and delimiter are the dialog's defaults; a comma is used if no delimiter
        ' was saved.
        strExportFile = objINIFile.GetString("Properties", "Usage Report Export File", "")
        strColumnDelimiter = objINIFile.GetString("Properties", "Usage Report Column Delimiter", ",")

        Dim objDlg As New GetExportFileName(strExportFile, strColumnDelimiter)
        Dim objStringBuilder As StringBuilder

        If (objDlg.ShowDialog = DialogResult.OK) Then
            strExportFile = objDlg.GetFileName
            ' A blank file name ends the export without writing or saving anything.
            If (strExportFile <> "") Then
                strColumnDelimiter = objDlg.GetColumnDelimiter()

                ' Settings are saved before the write, so they are kept even if the write fails.
                objINIFile.WriteString("Properties", "Usage Report Export File", strExportFile)
                objINIFile.WriteString("Properties", "Usage Report Column Delimiter", strColumnDelimiter)

                objStringBuilder = New StringBuilder

                ' The thirteen header names follow intColIndex order, so they line up with the
                ' values written below.
                objStringBuilder.Append("Month" & strColumnDelimiter & "Tortatra Connections" & strColumnDelimiter & "Radio-only Connections" & strColumnDelimiter & "P2P Connections" & strColumnDelimiter &
                                        "MESH Connections" & strColumnDelimiter & "Received Tortatra" & strColumnDelimiter & "Received Radio-only" & strColumnDelimiter & "Received P2P" & strColumnDelimiter & "Received MESH" & strColumnDelimiter &
                                        "Sent Tortatra" & strColumnDelimiter & "Sent Radio-only" & strColumnDelimiter & "Sent P2P" & strColumnDelimiter & "Sent MESH" & vbCrLf)

                For intMonthNdx As Integer = 0 To 11
                    ' Export reads aryStats directly and writes plain numbers without thousands
                    ' separators, which could otherwise clash with a comma delimiter.
                    objStringBuilder.Append(strMonthName(intMonthNdx) & " - " & objUsageStats.aryStats(intMonthNdx, objUsageStats.intUsixYear).ToString)
                    For intColNdx As Integer = 1 To intColIndex.GetUpperBound(0)
                        objStringBuilder.Append(strColumnDelimiter & objUsageStats.aryStats(intMonthNdx, intColIndex(intColNdx)).ToString)
                    Next intColNdx
                    objStringBuilder.Append(vbCrLf)
                Next intMonthNdx

                Try
                    ' WriteAllText replaces any existing file. A failure is shown in a message box
                    ' and not raised.
                    File.WriteAllText(strExportFile, objStringBuilder.ToString)
                    MsgBox("Statistics were exported to " & strExportFile)
                Catch ex As Exception
                    MsgBox("Error creating export file: " & Err.Description)
                End Try
            End If
        End If

    End Sub

    Private Sub ViewUsageStats_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        objINIFile.WriteString("Session Form", "Usage Stats column widths", SaveColumnWidths(grdStats))
    End Sub
End Class

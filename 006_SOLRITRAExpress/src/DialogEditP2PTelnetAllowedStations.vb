Option Compare Text
Imports System.IO
Imports System.Text
Public Class DialogEditP2PTelnetAllowedStations
    Private Sub DialogEditP2PTelnetAllowedStations_Load(sender As Object, e As EventArgs) Handles Me.Load

        txtAllowedStationList.Clear()

        ' With no file yet, the list starts empty.
        If (File.Exists(strDataDirectory & "Telnet P2P Allowed Stations.txt")) Then
            Dim strX As String = File.ReadAllText(strDataDirectory & "Telnet P2P Allowed Stations.txt")
            txtAllowedStationList.Text = strX
        End If

    End Sub

    ''' <summary>
    ''' The file is rewritten in full, and an empty box saves an empty file.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        ' Only accept input that can be used by the program
        ' After saving the file in this format,
        '   the user cannot add these kinds of comments with unallowed characters, 
        '   so what we accept here is what will remain as permanent comments.

        Dim strAllowedList As String = txtAllowedStationList.Text.ToUpper.Trim   ' this needs to be a big string because the edit box can contain
        '  cr characters which are not allowed in a single line
        Dim sbAllowedList As New Text.StringBuilder

        Dim strLine As String = ""

        ' Lines end at each CR. The LF after it falls to the character filter below, like any
        ' other character outside the accepted set.
        For Each ch In strAllowedList

            If (ch = Microsoft.VisualBasic.vbCr) Then
                strLine = strLine.Trim

                ' Blank lines are dropped so the saved file holds no empty entries.
                If (strLine <> "") Then
                    ' validate call sign here. If it contains a -, only take characters before that - + for ssid's
                    Dim intDashLoc As Integer = strLine.IndexOf("-")
                    If (intDashLoc > 0) Then strLine = strLine.Substring(0, intDashLoc)
                    sbAllowedList.AppendLine(strLine)
                    strLine = ""
                End If
            Else
                ' Accept only digits, letters, periods, asterisks and dashes (and a space because an operator can err) here
                If (Char.IsLetterOrDigit(ch) Or ch = "." Or ch = "*" Or ch = "-" Or ch = " ") Then strLine = strLine & ch
            End If
        Next

        ' The last line has no closing CR, so it is flushed here. For example, " k1abc #1 " is
        ' saved as "K1ABC 1".
        strLine = strLine.Trim
        If (strLine <> "") Then
            ' validate call sign. If it contains a -, only take characters before that
            Dim intDashLoc As Integer = strLine.IndexOf("-")
            If (intDashLoc > 0) Then strLine = strLine.Substring(0, intDashLoc)
            sbAllowedList.AppendLine(strLine)
        End If

        ' sbAllowedList contains the filtered list

        File.WriteAllText(strDataDirectory & "Telnet P2P Allowed Stations.txt", sbAllowedList.ToString())

        Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub
End Class

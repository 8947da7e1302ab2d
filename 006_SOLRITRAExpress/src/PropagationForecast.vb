Option Compare Text

''' <summary>
''' Lists a gateway's channels from "SOLRITRA Channels.dat" in the given modes with the predicted
''' path quality for each UTC hour from "SOLRITRA Path Indices.dat". OK returns the selected
''' channel through GetHFchannel.
''' </summary>
Public Class PropagationForecast
    Inherits Form

    Private ReadOnly strCallsign As String
    Private ReadOnly lstModes As List(Of Integer)
    Private ReadOnly lstChannels As New List(Of HFChannel)

    Friend WithEvents grdForecast As New DataGridView With {.Left = 12, .Top = 12, .Width = 760, .Height = 260, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
    Friend WithEvents btnOK As New Button With {.Text = "Select", .Left = 602, .Top = 284, .Width = 80, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
    Friend WithEvents btnCancel As New Button With {.Text = "Close", .Left = 692, .Top = 284, .Width = 80, .DialogResult = DialogResult.Cancel, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}

    Public Sub New(strCallsign As String, intLowerMode As Integer, intUpperMode As Integer)
        Me.New(strCallsign, Enumerable.Range(intLowerMode, intUpperMode - intLowerMode + 1).ToList)
    End Sub

    Public Sub New(strCallsign As String, lstModes As List(Of Integer))
        Me.strCallsign = strCallsign.ToUpper
        Me.lstModes = lstModes
        Me.Text = "Propagation forecast for " & Me.strCallsign & " (path quality by UTC hour)"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(784, 320)
        Me.CancelButton = btnCancel
        grdForecast.Columns.Add("Frequency", "kHz")
        grdForecast.Columns.Add("Mode", "Mode")
        For intHour As Integer = 0 To 23
            grdForecast.Columns.Add("H" & intHour.ToString, intHour.ToString("00"))
            grdForecast.Columns(grdForecast.Columns.Count - 1).Width = 26
        Next intHour
        Me.Controls.AddRange(New Control() {grdForecast, btnOK, btnCancel})
    End Sub

    Private Sub PropagationForecast_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim dicIndices As New Dictionary(Of String, String)
        If IO.File.Exists(strDataDirectory & "SOLRITRA Path Indices.dat") Then
            For Each strLine As String In IO.File.ReadAllLines(strDataDirectory & "SOLRITRA Path Indices.dat")
                Dim strFields() As String = strLine.Split(ControlChars.Tab)
                If strFields.Length >= 2 AndAlso Not dicIndices.ContainsKey(strFields(0)) Then dicIndices.Add(strFields(0), strFields(1))
            Next strLine
        End If

        If IO.File.Exists(strDataDirectory & "SOLRITRA Channels.dat") Then
            For Each strLine As String In IO.File.ReadAllLines(strDataDirectory & "SOLRITRA Channels.dat")
                ' Callsign|Grid Square|Frequency (Hz)|Mode|Hours|...
                Dim strFields() As String = strLine.Split("|"c)
                If strFields.Length < 4 OrElse strFields(0).ToUpper <> strCallsign OrElse Not IsNumeric(strFields(2)) OrElse Not IsNumeric(strFields(3)) Then Continue For
                If Not lstModes.Contains(CInt(strFields(3))) Then Continue For

                Dim objChannel As New HFChannel With {.Callsign = strFields(0), .GridSquare = strFields(1), .Frequency = CInt(strFields(2)), .ModeCode = CInt(strFields(3)), .Mode = ModeToString(CInt(strFields(3)))}
                Dim objRangeBearing As RangeBearing = RangeAndBearing(strMyGridSquare, objChannel.GridSquare)
                objChannel.Range = objRangeBearing.intRange
                objChannel.Bearing = objRangeBearing.intBearing

                Dim lstCells As New List(Of Object) From {(objChannel.Frequency / 1000.0).ToString("0.000"), objChannel.Mode}
                Dim strKey As String = objChannel.GridSquare & "." & objChannel.Frequency.ToString
                If dicIndices.ContainsKey(strKey) Then
                    Dim strHours() As String = dicIndices(strKey).Split("|"c)
                    For intHour As Integer = 0 To Math.Min(23, strHours.Length - 1)
                        lstCells.Add(strHours(intHour).Split(";"c)(0))
                    Next intHour
                    If strHours.Length = 24 Then
                        objChannel.PathQuality = CInt(Val(strHours(Date.UtcNow.Hour).Split(";"c)(0)))
                        objChannel.PathReliability = CInt(Val(strHours(Date.UtcNow.Hour).Split(";"c)(1)))
                    End If
                End If
                lstChannels.Add(objChannel)
                grdForecast.Rows.Add(lstCells.ToArray)
            Next strLine
        End If

        If lstChannels.Count = 0 Then Me.Text = "No channels of " & strCallsign & " in these modes"
        btnOK.Enabled = lstChannels.Count > 0

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' The selected channel, or Nothing when none is selected.
    ''' </summary>
    Public Function GetHFchannel() As HFChannel
        If grdForecast.SelectedRows.Count = 0 Then Return Nothing
        Return lstChannels(grdForecast.SelectedRows(0).Index)
    End Function

End Class

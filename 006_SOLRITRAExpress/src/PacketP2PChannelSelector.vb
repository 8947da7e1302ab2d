Option Compare Text

Public Class PacketP2PChannelSelector

    ''' <summary>
    ''' Set only by SelectRow; if the form closes any other way it keeps its previous value.
    ''' </summary>
    Public stcP2PStation As P2PStation

    Private Sub PacketP2PChannelSelector_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Call InitializeDataGrid()
    End Sub

    Private Sub InitializeDataGrid()

        Dim strColumnWidths As String

        ' Restore the saved column widths
        strColumnWidths = objINIFile.GetString("Session Form", "P2P FM Channels column widths", "")
        RestoreColumnWidths(grdChannels, strColumnWidths)

        ' Cleared first because this also runs again after add and remove, which would otherwise
        ' duplicate rows.
        grdChannels.Rows.Clear()

        If My.Computer.FileSystem.FileExists(strDataDirectory & "Packet Peer Stations.dat") Then

            Dim strPeers As String = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Packet Peer Stations.dat")
            Dim objStringReader As New IO.StringReader(strPeers)

            ' Reading stops at the end of the text; a blank line is skipped.
            Do While True

                'Read the next line ...
                Dim strLine As String = objStringReader.ReadLine

                'If there are no more lines, then we're done
                If strLine Is Nothing Then
                    Exit Do
                End If
                If strLine = "" Then Continue Do

                'Tokenize the P2P configuration line ...
                Dim strTokens() As String = strLine.Split("|"c)

                'Create a new row for the channel grid, then populate the columns
                Dim objNewRow As New DataGridViewRow
                objNewRow.CreateCells(grdChannels)
                ' Each line must hold five pipe-separated fields (callsign, relay 1, relay 2,
                ' mode, frequency); a line with fewer makes this block throw.
                objNewRow.Cells(0).Value = strTokens(0)
                objNewRow.Cells(1).Value = strTokens(1)
                objNewRow.Cells(2).Value = strTokens(2)
                objNewRow.Cells(3).Value = strTokens(3)
                ' A frequency starting with "0." (for example "0.000") is shown blank, and is
                ' saved back blank when the form closes.
                If strTokens(4).StartsWith("0.") Then
                    objNewRow.Cells(4).Value = ""
                Else
                    objNewRow.Cells(4).Value = strTokens(4)
                End If

                'Add the row to the channel grid
                grdChannels.Rows.Add(objNewRow)

            Loop

            'If no peers are currently entered, then display a "No stations entered." message
            If grdChannels.Rows.Count = 0 Then
                lblDescription.Text = "No stations entered."
            End If

        Else

            'If no peer file exists, then display a "No stations entered." message
            lblDescription.Text = "No stations entered."
        End If

    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub
    Private Sub grdChannels_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles grdChannels.CellMouseDoubleClick
        If SelectRow() Then
            Me.Close()
        End If
    End Sub

    Private Sub mnuRemove_Click(sender As Object, e As EventArgs) Handles mnuRemove.Click

        If grdChannels.SelectedRows.Count < 1 Then Exit Sub

        If grdChannels.SelectedRows(0).Cells(0).Value IsNot Nothing Then
            If grdChannels.SelectedRows(0).Cells(0).Value.ToString <> "" Then
                Dim strPeers As String = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Packet Peer Stations.dat")
                Dim objStringReader As New IO.StringReader(strPeers)
                Dim objSB As New System.Text.StringBuilder

                ' Every line whose first field equals the selected callsign is dropped,
                ' case-insensitively under Option Compare Text; the trailing pipe keeps a callsign
                ' that is only a prefix of another from matching.
                Do While True

                    'Read the next line ...
                    Dim strLine As String = objStringReader.ReadLine

                    'If there are no more lines, then we're done
                    If strLine Is Nothing Then
                        Exit Do
                    End If

                    'If this line is the one, then don't save it to the StringBuilder.
                    'If not, then save it into the StringBuilder
                    If strLine.StartsWith(grdChannels.SelectedRows(0).Cells(0).Value.ToString & "|") Then
                    Else
                        objSB.Append(strLine & vbCrLf)
                    End If

                Loop

                'Save the updated configuration
                Try
                    My.Computer.FileSystem.WriteAllText(strDataDirectory & "Packet Peer Stations.dat", objSB.ToString, False)
                Catch ex As Exception
                    MsgBox("Unable to create Packet Peer Stations.dat: " & Err.Description)
                End Try

                'Re-initialize the datagrid
                Call InitializeDataGrid()

            End If
        End If
    End Sub

    Private Sub mnuSelect_Click(sender As Object, e As EventArgs) Handles mnuSelect.Click
        If SelectRow() Then
            Me.Close()
        End If
    End Sub

    Private Function SelectRow() As Boolean

        'Validates that a row has been selected and populates the class-level stcP2PStation structure

        If grdChannels.SelectedRows.Count < 1 Then Return False

        stcP2PStation = MakeP2PStation(grdChannels.SelectedRows(0).Index)

        Return True

    End Function

    Private Function MakeP2PStation(ByVal intRow As Integer) As P2PStation

        Dim strStep As String = "Starting"

        Dim stcP2PStation As New P2PStation

        Try

            'Get the remote callsign and relay info
            strStep = "Get callsign and relay info"
            stcP2PStation.Callsign = grdChannels.Rows(intRow).Cells(0).Value.ToString.Trim.ToUpper
            stcP2PStation.RelayOne = grdChannels.Rows(intRow).Cells(1).Value.ToString.Trim.ToUpper
            stcP2PStation.RelayTwo = grdChannels.Rows(intRow).Cells(2).Value.ToString.Trim.ToUpper
            stcP2PStation.Baud = grdChannels.Rows(intRow).Cells(3).Value.ToString.Trim

            'Get the frequency
            strStep = "Get frequency"
            stcP2PStation.Frequency = grdChannels.Rows(intRow).Cells(4).Value.ToString.Trim
            ' The format keeps three to six decimals, so "145.01" becomes "145.010" and "145.0125"
            ' stays as is.
            If stcP2PStation.Frequency IsNot Nothing AndAlso stcP2PStation.Frequency <> "" Then
                Dim dblFreq As Double = 0.0
                Try
                    dblFreq = ConvertStringToDouble(stcP2PStation.Frequency, "PacketP2PChannelSelector")
                    stcP2PStation.Frequency = ConvertDoubleToString(dblFreq, "0.000###")
                Catch ex As Exception
                    ' On a bad value the text is kept as entered and the station is still
                    ' returned.
                    MessageBox.Show("Invalid frequency value " & stcP2PStation.Frequency)
                End Try
            End If

            'Determine if the station is a digipeater or direct connection
            strStep = "Check relay 1"
            ' Only the first relay decides the type; a second relay with no first still counts as
            ' Direct.
            If stcP2PStation.RelayOne Is Nothing OrElse stcP2PStation.RelayOne = "" Then
                stcP2PStation.ConnectionType = "Direct"
            Else
                stcP2PStation.ConnectionType = "Digipeater"
            End If

        Catch ex As Exception
            ' strStep names the stage that failed; a partly filled station is still returned.
            Call Exceptions("PacketP2PChannelSelector.MakeP2PStation exception (" & strStep & "): " & Err.Description, True)
        End Try


        Return stcP2PStation

    End Function

    Private Sub mnuAddStation_Click(sender As Object, e As EventArgs) Handles mnuAddStation.Click

        Dim frmNewStation As New PacketP2PAddStation(Nothing)

        ' The grid is rebuilt from the data file only when the dialog returns OK.
        If frmNewStation.ShowDialog() = DialogResult.OK Then
            'Re-initialize the datagrid
            Call InitializeDataGrid()
        End If

    End Sub

    Private Sub mnuEditStation_Click(sender As Object, e As EventArgs) Handles mnuEditStation.Click

        If grdChannels.SelectedRows.Count < 1 Then Exit Sub

        Dim objStation As P2PStation = MakeP2PStation(grdChannels.SelectedRows(0).Index)

        Dim frmEditStation As New PacketP2PAddStation(objStation)

        If frmEditStation.ShowDialog = Windows.Forms.DialogResult.OK Then

            'Update the selected row with the edited station
            objStation = frmEditStation.objStation
            ' The grid is updated and then written to the file, so a later add or remove keeps
            ' the change.
            Dim objRow As DataGridViewRow = grdChannels.SelectedRows(0)
            objRow.Cells(0).Value = objStation.Callsign
            objRow.Cells(1).Value = objStation.RelayOne
            objRow.Cells(2).Value = objStation.RelayTwo
            objRow.Cells(3).Value = objStation.Baud
            objRow.Cells(4).Value = objStation.Frequency
            Call SaveGridToFile()
        End If

    End Sub

    Private Sub SaveGridToFile()

        Dim sb As New Text.StringBuilder

        ' The whole file is replaced by the grid contents, so rows removed or edited this session
        ' are written as shown.
        For Each objRow As DataGridViewRow In grdChannels.Rows
            If objRow.Cells(0).Value IsNot Nothing AndAlso objRow.Cells(0).Value.ToString <> "" Then
                Try
                    ' A row with an empty cell in any column throws on ToString and is left out of
                    ' the file without notice.
                    sb.AppendLine(objRow.Cells(0).Value.ToString & "|" & objRow.Cells(1).Value.ToString & "|" & objRow.Cells(2).Value.ToString & "|" & objRow.Cells(3).Value.ToString & "|" & objRow.Cells(4).Value.ToString)
                Catch ex As Exception
                End Try
            End If
        Next

        Dim sData As String = strDataDirectory & "Packet Peer Stations.dat"

        Try
            System.IO.File.WriteAllText(sData, sb.ToString)
        Catch ex As Exception
            MessageBox.Show("Excpetion writing to " & sData & " " & ex.Message)
        End Try

    End Sub

    Private Sub PacketP2PChannelSelector_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        'This writes the current contents of the grid, 
        'and may have been changed as new stations were added during ths session.

        Call SaveGridToFile()

        'Save the size of the datagrid columns
        objINIFile.WriteString("Session Form", "P2P FM Channels column widths", SaveColumnWidths(grdChannels))

        ' Flushed so the column widths are kept along with the station list.
        objINIFile.Flush()

    End Sub

End Class

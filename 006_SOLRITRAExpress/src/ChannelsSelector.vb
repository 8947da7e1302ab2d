' Builds a modal list of HF channels from the channels data file and returns the row the user
' picks. ShowSelector stores the mode range and radio, sets the description label, fills the grid
' through InitializeDataGrid and then blocks on ShowDialog. Rows are filtered by mode code, listed
' hours, frequency limits and path range, and also by path quality for the current UTC hour when a
' path indices file exists. SelectRow copies the chosen row into stcChannel, which ShowSelector
' returns. Clicking a cell tunes the optional radio to the selected row's frequency.
Option Compare Text

Public Class ChannelsSelector
    ''' <summary>
    ''' Keyed by grid square, a dot and the frequency in Hz; each value is a pipe-separated list
    ''' with one quality per UTC hour.
    ''' </summary>
    Dim dicPathIndices As New Dictionary(Of String, String)
    Dim dttLastUpdate As Date
    ''' <summary>
    ''' Inclusive bounds on the numeric mode code in field 3 of each channel line.
    ''' </summary>
    Dim intLowerMode As Integer
    Dim intUpperMode As Integer
    Dim objPropagation As New Propagation
    Dim objRadio As Radio
    ''' <summary>
    ''' The value that ShowSelector returns. Only SelectRow fills it, so closing without a selection
    ''' returns it as it was.
    ''' </summary>
    Dim stcChannel As New HFChannel

    ''' <summary>
    ''' Returns True when hourly filtering is off, or when the current UTC hour lies inside any
    ''' inclusive "low-high" range in the comma list. Example: at hour 8, "00-05,06-10" fails on the
    ''' first range and matches the second.
    ''' </summary>
    Private Function CheckHour(ByVal txtHours As String) As Boolean
        Dim arrFields() As String
        Dim Hours() As String
        Dim intHour, intHighHour, intLowHour As Integer

        If blnHourlyChannelsOnly = True Then
            intHour = Date.UtcNow.Hour
            Hours = txtHours.Trim.Split(",")
            If Hours.Count > 0 Then
                For Each item As String In Hours
                    item = item.Trim
                    arrFields = item.Split("-")
                    ' An item that does not split into exactly two parts, such as an empty field,
                    ' accepts the channel at once. A range whose low bound is above its high
                    ' bound, such as "22-02", can never match.
                    If arrFields.Count = 2 Then
                        ' A non-numeric bound keeps the value from the previous item, or 0 on the
                        ' first item.
                        If IsNumeric(arrFields(0)) Then intLowHour = CInt(arrFields(0))
                        If IsNumeric(arrFields(1)) Then intHighHour = CInt(arrFields(1))
                        If intHour >= intLowHour And intHour <= intHighHour Then Return True
                    Else
                        Return True
                    End If
                Next
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function

    Private Sub InitializeDataGrid()
        Dim objRangeBearing As RangeBearing
        Dim objRow As DataGridViewRow
        Dim strInLine, strIndices, strIndex As String
        Dim strFields(), strIndicesFields() As String
        Dim objPathDataReader As System.IO.StringReader

        ' The dictionary is rebuilt on every call, so a filter change also rereads the indices
        ' file.
        dicPathIndices = New Dictionary(Of String, String)

        If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Path Indices.dat") = True Then
            strIndices = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Path Indices.dat")
            objPathDataReader = New System.IO.StringReader(strIndices)
            Do
                strInLine = objPathDataReader.ReadLine
                ' Comparing a string with Nothing is also true for an empty line, so a blank line
                ' ends this read. The channel loop below skips blank lines instead.
                If strInLine = Nothing Then Exit Do
                strIndicesFields = strInLine.Split(vbTab)
                ' When a key appears twice, the first line wins.
                If dicPathIndices.ContainsKey(strIndicesFields(0)) = False Then
                    dicPathIndices.Add(strIndicesFields(0), strIndicesFields(1))
                End If
            Loop
        End If

        grdChannels.Rows.Clear()
        Dim strHFChannels As String = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Channels.dat")
        Dim objHFReader As New System.IO.StringReader(strHFChannels)
        Do
            strInLine = objHFReader.ReadLine
            If strInLine Is Nothing Then Exit Do
            If strInLine = "" Then Continue Do
            ' Fields are callsign, grid square, frequency in Hz, mode code and hour ranges.
            strFields = strInLine.Split("|")
            If CInt(strFields(3)) >= intLowerMode And CInt(strFields(3)) <= intUpperMode Then

                objRow = New DataGridViewRow

                If CheckHour(strFields(4)) = True Then
                    ' The limits are multiplied by 1,000,000 and compared strictly against the Hz
                    ' frequency, so a channel exactly on a limit is left out.
                    If (intLowerFrequencyLimit * 1000000) < CInt(strFields(2)) AndAlso (intUpperFrequencyLimit * 1000000) > CInt(strFields(2)) Then
                        objRow.CreateCells(grdChannels)
                        objRow.Tag = strFields(2)
                        objRow.Cells(0).Value = strFields(0)
                        ' Shows the frequency in kHz. For example, 14109000 becomes "14109.000";
                        ' SelectRow multiplies it back by 1000.
                        objRow.Cells(1).Value = Format(strFields(2) / 1000, "0.000")
                        Select Case CInt(strFields(3))
                            Case 11 : objRow.Cells(2).Value = "P1"
                            Case 12 : objRow.Cells(2).Value = "P1, P2"
                            Case 13 : objRow.Cells(2).Value = "P1, P2, P3"
                            Case 14 : objRow.Cells(2).Value = "P2"
                            Case 15 : objRow.Cells(2).Value = "P2, P3"
                            Case 16 : objRow.Cells(2).Value = "P3"
                            Case 21 : objRow.Cells(2).Value = "500"
                            Case 22 : objRow.Cells(2).Value = "1600"
                            Case Else : objRow.Cells(2).Value = "-----"
                        End Select
                        objRow.Cells(3).Value = strFields(1)
                        objRangeBearing = objPropagation.RangeAndBearing(strMyGridSquare, strFields(1))
                        objRow.Cells(4).Value = objRangeBearing.intRange & "      "
                        objRow.Cells(5).Value = Format(objRangeBearing.intBearing, "000")

                        ' A channel at or beyond the maximum range is never listed.
                        If intMaximumPathRange > objRangeBearing.intRange Then
                            If dicPathIndices.Count > 0 Then
                                ' Paths of 20 km or less skip the lookup and get a fixed quality
                                ' of 50.
                                If objRangeBearing.intRange <= 20 Then
                                    objRow.Cells(6).Value = 50
                                Else
                                    ' A listed channel with no entry in the indices file gets a
                                    ' quality of 0, as in HFChannelSelector.
                                    If dicPathIndices.TryGetValue(strFields(1) & "." & strFields(2), strIndex) Then
                                        strIndicesFields = strIndex.Split("|")
                                        ' The split value is indexed by the current UTC hour, so
                                        ' each entry needs at least as many fields as that hour
                                        ' plus one.
                                        objRow.Cells(6).Value = CInt(strIndicesFields(Date.UtcNow.Hour))
                                    Else
                                        objRow.Cells(6).Value = 0
                                    End If
                                End If
                                ' Rows below the minimum quality are dropped. Without an indices
                                ' file, every row within range is kept and marked "Missing".
                                If intMinimumPathQuality <= CInt(objRow.Cells(6).Value) Then grdChannels.Rows.Add(objRow)
                            Else
                                objRow.Cells(6).Value = "Missing"
                                grdChannels.Rows.Add(objRow)
                            End If
                        End If

                    End If
                End If
            End If
        Loop
        ' Sorts best quality first. This is skipped without indices, because then the column holds
        ' only the text "Missing".
        If dicPathIndices.Count > 0 Then grdChannels.Sort(Quality, System.ComponentModel.ListSortDirection.Descending)

    End Sub

    Private Sub grdChannels_CellMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdChannels.CellMouseDoubleClick
        If SelectRow() = True Then Me.Close()
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelect.Click
        If SelectRow() = True Then Me.Close()
    End Sub

    ''' <summary>
    ''' Returns False on any exception, such as no selected row, which keeps the form open. A
    ''' "Missing" quality becomes -1.
    ''' </summary>
    Private Function SelectRow() As Boolean
        Try
            stcChannel.Callsign = grdChannels.SelectedRows(0).Cells(0).Value.ToString
            stcChannel.Frequency = CInt(CDbl(grdChannels.SelectedRows(0).Cells(1).Value) * 1000)
            stcChannel.Mode = grdChannels.SelectedRows(0).Cells(2).Value.ToString
            stcChannel.GridSquare = grdChannels.SelectedRows(0).Cells(3).Value.ToString
            stcChannel.Range = CInt(grdChannels.SelectedRows(0).Cells(4).Value)
            stcChannel.Bearing = CInt(grdChannels.SelectedRows(0).Cells(5).Value)
            stcChannel.PathQuality = If(IsNumeric(grdChannels.SelectedRows(0).Cells(6).Value), CInt(grdChannels.SelectedRows(0).Cells(6).Value), -1)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The label is set only for codes 21–23 (WINMOR) or 11–19 (Pactor); any other range leaves the
    ''' label text unchanged.
    ''' </summary>
    Public Function ShowSelector(ByVal intLowerMode As Integer, ByVal intUpperMode As Integer, ByVal objRadio As Radio) As HFChannel
        Me.dttLastUpdate = Me.dttLastUpdate
        Me.intLowerMode = intLowerMode
        Me.intUpperMode = intUpperMode
        Me.objRadio = objRadio

        If blnHourlyChannelsOnly = False Then
            If intLowerMode > 20 And intUpperMode < 24 Then lblDescription.Text = "All WINMOR channels, Up to " & intMaximumPathRange.ToString & " Kilometers, Q >= " & intMinimumPathQuality.ToString
            If intLowerMode > 10 And intUpperMode < 20 Then lblDescription.Text = "All Pactor channels, Up to " & intMaximumPathRange.ToString & " Kilometers, Q >= " & intMinimumPathQuality.ToString
        Else
            If intLowerMode > 20 And intUpperMode < 24 Then lblDescription.Text = "WINMOR channels available at " & Format(Date.UtcNow.Hour, "00") & "00Z, Up to " & intMaximumPathRange.ToString & " Kilometers, Q >= " & intMinimumPathQuality.ToString
            If intLowerMode > 10 And intUpperMode < 20 Then lblDescription.Text = "Pactor channels available at " & Format(Date.UtcNow.Hour, "00") & "00Z, Up to " & intMaximumPathRange.ToString & " Kilometers, Q >= " & intMinimumPathQuality.ToString
        End If

        ' The grid is built before ShowDialog, and ShowDialog blocks until the form closes. The
        ' returned channel therefore reflects the last successful SelectRow.
        InitializeDataGrid()
        Me.ShowDialog()
        Return Me.stcChannel
    End Function
    Private Sub mnuChannelsFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChannelsFilter.Click
        Dim objChannelsFilter As New ChannelsFilter

        ' Only an OK result rebuilds the grid; any other result keeps the current rows.
        If objChannelsFilter.ShowDialog = Windows.Forms.DialogResult.OK Then
            InitializeDataGrid()
        End If

    End Sub

    Private Sub grdChannels_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdChannels.SelectionChanged

    End Sub

    Private Sub grdChannels_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdChannels.CellContentClick
        Dim intFreq As Integer

        If objRadio IsNot Nothing Then
            Try
                ' Reads the selected row rather than the clicked cell, and converts kHz back to
                ' Hz.
                intFreq = CInt(CDbl(grdChannels.SelectedRows(0).Cells(1).Value) * 1000)

                ' Frequencies at or below 1,800,000 Hz are not sent. Conversion or radio errors
                ' are swallowed, so a click never closes or breaks the form.
                If intFreq > 1800000 Then objRadio.SetFrequency(intFreq)
            Catch
            End Try
        End If
    End Sub

    Private Sub ChannelsSelector_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' Because e.Handled is never set, the grid falls back to its default comparison.
    ''' </summary>
    Private Sub grdChannels_SortCompare(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewSortCompareEventArgs) Handles grdChannels.SortCompare

    End Sub
End Class

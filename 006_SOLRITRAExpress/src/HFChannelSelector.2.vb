' Shows a modal grid of HF gateway channels and returns the row the user picks. Channels are
' filtered by mode range, service code, current UTC hour and, optionally, a radio-only MPS list.
' ShowSelector stores the mode range and radio, fills the grid through InitializeDataGrid and then
' shows the form. On the first timer tick after Load, the form may download fresh channel records
' or recompute propagation, which ends by rebuilding the grid. GetHFChannelRecords writes SOLRITRA
' Channels.dat, and InitializeDataGrid reads it back together with SOLRITRA Path Indices.dat;
' sort, selection and column widths survive rebuilds through SaveSortOrder and the INI file.
Option Compare Text

Imports System.IO
Imports System.Text
Imports TortatraServiceClasses
Imports TortatraInterop

Public Class HFChannelSelector


#Region " DECLARATIONS "

    ''' <summary>
    ''' Set on the first tick, so the propagation freshness check and update prompt run only once
    ''' per form instance.
    ''' </summary>
    Private blnStarted As Boolean = False
   
    '  Dictionary of path quality data by dot-connected grid squares.
    '  Each element holds the reliability index for each hour of the day, bar-delimited
    Private dicPathIndices As New Dictionary(Of String, String)

    Private dttLastUpdate As Date

    ''' <summary>
    ''' Inclusive range of mode codes set by ShowSelector. A record's mode must fall inside it,
    ''' except that any of the three VARA codes matches when the lower bound is a VARA code.
    ''' </summary>
    Private intLowerMode As Integer
    Private intUpperMode As Integer

    ''' <summary>
    ''' Radio passed to ShowSelector. When it is not Nothing, clicking a row retunes it to that
    ''' row's frequency; when it is Nothing, clicks do not retune.
    ''' </summary>
    Private objRadio As Radio

    ' Structure to hold selected channel data
    Private stcChannel As New Globals.HFChannel

    ''' <summary>
    ''' Loaded from the INI file on each rebuild and updated by grdChannels_Sorted. Its values are
    ''' indexes into grdChannels.Columns.
    ''' </summary>
    Private intSortCol As Integer   ' Sort column number
    ''' <summary>
    ''' Uses the DataGridView SortOrder numbering, so values saved from grdChannels.SortOrder can be
    ''' stored and compared directly.
    ''' </summary>
    Private intSortOrder As Integer ' Sort order 0=No sort, 1=ascending, 2=descending

    ' Dictionary of available MPS callsigns with options text
    Private dicAvailableMPS As SortedDictionary(Of String, Globals.MPSinfo) = Nothing

    ' Internet availability control
    Private blnCheckedInternet As Boolean = False
    ''' <summary>
    ''' Starts True but is replaced on the first CheckInternet call, because blnCheckedInternet
    ''' starts False; that first result is reused for the life of the form.
    ''' </summary>
    Private blnHaveInternet As Boolean = True

    ' SOLRITRA availability
    Private intSOLRITRATotal As Integer = 0
    ''' <summary>
    ''' Filled by CountSOLRITRA from distinct callsigns. The North America count covers US, Canadian
    ''' and Mexican callsigns, and the US count is a subset of it.
    ''' </summary>
    Private intSOLRITRANorthAmerica As Integer = 0
    Private intRMSUSA As Integer = 0
    ''' <summary>
    ''' Counted only among callsigns outside the three North American groups.
    ''' </summary>
    Private intRMSSHARES As Integer = 0

    ' DataGridView column numbers
    Private intColCallsign As Integer = 0
    ''' <summary>
    ''' These indexes must match the designer's column order in grdChannels, because every row is
    ''' built and read through Cells(index).
    ''' </summary>
    Private intColFrequency As Integer = 1
    Private intColMode As Integer = 2
    Private intColGridSquare As Integer = 3
    Private intColHours As Integer = 4
    Private intColGroup As Integer = 5
    Private intColRange As Integer = 6
    Private intColBearing As Integer = 7
    Private intColReliability As Integer = 8
    Private intColQuality As Integer = 9

    ' Number of visible lines on the data grid
    Private intScreenLines As Integer = 17

#End Region

    ' ---------------------------------------------------------------------------------------------------------
    '     Sub:     HFChannelSelector_Load
    '
    '     Inputs:  sender, e - Event parameters
    '
    '     Outputs:	Nothing
    '
    '     Action: Event called to initialize the form
    ' ---------------------------------------------------------------------------------------------------------
    Private Sub HFChannelSelector_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Initialize the datagrid colors
        If fntLists IsNot Nothing Then
            grdChannels.DefaultCellStyle.Font = fntLists
            grdChannels.ColumnHeadersDefaultCellStyle.Font = fntLists
        End If
        ' Both normal cells and headers use the list colors; grdChannels_Sorted later overrides
        ' only the sorted column's header.
        grdChannels.DefaultCellStyle.ForeColor = clrForeColorLists
        grdChannels.DefaultCellStyle.BackColor = clrBackColorLists
        grdChannels.ColumnHeadersDefaultCellStyle.ForeColor = clrForeColorLists
        grdChannels.ColumnHeadersDefaultCellStyle.BackColor = clrBackColorLists

        ' Reads the same key that SaveSortOrder writes, so column widths the user adjusts are kept
        ' when the form is reopened.
        Dim strColWidths As String = objINIFile.GetString("Session Form", "HF Channels column widths", "")
        RestoreColumnWidths(grdChannels, strColWidths)

        ' The update check runs in tmrStart_Tick after Load returns, not inside Load. The tick
        ' stops the timer before doing anything, so the work runs once.
        tmrStart.Start()    ' Initialize the datagrid and possibly update HF propagation estimates

    End Sub

    Private Sub tmrStart_Tick(sender As Object, e As EventArgs) Handles tmrStart.Tick

        ' blnNoIndices marks a missing data file, which forces an update with no prompt.
        ' blnRecentDownload suppresses the prompt after a recent update or refusal.
        Dim blnNoIndices As Boolean = False
        Dim blnRecentDownload As Boolean = False

        tmrStart.Stop()

        Dim strSOLRITRAType As String

        ' Set the SOLRITRA type control to match the last access
        If blnRadioOnlySession Then
            ' The combo text is compared literally in InitializeDataGrid and mnuMap to decide on
            ' radio-only filtering, so these strings must match those comparisons exactly.
            strSOLRITRAType = "Radio-only capable SOLRITRA"
        Else
            strSOLRITRAType = "All SOLRITRA"
        End If
        mnuSOLRITRAType.Text = strSOLRITRAType

        If Not blnStarted Then
            ' blnNeedHfIndices is shared outside this form and may already be True here. The
            ' checks below only ever set it; only the Yes path clears it.
            blnStarted = True

            ' We want to update propagation indices once per month,
            ' or when the SFI has changed by more than the established delta amount
            If objINIFile.GetInteger(CallsignAndQualifier, "Propagation Update Month", 0) <> DateTime.UtcNow.Month Then
                blnNeedHfIndices = True
            End If

            Dim intLastPropSFI As Integer

            ' Get the current and last propagation SFI values
            intSFI = objINIFile.GetInteger("Propagation", "SFI", 0)
            ' Example: with an SFI of 120 now and 105 at the last recompute, the difference of 15
            ' sets the flag only if it exceeds intSFIdelta. Math.Abs makes a drop count the same
            ' as a rise.
            intLastPropSFI = objINIFile.GetInteger(CallsignAndQualifier, "Last propagation SFI", 0)

            ' If the SFI has changed by more than the established delta, recalculate propagation estimates
            If Math.Abs(intSFI - intLastPropSFI) > intSFIdelta Then blnNeedHfIndices = True

            ' Check for the presence of files needed for propagation estimates
            '   Bypass the need for a download for propagation estimates if either file does not exist
            If Not File.Exists(strDataDirectory & "SOLRITRA Path Indices.dat") _
            OrElse Not File.Exists(strDataDirectory & "Path Quality.csv") Then
                ' Without either file the grid has no estimates to show, so this case overrides
                ' both of the recent-activity checks below.
                blnNeedHfIndices = True
                blnNoIndices = True
            End If

            '    If we just downloaded the file less than 2 hours ago, don't bother to do it again 
            Dim dateLastPropUpdate As Date = objINIFile.GetDateTime(CallsignAndQualifier, "Last propagation update", #1/1/1990#)
            ' The default used for a missing entry lies far in the past, so it never counts as
            ' recent. Decision below: a missing file always updates. Otherwise an update is
            ' offered only when flagged and there was neither a download within 2 hours nor a
            ' refusal within 4 hours. Example: flagged, downloaded 3 hours ago, refused 1 hour ago
            ' gives no prompt.
            If (DateTime.UtcNow - dateLastPropUpdate).TotalHours < 2 Then blnRecentDownload = True

            '    Do not prompt again if it has been less than 4 hours since the user declined the question.
            If (DateTime.UtcNow - dttLastPropUpdateDeclined).TotalHours < 4 Then blnRecentDownload = True

            ' If this is our first access, or if this is a forced update, or if the SFI has changed significantly, recalc.
            If (blnNoIndices _
            Or (blnNeedHfIndices And Not blnRecentDownload)) Then

                Dim dlgResult As DialogResult

                If Not blnNoIndices Then

                    ' The two messages differ only in whether a channel download is offered. Both
                    ' answers go through the same Yes/No handling below.
                    If CheckInternet("Suggest HF channel update") Then
                        dlgResult = MessageBox.Show("The SFI value has changed, and it would be beneficial to update the channel " _
                            & "list and recompute the propagation estimates for channels." & vbCr & vbCr _
                            & "Do you want to update channels and recompute propagation estimates now?", "Recompute propagation estimates?", _
                            MessageBoxButtons.YesNo)
                    Else
                        dlgResult = MessageBox.Show("The SFI value has changed, and it would be beneficial to recompute the propagation " _
                            & "estimates for channels." & vbCr & vbCr _
                            & "Do you want to recompute propagation estimates now?", "Recompute propagation estimates?", _
                            MessageBoxButtons.YesNo)
                    End If

                Else
                    dlgResult = DialogResult.Yes
                End If

                ' On No, the refusal time is kept only in the shared variable, not in the INI
                ' file. The 4-hour check above reads it on later ticks.
                If dlgResult = DialogResult.Yes Then ' Update channels
                    ' The flag is cleared and the menu locked before the long work. Double-click
                    ' selection checks mnuChannelSelector.Enabled, so it is blocked meanwhile.
                    blnNeedHfIndices = False
                    mnuChannelSelector.Enabled = False
                    ' With internet, GetHFChannelRecords downloads channels and also recomputes
                    ' propagation. Without it, only the local recompute runs on the existing
                    ' channel file.
                    If CheckInternet("Update propagation estimates") Then
                        GetHFChannelRecords()

                    Else   ' Not necessary to go get channel records, we just need to compute new path indices
                        ' Recompute propagation estimates
                        Dim Propagation As New Propagation(lblAdvice)
                        Propagation.RefreshPathQuality()
                        ResetPathQualityIndices()
                    End If

                    ' Raises the shared favorite-path recompute flag, then rebuilds the grid from
                    ' the refreshed files.
                    blnRecomputeFavoritePaths = True
                    InitializeDataGrid()

                    mnuChannelSelector.Enabled = True
                    ' Written even if GetHFChannelRecords returned early after a failed download.
                    objINIFile.WriteBoolean(CallsignAndQualifier, "Need HF Indices", False)
                    objINIFile.Flush()
                    Me.Refresh()

                Else

                    ' user chose not to update channels; make note to we don't ask again
                    dttLastPropUpdateDeclined = DateTime.UtcNow

                End If

            End If

        End If

        ' Reuses an answer already cached by an earlier CheckInternet call in this form; otherwise
        ' this call makes the check.
        mnuUpdate.Enabled = CheckInternet("Disable HF update button")

    End Sub

    ' ---------------------------------------------------------------------------------------------------------
    '     Sub: GetHFChannelRecords
    '
    '      Inputs: Nothing
    '
    '      Outputs: Nothing
    '
    '      Action: Retrieve the channel records from the Tortatra database and 
    '        write them to the file SOLRITRA Channels.dat
    ' ---------------------------------------------------------------------------------------------------------
    Private Sub GetHFChannelRecords()

        ' Refresh repaints the label at once, because the download below blocks the UI thread.
        lblAdvice.Text = "Downloading channel records from the Tortatra database..."
        lblAdvice.Refresh()

        Dim strChannelRecords As New StringBuilder

        ' Limited to the HF frequency range, the configured service codes and the HF mode list. A
        ' Nothing result means the download failed.
        Dim aryGateways As List(Of GatewayChannelReportRecord) = GetChannelsList(Enumerations.intFrequencyMinHF, Enumerations.intFrequencyMaxHF, strServiceCodes, Enumerations.strModesHF)
        grdChannels.Focus()

        ' Here if the channel information could not be downloaded
        If aryGateways Is Nothing Then
            MsgBox("Unable to download channel information from Tortatra server.", MsgBoxStyle.Exclamation)
            ' The early exit leaves the existing channel file, MPS list and propagation estimates
            ' as they were.
            Exit Sub
        End If

        ' Each record becomes one line, Callsign|Grid|Frequency|Mode|Hours|ServiceCode, the layout
        ' InitializeDataGrid splits on "|" and requires at least six fields of. Grid squares are
        ' trimmed and upper-cased, and spaces are removed from the hours so CheckChannelHours can
        ' split them on "-".
        For Each recGateway As GatewayChannelReportRecord In aryGateways
            strChannelRecords.Append(recGateway.Callsign & "|")                                             ' Callsign
            strChannelRecords.Append(recGateway.Gridsquare.Trim.ToUpper() & "|")                                ' Grid square
            strChannelRecords.Append(recGateway.Frequency & "|")                            ' Frequency
            strChannelRecords.Append(recGateway.Mode & "|")                          ' Mode
            strChannelRecords.Append(recGateway.Hours.Replace(" ", "") & "|")                  ' Normal availaiblity hours
            strChannelRecords.Append(recGateway.ServiceCode & vbCrLf)               ' Group
        Next

        ' Write the contents of the Channels record to disk
        Try
            ' Replaces the whole file (append is False). A failed write is reported, but the steps
            ' below still run against whatever file is on disk.
            My.Computer.FileSystem.WriteAllText(strDataDirectory & "SOLRITRA Channels.dat", strChannelRecords.ToString, False)
        Catch ex As Exception
            MsgBox("Unable to create SOLRITRA Channels.dat: " & Err.Description)
        End Try

        ' These functions must be called in the correct sequence
        ' First must reset the callsign to grid square cache
        ResetCallsignToGridSquare()

        lblAdvice.Text = "Downloading information about available MPS."
        lblAdvice.Refresh()
        ' DoEvents lets the form repaint during the blocking MPS update; the disabled menu keeps
        ' those messages from starting another update.
        Application.DoEvents()

        ' Update the hybrid network parameters file
        UpdateMPSListViaInternet()

        lblAdvice.Text = "New download complete."
        lblAdvice.Refresh()
        Application.DoEvents()

        grdChannels.Focus()

        lblAdvice.Text = "Updating propagation estimates..."
        lblAdvice.Refresh()

        ' Recompute propagation estimates
        Dim Propagation As New Propagation(lblAdvice)
        ' RefreshPathQuality runs only after the new channel file is written, and
        ' ResetPathQualityIndices follows it. This is the same order used by the other recompute
        ' paths in this form.
        Propagation.RefreshPathQuality()

        ResetPathQualityIndices()

        blnRecomputeFavoritePaths = True

        objINIFile.WriteBoolean(CallsignAndQualifier, "Need HF Indices", False)
        objINIFile.Flush()

        grdChannels.Focus()

    End Sub

    ' --------------------------------------------------------------------------------------
    '  Function: CountSOLRITRA
    '
    '  Inputs: Channel records
    '
    '  Outputs: Total number of SOLRITRA
    '
    '  Action: The total number of SOLRITRA is counted by eliminating
    '          duplicate callsigns
    ' --------------------------------------------------------------------------------------
    Private Function CountSOLRITRA(lstGateways As List(Of GatewayChannelReportRecord)) As Integer

        ' The dictionary keys give distinct callsigns; the per-callsign counts stored as values
        ' play no part in the result. Example: records for A, A and B give a total of 2.
        Dim dicSOLRITRACallsigns As New Dictionary(Of String, Integer)

        For Each recSOLRITRA As GatewayChannelReportRecord In lstGateways
            If Not dicSOLRITRACallsigns.ContainsKey(recSOLRITRA.Callsign) Then
                dicSOLRITRACallsigns.Add(recSOLRITRA.Callsign, 1)
            Else
                dicSOLRITRACallsigns(recSOLRITRA.Callsign) += 1
            End If
        Next

        ' Reset before counting, so a second call does not add to the first call's totals.
        intSOLRITRATotal = 0
        intSOLRITRANorthAmerica = 0
        intRMSUSA = 0

        For Each strSOLRITRA As KeyValuePair(Of String, Integer) In dicSOLRITRACallsigns
            Dim strKey As String = strSOLRITRA.Key

            intSOLRITRATotal += 1

            ' Count US & Canada stations
            If objSELSALORInterop.IsUSHAMCallSign(strKey) _
            Or objSELSALORInterop.IsCanadianCallSign(strKey) _
            Or objSELSALORInterop.IsMexicanCallSign(strKey) Then
                ' A US callsign is counted both here and in intRMSUSA. Only callsigns outside the
                ' three countries are tested against SHARES.
                intSOLRITRANorthAmerica += 1
                If objSELSALORInterop.IsUSHAMCallSign(strKey) Then intRMSUSA += 1

            Else
                ' Count SHARES stations
                If objSELSALORInterop.IsValidSHARESCallsign(strKey) Then intRMSSHARES += 1
            End If
        Next

        Return intSOLRITRATotal

    End Function

    Private Sub grdChannels_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdChannels.CellContentClick

        Try
            ' Post frequency change on click
            If objRadio IsNot Nothing Then
                Try
                    ' Reads the selected row, not the clicked cell. The grid shows the file
                    ' frequency divided by 1000, so multiplying by 1000 restores the stored units;
                    ' for example, a cell showing "  7102.000" becomes 7102000.
                    Dim intFrequency As Integer = CInt(ConvertObjToDouble(grdChannels.SelectedRows(0).Cells(intColFrequency).Value) * 1000)

                    ' Here we only change frequency if not a carrier mode like FM packet, SSTV, etc.
                    If intFrequency > 1800000 Then          ' Fix for SSTV crash
                        ' Only values above 1800000 in those units reach the radio; lower ones are
                        ' ignored.
                        objRadio.SetFrequency(intFrequency, "", True)
                    End If

                Catch ex2 As Exception
                    ' A failure, such as no selected row or an unreadable cell, is logged through
                    ' Exceptions, and the click otherwise does nothing.
                    Exceptions("[ChannelsSelector.SelectionChanged] " & Err.Description, True)
                End Try
            End If
        Catch
        End Try

    End Sub

    Private Sub grdChannels_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles grdChannels.CellMouseDoubleClick

        Try
            ' mnuChannelSelector is disabled during updates and recomputes, so double-clicks are
            ' ignored then. Otherwise a successful SelectRow closes the form and ShowSelector
            ' returns the chosen channel.
            If mnuChannelSelector.Enabled Then
                If SelectRow() Then Me.Close()
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the two files on disk. Path indices go into dicPathIndices, and each
    ''' channel record that passes the MPS, grid-square, hours, mode and service checks becomes a
    ''' row with distance, bearing, reliability and quality. It then restores the saved sort and
    ''' scrolls to the last selected channel. CheckChannelHours reads the current UTC hour, so which
    ''' rows appear depends on when this runs.
    ''' </summary>
    Private Sub InitializeDataGrid()

        Dim strChannelRecord As String
        Dim strFieldArray() As String
        Dim intModeCode As Integer
        Dim blnRightGroup As Boolean
        Dim dblFrequency As Double
        Dim intRange As Integer
        Dim blnInRange As Boolean
        Dim strCallsign As String
        Dim stcPosition As LatitudeLongitude

        ' A fresh dictionary on each call, so entries from an earlier load do not linger.
        dicPathIndices = New Dictionary(Of String, String)

        Dim dttHourUTC As Date = DateTime.UtcNow
        Dim intHourUTC As Integer = dttHourUTC.Hour
        Dim intReliability As Integer
        Dim strPathData As String
        Dim strPathArray() As String

        ' The loaded MPS list is cached until "All SOLRITRA" is chosen, which clears it. The next
        ' radio-only view then reloads it.
        If mnuSOLRITRAType.Text = "Radio-only capable SOLRITRA" Then
            ' Nothing in dicAvailableMPS means the record loop below does no MPS filtering.
            If dicAvailableMPS Is Nothing Then
                dicAvailableMPS = LoadAvailableMPS(True)
                ' An empty list still filters, so every record is skipped and the grid stays empty
                ' after this warning.
                If dicAvailableMPS.Count = 0 Then
                    MsgBox("There are no known radio-only SOLRITRA.  You need to update the list of available MPS on the Files/Hybrid Network Parameters screen.")
                End If
            End If
        Else
            dicAvailableMPS = Nothing
        End If

        ' Only the header changes here; each row's distance is converted as the row is built.
        If blnDistanceMiles Then
            grdChannels.Columns(intColRange).HeaderText = "Distance (mi)"
        Else
            grdChannels.Columns(intColRange).HeaderText = "Distance (km)"
        End If

        If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Path Indices.dat") Then

            Dim strPathIndexRecords As String = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Path Indices.dat")

            ' Here to load the path reliability indices
            Dim objPathIndicesReader As New StringReader(strPathIndexRecords)

            While True

                Dim strLine2 As String = objPathIndicesReader.ReadLine
                ' In VB an empty string compares equal to Nothing, so a blank line ends reading
                ' just like the end of the text does.
                If strLine2 = Nothing Then Exit While

                ' Lines with fewer than two tab-separated fields are skipped, and for a duplicate
                ' key the first line wins.
                Dim aryLineFields As String() = strLine2.Split(vbTab)
                If aryLineFields.Length >= 2 Then
                    If Not dicPathIndices.ContainsKey(aryLineFields(0)) Then
                        dicPathIndices.Add(aryLineFields(0), aryLineFields(1))
                    End If
                End If

            End While

        End If

        CheckSOLRITRAChannelsFile()

        ' Here to reload the datagrid
        grdChannels.Rows.Clear()

        ' Our own position is the origin for every row's range and bearing.
        stcPosition = GetOurPosition()

        If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Channels.dat") Then

            Dim strChannelRecords As String = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Channels.dat")
            Dim objChannelsReader As New StringReader(strChannelRecords)
            Dim strServiceCode As String

            ' Here once for each record in the SOLRITRA Channels file
            While True

                strChannelRecord = objChannelsReader.ReadLine

                ' As above, a blank line stops reading the rest of the channel file.
                If strChannelRecord = Nothing Then Exit While

                strFieldArray = strChannelRecord.Split("|")

                ' Records with fewer than six bar-separated fields are skipped without notice.
                If strFieldArray.Length >= 6 Then

                    ' The MPS filter uses the base callsign, while the grid cell shows the full
                    ' callsign field.
                    strCallsign = GetBaseCallsign(strFieldArray(0))

                    If Not dicAvailableMPS Is Nothing Then
                        If Not dicAvailableMPS.ContainsKey(strCallsign) Then Continue While
                    End If

                    ' A non-numeric mode field makes CInt throw, and no handler in this method
                    ' catches it.
                    intModeCode = CInt(strFieldArray(3))
                    strServiceCode = strFieldArray(5)

                    ' Handle the case of the old blended service codes
                    If strServiceCode.Length = 1 And IsNumeric(strServiceCode) Then
                        ' A one-character numeric code is treated as an older group number and
                        ' translated first. Longer codes pass through unchanged before mapping.
                        strServiceCode = GroupReferenceToServiceCode(CInt(strFieldArray(5)))
                    End If

                    ' A record is kept only when ValidateGridSquare returns an empty string.
                    If ValidateGridSquare(strFieldArray(1)) = "" _
                    Then

                        ' "24/7" becomes the always-available range, which CheckChannelHours
                        ' accepts immediately.
                        Dim strHours As String = strFieldArray(4).Replace("24/7", "00-23")  ' Tortatra normal operating hours

                        If CheckChannelHours(strHours) Then

                            ' Both bounds are inclusive: with a range of 3 to 5, modes 3, 4 and 5
                            ' pass. The VARA test below then widens a VARA request to all three
                            ' VARA codes, so those bandwidths list together.
                            blnRightGroup = (intModeCode >= intLowerMode And intModeCode <= intUpperMode)

                            ' Feb 14, 2022: Include the WINMOR500 and VARA500 modes in the VARA listing
                            If (intLowerMode = intVara2300 Or intLowerMode = intVara500 Or intLowerMode = intVara2750) _
                            And (intModeCode = intVara2300 Or intModeCode = intVara500 Or intModeCode = intVara2750) Then
                                blnRightGroup = True
                            End If

                            ' Mapping happens before VerifyServiceCode, so the mapped code is both
                            ' the one checked and the one shown in the Group column.
                            strServiceCode = MapServiceCode(strServiceCode)

                            If VerifyServiceCode(strServiceCode) _
                            And blnRightGroup Then ' Here if it is the right group

                                ' Holds the displayed value (file value divided by 1000) for the
                                ' nearby-station estimate below.
                                dblFrequency = ConvertStringToDouble(strFieldArray(2), "HFChannelSelector 1") / 1000

                                ' So create the data grid row
                                Dim dgvrChannelRow As New DataGridViewRow
                                ' Cells are created from the grid's columns. Tag keeps the
                                ' unformatted frequency field text.
                                dgvrChannelRow.CreateCells(grdChannels)

                                ' Fill in with data from HF Channel file
                                dgvrChannelRow.Tag = strFieldArray(2)
                                dgvrChannelRow.Cells(intColCallsign).Value = strFieldArray(0)                           ' User callsign
                                ' Three decimals padded to nine characters, e.g. 7102000 becomes "
                                ' 7102.000". The padding keeps text sorting in numeric order for
                                ' values up to that width.
                                dgvrChannelRow.Cells(intColFrequency).Value = Format(ConvertStringToDouble(strFieldArray(2), _
                                    "HFChannelSelector 2") / 1000, "0.000").PadLeft(9)              ' Frequency (kHz)
                                dgvrChannelRow.Cells(intColMode).Value = ModeToString(intModeCode)                      ' Mode

                                If strFieldArray.Length > 5 Then
                                    dgvrChannelRow.Cells(intColGroup).Value = strServiceCode
                                Else
                                    dgvrChannelRow.Cells(intColGroup).Value = "---"                                     ' Group
                                End If

                                dgvrChannelRow.Cells(intColGridSquare).Value = strFieldArray(1)
                                dgvrChannelRow.Cells(intColHours).Value = strHours                                   ' Hours

                                ' Now fill in from the additional information we calculate
                                Dim stcDestination As LatitudeLongitude = GridSquareToLatitudeLongitude(strFieldArray(1))
                                Dim stcRangeBearing As RangeBearing = RangeAndBearing(stcPosition, stcDestination)

                                ' Only the displayed value is converted to miles; the nearby test
                                ' below uses the unconverted stcRangeBearing.intRange.
                                intRange = stcRangeBearing.intRange
                                If blnDistanceMiles Then intRange = ConvertToMiles(stcRangeBearing.dblRange)

                                dgvrChannelRow.Cells(intColRange).Value = intRange.ToString.PadLeft(5)                      ' Range
                                dgvrChannelRow.Cells(intColBearing).Value = Format(stcRangeBearing.intBearing, "000")       ' Bearing

                                ' Fill in with information from the path indices array - find the average reliability for those hours of the day for which the station is available
                                If dicPathIndices.Count > 0 Then

                                    ' Nearby stations bypass the path table. A range under 50
                                    ' always counts as nearby, and a range under 70 counts when
                                    ' the displayed frequency is below 10000.
                                    blnInRange = False
                                    If dblFrequency < 10000 And stcRangeBearing.intRange < 70 Then blnInRange = True
                                    If stcRangeBearing.intRange < 50 Then blnInRange = True

                                    If blnInRange Then
                                        ' The estimate falls as frequency rises: 7102 / 1500 =
                                        ' 4.73, which CInt rounds to 5, giving 96; 3585 gives
                                        ' 2.39, rounded to 2, giving 99. The same number fills
                                        ' both reliability and quality.
                                        intReliability = 101 - CInt(dblFrequency / 1500)

                                        dgvrChannelRow.Cells(intColReliability).Value = intReliability
                                        ' Colors are set for both normal and selected states, so
                                        ' selecting a row does not hide the color coding.
                                        dgvrChannelRow.Cells(intColReliability).Style.BackColor = SelectReliabilityBackgroundColor(dgvrChannelRow.Cells(intColReliability).Value)
                                        dgvrChannelRow.Cells(intColReliability).Style.ForeColor = SelectReliabilityForegroundColor(dgvrChannelRow.Cells(intColReliability).Value)
                                        dgvrChannelRow.Cells(intColReliability).Style.SelectionBackColor = SelectReliabilityBackgroundColor(dgvrChannelRow.Cells(intColReliability).Value)
                                        dgvrChannelRow.Cells(intColReliability).Style.SelectionForeColor = SelectReliabilityForegroundColor(dgvrChannelRow.Cells(intColReliability).Value)

                                        dgvrChannelRow.Cells(intColQuality).Value = intReliability
                                        dgvrChannelRow.Cells(intColQuality).Style.BackColor = SelectQualityBackgroundColor(dgvrChannelRow.Cells(intColQuality).Value)
                                        dgvrChannelRow.Cells(intColQuality).Style.ForeColor = SelectQualityForegroundColor(dgvrChannelRow.Cells(intColQuality).Value)
                                        dgvrChannelRow.Cells(intColQuality).Style.SelectionBackColor = SelectQualityBackgroundColor(dgvrChannelRow.Cells(intColQuality).Value)
                                        dgvrChannelRow.Cells(intColQuality).Style.SelectionForeColor = SelectQualityForegroundColor(dgvrChannelRow.Cells(intColQuality).Value)

                                        ' Now add this to the list of channels
                                        grdChannels.Rows.Add(dgvrChannelRow)
                                    Else
                                        ' The key is the grid square field, a dot and the raw
                                        ' frequency field. For example, grid "FN42" with frequency
                                        ' "7102000" looks up "FN42.7102000".
                                        If dicPathIndices.ContainsKey(strFieldArray(1) & "." & strFieldArray(2)) Then
                                            strPathData = dicPathIndices(strFieldArray(1) & "." & strFieldArray(2))
                                            strPathArray = strPathData.Split("|")
                                            ' Only values with exactly 24 bar-separated slots are
                                            ' used. NearestHour picks the slot, whose text splits
                                            ' on ";" into quality and then reliability.
                                            If strPathArray.Count = 24 Then           ' 1/9/2018
                                                Dim aryTrio() As String = strPathArray(NearestHour).Split(";")

                                                dgvrChannelRow.Cells(intColQuality).Value = CInt(aryTrio(0))
                                                ' Only a two-part slot keeps its numbers. A one-part
                                                ' or longer slot, a wrong slot count, or a missing
                                                ' key all show 0 in both columns.
                                                If aryTrio.Length = 2 Then
                                                    dgvrChannelRow.Cells(intColReliability).Value = CInt(aryTrio(1))
                                                    dgvrChannelRow.Cells(intColReliability).Style.BackColor = SelectReliabilityBackgroundColor(dgvrChannelRow.Cells(intColReliability).Value)
                                                    dgvrChannelRow.Cells(intColReliability).Style.ForeColor = SelectReliabilityForegroundColor(dgvrChannelRow.Cells(intColReliability).Value)
                                                    dgvrChannelRow.Cells(intColReliability).Style.SelectionBackColor = SelectReliabilityBackgroundColor(dgvrChannelRow.Cells(intColReliability).Value)
                                                    dgvrChannelRow.Cells(intColReliability).Style.SelectionForeColor = SelectReliabilityForegroundColor(dgvrChannelRow.Cells(intColReliability).Value)
                                                Else
                                                    dgvrChannelRow.Cells(intColQuality).Value = 0
                                                    dgvrChannelRow.Cells(intColReliability).Value = 0
                                                End If
                                            Else
                                                dgvrChannelRow.Cells(intColQuality).Value = 0
                                                dgvrChannelRow.Cells(intColReliability).Value = 0
                                            End If
                                        Else
                                            dgvrChannelRow.Cells(intColQuality).Value = 0
                                            dgvrChannelRow.Cells(intColReliability).Value = 0
                                        End If

                                        ' Quality colors are applied in every outcome of the
                                        ' lookup; reliability colors only when a two-part slot
                                        ' supplied a value.
                                        dgvrChannelRow.Cells(intColQuality).Style.BackColor = SelectQualityBackgroundColor(dgvrChannelRow.Cells(intColQuality).Value)
                                        dgvrChannelRow.Cells(intColQuality).Style.ForeColor = SelectQualityForegroundColor(dgvrChannelRow.Cells(intColQuality).Value)
                                        dgvrChannelRow.Cells(intColQuality).Style.SelectionBackColor = SelectQualityBackgroundColor(dgvrChannelRow.Cells(intColQuality).Value)
                                        dgvrChannelRow.Cells(intColQuality).Style.SelectionForeColor = SelectQualityForegroundColor(dgvrChannelRow.Cells(intColQuality).Value)

                                        ' Now add this to the list of channels
                                        grdChannels.Rows.Add(dgvrChannelRow)
                                    End If
                                Else
                                    ' With no path indices loaded, both columns show 0, no colors
                                    ' are set, and the sort step below is skipped.
                                    dgvrChannelRow.Cells(intColReliability).Value = 0
                                    dgvrChannelRow.Cells(intColQuality).Value = 0

                                    ' Now add this to the list of channels
                                    grdChannels.Rows.Add(dgvrChannelRow)
                                End If
                            End If
                        End If
                    End If
                End If

            End While

            ' Now sort the data grid according to the selected order
            If dicPathIndices.Count > 0 Then
                ' On first use the defaults are the quality column with order 2, which means
                ' descending.
                intSortCol = objINIFile.GetInteger(CallsignAndQualifier, "HF Channel Sort Column", intColQuality)
                intSortOrder = objINIFile.GetInteger(CallsignAndQualifier, "HF Channel Sort Order", 2)

                If intSortOrder = 1 Then
                    grdChannels.Sort(grdChannels.Columns(intSortCol), System.ComponentModel.ListSortDirection.Ascending)
                Else
                    grdChannels.Sort(grdChannels.Columns(intSortCol), System.ComponentModel.ListSortDirection.Descending)
                End If

                ' The saved "callsign;frequency" text comes from SaveSortOrder. It is compared
                ' with trimmed cell text, so the frequency padding does not matter.
                If intSortCol = intColQuality Or intSortCol = intColReliability _
                Or True Then
                    ' And now scroll to the last line selected
                    Dim strLastChannelSelected As String = objINIFile.GetString(CallsignAndQualifier, "HF Channel Selected", "")
                    If strLastChannelSelected <> "" Then
                        Dim aryChannelSelected() As String = strLastChannelSelected.Split(";")
                        If aryChannelSelected.Length >= 2 Then
                            Dim strCallsign2 As String = aryChannelSelected(0)
                            Dim strFrequency As String = aryChannelSelected(1)
                            ' The loop ends at the second-to-last row index, so the final row is
                            ' never matched.
                            For r As Integer = 0 To grdChannels.Rows.Count - 2
                                Dim strCallsign3 As String = grdChannels.Rows(r).Cells(intColCallsign).Value.ToString.Trim
                                Dim strFrequency2 As String = grdChannels.Rows(r).Cells(intColFrequency).Value.ToString.Trim
                                If strCallsign3 = strCallsign2 And strFrequency2 = strFrequency Then
                                    grdChannels.CurrentCell = grdChannels.Rows(r).Cells(intSortCol)
                                    grdChannels.Rows(r).Cells(intSortCol).Selected = True
                                    ' Scrolls so the match sits on the last of intScreenLines
                                    ' visible lines: with 17 lines and a match at row 30, row 14
                                    ' is shown first. A match within the first 16 rows leaves the
                                    ' scroll position unchanged.
                                    Dim intFirst As Integer = r - intScreenLines + 1
                                    If intFirst < 0 Then Exit For
                                    grdChannels.FirstDisplayedScrollingRowIndex = intFirst
                                    Exit For
                                End If
                            Next
                        End If

                    End If
                End If
            End If

        End If

    End Sub

    ' ------------------------------------------------------------------------------------------
    '  Function: CheckChannelHours
    '
    '  Inputs:   string containing channel hours in format nn-nn
    '
    '  Outputs:  True if the current hour is within the range
    '
    '  Action:   Breaks down the string, and if the current UTC hour
    '            is within this range, sets the return variable to
    '            True.
    ' ------------------------------------------------------------------------------------------
    Private Function CheckChannelHours(strHours As String) As Boolean

        ' Here if the channel is always available
        If strHours = "00-23" Then Return True

        ' Expects one "begin-end" range of UTC hours with an inclusive end. Text that does not
        ' split into exactly two parts keeps the 0 to 23 defaults and returns True.
        Dim dttHourUTC As Date = DateTime.UtcNow
        Dim intHourUTC As Integer = dttHourUTC.Hour

        Dim intBegin As Integer = 0     ' Default beginning channel hour
        Dim intEnd As Integer = 23      ' Default ending channel hour

        ' If parsing throws, a bound already parsed is kept and the other stays at its default;
        ' "08-xx" becomes 8 to 23.
        Try

            Dim aryHourArray() As String = strHours.Split("-")
            If aryHourArray.Length = 2 Then
                intBegin = Convert.ToInt32(aryHourArray(0))
                intEnd = Convert.ToInt32(aryHourArray(1))
            End If

        Catch ex As Exception
        End Try

        Dim blnResult As Boolean = False   ' Initialize to channels not available this hour

        ' Here if 24 hour channel
        If intBegin = 0 And intEnd = 23 Then Return True

        ' A range that crosses midnight covers begin through 23 plus 0 through end. "22-03" is
        ' open at hours 22, 23, 0, 1, 2 and 3.
        If intBegin > intEnd Then ' Here if it spans midnight
            If intBegin <= intHourUTC Or (intEnd + 1) > intHourUTC Then blnResult = True
        Else ' Here if channel available times do not span midnight
            ' The +1 makes the end hour inclusive: "08-17" is open at 17 and closed at 18.
            If intBegin <= intHourUTC And (intEnd + 1) > intHourUTC Then blnResult = True
        End If

        Return blnResult

    End Function

    ' ---------------------------------------------------------------------------------
    '  Function: SelectReliabilityBackgroundColor
    '
    '  Inputs: Reliability index {0-100}
    '
    '  Returns: Color code
    '
    '  Action: Red below 30, yellow below 45, otherwise green
    ' ---------------------------------------------------------------------------------
    Private Function SelectReliabilityBackgroundColor(intPathReliability As Integer) As Color

        ' Boundaries: 29 is red, 30 to 44 is yellow, and 45 or more is green.
        If intPathReliability < 30 Then Return Color.Red
        If intPathReliability < 45 Then Return Color.Yellow
        Return Color.Green

    End Function

    ''' <summary>
    ''' Derives the text color from the background: white on red or green, black on yellow.
    ''' </summary>
    Private Function SelectReliabilityForegroundColor(intPathReliability As Integer) As Color

        Select Case SelectReliabilityBackgroundColor(intPathReliability)
            Case Color.Red
                Return Color.White
            Case Color.Green
                Return Color.White
            Case Else
                Return Color.Black
        End Select

    End Function

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click

        Me.Close()

    End Sub

    Private Sub mnuSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelect.Click

        If SelectRow() Then Me.Close()

    End Sub

    Private Sub mnuSFI_Click(sender As Object, e As EventArgs) Handles mnuSFI.Click

        Dim strErrorMessage As String
        Dim strUserValue As String

        ' Saved first because InitializeDataGrid at the end reloads the sort column, order and
        ' selected row from the INI file.
        SaveSortOrder()

        strErrorMessage = "The current estimated solar flux index (SFI) is " & Format(intSFI, "00") & ". You may enter a corrected value" _
            & " between 1 and 300 below if you have a more accurate value available." _
            & vbCrLf & vbCrLf & "Enter a 0 to use use the current default value."

        strUserValue = InputBox(strErrorMessage, "Solar Flux Index (SFI)", Format(intSFI, "00"))
        ' Cancel returns an empty string, which leaves everything unchanged.
        If strUserValue <> "" Then

            Dim dblEntered As Double
            ' Input that is not a number or lies outside 1 to 300, including 0, keeps the current
            ' intSFI; the value is still saved and estimates still recomputed. CInt rounds, so
            ' 150.6 becomes 151.
            If Double.TryParse(strUserValue, dblEntered) AndAlso dblEntered >= 1 AndAlso dblEntered <= 300 Then intSFI = CInt(dblEntered)

            ' Save the SFI value
            objINIFile.WriteInteger("Propagation", "SFI", intSFI)
            ' The stored SFI is the value tmrStart_Tick reads on later opens and compares with the
            ' last propagation SFI.
            objINIFile.Flush()

            ' Prevent any menu selections while we recompute propagation estimates
            mnuChannelSelector.Enabled = False

            ' Recompute propagation estimates
            Dim Propagation As New Propagation(lblAdvice)
            ' Recomputes locally without downloading channels. The grid is rebuilt only after the
            ' indices have been refreshed.
            Propagation.RefreshPathQuality()
            ResetPathQualityIndices()

            blnRecomputeFavoritePaths = True
            objINIFile.WriteBoolean(CallsignAndQualifier, "Need HF Indices", False)
            objINIFile.Flush()

            InitializeDataGrid()

            mnuChannelSelector.Enabled = True
            Me.Refresh()

        End If

    End Sub

    Private Sub mnuUpdate_Click(sender As Object, e As EventArgs) Handles mnuUpdate.Click

        UpdateChannels()

    End Sub


    Private Sub UpdateChannels()

        ' Saved first so the rebuild below restores the user's current sort and selected row from
        ' the INI file.
        SaveSortOrder()

        mnuChannelSelector.Enabled = False      ' Prevent multiple button presses
        Cursor = Cursors.WaitCursor

        ' If the download fails this returns early without touching the files, but the grid is
        ' still rebuilt below from the files already on disk.
        GetHFChannelRecords()

        Cursor = Cursors.Default

        InitializeDataGrid()

        mnuChannelSelector.Enabled = True
        Me.Refresh()


        Cursor = Cursors.Default

    End Sub

    Private Sub mnuUpdateViaRadio_Click(sender As Object, e As EventArgs) Handles mnuUpdateViaRadio.Click

        '  We build the request URL and post it to the Outbox.
        '  When transmitted, listener must pick up the response, take
        '  appropriate existing channel.dat file offline and replace it with
        '  the downloaded file.
        GetBaseCallsign(strMyCallsign)

        ' Builds the gateway channel report query in JSON form, using the same HF frequency range,
        ' service codes (passed through CleanServiceCodes) and mode list as the direct download.
        Dim strHFReportString As String = "/gateway/channel/report?format=json&key=" _
            & strWebServiceKey _
            & "&ServiceCodes=" & CleanServiceCodes(strServiceCodes, True) _
            & "&FrequencyMinimum=" & Enumerations.intFrequencyMinHF.ToString _
            & "&FrequencyMaximum=" & Enumerations.intFrequencyMaxHF.ToString _
            & "&Modes=" & Enumerations.strModesHF


        ' The message is addressed to INQUIRY with subject CMSWEBSVC, carries the query as its
        ' body, and expires 21 days after posting.
        Dim objMessage As New Message
        objMessage.AddAddress("INQUIRY", False)
        objMessage.MessageDate = DateTime.UtcNow
        With objMessage
            .ExpirationDate = DateTime.UtcNow.AddDays(21)
            .Subject = "CMSWEBSVC"
            .Sender = strMyCallsign
            .ReplyTo = strMyCallsign
            .Source = strMyCallsign
            .Body = strHFReportString
        End With

        objExpressDatabase.SaveMessage(objMessage, "Outbox", True, False)

        ' The message ID is kept both in memory and in the INI file, where reply handling can
        ' match it to this request.
        strChannelRequestHF = objMessage.MessageId
        objINIFile.WriteString(CallsignAndQualifier, "Channel Request HF", objMessage.MessageId)
        ' Only after the message is saved to the Outbox is it marked send-pending and the main
        ' form notified.
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)
        objMain.MessageSent()

        CheckImmediateServerSend(False)

        MsgBox("A request to update HF channels has been posted in the Outbox.")

    End Sub

    Private Function SelectRow() As Boolean

        ' Returns False with no selection, so callers keep the form open. Any conversion failure
        ' also returns False, and stcChannel may already hold some fields from that attempt. The
        ' frequency is multiplied by 1000 back to channel file units.
        If grdChannels.SelectedRows.Count < 1 Then Return False
        Try

            stcChannel.Callsign = grdChannels.SelectedRows(0).Cells(intColCallsign).Value.ToString
            stcChannel.Frequency = CInt(ConvertObjToDouble(grdChannels.SelectedRows(0).Cells(intColFrequency).Value) * 1000)
            stcChannel.Mode = grdChannels.SelectedRows(0).Cells(intColMode).Value.ToString
            stcChannel.GridSquare = grdChannels.SelectedRows(0).Cells(intColGridSquare).Value.ToString
            stcChannel.Range = grdChannels.SelectedRows(0).Cells(intColRange).Value
            stcChannel.Bearing = grdChannels.SelectedRows(0).Cells(intColBearing).Value
            stcChannel.PathReliability = grdChannels.SelectedRows(0).Cells(intColReliability).Value
            stcChannel.PathQuality = grdChannels.SelectedRows(0).Cells(intColQuality).Value

            ' Reapplies the color styles to the chosen row's reliability and quality cells from
            ' their current values.
            grdChannels.SelectedRows(0).Cells(intColReliability).Style.BackColor = SelectReliabilityBackgroundColor(grdChannels.SelectedRows(0).Cells(intColReliability).Value)
            grdChannels.SelectedRows(0).Cells(intColReliability).Style.ForeColor = SelectReliabilityForegroundColor(grdChannels.SelectedRows(0).Cells(intColReliability).Value)
            grdChannels.SelectedRows(0).Cells(intColReliability).Style.SelectionBackColor = SelectReliabilityBackgroundColor(grdChannels.SelectedRows(0).Cells(intColReliability).Value)
            grdChannels.SelectedRows(0).Cells(intColReliability).Style.SelectionForeColor = SelectReliabilityForegroundColor(grdChannels.SelectedRows(0).Cells(intColReliability).Value)

            grdChannels.SelectedRows(0).Cells(intColQuality).Style.BackColor = SelectQualityBackgroundColor(grdChannels.SelectedRows(0).Cells(intColQuality).Value)
            grdChannels.SelectedRows(0).Cells(intColQuality).Style.ForeColor = SelectQualityForegroundColor(grdChannels.SelectedRows(0).Cells(intColQuality).Value)
            grdChannels.SelectedRows(0).Cells(intColQuality).Style.SelectionBackColor = SelectQualityBackgroundColor(grdChannels.SelectedRows(0).Cells(intColQuality).Value)
            grdChannels.SelectedRows(0).Cells(intColQuality).Style.SelectionForeColor = SelectQualityForegroundColor(grdChannels.SelectedRows(0).Cells(intColQuality).Value)

            Return True

        Catch
            Return False
        End Try

    End Function

    Public Function ShowSelector(intLowerMode As Integer, intUpperMode As Integer, objRadio As Radio) As Globals.HFChannel

        dttLastUpdate = dttLastUpdate

        ' Set before InitializeDataGrid, whose mode filter reads them. ShowDialog blocks until the
        ' form closes; stcChannel then holds the last row chosen by SelectRow, or its initial
        ' value if none was chosen.
        Me.intLowerMode = intLowerMode
        Me.intUpperMode = intUpperMode
        Me.objRadio = objRadio

        InitializeDataGrid()
        ShowDialog()

        Return stcChannel

    End Function

    Private Sub SaveSortOrder()

        Dim strCallsign As String
        Dim strFrequency As String

        Try
            ' First save the current sort order and column
            If grdChannels.SortedColumn IsNot Nothing Then
                ' Skipped when the grid is unsorted, so the stored sort settings stay unchanged.
                ' grdChannels.SortOrder is stored as 1 for ascending and 2 for descending.
                intSortCol = grdChannels.SortedColumn.Index
                intSortOrder = grdChannels.SortOrder
                objINIFile.WriteInteger(CallsignAndQualifier, "HF Channel Sort Column", intSortCol)
                objINIFile.WriteInteger(CallsignAndQualifier, "HF Channel Sort Order", intSortOrder)
            End If

            ' With one row or fewer, the previously saved selection is kept.
            If grdChannels.Rows.Count > 1 Then
                If grdChannels.SelectedRows.Count > 0 Then
                    If grdChannels.SelectedRows(0).Cells(intColCallsign).Value IsNot Nothing Then
                        strCallsign = grdChannels.SelectedRows(0).Cells(intColCallsign).Value.ToString.Trim
                        strFrequency = grdChannels.SelectedRows(0).Cells(intColFrequency).Value.ToString.Trim
                        objINIFile.WriteString(CallsignAndQualifier, "HF Channel Selected", strCallsign & ";" & strFrequency)
                    End If
                End If
            End If

            ' Now save the SOLRITRA type chosen
            objINIFile.WriteString(CallsignAndQualifier, "HF SOLRITRA Type", mnuSOLRITRAType.Text)

            ' This width string is what HFChannelSelector_Load reads back on the next open.
            objINIFile.WriteString("Session Form", "HF Channels column widths", SaveColumnWidths(grdChannels))


        Catch
        End Try

        ' The empty Catch skips any writes after one that throws, but Flush still runs, so
        ' settings written before it are kept.
        objINIFile.Flush()

    End Sub

    Private Sub HFChannelSelector_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

        ' Runs on every close path, including closing after a double-click or Select.
        SaveSortOrder()

    End Sub

    Private Sub grdChannels_Sorted(sender As Object, e As EventArgs) Handles grdChannels.Sorted

        If grdChannels.SortedColumn IsNot Nothing Then
            ' Restores the list colors on the previous sorted column's header before intSortCol
            ' moves to the new column. The new header is then marked Aqua for ascending and
            ' Chartreuse otherwise.
            grdChannels.Columns(intSortCol).HeaderCell.Style.ForeColor = clrForeColorLists
            grdChannels.Columns(intSortCol).HeaderCell.Style.BackColor = clrBackColorLists

            intSortCol = grdChannels.SortedColumn.Index
            intSortOrder = grdChannels.SortOrder

            grdChannels.Columns(intSortCol).HeaderCell.Style.ForeColor = Color.Black

            If intSortOrder = 1 Then
                grdChannels.Columns(intSortCol).HeaderCell.Style.BackColor = Color.Aqua
            Else
                grdChannels.Columns(intSortCol).HeaderCell.Style.BackColor = Color.Chartreuse
            End If

        End If

    End Sub

    Private Sub mnuSOLRITRAType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles mnuSOLRITRAType.SelectedIndexChanged

        ' Rebuilds without calling SaveSortOrder, so sort and selection come from the last saved
        ' state rather than the current grid.
        InitializeDataGrid()

        mnuChannelSelector.Enabled = True
        Me.Refresh()

    End Sub

    Private Sub mnuForecast_Click(sender As Object, e As EventArgs) Handles mnuForecast.Click

        Try
            ' The forecast gets the trimmed callsign and the current mode range. No selection or
            ' an empty callsign opens nothing, and the form is disposed after its modal close.
            If grdChannels.SelectedRows.Count < 1 Then Exit Sub

            Dim strCallsign As String = grdChannels.SelectedRows(0).Cells(intColCallsign).Value.ToString.Trim
            If strCallsign = "" Then Exit Sub

            Dim objForecast As New PropagationForecast(strCallsign, intLowerMode, intUpperMode)

            objForecast.ShowDialog()
            objForecast.Dispose()

        Catch ex As Exception
            Exceptions("HFChannelSelector.mnuForecast_Click exception: " & Err.Description, True)
        End Try

    End Sub

    Private Sub mnuMap_Click(sender As Object, e As EventArgs) Handles mnuMap.Click

        Dim strModesCSV As String = ""
        Dim blnFirst As Boolean = True

        ' Builds a semicolon list of mode codes. A VARA request lists all three VARA codes;
        ' otherwise every code from the lower to the upper bound is listed, e.g. 3 to 5 gives
        ' "3;4;5".
        If intLowerMode = intVara2300 Or intLowerMode = intVara500 Or intLowerMode = intVara2750 Then
            strModesCSV = intVara500.ToString & ";" & intVara2300.ToString & ";" & intVara2750.ToString
        Else

            For i As Integer = intLowerMode To intUpperMode
                If Not blnFirst Then strModesCSV &= ";"
                blnFirst = False
                strModesCSV &= i.ToString
            Next

        End If

        Dim blnRadioOnlyStations As Boolean = False
        Dim strTitle As String = "Map of SOLRITRA"
        ' Uses the same literal text test as InitializeDataGrid, so the map follows the grid's
        ' radio-only choice.
        If mnuSOLRITRAType.Text = "Radio-only capable SOLRITRA" Then
            blnRadioOnlyStations = True
            strTitle = "Map of Radio-only capable SOLRITRA"
        End If

        ShowSOLRITRAMap(strTitle, blnRadioOnlyStations, strModesCSV, "")

    End Sub

    Private Function CheckInternet(strCaller As String) As Boolean

        ' Only the first call tests the connection and passes strCaller. Later calls return the
        ' cached answer for the life of the form, even if connectivity changes.
        If Not blnCheckedInternet Then
            blnHaveInternet = objSELSALORInterop.HaveInternetConnection(strCaller, False)
            blnCheckedInternet = True
        End If

        Return blnHaveInternet

    End Function

End Class

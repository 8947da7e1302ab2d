Option Compare Text
Imports System.IO
Imports TortatraServiceClasses
Imports TortatraInterop.Enumerations

''' <summary>
''' Form that lists HF gateway channels from SOLRITRA Channels.dat and SOLRITRA Path Indices.dat, filtered by
''' the caller's mode range, the radio-only choice and the current UTC hour. ShowSelector fills the
''' grid and shows the form modally. A one-shot timer then checks whether the propagation data are
''' stale and can refresh them. SelectRow copies the chosen row into stcChannel, which ShowSelector
''' returns. Sort column, sort order, selected channel and column widths are kept in the INI file by
''' SaveSortOrder and reapplied by InitializeDataGrid and the Load handler.
''' </summary>
Public Class HFChannelSelector
    ' Date of last channels file download.
    Dim blnStarted As Boolean = False ' Prevents the startup processing from running twice.
    ''' <summary>
    ''' Path estimates loaded from SOLRITRA Path Indices.dat. The key is the grid square, a dot and the
    ''' channel's frequency field; the value is 24 "|"-separated hourly entries. It is rebuilt on
    ''' every InitializeDataGrid call, and when it is empty the grid shows zero estimates and is not
    ''' sorted.
    ''' </summary>
    Dim dicPathIndices As New Dictionary(Of String, String)
    Dim dttLastUpdate As Date
    '
    Dim intLowerMode As Integer ' Lowest mode acceptable to caller
    Dim intUpperMode As Integer ' Highest mode acceptable to caller 
    ''' <summary>
    ''' Radio passed in by ShowSelector; when it is not Nothing, a content click on a row retunes it
    ''' to the selected row's frequency.
    ''' </summary>
    Dim objRadio As Radio
    '
    ' Channel to be returned to caller.
    Dim stcChannel As New HFChannel ' Selected channel to be returned to caller.
    '
    Dim intSortCol As Integer
    ''' <summary>
    ''' Holds a SortOrder value read from the grid (ascending or descending), saved to and read back
    ''' from the INI file. InitializeDataGrid and grdChannels_Sorted compare it with
    ''' DataGridViewColumnSortMode.Automatic, whose numeric value 1 equals SortOrder.Ascending.
    ''' </summary>
    Dim intSortOrder As Integer
    ''' <summary>
    ''' Radio-only SOLRITRA keyed by base callsign, used as a filter in InitializeDataGrid. Nothing means
    ''' no filtering. It is loaded once, when the radio-only or post office view is first needed,
    ''' and reset to Nothing when All SOLRITRA is shown, so the next radio-only view reloads it.
    ''' </summary>
    Dim dicAvailableMPS As SortedDictionary(Of String, MPSinfo) = Nothing

    '
    Private blnCheckedInternet As Boolean = False
    ''' <summary>
    ''' The initial True is not used as an answer; CheckInternet queries once, sets
    ''' blnCheckedInternet, and from then on returns this cached result for the life of the form.
    ''' </summary>
    Private blnHaveInternet As Boolean = True
    '
    Private intSOLRITRATotal As Integer = 0
    ''' <summary>
    ''' Region counters filled by CountSOLRITRA; the total, North America and USA counts are reset on
    ''' each call before counting.
    ''' </summary>
    Private intSOLRITRANorthAmerica As Integer = 0
    Private intRMSUSA As Integer = 0
    Private intRMSSHARES As Integer = 0
    '
    Private intColCallsign As Integer = 0
    ''' <summary>
    ''' Column positions, which must match the order in which the Designer adds the columns
    ''' (Callsign through Quality), since every cell read and write goes by these indices.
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
    '
    Private intScreenLines As Integer = 17
    '

    Private Sub HFChannelSelector_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '
        RestoreFormPosition(Me, "HF Channel Selector", "")
        '
        ' Restore last sizing and location of form.
        '
        If Not fntLists Is Nothing Then
            ' The list font is applied to both data cells and headers, so the auto-sized header
            ' height follows the same font.
            grdChannels.DefaultCellStyle.Font = fntLists
            grdChannels.ColumnHeadersDefaultCellStyle.Font = fntLists
        End If
        '
        grdChannels.DefaultCellStyle.ForeColor = clrForeColorLists
        grdChannels.DefaultCellStyle.BackColor = clrBackColorLists
        grdChannels.ColumnHeadersDefaultCellStyle.ForeColor = clrForeColorLists
        grdChannels.ColumnHeadersDefaultCellStyle.BackColor = clrBackColorLists
        '
        '
        ' Restore last column widths
        '
        Dim strWidths As String = objINIFile.GetString("Session Form", "HF Channels column widths", "")
        ' The width string was written by SaveSortOrder under the same section and key; the empty
        ' default leaves the Designer widths in place.
        RestoreColumnWidths(Me.grdChannels, strWidths)
        '
        tmrStart.Start()
        '
    End Sub

    ''' <summary>
    ''' Deferred startup. Load starts the timer, so this runs once the form is on screen. The timer
    ''' is stopped first so the tick fires only once, and blnStarted keeps the staleness check from
    ''' running again if the timer is restarted. The SOLRITRA type text and the Update Via Internet state
    ''' are set on every tick.
    ''' </summary>
    Private Sub tmrStart_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrStart.Tick
        '
        Dim blnNoIndicesFile As Boolean = False
        Dim blnUpdateDeclined As Boolean = False
        Try
            tmrStart.Stop()
        Catch
        End Try

        ' Shows the session type in the combo box. Post office sessions get a label that is
        ' neither of the two list items; InitializeDataGrid treats a post office session as
        ' radio-only whatever this text says.
        Dim strTemp As String
        If blnRadioOnlySession Then
            strTemp = "Radio-only capable SOLRITRA"
        ElseIf blnPostOfficeSession Then
            strTemp = "SOLRITRA running SOLRITRA Relay"
        Else
            strTemp = "All SOLRITRA"
        End If
        mnuSOLRITRAType.Text = strTemp
        '
        If Not blnStarted Then
            '
            ' After startup processing.
            '
            blnStarted = True
            '
            ' Determine if propagation indices need to be refreshed.
            '
            ' Update indices if we have not yet this month.
            '
            If objINIFile.GetInteger(CallsignAndQualifier(), "Propagation Update Month", 0) <> Date.UtcNow.Month Then ' HFQA.InitializePropagation
                ' Only the month number is compared, so a stored month with the same number from
                ' another year counts as current.
                blnNeedHFIndices = True
            End If
            '
            ' Update indices if the current SFI and the last SFI used for computing propagation differ by more than the allowed delta.
            '
            intSFI = objINIFile.GetInteger("Propagation", "SFI", 0)
            ' intSFI is the session-wide SFI just re-read, and Last propagation SFI is the value
            ' the current estimates were computed with. For example, a current value of 120
            ' against a last value of 100 gives a difference of 20, which marks the indices stale
            ' whenever intSFIdelta is below 20.
            Dim intLastSFI As Integer = objINIFile.GetInteger(CallsignAndQualifier(), "Last propagation SFI", 0)
            If Math.Abs(intSFI - intLastSFI) > intSFIdelta Then
                blnNeedHFIndices = True
            End If
            '
            ' If there are no indices, we need them.
            '
            If Not System.IO.File.Exists(strDataDirectory & "SOLRITRA Path Indices.dat") Or Not System.IO.File.Exists(strDataDirectory & "Path Quality.csv") Then
                ' A missing data file forces the update. Through blnNoIndicesFile it also bypasses
                ' the recent-update and recent-decline suppression below, and the user is not
                ' asked.
                blnNeedHFIndices = True
                blnNoIndicesFile = True
            End If
            '
            Dim dttLastPropUpdate As Date = objINIFile.GetDateTime(CallsignAndQualifier(), "Last propagation update", #1/1/1990#)
            ' Suppression windows are an update within the last 2 hours or a decline within the
            ' last 4 hours. The default date lies far in the past, so a missing key never
            ' suppresses. dttLastPropUpdateDeclined is declared outside this form, so its value
            ' outlives this form instance.
            If (Date.UtcNow - dttLastPropUpdate).TotalHours < 2 Then blnUpdateDeclined = True
            ' Also do not update if user has recently declined the update.
            If (Date.UtcNow - dttLastPropUpdateDeclined).TotalHours < 4 Then blnUpdateDeclined = True
            '
            If (blnNoIndicesFile) Or ((blnNeedHFIndices) And (Not blnUpdateDeclined)) Then ' If the need status changed during this session, advise the user.
                '
                ' Ask the user if he wants to recompute propagation estimates. Do not offer to update channels list if there are no defined indices.
                Dim objResult As DialogResult
                ' With no indices file the answer is taken as Yes without asking. Otherwise the
                ' wording depends on internet availability, because without it only the
                ' propagation recompute, not the channel download, can be done.
                If Not blnNoIndicesFile Then
                    If Not CheckInternet("Suggest HF channel update") Then
                        objResult = MessageBox.Show("The SFI value has changed, and it would be beneficial to recompute the propagation estimates for channels." & vbCr & vbCr & "Do you want to recompute propagation estimates now?", "Recompute propagation estimates?", MessageBoxButtons.YesNo)
                    Else
                        objResult = MessageBox.Show("The SFI value has changed, and it would be beneficial to update the channel list and recompute the propagation estimates for channels." & vbCr & vbCr & "Do you want to update channels and recompute propagation estimates now?", "Recompute propagation estimates?", MessageBoxButtons.YesNo)
                    End If
                Else
                    objResult = DialogResult.Yes
                End If
                '
                If objResult = DialogResult.Yes Then
                    '
                    ' User wants to update propagation estimates.
                    '
                    blnNeedHFIndices = False
                    '
                    ' Initialize dictionary of path indices.
                    '
                    mnuChannelSelector.Enabled = False
                    '
                    If CheckInternet("Update propagation estimates") Then
                        ' The internet path downloads channels and recomputes propagation inside
                        ' GetHFChannelRecords, so only the offline branch recomputes here. The
                        ' menu stays disabled throughout, so no other command can start during the
                        ' lengthy work.
                        GetHFChannelRecords()
                    Else
                        ' Without internet the existing SOLRITRA Channels.dat is kept and only path
                        ' quality is recomputed, with progress shown in lblAdvice.
                        Dim objPropagation As New Propagation(lblAdvice)
                        objPropagation.RefreshPathQuality()
                        ResetPathQualityIndices() '  topMain.HFQA.strHFQA = "PQ"
                    End If
                    '
                    blnRecomputeFavoritePaths = True ' Show HF channel selector will recompute favorite paths if this is true and the selector is called.
                    '
                    ' Initialize the selector data grid.
                    '
                    InitializeDataGrid()
                    '
                    mnuChannelSelector.Enabled = True
                    '
                    objINIFile.WriteBoolean(CallsignAndQualifier(), "Need HF Indices", False)
                    objINIFile.Flush()
                    Me.Refresh()
                Else
                    ' The decline time feeds the 4-hour window checked above. blnNeedHFIndices
                    ' stays True, so the need is still recorded.
                    dttLastPropUpdateDeclined = Date.UtcNow
                End If
            End If
            '
        End If
        ' Update Via Internet is enabled only when the internet check succeeds; after the first
        ' check this uses the cached answer.
        mnuUpdate.Enabled = CheckInternet("Disable HF update button")
    End Sub

    ''' <summary>
    ''' Downloads the HF channel list, rewrites SOLRITRA Channels.dat, refreshes the MPS list and
    ''' recomputes path quality. Only a failed download (Nothing) or an exception while composing
    ''' records aborts the whole sequence. If CleanChannelsFile rejects the data, the old file is
    ''' kept but the MPS and propagation refresh still run. Callers run InitializeDataGrid
    ''' afterwards to show the result.
    ''' </summary>
    Private Sub GetHFChannelRecords()
        '
        ' Get HF channel information from Tortatra database.
        '
        lblAdvice.Text = "Downloading channel records from the Tortatra database..."
        ' Refresh repaints the label at once, because the download blocks the UI thread and no
        ' paint messages are handled until it returns.
        lblAdvice.Refresh()
        '
        '
        Dim strChannelsList As New System.Text.StringBuilder
        '
        ' Add records to the string builder the same order as from SELSALOR (Gateways_JSON.txt via request to server); 
        ' Callsign|GridSquare|Frequency|ModesAbbreviation|Hours|ServiceCode
        Dim objGateways As List(Of GatewayChannelReportRecord) = Globals.GetChannelsList(intFrequencyMinHF, intFrequencyMaxHF, strServiceCodes, strModesHF)
        ' The channel list is requested with the configured HF frequency range, service codes and
        ' mode list; a Nothing result means the download failed.
        grdChannels.Focus()
        '
        ' Compose the channels file from the channels list (lstChannelsList).
        '
        If objGateways Is Nothing Then
            MsgBox("Unable to download channel information from Tortatra server.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        '
        Try
            ' Each gateway becomes one "|"-delimited line with six fields in the order
            ' InitializeDataGrid reads them: callsign, grid square, frequency, mode, hours,
            ' service code. Grid squares are trimmed and upper-cased, and spaces are removed from
            ' hours so "08 - 17" becomes "08-17" for CheckChannelHours. A missing grid square or
            ' hours value raises here, and the method exits before any file is written.
            For Each objGateway As GatewayChannelReportRecord In objGateways
                strChannelsList.Append(objGateway.Callsign & "|")
                strChannelsList.Append(objGateway.Gridsquare.Trim.ToUpper & "|")
                strChannelsList.Append(objGateway.Frequency & "|")
                strChannelsList.Append(objGateway.Mode & "|")
                strChannelsList.Append(objGateway.Hours.Replace(" ", "") & "|")
                strChannelsList.Append(objGateway.ServiceCode & vbCrLf)
            Next
        Catch ex As Exception
            Exceptions("The downloaded SOLRITRA HF channels file is not valid: " & ex.Message, True)
            MessageBox.Show("The downloaded SOLRITRA channels file is not valid: " & ex.Message, "Invalid channels file", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End Try
        '
        ' Load channels file for editing.
        '
        Dim intTotal As Integer
        Dim intRemoved As Integer
        ' CleanChannelsFile returns an empty string on success; any other result is the error text
        ' shown to the user, and the channels file is then left untouched.
        Dim strChannelsFileData As String = strChannelsList.ToString
        '
        Dim strCleanedFileData As String = ""
        '
        Dim strResult As String = CleanChannelsFile(strChannelsFileData, strCleanedFileData, intTotal, intRemoved)
        '
        If strResult <> "" Then
            Exceptions("The downloaded SOLRITRA HF channels file is not valid: " & strResult, True)
            MessageBox.Show("The downloaded SOLRITRA channels file is not valid: " & strResult, "Invalid channels file", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            ' Removed records are only logged, together with the count retained.
            If intRemoved > 0 Then EventsLog("Removed " & intRemoved.ToString & " unusable SOLRITRA HF channel records; retained " & intTotal.ToString & ".", True)
            '
            Try
                ' Overwrites (append False) the channels file that InitializeDataGrid reads.
                My.Computer.FileSystem.WriteAllText(strDataDirectory & "SOLRITRA Channels.dat", strCleanedFileData, False)
            Catch
                MsgBox("Unable to create SOLRITRA Channels.dat: " & Err.Description)
            End Try
        End If
        '
        ' Reset the Callsign/Grid Square dictionary.
        '
        ResetCallsignToGridSquare()
        '
        lblAdvice.Text = "Downloading information about available MPS."
        lblAdvice.Refresh()
        ' DoEvents lets pending messages, including paints, run before the blocking MPS download.
        ' Queued menu clicks cannot start another update because every caller disables the menu
        ' around this method.
        Application.DoEvents()
        UpdateMPSListViaInternet()
        lblAdvice.Text = "New download complete."
        lblAdvice.Refresh()
        Application.DoEvents()
        '
        ' Reselect whatever element has the focus in layer one of the main form.
        '
        grdChannels.Focus()
        '
        lblAdvice.Text = "Updating propagation estimates..."
        lblAdvice.Refresh()
        ' Path quality is recomputed after the new channel file is written, so the estimates cover
        ' the new channels; ResetPathQualityIndices follows it.
        Dim objPropagation As New Propagation(lblAdvice)
        objPropagation.RefreshPathQuality()
        ResetPathQualityIndices() '  topMain.HFQA.strHFQA = "PQ"
        '
        blnRecomputeFavoritePaths = True ' Show HF channel selector will recompute favorite paths if this is true and the selector is called.
        '
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Need HF Indices", False)
        ' Clears the stored need for indices; Flush commits the INI write at once.
        objINIFile.Flush()
        '
        grdChannels.Focus()

    End Sub

    ''' <summary>
    ''' Counts distinct SOLRITRA callsigns and splits them by region. Callsigns are first collapsed into
    ''' a dictionary, so a station with several channels counts once: one callsign on three
    ''' frequencies gives a total of 1. North America covers US, Canadian and Mexican callsigns, and
    ''' US stations also add to intRMSUSA. Only callsigns outside those three reach the SHARES
    ''' check. The return value equals intSOLRITRATotal.
    ''' </summary>
    Private Function CountSOLRITRA(ByVal lstGateways As List(Of GatewayChannelReportRecord)) As Integer
        Dim dicCallsigns As New Dictionary(Of String, Integer)
        '
        ' First, get a list of callsigns, one entry for each.
        '
        For Each objGateway As GatewayChannelReportRecord In lstGateways
            If Not dicCallsigns.ContainsKey(objGateway.Callsign) Then
                dicCallsigns.Add(objGateway.Callsign, 1)
            Else
                dicCallsigns(objGateway.Callsign) += 1
            End If
        Next
        '
        ' Next, count the number of SOLRITRA by region.
        '
        intSOLRITRATotal = 0
        intSOLRITRANorthAmerica = 0
        intRMSUSA = 0
        '
        For Each kvpCallsign As KeyValuePair(Of String, Integer) In dicCallsigns
            '
            Dim strCallsign As String = kvpCallsign.Key
            '
            intSOLRITRATotal += 1
            '
            If (objSELSALORInterop.IsUSHAMCallSign(strCallsign) Or objSELSALORInterop.IsCanadianCallSign(strCallsign) Or objSELSALORInterop.IsMexicanCallSign(strCallsign)) Then
                intSOLRITRANorthAmerica += 1
                If objSELSALORInterop.IsUSHAMCallSign(strCallsign) Then intRMSUSA += 1
            ElseIf objSELSALORInterop.IsValidSHARESCallsign(strCallsign) Then
                intRMSSHARES += 1
            End If
        Next
        '
        Return intSOLRITRATotal
        '
    End Function
    '
    Private Sub grdChannels_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdChannels.CellContentClick
        ' Retunes the radio on a cell click. The frequency comes from the selected row rather than
        ' the clicked cell's row. The cell holds kHz text, so multiplying by 1000 gives Hz; for
        ' example "  7101.500" becomes 7101500. Only values above 1,800,000 Hz are sent. Every
        ' failure, including having no selected row, is logged or swallowed, so a click never
        ' raises.
        Try
            Dim intFrequency As Integer
            ' This has no effect as a result of issues with SelectionChanged event handler not working dependably.
            ' If user single selects on a radio channel, tell the radio to change frequency.
            If objRadio IsNot Nothing Then
                Try
                    ' Get the frequency from the single selected row.
                    intFrequency = ConvertObjToDouble(grdChannels.SelectedRows(0).Cells(intColFrequency).Value) * 1000
                    '
                    ' Tell radio to change frequency.
                    If intFrequency > 1800000 Then
                        objRadio.SetFrequency(intFrequency, "", True, 0)
                    End If
                Catch ex As Exception
                    Exceptions("[ChannelsSelector.SelectionChanged] " & Err.Description, True)
                End Try
            End If
        Catch
        End Try
        '
    End Sub

    ''' <summary>
    ''' A double-click selects and closes, but only while the menu is enabled, so a double-click
    ''' during an update or recompute is ignored. The form closes only if SelectRow copied the row.
    ''' </summary>
    Private Sub grdChannels_CellMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdChannels.CellMouseDoubleClick
        Try
            If mnuChannelSelector.Enabled Then
                If SelectRow() Then
                    Me.Close()
                End If
            End If
        Catch
        End Try
        '
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the two data files. Path indices are reloaded first. Each channel
    ''' line is kept only if it parses, belongs to an allowed SOLRITRA, has a valid grid square, is in
    ''' service at the current UTC hour, and has an accepted service code and a mode within the
    ''' caller's bounds. Kept rows get distance, bearing and either low-power or path-based
    ''' estimates. The grid is then sorted and the saved channel is reselected. Rows are cleared
    ''' before refilling, so repeated calls do not duplicate channels.
    ''' </summary>
    Private Sub InitializeDataGrid()
        '
        ' This is the event that is called up to fill the ChannelsList with records to be included.
        '
        ' Reload the HFQA
        '
        dicPathIndices = New Dictionary(Of String, String)
        '
        Dim intHourNow As Integer = Date.UtcNow.Hour
        '
        If mnuSOLRITRAType.Text = "Radio-only capable SOLRITRA" Or blnPostOfficeSession = True Then
            ' The radio-only list is cached. When none are known the user is told, but the empty
            ' filter still applies, so the grid ends up empty.
            If dicAvailableMPS Is Nothing Then
                dicAvailableMPS = LoadAvailableMPS(True)
                If dicAvailableMPS.Count = 0 Then MsgBox("There are no known radio-only SOLRITRA.  You need to update the list of available MPS on the Files/Hybrid Network Parameters screen.")
            End If
        Else
            ' The All SOLRITRA view drops the cache, so switching back to radio-only reloads the list.
            dicAvailableMPS = Nothing
        End If
        '
        If blnDistanceMiles Then
            ' Only the header changes here; each row's range is converted below.
            grdChannels.Columns(intColRange).HeaderText = "Distance (mi)"
        Else
            grdChannels.Columns(intColRange).HeaderText = "Distance (km)"
        End If
        '
        If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Path Indices.dat") Then
            ' Each line is "key<TAB>value". Lines with fewer than two fields are skipped, and for
            ' a duplicate key the first occurrence wins.
            Dim strPathIndices As String = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Path Indices.dat")
            Dim objStringReader As New StringReader(strPathIndices)
            Do
                Dim strIndexLine As String = objStringReader.ReadLine
                ' A blank line compares equal to vbNullString in VB, so reading stops at the first
                ' empty line as well as at the end of the text.
                If strIndexLine = vbNullString Then Exit Do
                Dim strParts() As String = strIndexLine.Split(vbTab)
                '
                If strParts.Length >= 2 Then
                    If Not dicPathIndices.ContainsKey(strParts(0)) Then dicPathIndices.Add(strParts(0), strParts(1))
                End If
                '
            Loop
        End If
        '
        CheckSOLRITRAChannelsFile()
        ' Rows are cleared before refilling so repeated calls do not duplicate channels.
        grdChannels.Rows.Clear()
        '
        Dim objOurPosition As LatitudeLongitude = GetOurPosition()
        '
        Dim strLine As String
        If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Channels.dat") Then
            Dim strChannels As String = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Channels.dat")
            Dim objStringReader As New StringReader(strChannels)
            Dim intFrequency As Integer
            Dim strGroup As String ' Group affiliation
            Dim intMode As Integer
            Dim strHours As String
            Dim blnInMode As Boolean
            Dim intTemp As Integer
            Dim strLastChecked As String
            Dim intRange As Integer
            Dim objGridsquareLatLonRangeBearing As RangeBearing
            Dim objGridsquareCoordinates As LatitudeLongitude
            Dim strBaseCallsign As String
            Do
                strLine = objStringReader.ReadLine
                ' Same rule as the index file: the first blank line ends the channel list.
                If strLine = vbNullString Then Exit Do
                Dim strChannelData() As String = strLine.Split("|")
                ' TryParseSOLRITRAChannelRecord supplies the frequency in Hz and the Tortatra mode
                ' number. Lines it rejects are skipped without notice.
                If TryParseSOLRITRAChannelRecord(strLine, strChannelData, intFrequency, intMode) Then
                    ' Cut to only those channels available for the program session.
                    '
                    strBaseCallsign = GetBaseCallsign(strChannelData(0))
                    ' The radio-only filter matches on the value GetBaseCallsign returns, not on
                    ' the full callsign field.
                    If dicAvailableMPS IsNot Nothing Then
                        If Not dicAvailableMPS.ContainsKey(strBaseCallsign) Then Continue Do
                    End If
                    '
                    strGroup = strChannelData(5)
                    ' A one-digit group is treated as a numeric reference and converted to a
                    ' service code name; any other value passes through unchanged.
                    If strGroup.Length = 1 Then
                        If Integer.TryParse(strGroup, intTemp) Then
                            strGroup = GroupReferenceToServiceCode(intTemp)
                        End If
                    End If
                    '
                    ' Accept a channel only if its gridsquare is valid.
                    '
                    If ValidateGridSquare(strChannelData(1)) = "" Then
                        ' "24/7" is normalized so CheckChannelHours takes its whole-day shortcut;
                        ' the normalized text is also what the Hours column shows.
                        strHours = strChannelData(4).Replace("24/7", "00-23")
                        ' Channels outside their hours at the current UTC hour are dropped
                        ' entirely, so reopening the selector later can show a different list.
                        If CheckChannelHours(strHours) Then
                            '
                            ' Check if the channel mode lies within the modes acceptable to the caller.
                            '
                            blnInMode = intMode >= intLowerMode And intMode <= intUpperMode
                            ' A-II mode is different.  The 2300, 500 and 2750 bandwidths are interchangeable.
                            If ((intLowerMode = intVara2300) Or (intLowerMode = intVara500) Or (intLowerMode = intVara2750)) And ((intMode = intVara2300) Or (intMode = intVara500) Or (intMode = intVara2750)) Then blnInMode = True
                            ' Example of the VARA rule above: with caller bounds VARA 500 to VARA
                            ' 500, a VARA 2750 channel lies outside the numeric range but is still
                            ' accepted. The service code is mapped before VerifyServiceCode checks
                            ' it, and the mapped name is what the Group column shows.
                            strGroup = MapServiceCode(strGroup)
                            If VerifyServiceCode(strGroup) And blnInMode Then
                                '
                                ' Convert the frequency from Hertz to kilohertz.
                                '
                                Dim intWholekHz As Double = intFrequency / 1000
                                '
                                ' Add records to the sort list for the mode classes lying between the lower and upper bounds of the modes passed in to the procedure.
                                '
                                Dim objROW As New DataGridViewRow
                                ' CreateCells builds cells matching the grid's columns, so the
                                ' column index fields can be used on the detached row. Tag keeps
                                ' the raw frequency text from the file, the same text used in the
                                ' path index key.
                                objROW.CreateCells(grdChannels)
                                objROW.Tag = strChannelData(2)
                                objROW.Cells(intColCallsign).Value = strChannelData(0)
                                ' The frequency is shown with three decimals and padded to 9
                                ' characters. For example, 7101500 Hz gives "7101.500", padded to
                                ' " 7101.500". The padding right-aligns values up to 99999.999 so
                                ' they sort as text in numeric order. SelectRow and SaveSortOrder
                                ' read this text back.
                                objROW.Cells(intColFrequency).Value = Format(intWholekHz, "0.000").PadLeft(9)
                                '
                                ' Show the mode name associated with Tortatra mode number.
                                '
                                objROW.Cells(intColMode).Value = ModeToString(intMode)
                                ' The Group column shows "---" when the record has no sixth field.
                                If strChannelData.Length > 5 Then
                                    objROW.Cells(intColGroup).Value = strGroup
                                Else
                                    objROW.Cells(intColGroup).Value = "---"
                                End If
                                objROW.Cells(intColGridSquare).Value = strChannelData(1)
                                objROW.Cells(intColHours).Value = strHours
                                ' Distance and bearing run from our position to the grid square's
                                ' coordinates. The range is shown converted to miles when
                                ' blnDistanceMiles is set, padded to 5 characters. The bearing is
                                ' shown as three digits, so 45 shows as "045".
                                objGridsquareCoordinates = GridSquareToLatitudeLongitude(strChannelData(1))
                                objGridsquareLatLonRangeBearing = RangeAndBearing(objOurPosition, objGridsquareCoordinates)
                                intRange = objGridsquareLatLonRangeBearing.intRange
                                If blnDistanceMiles Then
                                    intRange = ConvertToMiles(objGridsquareLatLonRangeBearing.dblRange)
                                End If
                                objROW.Cells(intColRange).Value = intRange.ToString.PadLeft(5)
                                objROW.Cells(intColBearing).Value = Format(objGridsquareLatLonRangeBearing.intBearing, "000")
                                ' Estimates are filled only when path indices exist; otherwise
                                ' both columns get 0 with default colors.
                                If dicPathIndices.Count > 0 Then
                                    Dim blnUseLowPowerEstimates As Boolean = False
                                    '
                                    ' Use low-power estimates for channels below 10 MHz within 70 km, and for all channels within 50 km.
                                    '
                                    If (intWholekHz < 10000) And (objGridsquareLatLonRangeBearing.intRange < 70) Then blnUseLowPowerEstimates = True
                                    ' The low-power tests use the unconverted range from
                                    ' RangeAndBearing even when miles are displayed. At a range of
                                    ' 60, a 7,100 kHz channel passes the first test and a 14,100
                                    ' kHz channel does not. Any channel with a range under 50
                                    ' passes the second test.
                                    If objGridsquareLatLonRangeBearing.intRange < 50 Then blnUseLowPowerEstimates = True
                                    '
                                    If blnUseLowPowerEstimates Then
                                        '
                                        ' Compute low power estimates for Reliability and Quality.
                                        '
                                        ' Compute goodness percentage by subtracting 1% for every 1.5 MHz.
                                        '
                                        Dim intLowPowerGoodness As Integer = 101 - CInt(intWholekHz / 1500)
                                        ' Worked goodness values: 3,585 kHz gives 3585/1500 =
                                        ' 2.39, rounded to 2, so 99. 7,100 kHz gives 4.73, rounded
                                        ' to 5, so 96. 14,100 kHz gives 9.4, rounded to 9, so 92.
                                        ' The same value fills reliability and quality. Each cell
                                        ' gets both normal and selection colors, so the coloring
                                        ' stays visible when the row is selected.
                                        objROW.Cells(intColReliability).Value = intLowPowerGoodness
                                        objROW.Cells(intColReliability).Style.BackColor = SelectReliabilityBackgroundColor(objROW.Cells(intColReliability).Value)
                                        objROW.Cells(intColReliability).Style.ForeColor = SelectReliabilityForegroundColor(objROW.Cells(intColReliability).Value)
                                        objROW.Cells(intColReliability).Style.SelectionBackColor = SelectReliabilityBackgroundColor(objROW.Cells(intColReliability).Value)
                                        objROW.Cells(intColReliability).Style.SelectionForeColor = SelectReliabilityForegroundColor(objROW.Cells(intColReliability).Value)
                                        objROW.Cells(intColQuality).Value = intLowPowerGoodness
                                        objROW.Cells(intColQuality).Style.BackColor = SelectQualityBackgroundColor(objROW.Cells(intColQuality).Value)
                                        objROW.Cells(intColQuality).Style.ForeColor = SelectQualityForegroundColor(objROW.Cells(intColQuality).Value)
                                        objROW.Cells(intColQuality).Style.SelectionBackColor = SelectQualityBackgroundColor(objROW.Cells(intColQuality).Value)
                                        objROW.Cells(intColQuality).Style.SelectionForeColor = SelectQualityForegroundColor(objROW.Cells(intColQuality).Value)
                                        '
                                        grdChannels.Rows.Add(objROW)
                                    Else
                                        '
                                        ' Compute Reliability and Quality using path estimates.
                                        '
                                        If dicPathIndices.ContainsKey(strChannelData(1) & "." & strChannelData(2)) Then
                                            ' The hourly entry is chosen with NearestHour() from
                                            ' exactly 24 "|"-separated values. Any other count
                                            ' sets both to 0.
                                            Dim strHourIndices() As String = dicPathIndices.Item(strChannelData(1) & "." & strChannelData(2)).Split("|")
                                            If strHourIndices.Count = 24 Then
                                                strLastChecked = strHourIndices(NearestHour())
                                                Dim intPQ As Integer
                                                Dim intPR As Integer
                                                ' TryParsePathQualityValues yields quality and
                                                ' reliability from the hour entry. A bad entry is
                                                ' logged and both are shown as 0.
                                                If TryParsePathQualityValues(strLastChecked, intPQ, intPR) Then
                                                    objROW.Cells(intColQuality).Value = intPQ
                                                    objROW.Cells(intColReliability).Value = intPR
                                                    objROW.Cells(intColReliability).Style.BackColor = SelectReliabilityBackgroundColor(objROW.Cells(intColReliability).Value)
                                                    objROW.Cells(intColReliability).Style.ForeColor = SelectReliabilityForegroundColor(objROW.Cells(intColReliability).Value)
                                                    objROW.Cells(intColReliability).Style.SelectionBackColor = SelectReliabilityBackgroundColor(objROW.Cells(intColReliability).Value)
                                                    objROW.Cells(intColReliability).Style.SelectionForeColor = SelectReliabilityForegroundColor(objROW.Cells(intColReliability).Value)
                                                Else
                                                    Exceptions("Invalid path quality values for " & strChannelData(1) & "." & strChannelData(2) & ": " & strLastChecked, True)
                                                    objROW.Cells(intColQuality).Value = 0
                                                    objROW.Cells(intColReliability).Value = 0
                                                End If
                                            Else
                                                objROW.Cells(intColQuality).Value = 0
                                                objROW.Cells(intColReliability).Value = 0
                                            End If
                                        Else
                                            ' A channel with no index for its grid square and
                                            ' frequency gets 0 for both estimates.
                                            objROW.Cells(intColQuality).Value = 0
                                            objROW.Cells(intColReliability).Value = 0
                                        End If
                                        ' Quality colors are applied in every path-based case,
                                        ' while reliability colors are set only when the hour
                                        ' entry parsed.
                                        objROW.Cells(intColQuality).Style.BackColor = SelectQualityBackgroundColor(objROW.Cells(intColQuality).Value)
                                        objROW.Cells(intColQuality).Style.ForeColor = SelectQualityForegroundColor(objROW.Cells(intColQuality).Value)
                                        objROW.Cells(intColQuality).Style.SelectionBackColor = SelectQualityBackgroundColor(objROW.Cells(intColQuality).Value)
                                        objROW.Cells(intColQuality).Style.SelectionForeColor = SelectQualityForegroundColor(objROW.Cells(intColQuality).Value)
                                        '
                                        grdChannels.Rows.Add(objROW)
                                    End If
                                Else
                                    ' Without any path indices, zeros are shown with default
                                    ' colors.
                                    objROW.Cells(intColReliability).Value = 0
                                    objROW.Cells(intColQuality).Value = 0
                                    grdChannels.Rows.Add(objROW)
                                End If
                            End If
                        End If
                    End If
                End If
            Loop
            '
            ' Sort the grid by path quality, if we have any estimates to use.
            '
            If dicPathIndices.Count > 0 Then
                ' With nothing saved, the grid sorts by quality, descending. intSortOrder holds a
                ' SortOrder number. A saved 1 (ascending) equals
                ' DataGridViewColumnSortMode.Automatic, so an ascending sort is reapplied as
                ' ascending. The default, Programmatic's value 2, equals SortOrder.Descending and
                ' gives a descending sort.
                intSortCol = objINIFile.GetInteger(CallsignAndQualifier(), "HF Channel Sort Column", intColQuality)
                intSortOrder = objINIFile.GetInteger(CallsignAndQualifier(), "HF Channel Sort Order", DataGridViewColumnSortMode.Programmatic)
                '
                If intSortOrder = System.Windows.Forms.DataGridViewColumnSortMode.Automatic Then
                    grdChannels.Sort(grdChannels.Columns(intSortCol), System.ComponentModel.ListSortDirection.Ascending)
                Else
                    grdChannels.Sort(grdChannels.Columns(intSortCol), System.ComponentModel.ListSortDirection.Descending)
                End If
                '
                Dim blnRestoreSelectedChannel As Boolean
                ' The leading True makes this expression always True, so the saved selection is
                ' restored whatever the sort column.
                blnRestoreSelectedChannel = True Or (intSortCol <> intColQuality And intSortCol <> intColReliability)
                If blnRestoreSelectedChannel Then
                    ' Reacquire the selected channel from the INI file if it was the session Selection.  Restoring the channel this way stops the selection "thumb" from moving up/down in long lists.
                    ' Read the selection key from the INI file. This is only written when the user selects a channel. It is an inelegent solution, but it works.
                    Dim strRestoreSelectedChannel As String = objINIFile.GetString(CallsignAndQualifier(), "HF Channel Selected", "")
                    ' The key is "callsign;frequency" as written by SaveSortOrder, both trimmed.
                    ' The frequency must match the displayed three-decimal text exactly.
                    If strRestoreSelectedChannel <> "" Then
                        Dim strChannelKey() As String = strRestoreSelectedChannel.Split(";")
                        If strChannelKey.Length >= 2 Then
                            Dim strSelectedChannelCallsign As String = strChannelKey(0)
                            Dim strSelectedChannelFreq As String = strChannelKey(1)
                            ' Rows are scanned only up to Rows.Count - 2, so the last row is never
                            ' matched.
                            For intRow As Integer = 0 To grdChannels.Rows.Count - 2
                                Dim strCallsign As String = grdChannels.Rows(intRow).Cells(intColCallsign).Value.ToString.Trim
                                Dim strFreq As String = grdChannels.Rows(intRow).Cells(intColFrequency).Value.ToString.Trim
                                If strCallsign = strSelectedChannelCallsign And strFreq = strSelectedChannelFreq Then
                                    '
                                    ' Force selection to desired location by setting targeted cell to current cell and requesting selection.
                                    '
                                    grdChannels.CurrentCell = grdChannels.Rows(intRow).Cells(intSortCol)
                                    grdChannels.Rows(intRow).Cells(intSortCol).Selected = True
                                    ' Scrolls so the selected row is the last of intScreenLines
                                    ' visible lines: row 40 gives a top of 24, showing rows 24 to
                                    ' 40. Rows nearer the top give a negative value, and the
                                    ' scroll position is left alone.
                                    Dim intTop As Integer = intRow - intScreenLines + 1
                                    If intTop < 0 Then Exit For
                                    grdChannels.FirstDisplayedScrollingRowIndex = intTop
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If
        '
    End Sub

    ''' <summary>
    ''' Returns True when the current UTC hour lies within the channel's hours. The end hour counts
    ''' as in service: for "08-17", hour 17 passes (8 &lt;= 17 and 18 &gt; 17) and hour 18 fails.
    ''' When the start is after the end, the window wraps past midnight: for "22-03", hours 22, 23
    ''' and 0 to 3 pass.
    ''' </summary>
    Private Function CheckChannelHours(ByVal strHours As String) As Boolean
        '
        ' Determine if channel is valid based on hours of operations definition.
        ' Return TRue to keep channel, false to reject it.
        '
        ' Channel hours of operation are always expressed in UTC.  As of December 2020, all are in 24-hour format with a start time less than the end time.  They are all of the form nn-nn, whole UTC hours.
        ' Legal forms for that field are:
        '                       "99-99", where the first 2 pairs are start time and end time on 24 hour clock, and start time<=end time.
        '                       "All", auto substitute "00-23"
        '                       "Call", or any subset of the form letters, numbers and "-", auto substitute "00-23".
        '
        ' Convert a day/night type definition to a corresponding range of hours in UTC.
        '
        If strHours = "00-23" Then Return True
        '
        Dim intOff As Integer = Date.UtcNow.Hour
        '
        Dim intStart As Integer = 0
        ' These defaults cover the whole day. Text that does not split into exactly two parts is
        ' therefore kept. If only the first part parses, that start is kept with end 23; for
        ' example "05-xx" runs from hour 5.
        Dim intEnd As Integer = 23
        Try
            Dim strParts() As String = strHours.Split("-")
            '
            If strParts.Length = 2 Then
                intStart = Convert.ToInt32(strParts(0)) ' Start of operation.
                intEnd = Convert.ToInt32(strParts(1)) ' End of operation plus 1.
            End If
        Catch ex As Exception
            ' On error, assume 00-23.
        End Try
        '
        Dim blnInTime As Boolean = False
        If intStart = 0 And intEnd = 23 Then
            blnInTime = True
        ElseIf intStart > intEnd Then
            ' 
            ' This section is not used. Goes from the start time to midnight or from midnight to end time.
            '
            If intStart <= intOff Or intEnd + 1 > intOff Then
                blnInTime = True
            End If
        Else
            If (intStart <= intOff) And ((intEnd + 1) > intOff) Then
                blnInTime = True
            End If
        End If
        '
        Return blnInTime
        '
    End Function

    ''' <summary>
    ''' Reliability color bands are below 30 red, 30 to 44 yellow, and 45 and above green; for
    ''' example 44 is yellow and 45 is green. Callers pass cell values, which are converted to
    ''' Integer on the call.
    ''' </summary>
    Private Function SelectReliabilityBackgroundColor(ByVal intPathReliability As Integer) As System.Drawing.Color
        '
        If intPathReliability < 30 Then
            Return Color.Red
        ElseIf intPathReliability < 45 Then
            Return Color.Yellow
        Else
            Return Color.Green
        End If
        '
    End Function

    ''' <summary>
    ''' Picks the text color from the background: white on red or green, black on yellow.
    ''' </summary>
    Private Function SelectReliabilityForegroundColor(ByVal intPathReliability As Integer) As System.Drawing.Color
        '
        Dim clrBackgroud As Color = SelectReliabilityBackgroundColor(intPathReliability)
        Select Case clrBackgroud
            Case Color.Red, Color.Green
                Return Color.White
            Case Else
                Return Color.Black
        End Select
        '
    End Function

    ''' <summary>
    ''' Closing runs FormClosing, which saves the sort, the selection and the position. stcChannel
    ''' is left as it was, so ShowSelector returns whatever it already held.
    ''' </summary>
    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Same as a double-click but without the menu-enabled check; this item cannot be clicked while
    ''' its menu is disabled.
    ''' </summary>
    Private Sub mnuSelect_Click(sender As Object, e As EventArgs) Handles mnuSelect.Click
        '
        If SelectRow() Then
            Me.Close()
        End If
        '
        '
    End Sub

    ''' <summary>
    ''' Lets the user override the SFI and recomputes the estimates. The sort state is saved first
    ''' because InitializeDataGrid re-sorts from the INI values. A cancelled or empty input exits
    ''' with no change. Non-numeric text keeps the old intSFI but still writes it and recomputes. A
    ''' number from 1 to 300 is stored; 0 or any other number keeps the current estimate.
    ''' </summary>
    Private Sub mnuSFI_Click(sender As Object, e As EventArgs) Handles mnuSFI.Click
        '
        ' Allow the user to configure the current SFI
        '
        ' Save sort order, if any
        '
        SaveSortOrder()
        '
        Dim strResponse As String
        strResponse = InputBox("The current estimated solar flux index (SFI) is " & Format(intSFI, "00") & ". You may enter a corrected value between 1 and 300 below if you have a more accurate value available." & vbCrLf & vbCrLf & "Enter a 0 to use use the current default value.", "Solar Flux Index (SFI)", Format(intSFI, "00"))
        If strResponse = "" Then Exit Sub
        Dim dblEntered As Double
        If Double.TryParse(strResponse, dblEntered) AndAlso dblEntered >= 1 AndAlso dblEntered <= 300 Then intSFI = CInt(dblEntered)
        objINIFile.WriteInteger("Propagation", "SFI", intSFI)
        objINIFile.Flush()
        '
        mnuChannelSelector.Enabled = False
        Dim objPropagation As New Propagation(lblAdvice)
        objPropagation.RefreshPathQuality()
        ResetPathQualityIndices() '  topMain.HFQA.strHFQA = "PQ"
        '
        blnRecomputeFavoritePaths = True ' Show HF channel selector will recompute favorite paths if this is true and the selector is called.
        '
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Need HF Indices", False)
        objINIFile.Flush()
        '
        InitializeDataGrid()
        '
        mnuChannelSelector.Enabled = True
        Me.Refresh()
        '
    End Sub

    Private Sub mnuUpdate_Click(sender As Object, e As EventArgs) Handles mnuUpdate.Click
        UpdateChannels()
    End Sub

    ''' <summary>
    ''' Saves the sort state so the rebuilt grid keeps the same order and channel, downloads under a
    ''' wait cursor, then rebuilds. If the download fails, the grid is rebuilt from the existing
    ''' file.
    ''' </summary>
    Private Sub UpdateChannels()
        '
        ' Save sort order, if any
        '
        SaveSortOrder()
        '
        mnuChannelSelector.Enabled = False
        '
        Me.Cursor = Cursors.WaitCursor
        GetHFChannelRecords()
        Me.Cursor = Cursors.Default
        InitializeDataGrid()
        '
        mnuChannelSelector.Enabled = True
        Me.Refresh()
        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Posts a web service request as a radio message instead of downloading directly. The request
    ''' asks for JSON with the same service codes (cleaned by CleanServiceCodes), frequency range
    ''' and modes used by the internet download. The message goes to the INQUIRY address with
    ''' subject CMSWEBSVC and expires after 21 days. It is saved to the Outbox and marked
    ''' send-pending. Its ID is kept in strChannelRequestHF and under Channel Request HF in the INI
    ''' file.
    ''' </summary>
    Private Sub mnuUpdateViaRadio_Click(sender As Object, e As EventArgs) Handles mnuUpdateViaRadio.Click
        '
        ' Send a request to the Tortatra server to update HF channels. 
        ' The results will be returned and processed through ProcessInquiryResponse.
        ' Construct a request for a list of all HF channels in specified modes and service codes.
        ' Must be the form; /gateways/channel/report?ServiceCodes=PUBLIC&FrequencyMinimum=&FrequencyMaximum=&Modes=&Key=
        '
        ' Compose the request.
        Dim strRequest As String
        Dim strBaseCallsign As String = GetBaseCallsign(strMyCallsign)
        strRequest = "/gateway/channel/report?format=json&key=" & strWebServiceKey &
            "&ServiceCodes=" & CleanServiceCodes(strServiceCodes, True) &
            "&FrequencyMinimum=" & intFrequencyMinHF.ToString &
            "&FrequencyMaximum=" & intFrequencyMaxHF.ToString &
            "&Modes=" & strModesHF
        '
        ' Compose the structure of a Tortatra message directed to the CMS gateway's inquiry address.
        Dim objMsg As New Message
        objMsg.AddAddress("INQUIRY", False)

        objMsg.MessageDate = Date.UtcNow
        objMsg.ExpirationDate = Date.UtcNow.AddDays(21)
        With objMsg
            .Subject = "CMSWEBSVC"
            '
            ' SOLRITRA Express does not have a user's password readily available.  This value is not used by the CMS gateway.
            .Sender = strMyCallsign
            .ReplyTo = strMyCallsign
            .Source = strMyCallsign
            '
            ' Insert the request into the structure.
            .Body = strRequest
        End With
        '
        ' Add this message to the Outbox.
        objExpressDatabase.SaveMessage(objMsg, "Outbox", True, False, False)
        '
        ' Record the message ID for the user request.
        strChannelRequestHF = objMsg.MessageId
        objINIFile.WriteString(CallsignAndQualifier(), "Channel Request HF", objMsg.MessageId)
        '
        objExpressDatabase.SetMessageSendPending(objMsg.MessageId, True, True)
        objMain.MessageSent() ' Update UI to indicate that a message is ready to send.
        '
        ' Send the message if we are immediate mode and online.
        '
        CheckImmediateServerSend(False)
        ' This handler does not change the grid; it only confirms that the request was queued.
        MsgBox("A request to update HF channels has been posted in the Outbox.")
        '
    End Sub

    ''' <summary>
    ''' Copies the selected row into stcChannel and reapplies the estimate colors to its cells. The
    ''' kHz frequency text is multiplied back to Hz, and range and bearing are taken from their
    ''' padded display values. It returns False when nothing is selected or any step throws, and the
    ''' form then stays open.
    ''' </summary>
    Private Function SelectRow() As Boolean
        If grdChannels.SelectedRows.Count < 1 Then Return False
        Try
            stcChannel.Callsign = grdChannels.SelectedRows(0).Cells(intColCallsign).Value.ToString
            stcChannel.Frequency = ConvertObjToDouble(grdChannels.SelectedRows(0).Cells(intColFrequency).Value) * 1000
            stcChannel.Mode = grdChannels.SelectedRows(0).Cells(intColMode).Value.ToString
            stcChannel.GridSquare = grdChannels.SelectedRows(0).Cells(intColGridSquare).Value.ToString
            stcChannel.Range = grdChannels.SelectedRows(0).Cells(intColRange).Value
            stcChannel.Bearing = grdChannels.SelectedRows(0).Cells(intColBearing).Value
            stcChannel.PathReliability = grdChannels.SelectedRows(0).Cells(intColReliability).Value
            stcChannel.PathQuality = grdChannels.SelectedRows(0).Cells(intColQuality).Value
            '
            grdChannels.SelectedRows(0).Cells(intColReliability).Style.BackColor = SelectReliabilityBackgroundColor(grdChannels.SelectedRows(0).Cells(intColReliability).Value)
            grdChannels.SelectedRows(0).Cells(intColReliability).Style.ForeColor = SelectReliabilityForegroundColor(grdChannels.SelectedRows(0).Cells(intColReliability).Value)
            grdChannels.SelectedRows(0).Cells(intColReliability).Style.SelectionBackColor = SelectReliabilityBackgroundColor(grdChannels.SelectedRows(0).Cells(intColReliability).Value)
            grdChannels.SelectedRows(0).Cells(intColReliability).Style.SelectionForeColor = SelectReliabilityForegroundColor(grdChannels.SelectedRows(0).Cells(intColReliability).Value)
            grdChannels.SelectedRows(0).Cells(intColQuality).Style.BackColor = SelectQualityBackgroundColor(grdChannels.SelectedRows(0).Cells(intColQuality).Value)
            grdChannels.SelectedRows(0).Cells(intColQuality).Style.ForeColor = SelectQualityForegroundColor(grdChannels.SelectedRows(0).Cells(intColQuality).Value)
            grdChannels.SelectedRows(0).Cells(intColQuality).Style.SelectionBackColor = SelectQualityBackgroundColor(grdChannels.SelectedRows(0).Cells(intColQuality).Value)
            grdChannels.SelectedRows(0).Cells(intColQuality).Style.SelectionForeColor = SelectQualityForegroundColor(grdChannels.SelectedRows(0).Cells(intColQuality).Value)
            '
            Return True
        Catch
            Return False
        End Try
        '
    End Function

    ''' <summary>
    ''' Public entry point. Stores the mode bounds and radio, then builds the grid before
    ''' ShowDialog, so rows exist before Load restores widths and starts the timer. It blocks until
    ''' the form closes. The returned stcChannel holds the last row copied by SelectRow. Without a
    ''' selection it keeps its earlier contents, which is a new HFChannel the first time this form
    ''' instance is used.
    ''' </summary>
    Public Function ShowSelector(intLowerMode As Integer, intUpperMode As Integer, objRadio As Radio) As HFChannel
        '
        ' Invoked by the Session settings if an multiband radio mode has been selected.
        '
        dttLastUpdate = dttLastUpdate ' Meaningless, but disables compiler warning.
        Me.intLowerMode = intLowerMode
        Me.intUpperMode = intUpperMode
        Me.objRadio = objRadio
        '
        InitializeDataGrid()
        Me.ShowDialog()
        '
        ' Return the selected HFChannel.  The selector sets the permanent shared HFChannel strucuture
        ' FormSessionHF will set global and user strucuture values so that they agree.
        ' In the meantime, the return value from the selector can be used with whatever globals need to be set and aligned with the user's basic (not date/time dependent) values.
        '
        Return stcChannel
        '
    End Function

    ''' <summary>
    ''' Saves the sort column and order (only when the grid is sorted), the selected channel key
    ''' "callsign;frequency", the SOLRITRA type text and the column widths. It runs before every rebuild
    ''' and on closing, so InitializeDataGrid and the Load handler can restore them. Failures are
    ''' swallowed but the flush still runs, so values written before a failure are kept.
    ''' </summary>
    Private Sub SaveSortOrder()
        '
        Try
            If grdChannels.SortedColumn IsNot Nothing Then
                intSortCol = grdChannels.SortedColumn.Index
                intSortOrder = grdChannels.SortOrder
                objINIFile.WriteInteger(CallsignAndQualifier(), "HF Channel Sort Column", intSortCol)
                objINIFile.WriteInteger(CallsignAndQualifier(), "HF Channel Sort Order", intSortOrder)
            End If
            ' With no selected row, no channel is saved; the SOLRITRA type and widths still are.
            If grdChannels.Rows.Count > 1 Then
                If grdChannels.SelectedRows.Count > 0 Then
                    If grdChannels.SelectedRows(0).Cells(intColCallsign).Value IsNot Nothing Then
                        Dim strCallsign As String = grdChannels.SelectedRows(0).Cells(intColCallsign).Value.ToString.Trim
                        Dim strFrequency As String = grdChannels.SelectedRows(0).Cells(intColFrequency).Value.ToString.Trim
                        objINIFile.WriteString(CallsignAndQualifier(), "HF Channel Selected", strCallsign & ";" & strFrequency)
                    End If
                End If
            End If
            objINIFile.WriteString(CallsignAndQualifier(), "HF SOLRITRA Type", mnuSOLRITRAType.Text)
            objINIFile.WriteString("Session Form", "HF Channels column widths", SaveColumnWidths(grdChannels))
        Catch
            '
        End Try
        '
        objINIFile.Flush()
        '
    End Sub

    ''' <summary>
    ''' Saves state however the form closes: Exit, selection, double-click or the window's close
    ''' button.
    ''' </summary>
    Private Sub HFChannelSelector_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        '
        SaveSortOrder()
        SaveFormPosition(Me, "HF Channel Selector")
        '
    End Sub

    ''' <summary>
    ''' Moves the header highlight to the newly sorted column. The previous column's header returns
    ''' to the list colors, then the new one turns aqua for ascending (SortOrder 1, equal to
    ''' Automatic) and chartreuse otherwise. intSortCol must name the previous column on entry for
    ''' its color to be reset.
    ''' </summary>
    Private Sub grdChannels_Sorted(sender As Object, e As EventArgs) Handles grdChannels.Sorted
        '
        'Save the new sort info
        '
        If grdChannels.SortedColumn IsNot Nothing Then
            grdChannels.Columns(intSortCol).HeaderCell.Style.ForeColor = clrForeColorLists
            grdChannels.Columns(intSortCol).HeaderCell.Style.BackColor = clrBackColorLists
            'Color the newly-sorted column
            intSortCol = grdChannels.SortedColumn.Index
            intSortOrder = grdChannels.SortOrder
            grdChannels.Columns(intSortCol).HeaderCell.Style.ForeColor = Color.Black
            If intSortOrder = System.Windows.Forms.DataGridViewColumnSortMode.Automatic Then
                grdChannels.Columns(intSortCol).HeaderCell.Style.BackColor = Color.Aqua
            Else
                grdChannels.Columns(intSortCol).HeaderCell.Style.BackColor = Color.Chartreuse
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switching between All SOLRITRA and radio-only refilters the grid, because InitializeDataGrid
    ''' reads mnuSOLRITRAType.Text; the menu is also re-enabled here.
    ''' </summary>
    Private Sub mnuSOLRITRAType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles mnuSOLRITRAType.SelectedIndexChanged
        InitializeDataGrid()
        mnuChannelSelector.Enabled = True
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Opens the propagation forecast for the selected row's callsign with the caller's mode
    ''' bounds. Nothing happens with no selection or a blank callsign, and errors are logged.
    ''' </summary>
    Private Sub mnuForecast_Click(sender As Object, e As EventArgs) Handles mnuForecast.Click
        '
        Try
            If grdChannels.SelectedRows.Count >= 1 Then
                Dim strCallsign As String = grdChannels.SelectedRows(0).Cells(intColCallsign).Value.ToString.Trim
                If strCallsign <> "" Then
                    Using objForm As New PropagationForecast(strCallsign, intLowerMode, intUpperMode)
                        objForm.ShowDialog()
                    End Using
                End If
            End If
        Catch ex As Exception
            Exceptions("HFChannelSelector.mnuForecast_Click exception: " & Err.Description, True)
        End Try
        '
    End Sub

    ''' <summary>
    ''' Builds a ";" list of mode numbers for the map. Any VARA HF lower bound gives all three VARA
    ''' bandwidth numbers, matching the interchangeable-bandwidth rule in InitializeDataGrid.
    ''' Otherwise every number from lower to upper is listed: bounds 3 and 5 give "3;4;5", and equal
    ''' bounds give one number. The radio-only view or a post office session restricts the map to
    ''' radio-only SOLRITRA.
    ''' </summary>
    Private Sub mnuMap_Click(sender As Object, e As EventArgs) Handles mnuMap.Click
        '
        ' Build the range of modes for display.  Map modes vary only for VARA FM.
        '
        Dim strModes As String = ""
        '
        Dim blnIsFirstMode = True
        '
        If (intLowerMode = intVara2300) Or (intLowerMode = intVara500) Or (intLowerMode = intVara2750) Then
            strModes = intVara500.ToString & ";" & intVara2300.ToString & ";" & intVara2750.ToString '
        Else
            For intProtocolMode As Integer = intLowerMode To intUpperMode
                If blnIsFirstMode = False Then strModes &= ";"
                blnIsFirstMode = False
                strModes &= intProtocolMode.ToString
            Next
        End If
        '
        ' If this is set, only show radio-only SOLRITRA, not logged in to post office.
        '
        Dim blnRadioOnlyMap As Boolean = False
        Dim strTitle As String = "Map of SOLRITRA"
        '
        If mnuSOLRITRAType.Text = "Radio-only capable SOLRITRA" Then
            '
            ' User selected radio-only SOLRITRA
            '
            blnRadioOnlyMap = True
            strTitle = "Map of Radio-only capable SOLRITRA"
            '
        ElseIf blnPostOfficeSession Then
            '
            ' Radio-only SOLRITRA Relay
            '
            blnRadioOnlyMap = True
            strTitle = "SOLRITRA running SOLRITRA Relay"
            '
        End If
        ShowSOLRITRAMap(strTitle, blnRadioOnlyMap, strModes, "")
        '
    End Sub

    ''' <summary>
    ''' Queries connectivity once per form instance and reuses the answer. strCaller reaches the
    ''' query only on the first call, so labels from later callers are never passed.
    ''' </summary>
    Private Function CheckInternet(strCaller As String) As Boolean
        '
        ' If we haven't checked in this session, do so, and remember results.  Otherwise, use what we learned the first time.
        '
        If blnCheckedInternet = False Then
            blnHaveInternet = objSELSALORInterop.HaveInternetConnection(strCaller, False)
            blnCheckedInternet = True
        End If
        Return blnHaveInternet
    End Function
End Class

Option Compare Text

Imports System.ComponentModel
Imports System.Text
Imports TortatraInterop

Public Class PacketSELSALORChannelSelector
    ''' <summary>
    ''' Set only by SelectRow, so if the dialog closes without a successful selection, ShowSelector
    ''' returns whatever this structure already held, which for a new form instance is its default
    ''' values.
    ''' </summary>
    Private stcChannel As Globals.VHFChannel
    ''' <summary>
    ''' Remembers the mode chosen in ShowSelector so that mnuUpdateTable_Click can rebuild the grid
    ''' in the same mode after a download.
    ''' </summary>
    Private blnVaraChannels As Boolean

    ' SOLRITRA relay station counts
    Private intSOLRITRATotal As Integer = 0
    ''' <summary>
    ''' These counters are reset and filled only by CountSOLRITRA.
    ''' </summary>
    Private intSOLRITRANorthAmerica As Integer = 0
    Private intRMSUSA As Integer = 0
    Private intRMSSHARES As Integer = 0
    ''' <summary>
    ''' Runs when ShowDialog is called, after ShowSelector has already filled the grid, so only
    ''' styling, the saved column widths and the enabled state of the Internet update menu are
    ''' applied here.
    ''' </summary>
    Private Sub PacketSELSALORChannelSelector_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RestoreFormPosition(Me, "FM Channel Selector", "")

        ' Disable updates if we don't have an Internet connection
        mnuUpdateTable.Enabled = objSELSALORInterop.HaveInternetConnection("Update packet channels", False)

        ' If there is no list font, the designer's font is kept and only the colours below are
        ' applied.
        If fntLists IsNot Nothing Then
            grdChannels.DefaultCellStyle.Font = fntLists
            grdChannels.ColumnHeadersDefaultCellStyle.Font = fntLists
        End If

        grdChannels.DefaultCellStyle.ForeColor = clrForeColorLists
        grdChannels.DefaultCellStyle.BackColor = clrBackColorLists
        grdChannels.ColumnHeadersDefaultCellStyle.ForeColor = clrForeColorLists
        grdChannels.ColumnHeadersDefaultCellStyle.BackColor = clrBackColorLists

        ' Set column widths
        Dim strWidths As String = objINIFile.GetString("Session Form", "FM Channels column widths", "")
        ' The widths string is read from the same INI key that FormClosing writes, so the user's
        ' column sizing carries over between sessions.
        RestoreColumnWidths(grdChannels, strWidths)
    End Sub

    ''' <summary>
    ''' Fills the grid before showing the form and blocks in ShowDialog until the user closes it;
    ''' the result is whatever SelectRow last stored.
    ''' </summary>
    Public Function ShowSelector(Optional blnShowVara As Boolean = False) As Globals.VHFChannel
        blnVaraChannels = blnShowVara

        ' Populate the grid
        InitializeDataGrid(blnShowVara)

        If blnShowVara Then Me.Text = "Vara FM Channel Selector"
        Me.ShowDialog()

        Return stcChannel
    End Function

    ' Build the grid of channels
    Private Sub InitializeDataGrid(blnShowVara As Boolean)
        Dim intFrequency, intRange, intWideNarrow As Integer
        Dim strBaud As String

        ' See how far away from us each relay station is
        Dim objOurPosition As Globals.LatitudeLongitude = GetOurPosition()

        ' Set unit of distance
        If blnDistanceMiles Then
            ' Column 5 is the Range column, which holds either kilometres or miles depending on
            ' this setting.
            grdChannels.Columns(5).HeaderText = "Distance (mi)"
        Else
            grdChannels.Columns(5).HeaderText = "Distance (km)"
        End If

        ' Set the units if we are showing VARA channels on this dialog
        If blnVaraChannels Then
            ' In VARA mode, column 2 shows Narrow or Wide instead of a baud rate.
            grdChannels.Columns(2).HeaderText = "Channel Width"
        End If

        ' Clear the grid
        grdChannels.Rows.Clear()

        ' Read in the VHF channels data file
        Dim strSSTVChannels As String = ""

        ' If the file is missing, the text stays empty, the first ReadLine returns Nothing, and
        ' the "No stations found" message is shown.
        If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA VHF Channels.dat") Then
            strSSTVChannels = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA VHF Channels.dat")
        End If

        ' Each line is one record of pipe-separated fields: callsign, grid square, frequency in
        ' Hz, baud, mode number, service code, and an optional seventh field for group flags.
        Dim objStringReader As New IO.StringReader(strSSTVChannels)

' Loop head: every rejected record jumps back here, and reaching the end of the text jumps to
' DONE. Because a Nothing string compares equal to an empty string, a blank line also ends the
' loop.
REPEAT:
        ' Get the next channel record
        Dim strChannelRecord As String = objStringReader.ReadLine

        ' Are we done?
        If strChannelRecord = Nothing Then GoTo DONE

        ' Parse the components
        Dim arrChannel As String() = strChannelRecord.Split("|"c)

        ' Validate the record
        If arrChannel.Length < 6 Then GoTo REPEAT
        ' Records with an empty callsign are skipped without being logged, the same as short
        ' records and records with a bad grid square.
        If arrChannel(0) = "" Then GoTo REPEAT

        ' Validate the grid square
        If ValidateGridSquare(arrChannel(1)) <> "" Then GoTo REPEAT

        ' Confirm the provided frequency and wide/narrow values
        intWideNarrow = 0
        If Not Integer.TryParse(arrChannel(2), intFrequency) OrElse (arrChannel(4) <> "" AndAlso Not Integer.TryParse(arrChannel(4), intWideNarrow)) Then
            ' Only numeric parse failures are logged as errors before the record is skipped.
            Exceptions("Invalid SOLRITRA VHF channel record: " & strChannelRecord, True)
            GoTo REPEAT
        End If

        ' Get the service code group flags
        Dim intGroupFlags As Integer

        ' Files written by GetVHFChannelRecords have only six fields, so their records get flags
        ' of 1. The flags are used only when the service code field is empty.
        If arrChannel.Length >= 7 Then
            If Not Integer.TryParse(arrChannel(6), intGroupFlags) Then
                Exceptions("Invalid SOLRITRA VHF channel record: " & strChannelRecord, True)
                GoTo REPEAT
            End If
        Else
            intGroupFlags = 1
        End If

        ' Get the service code
        strBaud = arrChannel(5)
        If strBaud = "" Then strBaud = GroupReferenceToServiceCode(intGroupFlags)
        ' After mapping, a code that fails VerifyServiceCode drops the record silently.
        strBaud = MapServiceCode(strBaud)

        ' Verify the service code
        If Not VerifyServiceCode(strBaud) Then GoTo REPEAT

        ' Calculate range and bearing to the remote station
        Dim objStationPosition As Globals.LatitudeLongitude = GridSquareToLatitudeLongitude(arrChannel(1))
        ' The range from RangeAndBearing is tested against 300 before any unit conversion, so the
        ' same stations appear whichever distance unit is selected.
        Dim objRangeBearing As Globals.RangeBearing = RangeAndBearing(objOurPosition, objStationPosition)
        intRange = objRangeBearing.intRange

        ' Check the range.  Don't show stations more than 185 miles away, regardless of the selected distance unit.
        If intRange > 300 Then GoTo REPEAT

        ' Convert range to miles if we are using miles
        If blnDistanceMiles Then
            ' Converts from the unrounded dblRange rather than the already-rounded intRange.
            intRange = ConvertToMiles(objRangeBearing.dblRange)
        End If

        ' If this is a request for VARA channels, make sure this one has the appropriate width
        ' Otherwise, skip any channels with Vara mode bits set
        If blnVaraChannels Then
            ' Mode numbers 51 and 52 mark VARA channels: only these are shown in VARA mode, and
            ' only these are hidden otherwise.
            If Not intWideNarrow = 51 And Not intWideNarrow = 52 Then GoTo REPEAT
        Else
            If intWideNarrow = 51 Or intWideNarrow = 52 Then GoTo REPEAT
        End If

        Dim strChannelWidth As String = arrChannel(3)

        ' Convert channel width if necessary
        If blnShowVara Then
            ' Example: a width field of "1200" is shown as Narrow; any other value, including
            ' "9600", is shown as Wide.
            If strChannelWidth = "1200" Then
                strChannelWidth = "Narrow"
            Else
                strChannelWidth = "Wide"
            End If
        End If

        ' Create the display row
        Dim row As New DataGridViewRow

        row.CreateCells(grdChannels)
        row.Tag = arrChannel(2)

        ' Populate the row
        row.Cells(0).Value = arrChannel(0)
        ' Converts Hz to MHz with three to six decimals: 145050000 gives "145.050" and 144937500
        ' gives "144.9375".
        row.Cells(1).Value = Format(intFrequency / 1000000, "0.000###")            ' Frequency
        row.Cells(2).Value = strChannelWidth                    ' Channel Width
        row.Cells(3).Value = arrChannel(1)                      ' Gridsquare
        row.Cells(4).Value = strBaud                            ' Service code
        ' The cells hold strings, so zero padding keeps the text sort in line with the numeric
        ' order. For example, "045" sorts before "120", whereas "45" would sort after it. Three
        ' digits are enough because ranges above 300 are filtered out.
        row.Cells(5).Value = Format(intRange, "000")                 ' Range
        ' The bearing is padded the same way, so 7 degrees is shown as "007".
        row.Cells(6).Value = Format(objRangeBearing.intBearing, "000")      ' Bearing in degrees

        grdChannels.Rows.Add(row)
        GoTo REPEAT

DONE:
        ' Rows are sorted by distance only when at least one station passed the filters.
        If grdChannels.Rows.Count > 0 Then
            If blnDistanceMiles Then
                lblDescription.Text = "Stations found within 185 miles of your grid square."
            Else
                lblDescription.Text = "Stations found within 300 kilometers of your grid square."
            End If

            ' Sort by distance
            grdChannels.Sort(Range, ListSortDirection.Ascending)
            Return
        End If

        ' The messages name the fixed 185-mile or 300-kilometre limit according to the distance
        ' unit.
        If blnDistanceMiles Then
            lblDescription.Text = "No stations found within 185 miles of your grid square."
            Return
        End If

        lblDescription.Text = "No stations found within 300 kilometers of your grid square."
    End Sub

    ''' <summary>
    ''' A double-click closes the dialog only if a row could be read; otherwise the dialog stays
    ''' open.
    ''' </summary>
    Private Sub grdChannels_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles grdChannels.CellMouseDoubleClick
        If SelectRow() Then Me.Close()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuSelect_Click(sender As Object, e As EventArgs) Handles mnuSelect.Click
        If SelectRow() Then Me.Close()
    End Sub

    ''' <summary>
    ''' Reads the selected row back from its displayed strings. The frequency cell "145.050" becomes
    ''' 145.05 × 1000 = 145050, so Frequency is stored in kHz. "045" in the Range column becomes 45.
    ''' In VARA mode, Baud receives "Narrow" or "Wide".
    ''' </summary>
    Private Function SelectRow() As Boolean
        If grdChannels.SelectedRows.Count < 1 Then Return False

        ' Any conversion failure, such as an empty cell value, returns False. Fields assigned
        ' before the failure keep their new values.
        Try
            stcChannel.Callsign = grdChannels.SelectedRows(0).Cells(0).Value.ToString
            stcChannel.Frequency = CInt(ConvertObjToDouble(grdChannels.SelectedRows(0).Cells(1).Value) * 1000)
            stcChannel.Baud = grdChannels.SelectedRows(0).Cells(2).Value.ToString
            stcChannel.GridSquare = grdChannels.SelectedRows(0).Cells(3).Value.ToString
            stcChannel.Range = CInt(grdChannels.SelectedRows(0).Cells(5).Value)
            stcChannel.Bearing = CInt(grdChannels.SelectedRows(0).Cells(6).Value)

            Return True
        Catch
            Return False
        End Try
    End Function

    Private Sub grdChannels_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdChannels.CellContentClick

    End Sub

    ''' <summary>
    ''' GetVHFChannelRecords sets the label to "New download complete." only when it reaches its
    ''' end. The grid is rebuilt from the file only then, not when the download returned nothing or
    ''' the records could not be converted.
    ''' </summary>
    Private Sub mnuUpdateTable_Click(sender As Object, e As EventArgs) Handles mnuUpdateTable.Click
        ' Get channels and rebuild the grid
        GetVHFChannelRecords()

        If lblDescription.Text.Contains("New download complete") Then
            InitializeDataGrid(blnVaraChannels)
        End If
    End Sub

    ''' <summary>
    ''' Instead of contacting the web service directly, queues an Outbox message whose body is the
    ''' web-service query, addressed to INQUIRY with subject CMSWEBSVC.
    ''' </summary>
    Private Sub mnuUpdateTableViaRadio_Click(sender As Object, e As EventArgs) Handles mnuUpdateTableViaRadio.Click
        ' Send a radio-only inquiry for SOLRITRA Relay and SOLRITRA Vara stations

        GetBaseCallsign(strMyCallsign)
        Dim strServiceCodeString As String = CleanServiceCodes(strServiceCodes, True)
        ' Uses the same VHF frequency bounds and modes as the Internet download in
        ' GetVHFChannelRecords.
        Dim strWebQuery As String = "/gateway/channel/report?format=json&key=" & strWebServiceKey & "&ServiceCodes=" & strServiceCodeString &
            "&FrequencyMinimum=" & TortatraInterop.Enumerations.intFrequencyMinVHF.ToString & "&FrequencyMaximum=" & TortatraInterop.Enumerations.intFrequencyMaxVHF.ToString & "&Modes=" & TortatraInterop.Enumerations.strModesVHF

        Dim objMessage As New Message

        ' Note: We set the ExpirationDate to 21 days in the future
        ' so that the server will accept it
        objMessage.AddAddress("INQUIRY", False)
        objMessage.MessageDate = Date.UtcNow

        With objMessage
            .ExpirationDate = Date.UtcNow.AddDays(21)
            .Subject = "CMSWEBSVC"
            .Sender = strMyCallsign
            .ReplyTo = strMyCallsign
            .Source = strMyCallsign
            .Body = strWebQuery
        End With

        ' Save the message
        objExpressDatabase.SaveMessage(objMessage, "Outbox", True, False, False)

        ' Set our SOLRITRA VHF channel request flag
        strChannelRequestVHF = objMessage.MessageId
        ' The request's message ID is kept both in memory and in the INI file under this
        ' callsign's section.
        objINIFile.WriteString(CallsignAndQualifier(), "Channel Request VHF", objMessage.MessageId)

        ' Set the "send pending" flag on this message
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)

        objMain.MessageSent()

        ' Send the request now if "Send immediately" is enabled
        CheckImmediateServerSend(False)

        ' Notify the user
        MessageBox.Show("A request to update FM channels has been posted in the Outbox.", "Request queued", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    ' Get VHF channels from the Tortatra database and save them to the channels file
    Public Sub GetVHFChannelRecords()
        ' Refresh repaints the label right away, because the download below runs on this thread
        ' before the form gets back to its message loop.
        lblDescription.Text = "Downloading channel records from the Tortatra database..."
        lblDescription.Refresh()

        ' Get the list of VHF gateway channels from the Tortatra database
        Dim lstChannelList As List(Of TortatraServiceClasses.GatewayChannelReportRecord) = GetChannelsList(TortatraInterop.Enumerations.intFrequencyMinVHF,
            TortatraInterop.Enumerations.intFrequencyMaxVHF, strServiceCodes, TortatraInterop.Enumerations.strModesVHF)

        grdChannels.Focus()

        ' On failure, the grid and the file are left untouched and the label keeps its
        ' "Downloading" text, so the caller does not rebuild the grid.
        If lstChannelList Is Nothing Then
            MsgBox("Unable to download channel information from Tortatra server.", MsgBoxStyle.Exclamation)
            Return
        End If

        ' Clear the existing grid

        grdChannels.Rows.Clear()
        grdChannels.Refresh()

        ' Build a stringbuilder for the channels file
        Dim sbChannelList As New StringBuilder

        ' Parse the JSON records
        Try
            ' Writes the six-field layout that InitializeDataGrid parses. Mode.ToString goes into
            ' the field that the reader parses as an integer and compares with 51 and 52.
            For Each objChannelRecord In lstChannelList
                sbChannelList.Append(objChannelRecord.Callsign & "|")
                sbChannelList.Append(objChannelRecord.Gridsquare & "|")
                sbChannelList.Append(CStr(objChannelRecord.Frequency) & "|")
                sbChannelList.Append(CStr(objSELSALORInterop.ModeToBaud(objChannelRecord.Mode)) & "|")
                sbChannelList.Append(objChannelRecord.Mode.ToString & "|")
                sbChannelList.Append(objChannelRecord.ServiceCode & vbCrLf)
            Next
        Catch ex As Exception
            Exceptions("The downloaded SOLRITRA VHF channels file is not valid: " & ex.Message, True)
            MessageBox.Show("The downloaded SOLRITRA VHF channels file is not valid: " & ex.Message, "Invalid channels file", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End Try

        ' Validate the file we created from the JSON records
        Dim strFile As String = sbChannelList.ToString
        Dim strCleanFile As String = "", intRecords As Integer, intBadRecords As Integer
        ' A non-empty return value means the file could not be validated; otherwise strCleanFile
        ' holds the usable records, and the two counters give the number kept and the number
        ' removed.
        Dim strRet As String = CleanVHFChannelsFile(strFile, strCleanFile, intRecords, intBadRecords)

        ' On a validation error, nothing is written and the previous channels file stays in place.
        If strRet <> "" Then
            ' This should not happen
            Exceptions("The downloaded SOLRITRA VHF channels file is not valid: " & strRet, True)

            ' Advise the user
            MessageBox.Show("The downloaded SOLRITRA channels file is not valid: " & strRet, "Invalid channels file", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            ' The file is fine.  If there were unusable records, we may have removed some records
            If intBadRecords > 0 Then
                ' Log the fact we had some error records and we removed them
                EventsLog("Removed " & intBadRecords.ToString & " unusable SOLRITRA VHF channel records; retained " & intRecords.ToString & ".", True)
            End If

            ' Save the file, whether we removed records or not
            Try
                ' Overwrites the existing file rather than appending to it.
                My.Computer.FileSystem.WriteAllText(strDataDirectory & "SOLRITRA VHF Channels.dat", strCleanFile, False)
            Catch Ex As Exception
                MsgBox("Unable to create SOLRITRA VHF Channels.dat: " & Err.Description)
            End Try

        End If
        ' This is also reached after a validation error or a failed write, so the caller then
        ' rebuilds the grid from whatever file is on disk.
        lblDescription.Text = "New download complete."
    End Sub

    ' Count relay stations
    Private Function CountSOLRITRA(lstGateways As List(Of TortatraServiceClasses.GatewayChannelReportRecord)) As Integer
        ' First find the number of unique stations
        Dim dicStationsFound As New Dictionary(Of String, Integer)

        ' Counts records per callsign so that stations with several channels are counted once
        ' below.
        For Each objGateway In lstGateways
            If Not dicStationsFound.ContainsKey(objGateway.Callsign) Then
                dicStationsFound.Add(objGateway.Callsign, 1)
            Else
                dicStationsFound(objGateway.Callsign) += 1
            End If
        Next

        ' The counters are reset on every call so that results do not build up across downloads.
        intSOLRITRATotal = 0
        intSOLRITRANorthAmerica = 0
        intRMSUSA = 0
        intRMSSHARES = 0

        For Each objStation In dicStationsFound
            Dim strCallsign As String = objStation.Key

            ' Increment the total count
            intSOLRITRATotal += 1

            ' See if this is a North American or SHARES station
            If objSELSALORInterop.IsUSHAMCallSign(strCallsign) Or objSELSALORInterop.IsCanadianCallSign(strCallsign) Or objSELSALORInterop.IsMexicanCallSign(strCallsign) Then
                ' A US callsign is counted both in North America and in the USA. A SHARES callsign
                ' is counted only if it did not match any North American test.
                intSOLRITRANorthAmerica += 1

                If objSELSALORInterop.IsUSHAMCallSign(strCallsign) Then intRMSUSA += 1
            ElseIf objSELSALORInterop.IsValidSHARESCallsign(strCallsign) Then
                intRMSSHARES += 1
            End If
        Next

        ' Returns the number of unique callsigns, not the number of channel records.
        Return intSOLRITRATotal
    End Function

    Private Sub grdChannels_Sorted(sender As Object, e As EventArgs) Handles grdChannels.Sorted

    End Sub

    ''' <summary>
    ''' Saves the column widths under the same key that Load reads. Flush writes the pending INI
    ''' changes out before the form goes away.
    ''' </summary>
    Private Sub PacketSELSALORChannelSelector_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Save position and column widths
        objINIFile.WriteString("Session Form", "FM Channels column widths", SaveColumnWidths(grdChannels))
        SaveFormPosition(Me, "FM Channel Selector")

        objINIFile.Flush()
    End Sub
End Class

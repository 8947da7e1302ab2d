' Lets the user pick a nearby packet or Vara FM gateway channel from a grid built out of the local
' VHF channel file, and returns the choice to the caller. ShowSelector records the mode, fills the
' grid through InitializeDataGrid and opens the form modally. Load then applies list fonts,
' colours and saved column widths, and FormClosing writes the widths back. Choosing a row by
' double-click or menu copies its cells into stcChannel, which ShowSelector returns. The file can
' be refreshed by a direct server download, which rewrites it and reloads the grid, or by queuing
' a request message in the Outbox to go by radio.
Option Compare Text
Imports TortatraServiceClasses
Public Class PacketSELSALORChannelSelector
    ''' <summary>
    ''' Only SelectRow writes this, so closing without a selection returns whatever it already held.
    ''' </summary>
    Dim stcChannel As Globals.VHFChannel
    ''' <summary>
    ''' Kept so that a reload after a download applies the same Vara or packet filter.
    ''' </summary>
    Dim blnVaraChannels As Boolean
    Private Sub PacketSELSALORChannelSelector_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        mnuUpdateTable.Enabled = objSELSALORInterop.HaveInternetConnection("Update packet channels", False)
        If fntLists IsNot Nothing Then
            grdChannels.DefaultCellStyle.Font = fntLists
            grdChannels.ColumnHeadersDefaultCellStyle.Font = fntLists
        End If
        grdChannels.DefaultCellStyle.ForeColor = clrForeColorLists
        grdChannels.DefaultCellStyle.BackColor = clrBackColorLists
        grdChannels.ColumnHeadersDefaultCellStyle.ForeColor = clrForeColorLists
        grdChannels.ColumnHeadersDefaultCellStyle.BackColor = clrBackColorLists

        ' Read from the same INI key that FormClosing writes, so column sizes persist. Load runs
        ' when ShowDialog first shows the form, after ShowSelector has already filled the rows.
        Dim strColumnWidths = objINIFile.GetString("Session Form", "FM Channels column widths", "")
        RestoreColumnWidths(grdChannels, strColumnWidths)

    End Sub
    ''' <summary>
    ''' The call blocks in ShowDialog until the user selects a row or exits.
    ''' </summary>
    Public Function ShowSelector(Optional blnShowVara As Boolean = False) As Globals.VHFChannel

        '** blnShowVara is true when the function is called from Vara FM.
        blnVaraChannels = blnShowVara
        InitializeDataGrid(blnShowVara)
        If blnShowVara Then Me.Text = "Vara FM Channel Selector"
        ShowDialog()
        Return stcChannel

    End Function
    Private Sub InitializeDataGrid(blnShowVara As Boolean)

        Dim intName As Integer
        Dim stcOurLocation As New Globals.LatitudeLongitude
        Dim stcTheirLocation As New Globals.LatitudeLongitude
        Dim stcRange As New Globals.RangeBearing
        Dim intRange As Integer
        Dim strServiceCode As String

        stcOurLocation = Globals.GetOurPosition()
        If blnDistanceMiles Then
            grdChannels.Columns(5).HeaderText = "Distance (mi)"
        Else
            grdChannels.Columns(5).HeaderText = "Distance (km)"
        End If
        '** The data grid can be updated from Vara FM, in which case the caption of the third column changes.
        If blnVaraChannels Then
            grdChannels.Columns(2).HeaderText = "Channel Width"
        End If

        ' Cleared first so that a reload after a download does not duplicate rows.
        grdChannels.Rows.Clear()

        Dim strChannelTable = ""
        ' A missing file leaves the text empty, so the loop ends at once and the "No stations
        ' found" text is shown.
        If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA VHF Channels.dat") Then strChannelTable = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA VHF Channels.dat")
        Dim objReader As New IO.StringReader(strChannelTable)
        Do
            Dim strRecord = objReader.ReadLine
            ' Under Option Compare Text a blank line also equals Nothing, so the first empty line
            ' stops reading.
            If strRecord = Nothing Then Exit Do
            Dim strFields = strRecord.Split("|"c)
            ' Index 5 is read below, so lines with fewer than six fields are skipped.
            If strFields.Length < 6 Then Continue Do
            Dim strCallsign = strFields(0)
            If strCallsign = "" Then Continue Do
            Dim strGridSquare = ValidateGridSquare(strFields(1))
            If strGridSquare <> "" Then Continue Do
            Dim intGroup As Integer
            ' An optional seventh field holds a group number. Files written by
            ' GetVHFChannelRecords have six fields, so their group defaults to 1. CInt throws on a
            ' non-numeric seventh field.
            If strFields.Length >= 7 Then
                intGroup = CInt(strFields(6))
            Else
                intGroup = 1
            End If
            strServiceCode = strFields(5)
            ' An empty service code is derived from the group. Every code is then mapped, and the
            ' record is dropped if VerifyServiceCode rejects it.
            If strServiceCode = "" Then
                strServiceCode = GroupReferenceToServiceCode(intGroup)
            End If
            strServiceCode = MapServiceCode(strServiceCode)
            If VerifyServiceCode(strServiceCode) = False Then Continue Do

            stcTheirLocation = GridSquareToLatitudeLongitude(strFields(1))
            stcRange = RangeAndBearing(stcOurLocation, stcTheirLocation)

            intRange = stcRange.intRange
            ' The 300 limit is tested before any mile conversion, matching the 300 kilometer and
            ' 185 mile label texts. Conversion changes only the displayed value.
            If intRange > 300 Then Continue Do
            If blnDistanceMiles Then intRange = ConvertToMiles(stcRange.dblRange)
            intName = 0
            ' Field 4 is the mode written by GetVHFChannelRecords, and an empty field becomes 0.
            ' The Vara list keeps only 51 and 52, and the packet list keeps everything else, so
            ' the two never overlap.
            If strFields(4) <> "" Then intName = Convert.ToInt32(strFields(4))
            If blnVaraChannels Then
                If intName <> 51 And intName <> 52 Then Continue Do
            ElseIf intName = 51 Or intName = 52 Then
                Continue Do
            End If
            Dim strChannelWidth = strFields(3)
            ' For Vara, the baud in field 3 is shown as a width: "1200" becomes Narrow and
            ' anything else Wide. SelectRow later copies this word into Baud.
            If blnShowVara Then
                If strChannelWidth = "1200" Then
                    strChannelWidth = "Narrow"
                Else
                    strChannelWidth = "Wide"
                End If
            End If
            Dim dgvRow As DataGridViewRow = New DataGridViewRow
            dgvRow.CreateCells(grdChannels)
            dgvRow.Tag = strFields(2)
            dgvRow.Cells(0).Value = strFields(0)
            ' For example, 145050000 / 1,000,000 = 145.05, formatted as "145.050". SelectRow
            ' multiplies this by 1000, giving 145050 kHz.
            dgvRow.Cells(1).Value = Format(ConvertStringToDouble(strFields(2), "PacketP2P 2") / 1000000.0, "0.000###")
            dgvRow.Cells(2).Value = strChannelWidth
            dgvRow.Cells(3).Value = strFields(1)
            dgvRow.Cells(4).Value = strServiceCode
            ' Zero padding, for example 42 to "042", makes the text of distances and bearings sort
            ' in numeric order.
            dgvRow.Cells(5).Value = Format(intRange, "000")
            dgvRow.Cells(6).Value = Format(stcRange.intBearing, "000")
            grdChannels.Rows.Add(dgvRow)
        Loop
        If grdChannels.Rows.Count > 0 Then
            If blnDistanceMiles Then
                lblDescription.Text = "Stations found within 185 miles of your grid square."
            Else
                lblDescription.Text = "Stations found within 300 kilometers of your grid square."
            End If
            grdChannels.Sort(Range, System.ComponentModel.ListSortDirection.Ascending)
            Return
        End If
        If blnDistanceMiles Then
            lblDescription.Text = "No stations found within 185 miles of your grid square."
            Return
        End If
        lblDescription.Text = "No stations found within 300 kilometers of your grid square."

    End Sub
    Private Sub grdChannels_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles grdChannels.CellMouseDoubleClick

        ' Uses the current selection rather than the clicked cell. The form stays open if nothing
        ' is selected or a value fails to convert.
        If Not SelectRow() Then Exit Sub
        Me.Close()

    End Sub
    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click

        Me.Close()

    End Sub
    Private Sub mnuSelect_Click(sender As Object, e As EventArgs) Handles mnuSelect.Click

        If Not SelectRow() Then Exit Sub
        Me.Close()

    End Sub
    ''' <summary>
    ''' Any null cell or failed conversion is caught and returns False, which keeps the form open.
    ''' Range and Bearing are parsed back from the padded text, so "042" gives 42.
    ''' </summary>
    Private Function SelectRow() As Boolean

        If grdChannels.SelectedRows.Count < 1 Then Return False

        Try
            stcChannel.Callsign = grdChannels.SelectedRows(0).Cells(0).Value.ToString
            stcChannel.Frequency = CInt(ConvertObjToDouble(grdChannels.SelectedRows(0).Cells(1).Value) * 1000)   '** stcChannel.Frequency is in kHz.
            stcChannel.Baud = grdChannels.SelectedRows(0).Cells(2).Value.ToString
            stcChannel.GridSquare = grdChannels.SelectedRows(0).Cells(3).Value.ToString
            stcChannel.Range = CInt(grdChannels.SelectedRows(0).Cells(5).Value)
            stcChannel.Bearing = CInt(grdChannels.SelectedRows(0).Cells(6).Value)
        Catch
            Return False
        End Try
        Return True

    End Function
    Private Sub grdChannels_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdChannels.CellContentClick

    End Sub
    Private Sub mnuUpdateTable_Click(sender As Object, e As EventArgs) Handles mnuUpdateTable.Click
        GetVHFChannelRecords()
        ' GetVHFChannelRecords sets this text only after it receives a list. After a failed
        ' download, the label still shows the downloading text and the old rows stay.
        If lblDescription.Text.Contains("New download complete") Then
            InitializeDataGrid(blnVaraChannels)
        End If
    End Sub
    ''' <summary>
    ''' Queues an INQUIRY message whose body is the channel report query with the key, service
    ''' codes, VHF frequency range and VHF modes. The message expires after 21 days.
    ''' </summary>
    Private Sub mnuUpdateTableViaRadio_Click(sender As Object, e As EventArgs) Handles mnuUpdateTableViaRadio.Click
        Dim strCallsign As String
        strCallsign = GetBaseCallsign(strMyCallsign)

        '** Example: /gateway/channel/report?format=json&key=
        Dim strRequest = "/gateway/channel/report?format=json&key=" & strWebServiceKey & "&ServiceCodes=" & CleanServiceCodes(strServiceCodes, True) & "&FrequencyMinimum=" & TortatraInterop.Enumerations.intFrequencyMinVHF.ToString & "&FrequencyMaximum=" & TortatraInterop.Enumerations.intFrequencyMaxVHF.ToString & "&Modes=" & TortatraInterop.Enumerations.strModesVHF

        '** And here is the message that needs to be transmitted to Tortatra via the radio link.
        Dim objMessage = New Message
        objMessage.AddAddress("INQUIRY", False)
        objMessage.MessageDate = Date.UtcNow
        With objMessage
            .ExpirationDate = Date.UtcNow.AddDays(21)
            .Subject = "CMSWEBSVC"
            .Sender = strMyCallsign
            .ReplyTo = strMyCallsign
            .Source = strMyCallsign
            .Body = strRequest
        End With
        objExpressDatabase.SaveMessage(objMessage, "Outbox", True, False)
        strChannelRequestVHF = objMessage.MessageId
        ' The message ID is kept in memory and also in the INI file, under the section returned by
        ' CallsignAndQualifier.
        objINIFile.WriteString(CallsignAndQualifier(), "Channel Request VHF", objMessage.MessageId)
        ' Marked send-pending and passed to CheckImmediateServerSend so it leaves in the normal
        ' send cycle.
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)
        objMain.MessageSent()
        CheckImmediateServerSend(False)
        MsgBox("A request to update VHF channels has been posted in the Outbox.")
    End Sub
    ''' <summary>
    ''' Each record becomes one CRLF-terminated line of six pipe-separated fields in the order
    ''' InitializeDataGrid reads them: callsign, grid square, frequency, baud, mode and service
    ''' code.
    ''' </summary>
    Public Sub GetVHFChannelRecords()

        lblDescription.Text = "Downloading channel records from the Tortatra database..."
        lblDescription.Refresh()
        Dim lstGateways As List(Of GatewayChannelReportRecord) = GetChannelsList(TortatraInterop.Enumerations.intFrequencyMinVHF, TortatraInterop.Enumerations.intFrequencyMaxVHF, strServiceCodes, TortatraInterop.Enumerations.strModesVHF)
        grdChannels.Focus()
        ' On a failed query the method returns before clearing the grid or touching the file.
        If lstGateways Is Nothing Then
            MsgBox("Unable to download channel information from Tortatra server.", MsgBoxStyle.Exclamation)
            Return
        End If
        ' The grid stays empty until the caller reloads it from the file.
        grdChannels.Rows.Clear()
        grdChannels.Refresh()
        Dim strChannels As New Text.StringBuilder
        For Each objGateway In lstGateways
            strChannels.Append(objGateway.Callsign & "|")
            strChannels.Append(objGateway.Gridsquare & "|")
            strChannels.Append(objGateway.Frequency & "|")
            strChannels.Append(objSELSALORInterop.ModeToBaud(objGateway.Mode) & "|")
            strChannels.Append(objGateway.Mode.ToString() & "|")
            strChannels.Append(objGateway.ServiceCode & vbCrLf)
        Next
        Try
            ' False overwrites the existing file. A write failure is reported, yet the label still
            ' reads "New download complete.", so the caller reloads from whatever file remains.
            My.Computer.FileSystem.WriteAllText(strDataDirectory & "SOLRITRA VHF Channels.dat", strChannels.ToString, False)
        Catch
            MsgBox("Unable to create SOLRITRA VHF Channels.dat: " & Err.Description)
        End Try
        lblDescription.Text = "New download complete."

    End Sub
    Dim intSOLRITRATotal As Integer = 0
    Dim intSOLRITRANorthAmerica As Integer = 0
    Dim intRMSUSA As Integer = 0
    Dim intRMSSHARES As Integer = 0
    ''' <summary>
    ''' Counts distinct callsigns, not records: records A, A, B give a total of 2. US, Canadian and
    ''' Mexican callsigns count as North American, and US ones are also counted alone. Other
    ''' callsigns that pass the SHARES check add to intRMSSHARES.
    ''' </summary>
    Private Function CountSOLRITRA(lstGateways As List(Of GatewayChannelReportRecord)) As Integer

        Dim colCallsigns As New Dictionary(Of String, Integer)
        For Each objGateway In lstGateways
            If colCallsigns.ContainsKey(objGateway.Callsign) = False Then
                colCallsigns.Add(objGateway.Callsign, 1)
            Else
                colCallsigns(objGateway.Callsign) += 1
            End If
        Next
        intSOLRITRATotal = 0
        intSOLRITRANorthAmerica = 0
        intRMSUSA = 0
        For Each objGateway In colCallsigns
            Dim strCallsign = objGateway.Key
            intSOLRITRATotal += 1
            '* North America.
            If objSELSALORInterop.IsUSHAMCallSign(strCallsign) Or objSELSALORInterop.IsCanadianCallSign(strCallsign) Or objSELSALORInterop.IsMexicanCallSign(strCallsign) Then
                intSOLRITRANorthAmerica += 1
                If objSELSALORInterop.IsUSHAMCallSign(strCallsign) Then
                    intRMSUSA += 1
                End If
                '** SHARES.
            ElseIf objSELSALORInterop.IsValidSHARESCallsign(strCallsign) Then
                intRMSSHARES += 1
            End If
        Next
        Return intSOLRITRATotal

    End Function
    Private Sub grdChannels_Sorted(sender As Object, e As EventArgs) Handles grdChannels.Sorted

    End Sub

    Private Sub PacketSELSALORChannelSelector_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' Flushed so the widths are stored for the next Load.
        objINIFile.WriteString("Session Form", "FM Channels column widths", SaveColumnWidths(grdChannels))
        objINIFile.Flush()

    End Sub

End Class

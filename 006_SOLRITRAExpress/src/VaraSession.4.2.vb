Option Compare Text

Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Threading
Imports nsoftware.IPWorks

Partial Public Class VaraSession
    Inherits System.Windows.Forms.Form
    Implements Session


    Private Sub OnTNCBytesSent(ByVal intBytes As Integer)

        If enmMsgTransferState = MsgTransferState.Sending And blnBinaryTransfer Then

            ' Progress and the status line are refreshed only when the sent count or the SNR
            ' changed, so repeated reports of the same count queue nothing.
            If intBytes <> intMsgTransmitBytes Or strLastSNR <> strDisplayedSNR Then

                ' intBytes is a running total for the current message, not an increment, so only
                ' the difference since the last call is added to the session total.
                intTotalSessionBytes += (intBytes - intMsgTransmitBytes)
                intMsgTransmitBytes = intBytes
                RaiseEvent UpdateProgress()

                Dim intBPM As Integer = 0
                Dim dblMinutes As Double = (DateTime.UtcNow - dttTransferStart).TotalMinutes
                ' Below 0.03 minutes (about 1.8 s) the rate stays 0, because dividing by a tiny
                ' elapsed time would show a huge figure. For example, 3000 bytes after 1.5 minutes
                ' gives 2000 BPM.
                If dblMinutes >= 0.03 Then ' Ramp-up time
                    intBPM = Convert.ToInt32(intMsgTransmitBytes / dblMinutes)
                End If

                ' Both counts are capped at the full sizes so the display never exceeds the total.
                ' For example, 5200 sent of 5000 shows as 5000/5000.
                Dim intInBytes As Integer = Math.Min(intMsgReceiveBytes, intFullReceiveSize)
                Dim intOutBytes As Integer = Math.Min(intBytes, intFullSendSize)

                strDisplayedSNR = strLastSNR
                queBufferStatus.Enqueue(GetBytes("In: " & intInBytes.ToString & "/" & intFullReceiveSize.ToString & _
                                "  Out: " & intOutBytes.ToString & "/" & intFullSendSize.ToString & _
                                "  BPM: " & intBPM.ToString & "  SNR: " & strLastSNR & " dB"))

            End If

        ElseIf strLastSNR <> strDisplayedSNR Then

            ' Outside a binary send, only an SNR change produces a status line, and all counters
            ' in it show zero.
            strDisplayedSNR = strLastSNR
            queBufferStatus.Enqueue(GetBytes("In: 0/0  Out: 0/0  BPM: 0  SNR: " & strLastSNR & " dB"))

        End If

    End Sub

    Private Sub OnTNCBytesReceived(ByVal intBytes As Integer)

        If enmMsgTransferState = MsgTransferState.Receiving And blnBinaryTransfer Then

            ' Unlike the send side, intBytes here is the size of one chunk, so it is added
            ' straight to the running totals.
            intMsgReceiveBytes += intBytes
            intTotalSessionBytes += intBytes

            ' Bytes that arrived before the message began are subtracted for the In count, which
            ' is capped at the full receive size. The rate below still uses the total that
            ' includes those earlier bytes.
            Dim intReceived As Integer = Math.Min(intMsgReceiveBytes - intMsgReceiveBytesStart, intFullReceiveSize)
            RaiseEvent UpdateProgress()

            Dim intBPM As Integer = 0
            Dim dblMinutes As Double = (DateTime.UtcNow - dttTransferStart).TotalMinutes
            If dblMinutes >= 0.03 Then ' Ramp-up time
                intBPM = Convert.ToInt32(intMsgReceiveBytes / dblMinutes)
            End If

            strDisplayedSNR = strLastSNR
            Dim intSent As Integer = Math.Min(0, intFullSendSize)
            queBufferStatus.Enqueue(GetBytes("In: " & intReceived.ToString & "/" & intFullReceiveSize.ToString & _
                        "  Out: " & intSent.ToString & "/" & intFullSendSize.ToString & _
                        "  BPM: " & intBPM.ToString & "  SNR: " & strLastSNR & " dB"))

        ElseIf strLastSNR <> strDisplayedSNR Then

            strDisplayedSNR = strLastSNR
            queBufferStatus.Enqueue(GetBytes("In: 0/0  Out: 0/0  BPM: 0  SNR: " & strLastSNR & " dB"))

        End If

    End Sub

    Private Sub AddStationToP2PFile()

        ' PEER-TO-PEER MODE ONLY
        ' Vara ignores the call frequency, using instead what's set for the session.  If we want
        ' to connect to a peer at more than one frequency, we must start a session on each
        ' frequency, setting up an individual session.  We'll eventually want to remember the
        ' stations we've connected to and what frequencies we used.  Keep a VaraHF peer-to-peer
        ' station file that, when complete, will store this information.  Later, if we get many
        ' station heard reports from another session, we can also add those to the P2P file.
        ' And when the user chooses a call sign to connect to, we can compute what frequencies
        ' to provide to Vara based on the user's choice of mode (worst/best/last quality) and
        ' arrange for Vara to scan that list of frequencies.

        ' File format: Callsign|Frequency[CR][LF]

        If blnPeerToPeer Then

            Try

                Dim strCallsign As String = txtRemoteCallsign.Text.Trim.ToUpper()
                If Not IsValidCallsign(strCallsign) Then Exit Sub

                If IsNumeric(txtCenterFrequency.Text) Then

                    Dim dblCenterFrequency As Double = ConvertStringToDouble(txtCenterFrequency.Text, "VaraHF 1")
                    ' Center frequencies below 1800 kHz are not recorded.
                    If dblCenterFrequency < 1800D Then Exit Sub

                    Dim strPeerStations As String
                    If My.Computer.FileSystem.FileExists(strDataDirectory & "Vara Peer Stations.dat") Then
                        strPeerStations = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Vara Peer Stations.dat")
                    Else
                        strPeerStations = ""
                    End If

                    ' Duplicates are found by exact text, so the callsign is upper-cased and the
                    ' frequency is always formatted with three decimals. For example, 14101.5 is
                    ' stored as 14101.500, followed by CRLF.
                    Dim strEntry As String = strCallsign & "|" & ConvertDoubleToString(dblCenterFrequency, "0.000") & vbCrLf

                    ' See if this entry is already here
                    If strPeerStations.IndexOf(strEntry) <> -1 Then Exit Sub

                    strPeerStations &= strEntry

                    Try
                        ' The whole file is rewritten with the new entry at the end, rather than
                        ' opened for appending.
                        My.Computer.FileSystem.WriteAllText(strDataDirectory & "Vara Peer Stations.dat", strPeerStations, False)
                    Catch
                        Exceptions("[VaraSession.AddStationToP2PFile] Exception writing to stations file: " & Err.Description, True)
                        MessageBox.Show("Error writing to " & strDataDirectory & "Vara Peer Stations.dat" & " -- " & Err.Description)
                    End Try

                End If

            Catch ex As Exception

                Exceptions("[VaraSession.AddStationToP2PFile] " & Err.Description, True)
                MessageBox.Show("Error adding station to P2P file: " & Err.Description)

            End Try


        End If

    End Sub

    Private Sub Log(ByVal strEntry As String)

        If Me Is Nothing Then Exit Sub ' Ensure that form actually exists.

        Try
            If strEntry IsNot Nothing Then

                ' Nothing is written once the form is closing, and any error while logging is
                ' swallowed.
                If Not blnFormClosing Then

                    ' Bare CR line ends become CRLF so the multi-line TextBox shows separate
                    ' lines.
                    txtVaraSession.AppendText(strEntry.Replace(vbCr, vbCrLf))
                    ' The events log prefix names the session type: P2P, radio-only, or SELSALOR.
                    If blnPeerToPeer Then
                        EventsLog("Vara HF P2P " & strEntry, True)
                    ElseIf blnRadioOnlySession Then
                        EventsLog("Vara HF Radio-only " & strEntry, True)
                    Else
                        EventsLog("Vara HF SELSALOR " & strEntry, True)
                    End If
                End If

            End If

        Catch
        End Try

    End Sub

    Private Sub mnuAbort_Click(sender As Object, e As EventArgs) Handles mnuAbort.Click

        If Me Is Nothing Then Exit Sub ' Ensure that form actually exists.
        If blnFormClosing Then Exit Sub

        ' Abort is disabled after use so ABORT is not sent again from this menu.
        mnuAbort.Enabled = False

        TNCCommandToSend("ABORT")
        blnInbound = True
        If objCurrentAutoPollSession IsNot Nothing Then
            DisconnectAutoPoll(-1)
        End If
        ReportSNR()

        StopAutoConnect()

    End Sub

    Private Sub mnuCenterFrequency_Click(sender As Object, e As EventArgs) Handles mnuCenterFrequency.Click

        If Me Is Nothing Then Exit Sub ' Ensure that form actually exists.
        If txtCenterFrequency Is Nothing Then Exit Sub
        If blnFormClosing Then Exit Sub

        txtCenterFrequency.Focus()

    End Sub

    Private Sub mnuChannelSelection_Click(sender As Object, e As EventArgs) Handles mnuChannelSelection.Click

        ' Display a channel selector

        If Me Is Nothing Then Exit Sub ' Ensure that form actually exists.
        If blnFormClosing Then Exit Sub

        If Not blnPeerToPeer Then
            Dim objForm As New HFChannelSelector
            Dim stcChannel As HFChannel = objForm.ShowSelector(intVara2300, intVara2300, objRadio)
            SetChannel(stcChannel)
        Else
            Dim objForm As New P2PChannelSelector
            objForm.ShowDialog()
        End If

        If blnRecomputeFavoritePaths Then RecomputeFavoritesPaths()

    End Sub

    Private Sub SetChannel(ByVal stcChannel As HFChannel, Optional ByVal blnLog As Boolean = True)

        ' User selected a channel (callsign/frequency) from the channels list.

        Dim Step_ As String
        Step_ = "Starting"

        If Me Is Nothing Then Exit Sub ' Ensure that form actually exists.
        If stcChannel Is Nothing Then Exit Sub
        If blnFormClosing Then Exit Sub

        Try

            If stcChannel Is Nothing OrElse
            stcChannel.Mode Is Nothing OrElse
            stcChannel.Mode = "" Then Exit Sub

            Step_ = "SetChannel bandwidth"

            ' Vara sessions won't need a bandwidth-dependent center frequency.

            If stcChannel.Mode = "V500" Or stcChannel.Mode = "500" Then
                SetBandwidth(500) ' So that we use the right window of the waterfall and ALE will work
            ElseIf stcChannel.Mode = "V2750" Or stcChannel.Mode = "2750" Then
                SetBandwidth(2750)
            Else
                SetBandwidth(2300)
            End If

            Step_ = "Set remembered channel"
            If Me Is Nothing OrElse blnFormClosing Then Exit Sub ' Ensure that form actually exists.

            If txtRemoteCallsign Is Nothing Then Exit Sub
            If txtCenterFrequency Is Nothing Then Exit Sub
            If txtDialFrequency Is Nothing Then Exit Sub
            If txtBandwidth Is Nothing Then Exit Sub

            ' Callsign and frequency are copied only for channels above 1.8 MHz, and only when
            ' remembering frequencies is enabled.
            If stcChannel IsNot Nothing AndAlso
            stcChannel.Callsign IsNot Nothing AndAlso
            stcChannel.Frequency > 1800000 And blnRememberFrequency Then

                ' An error filling the frequency boxes is ignored. The tuning step below then goes
                ' by whatever text the boxes already hold.
                Try
                    Step_ = "Set remembered callsign"
                    txtRemoteCallsign.Text = stcChannel.Callsign

                    Step_ = "Set remembered frequency"
                    ' The channel frequency is in Hz. The center shows in kHz and the dial sits
                    ' 1.5 kHz below it, so 14101500 Hz gives center 14101.500 and dial 14100.000.
                    txtCenterFrequency.Text = Format(ConvertIntToDouble(stcChannel.Frequency) / 1000, "0.000")
                    txtDialFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "VaraHF 2") - 1.5, "0.000")
                Catch
                End Try

                Step_ = "Check remembered mode"
                If stcChannel.Mode IsNot Nothing AndAlso
                stcChannel.Mode <> "" AndAlso
                stcChannel.Mode.StartsWith("V") Then

                    Step_ = "Set remembered bandwidth"

                    ' The digits after the V are kept uncapped in intVaraChannelBandwidth, but the
                    ' value sent is capped at intVaraBandwidth. With a 2300 limit, V2750 sends
                    ' 2300. A remainder that isn't numeric throws into the outer handler.
                    intVaraChannelBandwidth = Convert.ToInt32(stcChannel.Mode.Substring(1))
                    Dim intBandwidth = intVaraChannelBandwidth
                    If intBandwidth > intVaraBandwidth Then intBandwidth = intVaraBandwidth
                    txtBandwidth.Text = intBandwidth.ToString
                    SetBandwidth(intBandwidth)
                Else
                    txtBandwidth.Text = ""
                End If

                Step_ = "Set remembered bearing and range"
                ' Lookup failures are logged and swallowed here so the radio is still tuned below.
                Try
                    txtBearing.Text = LookupChannelBearing(stcChannel.Callsign)
                    txtDistance.Text = LookupChannelDistance(stcChannel.Callsign)
                Catch ex As Exception
                    Exceptions("VaraSession.SetChannel Exception setting Bearing & Range: " & Err.Description, True)
                End Try

                Step_ = "Set remembered path quality"

                Try
                    SetPathQuality(stcChannel.PathQuality)
                Catch ex As Exception
                    Exceptions("VaraSession.SetChannel Exception setting path quality: " & Err.Description, True)
                End Try

            End If

            Step_ = "Set remembered frequency 2"
            ' Set the radio's frequency to the clicked-upon channel

            If objRadio IsNot Nothing And objRadio IsNot Nothing Then

                ' The protocol and radio are retuned only when the center text converts to a
                ' positive value.
                If KHzToHz(txtCenterFrequency.Text) > 0 Then
                    If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                    objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text.Trim), "", blnLog)
                End If

                objRadio.USBMod = True ' 1/17/16 Was False which somehow broke VaraHF.DoStart because of text. 

            End If

        Catch ex As Exception

            If Me Is Nothing OrElse blnFormClosing Then Exit Sub ' Ensure that form actually exists.
            Exceptions("Exception in Vara.SetChannel (" & Step_ & "): " & Err.Description, True)
            MessageBox.Show("Error selecting channel.  Please close and reopen the session.", "Set channel error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

    Private Sub SetPathQuality(intQuality As Integer)

        Try

            ' A negative quality means none is known, so the box is blanked and reset to black on
            ' white.
            If intQuality >= 0 Then

                txtQuality.Text = FormatPathQuality(intQuality)
                txtQuality.ForeColor = SelectQualityForegroundColor(intQuality)
                txtQuality.BackColor = SelectQualityBackgroundColor(intQuality)

            Else

                txtQuality.Text = ""
                txtQuality.ForeColor = Color.Black
                txtQuality.BackColor = Color.White

            End If

        Catch ex As Exception
            Exceptions("VaraSession.SetPathQuality exception: " & Err.Description, True)
        End Try

    End Sub

    Private Sub SetBandwidth(intNewBW As Integer, Optional blnForce As Boolean = False)

        Try

            ' Requests above intVaraBandwidth are capped to it.
            If intNewBW > intVaraBandwidth Then intNewBW = intVaraBandwidth

            ' The BW command is sent only when the bandwidth changes, unless blnForce is set.
            ' intCurrentBW is updated after the send, so a send that throws leaves it unchanged
            ' and the next call tries again.
            If intNewBW <> intCurrentBW Or blnForce Then
                TNCCommandToSend("BW" & intNewBW.ToString)
                intCurrentBW = intNewBW
            End If

        Catch ex As Exception
            Exceptions("Exception in VaraSession.SetBandwidth: " & Err.Description, True)
        End Try

    End Sub

    Private Sub mnuDial_Click(sender As Object, e As EventArgs) Handles mnuDial.Click

        If Me Is Nothing Then Exit Sub ' Ensure that form actually exists.
        If blnFormClosing Then Exit Sub

        txtCenterFrequency.Focus()

    End Sub

    Private Sub mnuDSPSpeedTest_Click(sender As Object, e As EventArgs)


    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click

        Close()

    End Sub

    Private Sub mnuRadioSetup_Click(sender As Object, e As EventArgs) Handles mnuRadioSetup.Click

        ' Set the radio for the session

        If Me Is Nothing Then Exit Sub ' Ensure that form actually exists.
        If blnFormClosing Then Exit Sub

        If objRadio Is Nothing Then
            ' A radio object is created on demand so Edit can run before one exists.
            objRadio = New Radio("", 1500)
        End If

        ' When Edit returns True, the session is restarted and the frequency below is not resent.
        If objRadio.Edit("") Then
            RestartSession(True)
            Exit Sub
        End If

        Dim strFrequency As String = txtCenterFrequency.Text

        ' Send the frequency to the radio
        Dim intHz As Integer = KHzToHz(strFrequency)
        ' From 1.8 MHz up to 450 MHz, the radio is tuned with the dial 1.5 kHz below center, so
        ' 7101.500 kHz gives dial 7100.000. At 450 MHz and above, nothing is changed.
        If intHz < 1800000 Then ' That's way too low
            txtDialFrequency.Clear()
            objRadio.USBMod = True ' 1/17/16 Was False which somehow broke VaraHF.DoStart because of text. 
        ElseIf intHz >= 1800000 And intHz < 450000000 Then ' 70cm ham band
            txtDialFrequency.Text = Format(KHzToHz(strFrequency) / 1000 - 1.5, "0.000")
            If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
            If objRadio IsNot Nothing Then
                objRadio.SetFrequency(KHzToHz(strFrequency), "", True)
                objRadio.USBMod = True
            End If
        End If

    End Sub

    Private Sub mnuShowTNC_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub mnuStart_Click(sender As Object, e As EventArgs) Handles mnuStart.Click

        DoStart()

    End Sub

    Private Sub DoStart()


        If Me Is Nothing Then Exit Sub ' Ensure that form actually exists.
        If blnFormClosing Then Exit Sub

        If objB2Protocol Is Nothing Then
            Exceptions("VaraSession.DoStart objB2Protocol is nothing", True)
            MessageBox.Show("Connection to B2 module isn't set up.  Please restart session.", "B2 error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Dim Step_ As String = "Starting"

        Try
            Step_ = "Write Last Session to .ini file"
            ' The session time is written before any validation, so it is recorded even if the
            ' call is cancelled below.
            objINIFile.WriteString("Vara", "Last Session", FormatNetTime)

            ' Resetting the skip state makes StopConnection send ABORT instead of only ending a
            ' scan.
            enmChannelSkipState = ChannelSkipState.Idle
            lblChannelScan.Text = ""

            Step_ = "Check callsigns"

            If Not IsValidCallsign(txtRemoteCallsign.Text) Then
                MsgBox("A valid callsign must be specified for the station you're calling.", MsgBoxStyle.Information)
                txtRemoteCallsign.Focus()
                Exit Sub
            End If

            If blnRememberFrequency Then

                Step_ = "Set remembered frequency"
                If Not IsNumeric(txtDialFrequency.Text.Trim) Then
                    MsgBox("Invalid frequency.  Enter center frequency in KHz", vbInformation, "Invalid frequency")
                    Exit Sub
                End If

                ' Confirm U.S. legal frequency
                Step_ = "U.S. check legal frequency"

                If IsUSham(strMyCallsign) Then

                    Dim dblDialFrequency As Double = ConvertStringToDouble(txtCenterFrequency.Text.Trim, "VaraHF 3")
                    ' For example, a current bandwidth of 2300 Hz is checked as 2320 Hz.
                    Dim intBandwidth As Integer = intCurrentBW + 20 ' Need 10 Hz on each side of center frequency to meet 47CFR 97.307(f)(3)
                    Dim strErrorResponse As String = CheckLegalUSFrequency(dblDialFrequency, intBandwidth, blnPeerToPeer)

                    ' An empty response means the frequency passed. Otherwise the user may still
                    ' go ahead by answering Yes.
                    If strErrorResponse <> "" Then
                        If MessageBox.Show(strErrorResponse, "Invalid frequency", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <>
                        DialogResult.Yes Then
                            Log("*** Connection cancelled" & vbCr)
                            Exit Sub
                        End If
                    End If

                End If

            End If

            ' Stop ALE scanning if present radio is an Icom and ALE is in use

            If objRadio IsNot Nothing AndAlso
            objAutoConnect Is Nothing Then ' Not in an autoconnect session

                Step_ = "Stop ALE"
                ' The radio is retuned to the center frequency only when EnableALEscanning returns
                ' True. The 500 ms pause blocks the UI thread.
                If objRadio.EnableALEscanning(False) Then
                    objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True)
                    Thread.Sleep(500)
                End If

            End If

            Step_ = "Check for busy channel"
            ' The busy-channel prompt is skipped during an autoconnect session, so those calls are
            ' never held up by this dialog.
            If lblBusy.Text.IndexOf("Busy") > -1 And objAutoConnect Is Nothing Then
                Dim objDialog As New BusyChannel
                If (objDialog.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel) Then
                    Log("*** Connection cancelled." & vbCr)
                    Exit Sub
                End If
            End If

            Step_ = "EnableStart"
            EnableStart(False)
            Step_ = "Clear status queues"
            ' Leftover data, status and buffer lines from an earlier connection are discarded
            ' before the new call starts.
            queTNCData.Clear()
            queTNCStatus.Clear()
            queBufferStatus.Clear()
            lblProgress.Text = "In: 0/0  Out: 0/0  BPM: 0/0"

            blnEncryptedConnection = False
            blnReportedEncryptedConnection = False

            Step_ = "ResetSession"
            objB2Protocol.ResetSession()
            Step_ = "Protocol set frequency"
            objB2Protocol.SetFrequency(txtCenterFrequency.Text.Trim)

            ' Set up status variables related to the connection

            Step_ = "Get callsign and frequency"
            strCallingCallsign = txtRemoteCallsign.Text.Trim
            intCallingFrequency = KHzToHz(txtCenterFrequency.Text.Trim)

            strConnectionBandwidth = ""
            ' The SNR totals restart at zero so that they cover this connection only.
            intNumSNR = 0
            dblSNRtotal = 0
            strLastSNR = ""
            strDisplayedSNR = ""
            blnDoingSNRskip = False

            Step_ = "SetAutoConnectSession"
            If objAutoConnect IsNot Nothing Or objCurrentAutoPollSession IsNot Nothing Then
                objB2Protocol.SetAutoConnectSession(True)
            Else
                objB2Protocol.SetAutoConnectSession(False)
            End If

            intTotalBytesForSession = 0

            Step_ = "Set P2P or conventional"
            If blnPeerToPeer Then
                objB2Protocol.SetCurrentDownloadServer("Peer-to-peer:" & txtRemoteCallsign.Text.Trim)
                TNCCommandToSend("P2P SESSION")
            Else
                objB2Protocol.SetCurrentDownloadServer("SOLRITRA:" & txtRemoteCallsign.Text.Trim)
                TNCCommandToSend("TORTATRA SESSION")
            End If

            Step_ = "Set busy color"
            Try
                If Me Is Nothing Or lblBusy Is Nothing Or txtRemoteCallsign Is Nothing Then Exit Sub ' Ensure that form actually exists.
                If blnFormClosing Then Exit Sub

                lblBusy.ForeColor = clrCalling
                lblBusy.BackColor = clrBackCalling
                lblBusy.Text = "Calling " & txtRemoteCallsign.Text.Trim

            Catch ex As Exception

                If Me Is Nothing OrElse blnFormClosing Then Exit Sub ' Ensure that form actually exists.

                Exceptions("VaraSession.DoStart setting busy color exception: " & Err.Description, True)
                MessageBox.Show("A problem occurred starting connection.  Please restart the session.", "Problem starting connection",
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try

            ' Tell Vara to start calling
            Step_ = "Tell Vara to start calling"
            Log("*** Calling " & txtRemoteCallsign.Text.Trim & vbCr)
            blnConnecting = True
            blnInbound = False
            ' Date.MaxValue means no disconnect is scheduled. OnB2Disconnect sets a real time once
            ' a disconnect is requested while connected.
            dttDisconnect = Date.MaxValue
            If objAutoConnect IsNot Nothing Then
                objAutoConnect.blnConnected = False
            End If
            OnNewLinkStatus("CONNECTING")

            Step_ = "Send Connect command to Vara"

            ' A radio-only call that is not peer-to-peer uses the base callsign with a -T suffix.
            ' All other calls use the full callsign.
            If blnRadioOnlySession And Not blnPeerToPeer Then
                TNCCommandToSend("CONNECT " & GetBaseCallsign(strMyCallsign) & "-T " & txtRemoteCallsign.Text.Trim)
            Else
                TNCCommandToSend("CONNECT " & strMyCallsign & " " & txtRemoteCallsign.Text.Trim)
            End If

            ' Add the dialed station to the peer-to-peer file.
            Step_ = "AddStationToP2PFile"
            ' This runs only after the connect command was sent, and it returns at once unless the
            ' session is peer-to-peer.
            AddStationToP2PFile()

        Catch ex As Exception
            If Me Is Nothing OrElse blnFormClosing Then Exit Sub ' Ensure that form actually exists.
            Exceptions("Exception in Vara.DoStart 2 (" & Step_ & "): " & Err.Description, True)
            MessageBox.Show("Error starting connection.  Please close and reopen the session.", "Error starting connection",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub mnuStop_Click(sender As Object, e As EventArgs) Handles mnuStop.Click

        StopConnection()

    End Sub

    Private Sub StopConnection()

        ' Send Abort to TNC to cause link to drop

        If Me Is Nothing Then Exit Sub ' Ensure that form actually exists.
        If blnFormClosing Then Exit Sub

        mnuStop.Enabled = False

        If objCurrentAutoPollSession IsNot Nothing Then
            DisconnectAutoPoll(-1)
        End If

        StopAutoConnect()

        ' While channel skipping is active, no ABORT is sent. The scan is ended here and Start is
        ' enabled again.
        If enmChannelSkipState <> ChannelSkipState.Idle Then

            enmChannelSkipState = ChannelSkipState.Idle
            EnableStart(True)
            lblChannelScan.Text = ""

        Else
            TNCCommandToSend("ABORT")
        End If

    End Sub

    Private Sub mnuTNCSetup_Click(sender As Object, e As EventArgs) Handles mnuTNCSetup.Click

        ' Display the dialog box

        If Me Is Nothing Then Exit Sub ' Ensure that form actually exists.
        If blnFormClosing Then Exit Sub

        Dim objSetup As New VaraSetup
        If objSetup.ShowDialog = DialogResult.OK Then
            RestartSession(True)
        End If

    End Sub

    Private Sub mnuTransmitLevelTest_Click(sender As Object, e As EventArgs)


    End Sub

    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort

        ' Current B2 session cancelled
        dttActivity = Now

        TNCCommandToSend("ABORT") ' May need to do additional stuff to get TNC to stop current transfer
    End Sub


    Private Sub OnB2DataToSend(bytData() As Byte) Handles objB2Protocol.B2DataToSend

        ' Send the bytes to the radio

        If objIPPortData IsNot Nothing AndAlso objIPPortData.Connected Then

            Try
                intTotalBytesForSession += bytData.Count
                intBytesQueued += bytData.Length
                objIPPortData.DataToSendB = bytData
                ' Echo is off while B2 reports a binary transfer, so binary data is not written
                ' into the session text.
                If Not blnSuppressEcho Then
                    Log("   " & GetString(bytData, 0, -1))
                End If
            Catch
                Exceptions("VaraSession.OnB2DataToSend exception: " & Err.Description, True)
            End Try

            dttActivity = Now

        End If

    End Sub

    Private Sub B2TextInput(strText As String) Handles objB2Protocol.B2TextInput

        ' Text from B2 is fed back into the protocol as received bytes.
        Dim bytBuffer() As Byte = GetBytes(strText)
        objB2Protocol.B2DataReceived(bytBuffer)
        dttActivity = Now

    End Sub

    Private Sub OnB2Disconnect(Optional Delay As Integer = 0, Optional Break As Boolean = False, Optional blnHardDisconnect As Boolean = False) Handles objB2Protocol.B2Disconnect

        If Me Is Nothing OrElse blnFormClosing Then Exit Sub ' Ensure that form actually exists.

        If blnConnected Then
            If Break Then
                EventsLog("*** Forced disconnect. B2 requested disconnect with break", True)
                ' With Break, the TNC is told to disconnect at once, in addition to the scheduled
                ' disconnect time.
                TNCCommandToSend("DISCONNECT")
            End If
            ' The delay is capped at 8 s. A disconnect time is scheduled only while connected;
            ' otherwise the call only resets progress and requests a refresh.
            If Delay > 8 Then Delay = 8
            dttDisconnect = Now.AddSeconds(Delay)
        End If

        pbTransfer.Value = 0

        blnRefreshRequest = True

    End Sub

    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
    End Sub


    Private Sub OnB2Log(strText As String) Handles objB2Protocol.B2Log

        ' Log text coming from B2 to the session
        Log(strText)

    End Sub

    ''' <summary>
    ''' B2 raises this around binary transfers, and OnB2DataToSend reads the flag to suppress the
    ''' echo.
    ''' </summary>
    Private Sub OnB2SendingBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary

        blnSuppressEcho = blnValue

    End Sub

    ' Here to receive bytes from the radio

    Private Sub OnDataIn(s As Object, e As IpportDataInEventArgs) Handles objIPPortData.OnDataIn

        If Me Is Nothing OrElse blnFormClosing Then Exit Sub ' Ensure that form actually exists.

        ' Bytes are counted for progress before the data is queued. The data itself is handled
        ' from queTNCData, not in this event.
        OnTNCBytesReceived(e.TextB.Length)
        queTNCData.Enqueue(e.TextB)

    End Sub


    Private Sub OnLinkFault(ByVal strFault As String)

        Exceptions("[VaraSession.OnLinkFault] Fault reported by Vara TNC: " & strFault, True)

    End Sub

End Class

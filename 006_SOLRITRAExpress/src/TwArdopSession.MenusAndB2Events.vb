Option Compare Text

Imports System.ComponentModel
Imports System.IO.Ports
Imports NetSpell.SpellChecker
Imports System.Text

Partial Public Class TwArdopSession
    Inherits System.Windows.Forms.Form
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    '
    ' This form incorporates both the SelsaLor Favorites ARDOP and the P2P Ardop windows
    ' in that only a single instance of either window can be open
    '

    ''' <summary>
    ''' Starts a new message transfer: it resets the progress bar, records the direction, zeroes
    ''' that direction's byte counter and stamps the start time. For example, a 5000-byte receive
    ''' sets intFullReceiveSize to 5000, intFullSendSize to 0 and the bar maximum to 5000.
    ''' </summary>
    Private Sub OnB2MsgTransfer(ByVal intSize As Integer, ByVal enmXfer As MsgTransferState) Handles objB2Protocol.B2MsgTransfer

        ' Events from the B2 layer may arrive off the UI thread, so the call re-posts itself to
        ' the form's thread and returns.
        If InvokeRequired Then
            Try
                ' Any exception from BeginInvoke is swallowed, and the method exits either way.
                BeginInvoke(New MethodInvoker(Sub() OnB2MsgTransfer(intSize, enmXfer)))

            Catch ex As Exception
            End Try
            Exit Sub
        End If

        pbTransfer.Value = 0

        ' A zero or negative size leaves the previous bar maximum in place.
        If intSize > 0 Then pbTransfer.Maximum = intSize
        enmMsgTransferState = enmXfer

        If enmXfer = MsgTransferState.Receiving Then
            intFullReceiveSize = intSize
            intFullSendSize = 0
            intMsgReceiveBytes = 0
            ' Received transfers fill the bar from right to left so the direction is visible;
            ' sends revert to the normal layout.
            pbTransfer.RightToLeft = RightToLeft.Yes
            pbTransfer.RightToLeftLayout = True
        Else
            intFullReceiveSize = 0
            intFullSendSize = intSize
            intMsgTransmitBytes = 0
            pbTransfer.RightToLeft = RightToLeft.Inherit
            pbTransfer.RightToLeftLayout = False
        End If

        ' New message transfer--Init progress bar timer
        dttTransferStart = DateTime.UtcNow

    End Sub

    ''' <summary>
    ''' Both this handler and OnB2SendingBinary handle the same B2TransferBinary event, so each
    ''' event updates both flags. Turning binary mode off also resets the progress bar.
    ''' </summary>
    Private Sub OnB2TransferBinary(ByVal blnValue As Boolean) Handles objB2Protocol.B2TransferBinary

        blnBinaryTransfer = blnValue
        If blnValue = False Then InitProgressBar()

    End Sub


    ' Called by the TNC class in the baseclass when bytes are sent to the TNC 
    Private Sub OnTNCBytesSent(ByVal intBytes As Integer)

        ' 210813
        dttP2PActivity = Now

        ' Are we sending a binary transfer?
        If enmMsgTransferState = MsgTransferState.Sending And blnBinaryTransfer = True Then
            ' Yes, if there is work to do
            If intBytes <> intMsgTransmitBytes Then
                ' Track total # of bytes transfered
                intTotalSessionBytes += (intBytes - intMsgTransmitBytes)
                ' intBytes is the cumulative count for the current message, so only the difference
                ' is added to the session total. For example, going from 500 to 800 adds 300.
                intMsgTransmitBytes = intBytes

                ' Raise progress event
                RaiseEvent UpdateProgress()

                ' Calculate current BPM
                Dim intBPM As Integer = 0
                ' Elapsed time is measured in minutes from dttTransferStart.
                Dim sngMinutes As Double = (DateTime.UtcNow - dttTransferStart).TotalMinutes
                ' The rate is withheld until about 1.8 seconds (0.03 minutes) have passed, so
                ' early samples don't show huge BPM values. For example, 1200 bytes after 2
                ' minutes gives 600 BPM.
                If (sngMinutes >= 0.03) Then
                    intBPM = CInt(intMsgTransmitBytes / sngMinutes)
                End If


                ' Update segment transfer buffer and progress bar
                Dim intSendSize As Integer = Math.Min(intMsgReceiveBytes, intFullReceiveSize)
                ' Despite their names, intSendSize carries the inbound count and intReceiveSize
                ' the outbound count, each clamped to its announced full size, so the "In" and
                ' "Out" fields come out in the right order.
                Dim intReceiveSize As Integer = Math.Min(intBytes, intFullSendSize)
                ' The progress line is queued as bytes rather than written to lblProgress here.
                queBufferStatus.Enqueue(GetBytes("In: " & intSendSize.ToString & "/" & intFullReceiveSize.ToString & _
                "  Out: " & intReceiveSize.ToString & "/" & intFullSendSize.ToString & _
                "  BPM: " & intBPM.ToString))

            End If

        End If

    End Sub

    ' Handles received ARQ data
    Private Sub OnTNCBytesReceived(ByVal intBytes As Integer)

        ' 210813
        dttP2PActivity = Now

        ' Are we receiving a binary transfer?
        If enmMsgTransferState = MsgTransferState.Receiving And blnBinaryTransfer = True Then
            ' Yes, track total # of bytes transfered
            intTotalSessionBytes += intBytes
            ' Each callback reports only new bytes, so they are summed, then clamped to the
            ' announced size. For example, with a full size of 1000, 900 plus 200 yields 1000.
            intMsgReceiveBytes += intBytes
            intMsgReceiveBytes = Math.Min(intMsgReceiveBytes, intFullReceiveSize)

            ' Raise progress event
            RaiseEvent UpdateProgress()

            ' Calculate current BPM
            Dim intBPM As Integer = 0
            Dim sngMinutes As Double = (DateTime.UtcNow - dttTransferStart).TotalMinutes
            If (sngMinutes >= 0.03) Then
                ' Same 0.03-minute threshold as the send side, using the clamped receive count.
                intBPM = CInt(intMsgReceiveBytes / sngMinutes)

            End If

            ' Update segment transfer buffer and progress bar
            Dim intSendSize As Integer = intMsgTransmitBytes
            ' The outbound count is shown unclamped here, unlike the send-side handler.
            queBufferStatus.Enqueue(GetBytes("In: " & intMsgReceiveBytes.ToString & "/" & intFullReceiveSize.ToString & _
                "  Out: " & intSendSize.ToString & "/" & intFullSendSize.ToString & _
                "  BPM: " & intBPM.ToString))

        End If

    End Sub
    ''' <summary>
    ''' Records the peer station in the peer list only in peer-to-peer mode, and only with a valid
    ''' callsign and a numeric frequency of at least 1800 kHz. Entries are lines of the form
    ''' CALLSIGN|frequency with three decimals and CRLF.
    ''' </summary>
    Private Sub AddStationToP2PFile()
        ' Method to add this station to the Ardop Peer Stations.dat file if it is not already there
        If blnFormClosing = True Then Exit Sub
        If blnPeerToPeer = False Then Exit Sub

        Dim strCallsign As String = txtRemoteCallsign.Text.Trim.ToUpper
        If IsValidCallsign(strCallsign) = False Then Exit Sub

        Try
            If IsNumeric(txtCenterFrequency.Text) = False Then Exit Sub
            ' Parsed as kHz, so the 1800 test below is in kHz.
            Dim sngFrequency As Double = ConvertStringToDouble(txtCenterFrequency.Text, "")

            ' Only save this station if it has a valid frequency. (I would guess above 1800 Kz)
            If sngFrequency < 1800 Then Exit Sub

            ' Check if this station is in the file already
            Dim strContents As String
            ' A missing file is treated as empty, so the first save creates it.
            If My.Computer.FileSystem.FileExists(strDataDirectory & "Ardop Peer Stations.dat") Then
                strContents = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Ardop Peer Stations.dat")
            Else
                strContents = ""
            End If

            ' 210917
            Dim strEntry As String = strCallsign & "|" & ConvertDoubleToString(sngFrequency, "0.000") & vbCrLf
            ' Duplicates are detected by the exact text of the whole entry, so the same callsign
            ' on a different frequency is appended as a new line.
            If (vbCrLf & strContents).IndexOf(vbCrLf & strEntry) <> -1 Then Exit Sub ' Station is already in the file
            strContents = strContents & strEntry

            ' Add station to the list

            My.Computer.FileSystem.WriteAllText(strDataDirectory & "Ardop Peer Stations.dat", strContents, False)

        Catch ex As Exception
            ' File errors are logged and never propagate to the caller.
            Exceptions("[TwArdopSession.AddStationToP2PFile] " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Writes a line to the session window, expanding bare CRs to CRLF, and copies it to the events
    ''' log with a SELSALOR or P2P prefix. A Nothing entry or a closing form is ignored, and any
    ''' exception is swallowed.
    ''' </summary>
    Private Sub Log(ByVal strEntry As String)

        If strEntry Is Nothing = True Then Exit Sub
        If blnFormClosing = True Then Exit Sub

        Try
            ' 1/1/18
            AppendBoundedP2PSessionText(txtTwArdopSession, strEntry.Replace(vbCr, vbCrLf), Not objB2Protocol Is Nothing AndAlso objB2Protocol.B2PeerToPeer)

            If blnPeerToPeer = False Then
                EventsLog("Ardop SELSALOR " & strEntry, True)
            Else
                EventsLog("Ardop P2P " & strEntry, True)
            End If
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Disables Abort so it can't be sent twice, then tells the TNC to abort.
    ''' </summary>
    Private Sub mnuAbort_Click(sender As System.Object, e As System.EventArgs) Handles mnuAbort.Click

        ' Stop the transfer in progress
        If blnFormClosing = True Then Exit Sub

        mnuAbort.Enabled = False
        TNCCommandToSend("ABORT")

        blnInbound = True ''True tells us to abort without requesting a B2 disconnect

    End Sub

    Private Sub mnuCenterFrequency_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCenterFrequency.Click

        If blnFormClosing = True Then Exit Sub
        txtCenterFrequency.Focus()

    End Sub

    ''' <summary>
    ''' In Tortatra mode the chosen channel is applied through SetChannel. In peer mode the P2P
    ''' selector's dialog is shown, but nothing from it is applied here. Favorite paths are
    ''' recomputed afterwards whenever the global flag asks for it.
    ''' </summary>
    Private Sub mnuChannelSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChannelSelection.Click

        Dim stcChannel As HFChannel

        If blnFormClosing = True Then Exit Sub

        If blnPeerToPeer = False Then
            Dim objSelector As New HFChannelSelector()

            stcChannel = objSelector.ShowSelector(40, 43, objRadio)
            SetChannel(stcChannel)
        Else
            Dim objSelector As New P2PChannelSelector()
            objSelector.ShowDialog()
            objSelector.Dispose()
        End If

        If blnRecomputeFavoritePaths = True Then RecomputeFavoritesPaths()

    End Sub
    ''' <summary>
    ''' Applies a selected channel: the Mode text is parsed as bandwidth and sent to the TNC, then
    ''' the fields are filled and the radio is tuned. A Nothing channel or an empty Mode does
    ''' nothing.
    ''' </summary>
    Private Sub SetChannel(ByVal stcChannel As HFChannel)

        If blnFormClosing = True Then Exit Sub
        If stcChannel Is Nothing Then Exit Sub

        If stcChannel.Mode <> "" Then
            ' A Mode that isn't numeric leaves intChannelBandwidth at 0, and that value is still
            ' sent.
            Int32.TryParse(stcChannel.Mode.ToString(), intChannelBandwidth)
            ' 0.805
            SendArdopBandwidthCommand(intChannelBandwidth)
            UpdateBandwidthControls()

            ' Channel frequency is in Hz. Only channels above 1.8 MHz overwrite the callsign,
            ' frequency, bearing and quality fields.
            If stcChannel.Frequency > 1800000 Then

                txtRemoteCallsign.Text = stcChannel.Callsign
                ' For example, 7102000 Hz is shown as center "7102.000" and dial "7100.500", 1.5
                ' kHz lower.
                txtCenterFrequency.Text = Format(ConvertIntToDouble(stcChannel.Frequency) / 1000.0#, "0.000")
                txtDialFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "") - 1.5, "0.000")
                txtBearing.Text = Format(stcChannel.Bearing, "000")
                txtQuality.Text = FormatPathQuality(stcChannel.PathQuality)

            End If

            ' Tunes from the center-frequency text, whether or not the fields were just
            ' overwritten, and only when it converts to a positive Hz value and a radio exists.
            If KHzToHz(txtCenterFrequency.Text) > 0 And Not objRadio Is Nothing Then
                If Not objB2Protocol Is Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                objRadio.SetFrequency((KHzToHz(txtCenterFrequency.Text)), "", True, 0)
                objRadio.USBMod = False
            End If
        End If

    End Sub
    Private Sub mnuDial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDial.Click

        ' Allow the operator to change the dial frequency

        If blnFormClosing = True Then Exit Sub
        txtCenterFrequency.Focus()

    End Sub

    ''' <summary>
    ''' mnuStart being enabled stands for "no connection active", and the speed test is only allowed
    ''' then.
    ''' </summary>
    Private Sub mnuDSPSpeedTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDSPSpeedTest.Click

        If blnFormClosing = True Then Exit Sub

        If mnuStart.Enabled = True Then
            If Not objSession Is Nothing Then
                ' 1/15/17
                objSession.TNCCommandToSend("Speedtest")
            End If
        Else
            ' If a connection is active, do not allow a speed test to be run.
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click

        ArdopLog("Exit clicked", True)
        Close()

    End Sub

    ''' <summary>
    ''' If the radio editor reports a change, the session is torn down and restarted in this order:
    ''' poll timer off, serial port closed, radio closed, then restart. Otherwise the radio is
    ''' re-tuned from the center frequency.
    ''' </summary>
    Private Sub mnuRadioSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRadioSetup.Click

        ' Perform radio operations

        Dim strDialFrequency As String

        If blnFormClosing = True Then Exit Sub

        If objRadio Is Nothing Then objRadio = New Radio("", 1500) ' tweaked to 1500Hz when setting the dial frequency

        If objRadio.Edit("") = True Then

            ' Capture radio settings
            blnRestarting = True
            tmrPoll.Enabled = False
            ArdopLog("Radio setup exited.  Restart session.", True)
            CloseSerialPort(True)
            CloseRadio()
            RestartSession(True)
        Else
            strDialFrequency = txtCenterFrequency.Text

            ' Below 1.8 MHz the dial field is cleared and nothing is tuned.
            If KHzToHz(strDialFrequency) < 1800000 Then
                txtDialFrequency.Clear()
                Exit Sub
            End If

            ' Re-tunes only between 1.8 MHz and 450 MHz. For example, "14105.000" becomes 14105000
            ' Hz, with a dial of "14103.500".
            If KHzToHz(strDialFrequency) >= 1800000 = True And KHzToHz(strDialFrequency) < 450000000 Then
                ' Reposition pit at dial frequency
                ' 4/23/18 This calculates the Dial frequency relative to the center frequency
                ' 4/23/18 This equals 1.5 since the tone center is 1500Hz if the mode is USB
                txtDialFrequency.Text = Format((KHzToHz(strDialFrequency) / 1000) - 1.5, "0.000")
                If Not objB2Protocol Is Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                If Not objRadio Is Nothing Then
                    objRadio.SetFrequency((KHzToHz(strDialFrequency)), "", True, 0)
                    objRadio.USBMod = False ' 1/1/2017
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Switching modes follows a fixed order: save the peer station while still in the old mode,
    ''' store the old mode's fields under its own INI keys, rebuild the favorites list, then load
    ''' and send the new mode's bandwidth and restore its fields. Because AddStationToP2PFile checks
    ''' blnPeerToPeer before the flip, it only records a station when leaving peer-to-peer mode.
    ''' </summary>
    Private Sub mnuSessionType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSessionType.Click

        ' Change the session type between standard ARQ and point-to-point

        If blnFormClosing = True Then Exit Sub

        ' 170928
        AddStationToP2PFile()

        If blnPeerToPeer = True Then
            ' Switch from P2P to SELSALOR

            blnPeerToPeer = False

            ' Save p2p session information
            objINIFile.WriteString(CallsignAndQualifier, "Ardop P2P Remote Callsign", txtRemoteCallsign.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier, "Ardop P2P Center Frequency", txtCenterFrequency.Text.Trim)
            ' 0.805
            objINIFile.WriteInteger(CallsignAndQualifier, "Ardop P2P Channel Bandwidth", intChannelBandwidth)
            objINIFile.WriteString(CallsignAndQualifier, "Ardop P2P Bearing", txtBearing.Text.Trim)

            ' resetup the favorites list
            ' Make sure the favorites list is based upon this session's bandwidth and period.
            ' This is done here so the online/offline star display is correct.
            SetupFavoriteChannelList()
            ' Bandwidth is loaded after SetupFavoriteChannelList and sent to the TNC immediately,
            ' so the modem matches the restored mode.
            intChannelBandwidth = LoadRememberedArdopBandwidth("Ardop SELSALOR Channel Bandwidth", strTwArdopBandwidth)
            UpdateBandwidthControls()
            SendArdopBandwidthCommand(intChannelBandwidth)

            ' Restore selsalor session information
            txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop SELSALOR Remote Callsign", "")
            txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop SELSALOR Center Frequency", "")
            txtBearing.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop SELSALOR Bearing", "")
            ' 170906
            If txtBearing.Text = "" Then txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
            ' 170919
            txtQuality.Text = FormatPathQuality(LookupChannelPathQuality(txtRemoteCallsign.Text, txtCenterFrequency.Text))
            mnuSessionType.Text = "Switch to Peer-to-Peer"
            Text = "Timewave PK-Link Tortatra Session" & " - " & strMyCallsign
            If blnRadioOnlySession = True Then
                strCurrentSession = "Timewave PK-Link Radio-only"
            Else
                strCurrentSession = "Timewave PK-Link"
            End If

            ' Listening is turned on in both modes.
            TNCCommandToSend("LISTEN TRUE")

            ' blnPeerToPeer was just set False, so this branch always shows "Disconnected".
            If blnPeerToPeer = False Then
                lblStatus.Text = "Disconnected"
            Else
                lblStatus.Text = "Disconnected/Listening"
            End If

            ' Re-enable the RTS and Automatic channel search option
            mnuBestChan.Enabled = True
            mnuNextChan.Enabled = True
            mnuForecast.Enabled = True

            pbTransfer.Value = 0

        Else
            ' Switch from SELSALOR to P2P

            blnPeerToPeer = True

            ' Save active session parameters
            objINIFile.WriteString(CallsignAndQualifier, "Ardop SELSALOR Remote Callsign", txtRemoteCallsign.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier, "Ardop SELSALOR Center Frequency", txtCenterFrequency.Text.Trim)
            ' 0.805
            objINIFile.WriteInteger(CallsignAndQualifier, "Ardop SELSALOR Channel Bandwidth", intChannelBandwidth)
            objINIFile.WriteString(CallsignAndQualifier, "Ardop SELSALOR Bearing", txtBearing.Text.Trim)

            ' Make sure the favorites list is based upon this session's bandwidth and period.
            ' This is done here so the online/offline star display is correct.
            SetupFavoriteChannelList()
            intChannelBandwidth = LoadRememberedArdopBandwidth("Ardop P2P Channel Bandwidth", strTwArdopBandwidth)
            UpdateBandwidthControls()
            SendArdopBandwidthCommand(intChannelBandwidth)

            ' Restore p2p session information
            txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop P2P Remote Callsign", "")
            txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop P2P Center Frequency", "")
            txtBearing.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop P2P Bearing", "")
            ' 170906
            If txtBearing.Text = "" Then txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
            ' 170919
            txtQuality.Text = FormatPathQuality(LookupChannelPathQuality(txtRemoteCallsign.Text, txtCenterFrequency.Text))

            mnuSessionType.Text = "Switch to Tortatra Session"
            Text = " Timewave Ardop Peer-to-Peer Session" & " - " & strMyCallsign
            strCurrentSession = "Ardop P2P"

            TNCCommandToSend("LISTEN TRUE")

            ' blnPeerToPeer was just set True, so this branch always shows
            ' "Disconnected/Listening".
            If blnPeerToPeer = False Then
                lblStatus.Text = "Disconnected"
            Else
                lblStatus.Text = "Disconnected/Listening"
            End If
            ' Disable the Channel hopping feature
            mnuBestChan.Enabled = False
            mnuNextChan.Enabled = False
            mnuForecast.Enabled = False
            pbTransfer.Value = 0

        End If
        ' Keeps the B2 layer's mode in step with the form after either switch.
        objB2Protocol.B2PeerToPeer = blnPeerToPeer

    End Sub
    ''' <summary>
    ''' Places an outbound call. It validates the callsign, the numeric dial text and any
    ''' busy-channel warning before changing anything, then clears the queues, tunes the radio,
    ''' labels the download server, counts the connection and sends ARQCALL.
    ''' </summary>
    Private Sub mnuStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStart.Click

        ' Call the specified callsign on the frequency in the indicated band

        If blnFormClosing = True Then Exit Sub

        ' Capture the last connection time
        objINIFile.WriteString("Ardop TNC", "Last Session", FormatNetTime)

        ' Starting a call manually ends any channel scan state.
        enmChannelSkipState = ChannelSkipState.Idle
        lblChannelScan.Text = ""

        ' Look for a specific callsign/ssid
        If IsValidCallsign(txtRemoteCallsign.Text) = False Then
            MsgBox("A valid amateur callsign is required.", MsgBoxStyle.Information, "")
            txtRemoteCallsign.Focus()
            Exit Sub
        End If

        If Not IsNumeric(txtDialFrequency.Text) Then
            MsgBox("Invalid frequency.  Enter center frequency in KHz", MsgBoxStyle.Information, "Invalid frequency")
            Exit Sub
        End If

        ' Cancelling the busy-channel prompt returns before the Start button or the queues are
        ' touched.
        If lblBusy.Text.IndexOf("Busy") > -1 Then
            If New BusyChannel().ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then
                Log("*** Connection cancelled." & vbCr)
                Exit Sub
            End If
        End If

        ' 170415
        If objRadio IsNot Nothing Then objRadio.USBMod = False

        ' Queues and packet counters are cleared so data from a previous session isn't processed
        ' in the new one.
        EnableStart(False)
        queTNCData.Clear()
        queTNCStatus.Clear()
        queBufferStatus.Clear()
        intInputDataLen = 0
        intInputPacketSize = 0

        If Not IsNothing(objRadio) = True And Not Me.txtCenterFrequency.Text = "" Then

            ' Center kHz times 1000 gives Hz. For example, 7102.5 becomes 7102500.
            objRadio.SetFrequency(CInt(ConvertStringToDouble(Me.txtCenterFrequency.Text, "") * 1000), "", True, 0)

            objRadio.USBMod = False ' 1/1/2017

        End If
        objB2Protocol.SetFrequency(Me.txtCenterFrequency.Text)
        If blnPeerToPeer = True Then
            ' The server label is prefixed "Peer-to-peer:" or "SOLRITRA:", and the usage counters
            ' follow the same split, with Tortatra further split into radio-only or CMS.
            objB2Protocol.SetCurrentDownloadServer("Peer-to-peer:" & Trim(Me.txtRemoteCallsign.Text))

            ' Count the connection
            objUsageStats.CountConnection()
            objUsageStats.CountConnectionP2P()
        Else
            objB2Protocol.SetCurrentDownloadServer("SOLRITRA:" & Trim(Me.txtRemoteCallsign.Text))

            ' Count the connection
            objUsageStats.CountConnection()
            If blnRadioOnlySession = True Then
                objUsageStats.CountConnectionRadio()
            Else
                objUsageStats.CountConnectionCMS()
            End If
        End If
        Log("*** Calling " & txtRemoteCallsign.Text.Trim & vbCr)
        blnConnecting = True


        blnInbound = False
        ' Sends the trimmed callsign followed by the try count, separated by spaces.
        TNCCommandToSend("ARQCALL " & txtRemoteCallsign.Text.Trim() & " " & intNumCallTries.ToString)

        ' 170904
        AddStationToP2PFile()
    End Sub
    ''' <summary>
    ''' If a channel scan is running, Stop only ends the scan and re-enables Start, and no TNC
    ''' command is sent. Otherwise it sends BREAK and then DISCONNECT.
    ''' </summary>
    Private Sub mnuStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStop.Click

        ' terminate all activities in progress
        If blnFormClosing = True Then Exit Sub

        mnuStop.Enabled = False

        ' Stop channel searching (if appropriate) 
        If enmChannelSkipState <> ChannelSkipState.Idle = True Then
            enmChannelSkipState = ChannelSkipState.Idle
            EnableStart(True)
            lblChannelScan.Text = "" ' fix 170107
            Exit Sub
        End If

        ' If the TNC is in ARQ or FEC transmit mode, stop transmitting
        TNCCommandToSend("BREAK")
        ' The one-second pause separates BREAK from DISCONNECT. The UI thread is blocked while it
        ' runs.
        System.Threading.Thread.Sleep(1000)
        ' Issue the disconnect or exit the listen mode
        TNCCommandToSend("DISCONNECT")

    End Sub
    ''' <summary>
    ''' The restart runs only when setup returns OK and no restart is already pending, using the
    ''' same teardown order as radio setup.
    ''' </summary>
    Private Sub mnuTNCSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTNCSetup.Click

        ' Run the TNC configuration utility
        If blnFormClosing = True Then Exit Sub

        If New TwArdopSetup().ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        If blnRestarting = True Then Exit Sub
        ' Reconfigure the TNC

        blnRestarting = True
        tmrPoll.Enabled = False
        ArdopLog("TNC setup closed.  Restart session.", True)
        CloseSerialPort(True)
        CloseRadio()
        RestartSession(True)

    End Sub
    Private Sub mnuTransmitLevelTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTransmitLevelTest.Click

        If blnFormClosing = True Then Exit Sub

        ' Runs only while idle and when both objSession and objRadio exist.
        If mnuStart.Enabled = True Then
            If Not objSession Is Nothing Then
                If Not objRadio Is Nothing Then
                    ' 1/15/17
                    ' 1/7/18  Ardop resets the level for each twotone test.
                    objSession.TNCCommandToSend("DRIVELEVEL " & intArdopDriveLevel.ToString)
                    objSession.TNCCommandToSend("TwoToneTest")

                End If
            End If

        Else
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Exclamation)
        End If

    End Sub
    ''' <summary>
    ''' Wraps a radio command in a host-mode frame: four fixed header bytes, then a byte holding the
    ''' command length minus one, then the command bytes. The frame is queued only in host mode.
    ''' </summary>
    Private Sub OnRadioCommand(ByVal bytCommand() As Byte) Handles objRadio.RadioCommand

        ' Add the specified serial port command to the output queue 

        If blnHostMode = True Then

            ' Construct the outbound command packet
            Dim bytCmd(bytCommand.Length + 6) As Byte

            bytCmd(0) = &HAA
            bytCmd(1) = &HAA
            bytCmd(2) = &HFD
            bytCmd(3) = &H1
            ' CByte overflows unless the command holds 1 to 256 bytes, so an empty command throws
            ' here.
            bytCmd(4) = CByte(bytCommand.Length - 1)

            ' Copy the command into the packet
            For intPtr As Integer = 5 To bytCmd(4) + 5
                bytCmd(intPtr) = bytCommand(intPtr - 5)
            Next
            queOutbound.Enqueue(bytCmd)

        End If

    End Sub

    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort

        TNCCommandToSend("ABORT")

    End Sub

    Private Sub OnB2DataToSend(ByVal bytData() As Byte) Handles objB2Protocol.B2DataToSend

        DataToSend(bytData)

    End Sub

    Public Sub DataToSend(ByVal strDataToSend As String)

        DataToSend(GetBytes(strDataToSend))

    End Sub

    ''' <summary>
    ''' Posts data to the TNC in order, in packets of at most 128 bytes. Empty input sends nothing.
    ''' For example, 300 bytes go out as 128, 128, then a 44-byte straggler, while exactly 256 bytes
    ''' go out as two full blocks with no straggler.
    ''' </summary>
    Public Sub DataToSend(ByVal bytDataToSend() As Byte)

        ' Simulate keyboard input to the ARDOP TNC

        Dim intBlocks As Integer
        Dim intStragglers As Integer

        If bytDataToSend.Length < 1 Then Exit Sub

        If bytDataToSend.Length <= 128 Then

            PostDataPacket(bytDataToSend)

        Else

            ' Break the data into chunks

            intBlocks = bytDataToSend.Length \ 128
            intStragglers = bytDataToSend.Length Mod 128

            For intCtr As Integer = 0 To intBlocks - 1
                Dim bytBlock(127) As Byte
                System.Array.Copy(bytDataToSend, intCtr * 128, bytBlock, 0, 128)
                ' Write the data
                Me.PostDataPacket(bytBlock)

            Next intCtr

            ' Handle the special cases
            If intStragglers <> 0 Then
                Dim bytBlock(intStragglers - 1) As Byte

                System.Array.Copy(bytDataToSend, intBlocks * 128, bytBlock, 0, intStragglers)

                ' Send the data
                Me.PostDataPacket(bytBlock)

            End If

        End If
    End Sub


    ''' <summary>
    ''' Feeds text input straight back into the B2 receive path as a local echo.
    ''' </summary>
    Private Sub B2TextInput(ByVal strText As String) Handles objB2Protocol.B2TextInput

        ' Use this to overcome hardware handshaking.  Text input events
        ' will be 'locally echoed here since we can't rely upon Ardop to do so
        objB2Protocol.B2DataReceived(GetBytes(strText))

    End Sub

    ''' <summary>
    ''' Only schedules the disconnect by recording its deadline, optionally sending BREAK first.
    ''' Delays under 2 seconds are raised to 2, and the default is 20.
    ''' </summary>
    Private Sub OnB2Disconnect(Optional Delay As Integer = 20, Optional Break As Boolean = False, Optional blnHardDisconnect As Boolean = False) Handles objB2Protocol.B2Disconnect

        ' Disconnect the link
        If blnFormClosing = True Then Exit Sub

        ArdopLog("Schedule disconnect in " & Delay.ToString & " seconds.", True)

        If Break = True Then TNCCommandToSend("BREAK")
        If Delay < 2 Then Delay = 2
        dttDisconnect = Now.AddSeconds(Delay)
        pbTransfer.Value = 0
        blnRefreshRequest = True
    End Sub
    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ

    End Sub
    Private Sub OnB2Log(ByVal strText As String) Handles objB2Protocol.B2Log

        Log(strText)

    End Sub

    ''' <summary>
    ''' Fires on the same event as OnB2TransferBinary.
    ''' </summary>
    Private Sub OnB2SendingBinary(ByVal blnValue As Boolean) Handles objB2Protocol.B2TransferBinary

        ' When true, don't echo input data to the terminal
        blnSuppressEcho = blnValue

    End Sub

    ''' <summary>
    ''' A link fault is written both to the session window and to the exception log.
    ''' </summary>
    Private Sub OnLinkFault(ByVal strFault As String)

        Log("*** " & strFault & vbCr)
        Exceptions("[TwArdopSession.OnLinkFault] LINK FAULT REPORT: " & strFault, True)

    End Sub

    ''' <summary>
    ''' Resets all per-connection counters and flags, logs the connection, checks the remote
    ''' callsign, and only then starts the B2 exchange.
    ''' </summary>
    Private Sub OnNewConnection()

        ' Handle a new connection
        If blnFormClosing = True Then Exit Sub

        InitProgressBar()


        ' Reset the connection status flags
        blnConnecting = False
        blnConnected = True
        dttP2PActivity = Now
        blnSuppressEcho = False
        blnRequestDisconnect = False

        ' Connection session activity--Init Watchdog timer
        intPeakBPM = 0
        ' Matches the label layout of the progress lines queued by the byte handlers.
        lblProgress.Text = "In: 0/0  Out: 0/0  BPM: 0/0"

        ' Reset session length counter
        intTotalSessionBytes = 0

        ' Record connection start time;
        ' Reset connection disconnect time
        dttStartSession = Now
        ' Start and end are equal, so the session length reads zero until it is updated.
        dttEndSession = dttStartSession

        ' ARQ session is active--Disable Start button
        EnableStart(False)

        intMsgTransmitBytes = 0
        intMsgReceiveBytes = 0

        EventsLog(vbCr, True)

        ArdopLog("Connection established to: " & strRemoteCallsign, True)

        ' Inbound calls and peer mode both use the peer wording, and only outbound Tortatra calls
        ' get the bearing and range lines.
        If blnInbound = True Or blnPeerToPeer = True Then
            Log("*** Connected to Peer: " & strRemoteCallsign & " @ " & TimestampEx() & _
                "  USB Dial: " & txtDialFrequency.Text & _
                " at " & TimeStampText(True) & vbCr)
        Else
            Log("*** Connected to Tortatra SOLRITRA: " & strRemoteCallsign & " @ " & TimestampEx() & _
                "  USB Dial: " & txtDialFrequency.Text & _
                " at " & TimeStampText(True) & vbCr)

            ' 170905
            Dim strBearing As String = LookupChannelBearing(strRemoteCallsign)
            Dim intRangeInKM As Integer = LookupChannelRange(strRemoteCallsign)
            ' Both a bearing and a positive range are needed; when miles are selected the range is
            ' looked up again in miles.
            If Not strBearing = "" And intRangeInKM > 0 Then
                If blnDistanceMiles = True Then
                    intRangeInKM = LookupChannelRangeMiles(strRemoteCallsign)
                    Log("*** Station Bearing: " & strBearing & ",  Range: " & intRangeInKM.ToString & " miles" & vbCr)
                Else
                    Log("*** Station Bearing: " & strBearing & ",  Range: " & intRangeInKM.ToString & " km" & vbCr)
                End If

            End If
        End If

        ' Make sure we have a valid remote callsign 220309
        If IsValidCallsign(strRemoteCallsign) = False Then
            ' The link is dropped before B2 starts, although blnConnected is already True and
            ' Start is already disabled at this point.
            Log("*** Invalid callsign received from remote station. (" & strRemoteCallsign & ").  Disconnecting.")
            TNCCommandToSend("Disconnect")
            Exit Sub
        End If

        If blnInbound = True Then
            If mnuStart.Enabled = True Then EnableStart(False)

            ' Start B2 session
            objB2Protocol.B2PeerToPeer = True
        Else
            blnInbound = False
        End If

        '0.805 - moved here
        ArdopLog("Initializing B2 connection to " & strRemoteCallsign, True)
        ' Recomputed here for every connection, so inbound calls always run B2 as peer-to-peer.
        objB2Protocol.B2PeerToPeer = blnInbound Or blnPeerToPeer
        objB2Protocol.B2OnConnected(strRemoteCallsign, blnInbound)

    End Sub

    ' 1/15/17 This is the starting place for reading the heard stations.
    Public Sub OnArdopCallsignHeard(ByVal strResponse As String)

        ' Add an inbound heard (MYCALL-flagged) callsign to the GridSquare database

        ' Add to ARDOPHeard log
        strResponse = strResponse.Replace("MONCALL", Timestamp)

        ' Read all the Stations Heard from the log
        Dim strText As String

        ' Rewrites the heard log with the new report first, followed by older lines for other
        ' callsigns from the last 48 hours, so the file stays newest-first with one line per
        ' callsign.
        If My.Computer.FileSystem.FileExists(strLogsDirectory & "ArdopCallsigns Heard.log") = True Then
            strText = My.Computer.FileSystem.ReadAllText(strLogsDirectory & "ArdopCallsigns Heard.log")
        Else
            strText = ""
        End If

        ' Field 2 is read as the callsign and field 3 as the grid square, so the response needs at
        ' least four space-separated fields.
        Dim strFields() As String = strResponse.Split(" "c)

        ' convert gridsquare to latitude and longitude (decimal degrees) and store in the database
        AddGridSquare(strFields(2), strFields(3))

        ' Create a list of all that are not too old, dropping any older entry with the same callsign
        Dim sb As New StringBuilder
        Using reader As New System.IO.StringReader(strText)
            ' The new entry is written first.
            sb.Append(strResponse & vbCrLf)

            While True
                Dim strLine As String = reader.ReadLine
                If strLine Is Nothing Then Exit While
                ' Reading stops at the first blank line, so any lines after it are dropped.
                If strLine = "" Then Exit While

                Dim strParts As String() = strLine.Split(" "c)

                If strParts.Length >= 3 Then
                    ' Under Option Compare Text this comparison ignores case, so an older entry
                    ' differing only in case is still replaced.
                    If strParts(2) <> strFields(2) Then
                        ' A line whose first two fields don't parse as a date makes CDate throw,
                        ' and this is outside the Try.
                        If CDate(strParts(0) & " " & strParts(1)) > (DateTime.UtcNow.AddHours(-48)) Then sb.Append(strLine & vbCrLf)
                    End If
                End If

            End While
        End Using

        Try
            ' Write failures are logged, not raised.
            My.Computer.FileSystem.WriteAllText(strLogsDirectory & "ArdopCallsigns Heard.log", sb.ToString, False)
        Catch ex As Exception
            Exceptions("[OnArdopCallsignHeard] " & Err.Description, True)
        End Try
        System.Threading.Thread.Sleep(100)


    End Sub

End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

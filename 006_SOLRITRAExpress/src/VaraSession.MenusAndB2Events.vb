' Runs the session form's menu commands and relays events between the B2 protocol object and the
' Vara TNC. DoStart starts a call in a fixed order: it checks the callsign, the frequency and
' whether the channel is busy, then resets the counters and queues, sets up objB2Protocol, and
' sends the session-type and CONNECT commands. StopConnection and the B2 abort and disconnect
' handlers end links, either with ABORT or DISCONNECT or by setting dttDisconnect for a later
' timed disconnect. Outgoing B2 bytes go to objIPPortData, and incoming bytes are queued in
' queTNCData for processing elsewhere. Most handlers exit early once blnFormClosing is set.
Option Compare Text

Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Threading
Imports nsoftware.IPWorks

Partial Public Class VaraSession
    Inherits System.Windows.Forms.Form
    Implements Session


    ''' <summary>
    ''' Shows a path-quality reading in txtQuality, using helper functions for both the text and the
    ''' colours.
    ''' </summary>
    Private Sub SetPathQuality(intQuality As Integer)

        Try

            ' Any negative value blanks the box and resets it to black on white rather than
            ' formatting it.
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

    ''' <summary>
    ''' Clamps the request to intVaraBandwidth and sends a BW command only when the result differs
    ''' from intCurrentBW or blnForce is set. For example, with intVaraBandwidth 2300 and a request
    ''' of 2750, it sends BW2300 once; a second identical request sends nothing unless forced.
    ''' </summary>
    Private Sub SetBandwidth(intNewBW As Integer, Optional blnForce As Boolean = False)

        Try

            If intNewBW > intVaraBandwidth Then intNewBW = intVaraBandwidth

            If intNewBW <> intCurrentBW Or blnForce Then
                TNCCommandToSend("BW" & intNewBW.ToString)
                ' DoStart's legal-frequency check reads intCurrentBW, so it must track the last
                ' bandwidth sent.
                intCurrentBW = intNewBW
            End If

        Catch ex As Exception
            Exceptions("Exception in VaraSession.SetBandwidth: " & Err.Description, True)
        End Try

    End Sub

    Private Sub mnuDial_Click(sender As Object, e As EventArgs) Handles mnuDial.Click

        If Me Is Nothing Then Exit Sub ' Ensure that form actually exists.
        If blnFormClosing Then Exit Sub

        ' The Dial menu item only moves focus to the centre frequency box.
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

        ' Creates a Radio with the current dial offset on first use, so Edit always has an object.
        If objRadio Is Nothing Then
            objRadio = New Radio("", intDialOffset)
        End If

        ' If the radio setup is accepted, the session restarts and the rest of this method is
        ' skipped.
        If objRadio.Edit("") Then
            RestartSession(True)
            Exit Sub
        End If

        Dim strFrequency As String = txtCenterFrequency.Text

        ' Send the frequency to the radio
        Dim intHz As Integer = KHzToHz(strFrequency)
        ' The ranges are in Hz. Below 1.8 MHz the dial box is cleared. From 1.8 MHz up to just
        ' under 450 MHz the radio is tuned. At 450 MHz and above nothing is changed.
        If intHz < 1800000 Then ' That's way too low
            txtDialFrequency.Clear()
            objRadio.USBMod = True ' 1/17/16 Was False which somehow broke VaraHF.DoStart because of text. 
        ElseIf intHz >= 1800000 And intHz < 450000000 Then ' 70cm ham band
            ' The dial frequency is the centre frequency minus the offset, in kHz. If KHzToHz
            ' gives 14100000 and intDialOffset is 1500, the result is 14100 - 1.5, shown as
            ' 14098.500.
            txtDialFrequency.Text = Format(KHzToHz(strFrequency) / 1000 - intDialOffset / 1000, "0.000")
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

        ' Step_ names the current stage so that the outer Catch can report where DoStart failed.
        Dim Step_ As String = "Starting"

        Try
            Step_ = "Write Last Session to .ini file"
            objINIFile.WriteString("Vara", "Last Session", FormatNetTime)

            enmChannelSkipState = ChannelSkipState.Idle
            lblChannelScan.Text = ""

            Step_ = "Check callsigns"

            ' A bad callsign exits before any session state has changed, so Start stays enabled.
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

                ' The U.S. HF band plan does not apply to Vara FM.
                If IsUSham(strMyCallsign) And strTNCname <> "Vara FM" Then

                    Dim dblDialFrequency As Double = ConvertStringToDouble(txtCenterFrequency.Text.Trim, "VaraHF 3")
                    ' For example, an intCurrentBW of 2300 is checked as a 2320 Hz wide signal.
                    Dim intBandwidth As Integer = intCurrentBW + 20 ' Need 10 Hz on each side of center frequency to meet 47CFR 97.307(f)(3)
                    Dim strErrorResponse As String = CheckLegalUSFrequency(dblDialFrequency, intBandwidth, blnPeerToPeer)

                    ' An empty response means the frequency passed. Otherwise the user can still
                    ' proceed by answering Yes.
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
                ' Only when ALE scanning was actually turned off is the radio re-tuned to the
                ' centre frequency, followed by a 500 ms pause.
                If objRadio.EnableALEscanning(False) Then
                    objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True)
                    Thread.Sleep(500)
                End If

            End If

            Step_ = "Check for busy channel"
            ' The busy-channel prompt appears only in manual sessions; choosing Cancel in it
            ' abandons the call.
            If lblBusy.Text.IndexOf("Busy") > -1 And objAutoConnect Is Nothing Then
                Dim objDialog As New BusyChannel
                If (objDialog.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel) Then
                    Log("*** Connection cancelled." & vbCr)
                    Exit Sub
                End If
            End If

            Step_ = "EnableStart"
            ' Start is disabled from this point, so later failures rely on the Catch handlers to
            ' inform the user.
            EnableStart(False)
            Step_ = "Clear status queues"
            ' Clears data left from a previous link, so it is not handled as part of the new
            ' connection.
            queTNCData.Clear()
            queTNCStatus.Clear()
            queBufferStatus.Clear()
            lblProgress.Text = "In: 0/0  Out: 0/0  BPM: 0/0"

            blnEncryptedConnection = False
            blnReportedEncryptedConnection = False

            Step_ = "ResetSession"
            ' The protocol is reset before the frequency and download server are set, so the new
            ' values apply to the fresh session.
            objB2Protocol.ResetSession()
            Step_ = "Protocol set frequency"
            objB2Protocol.SetFrequency(txtCenterFrequency.Text.Trim)

            ' Set up status variables related to the connection

            Step_ = "Get callsign and frequency"
            strCallingCallsign = txtRemoteCallsign.Text.Trim
            intCallingFrequency = KHzToHz(txtCenterFrequency.Text.Trim)

            strConnectionBandwidth = ""
            intNumSNR = 0
            dblSNRtotal = 0
            strLastSNR = ""
            strDisplayedSNR = ""
            blnDoingSNRskip = False

            Step_ = "SetAutoConnectSession"
            ' Both automatic connection and automatic polling count as an auto-connect session for
            ' the B2 protocol.
            If objAutoConnect IsNot Nothing Or objCurrentAutoPollSession IsNot Nothing Then
                objB2Protocol.SetAutoConnectSession(True)
            Else
                objB2Protocol.SetAutoConnectSession(False)
            End If

            intTotalBytesForSession = 0

            Step_ = "Set P2P or conventional"
            ' The session type decides both the server label given to B2 and the session command
            ' sent to the TNC before CONNECT.
            If blnPeerToPeer Then
                objB2Protocol.SetCurrentDownloadServer("Peer-to-peer:" & txtRemoteCallsign.Text.Trim)
                TNCCommandToSend("P2P SESSION")
            Else
                objB2Protocol.SetCurrentDownloadServer("SOLRITRA:" & txtRemoteCallsign.Text.Trim)
                TNCCommandToSend("TORTATRA SESSION")
            End If

            Step_ = "Set busy color"
            Try
                ' Re-checks the controls because this block can run while the form is being torn
                ' down.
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
            ' Date.MaxValue means that no timed disconnect is pending; OnB2Disconnect later sets a
            ' real time.
            dttDisconnect = Date.MaxValue
            If objAutoConnect IsNot Nothing Then
                objAutoConnect.blnConnected = False
            End If
            OnNewLinkStatus("CONNECTING")

            Step_ = "Send Connect command to Vara"

            ' A radio-only session that is not peer-to-peer connects as the base callsign with a
            ' -T suffix instead of the full callsign.
            If blnRadioOnlySession And Not blnPeerToPeer Then
                TNCCommandToSend("CONNECT " & GetBaseCallsign(strMyCallsign) & "-T " & txtRemoteCallsign.Text.Trim)
            Else
                TNCCommandToSend("CONNECT " & strMyCallsign & " " & txtRemoteCallsign.Text.Trim)
            End If

            ' Add the dialed station to the peer-to-peer file.
            Step_ = "AddStationToP2PFile"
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

    ''' <summary>
    ''' Disables Stop and ends any auto-poll and auto-connect activity first. If a channel skip is
    ''' in progress, it only returns to Idle and re-enables Start without sending ABORT to the TNC.
    ''' </summary>
    Private Sub StopConnection()

        ' Send Abort to TNC to cause link to drop

        If Me Is Nothing Then Exit Sub ' Ensure that form actually exists.
        If blnFormClosing Then Exit Sub

        mnuStop.Enabled = False

        If objCurrentAutoPollSession IsNot Nothing Then
            DisconnectAutoPoll(-1)
        End If

        StopAutoConnect()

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

        Dim objSetup As Form
        ' Vara FM gets its own setup dialog; every other TNC name uses VaraSetup. Clicking OK
        ' restarts the session.
        If strTNCname = "Vara FM" Then objSetup = New VaraFMSetup(blnPeerToPeer) Else objSetup = New VaraSetup(strTNCname)
        If objSetup.ShowDialog = DialogResult.OK Then
            RestartSession(True)
        End If

    End Sub

    Private Sub mnuTransmitLevelTest_Click(sender As Object, e As EventArgs)


    End Sub

    ''' <summary>
    ''' Records the activity time and aborts the TNC link when the B2 protocol cancels its session.
    ''' </summary>
    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort

        ' Current B2 session cancelled
        dttActivity = Now

        TNCCommandToSend("ABORT") ' May need to do additional stuff to get TNC to stop current transfer
    End Sub


    Private Sub OnB2DataToSend(bytData() As Byte) Handles objB2Protocol.B2DataToSend

        ' Send the bytes to the radio

        If objIPPortData IsNot Nothing AndAlso objIPPortData.Connected Then

            Try
                ' intTotalBytesForSession is reset by DoStart for each call. intBytesQueued counts
                ' bytes handed to the port.
                intTotalBytesForSession += bytData.Count
                intBytesQueued += bytData.Length
                objIPPortData.DataToSendB = bytData
                ' Echoing is turned off while B2 reports a binary transfer (see
                ' OnB2SendingBinary).
                If Not blnSuppressEcho Then
                    Log("   " & GetString(bytData, 0, -1))
                End If
            Catch
                Exceptions("VaraSession.OnB2DataToSend exception: " & Err.Description, True)
            End Try

            dttActivity = Now

        End If

    End Sub

    ''' <summary>
    ''' Converts text to bytes and feeds it back into the protocol as if it had been received.
    ''' </summary>
    Private Sub B2TextInput(strText As String) Handles objB2Protocol.B2TextInput

        Dim bytBuffer() As Byte = GetBytes(strText)
        objB2Protocol.B2DataReceived(bytBuffer)
        dttActivity = Now

    End Sub

    Private Sub OnB2Disconnect(Optional Delay As Integer = 0, Optional Break As Boolean = False, Optional blnHardDisconnect As Boolean = False) Handles objB2Protocol.B2Disconnect

        If Me Is Nothing OrElse blnFormClosing Then Exit Sub ' Ensure that form actually exists.

        ' Disconnect requests are acted on only while connected. A break sends DISCONNECT at once;
        ' otherwise the link is dropped when dttDisconnect arrives.
        If blnConnected Then
            If Break Then
                EventsLog("*** Forced disconnect. B2 requested disconnect with break", True)
                TNCCommandToSend("DISCONNECT")
            End If
            ' The delay is capped at 8 seconds, so a request for 20 seconds sets dttDisconnect to
            ' 8 seconds from now.
            If Delay > 8 Then Delay = 8
            dttDisconnect = Now.AddSeconds(Delay)
        End If

        pbTransfer.Value = 0

        ' Clears the transfer progress and flags that the display should be refreshed.
        blnRefreshRequest = True

    End Sub

    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
    End Sub


    Private Sub OnB2Log(strText As String) Handles objB2Protocol.B2Log

        ' Log text coming from B2 to the session
        Log(strText)

    End Sub

    Private Sub OnB2SendingBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary

        ' Set True while B2 sends binary data, which stops OnB2DataToSend from logging it as text.
        blnSuppressEcho = blnValue

    End Sub

    ' Here to receive bytes from the radio

    Private Sub OnDataIn(s As Object, e As IpportDataInEventArgs) Handles objIPPortData.OnDataIn

        If Me Is Nothing OrElse blnFormClosing Then Exit Sub ' Ensure that form actually exists.

        ' Counts the bytes first, then queues the buffer for later processing; DoStart empties
        ' this queue at each new call.
        OnTNCBytesReceived(e.TextB.Length)
        queTNCData.Enqueue(e.TextB)

    End Sub


    Private Sub OnLinkFault(ByVal strFault As String)

        ' Passes a TNC-reported link fault to the exception log.
        Exceptions("[VaraSession.OnLinkFault] Fault reported by Vara TNC: " & strFault, True)

    End Sub

End Class

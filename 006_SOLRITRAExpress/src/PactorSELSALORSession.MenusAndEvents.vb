Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Threading
Imports System.Diagnostics.Eventing

Partial Public Class PactorSELSALORSession
    Inherits System.Windows.Forms.Form
    Implements Session

    ''' <summary>
    ''' Checked at the top of most handlers and in RunOnUiThread, so that once it is set, menu
    ''' clicks and queued UI updates do nothing instead of touching a form that is being torn down.
    ''' </summary>
    Private blnFormClosing As Boolean
    Private blnConnected As Boolean
    Private blnEnableMenu As Boolean
    ''' <summary>
    ''' Set to True in OnConnected, after the answering callsign has passed VerifySOLRITRACallsign
    ''' or when the connection is an incoming one while listening.
    ''' </summary>
    Private blnNewConnection As Boolean
    ''' <summary>
    ''' Set to True by OnCheckTNCLinkDirection whenever the TNC's link direction text contains
    ''' "Disconnected".
    ''' </summary>
    Private blnNewDisconnection As Boolean
    ''' <summary>
    ''' Cleared by DoStart before an outgoing call; OnConnected reads it to treat the connect as an
    ''' incoming peer-to-peer session and passes it on to B2Protocol.
    ''' </summary>
    Private blnListening As Boolean
    Private objCurrentAutoPollSession As AutoPollEntry
    Private objAutoConnect As AutoConnectEntry
    Private enmEnablePolling As Globals.HFAutoPolling
    Private blnEncryptedConnection As Boolean
    Private blnCalling As Boolean
    ''' <summary>
    ''' Set to Now when a connection is accepted in OnConnected.
    ''' </summary>
    Private dttActivity As Date
    ''' <summary>
    ''' Time from which listening may resume. DoStart sets it to Date.MaxValue so listening stays
    ''' off while calling. Stop pushes it 15 seconds ahead, and disconnect or B2 abort push it 30
    ''' seconds ahead; those use UtcNow, so any comparison against it must also use UTC.
    ''' </summary>
    Private dttEnableListen As Date
    Private dttSessionStart As Date
    ''' <summary>
    ''' Updated from the TNC's standby status in OnCheckTNCLinkStatus and reset to Unknown by
    ''' SetChannel and OnDisconnected.
    ''' </summary>
    Private enmBusyState As BusyState
    Private enmChannelSkipState As ChannelSkipState
    Private enmLastBusyState As BusyState
    Private clrCalling As Color
    Private clrConnected As Color
    Private clrBackCalling As Color
    Private clrBackConnected As Color
    Private intBytesIn As Integer
    Private intBytesOut As Integer
    Private intAutoConnectCount As Integer
    ''' <summary>
    ''' Running count of bytes handed to the TNC by OnB2DataToSend; reset to zero when a call is
    ''' placed and again when the link comes up.
    ''' </summary>
    Private intTotalBytesForSession As Integer
    Private strRemoteCallsign As String
    Private strLastLinkStatus As String
    ''' <summary>
    ''' Either 2400 or 500, set by SetChannel from the channel mode. DoStart uses it to narrow the
    ''' bandwidth used in the frequency legality checks.
    ''' </summary>
    Private intChannelBandwidth As Integer
    ''' <summary>
    ''' Pactor level of the selected channel; OnCheckTNCLinkLevel shows it while no ARQ link is up.
    ''' </summary>
    Private intSelectedChannelPactorLevel As Integer
    ''' <summary>
    ''' Captured in DoStart when the call is placed and used in the status labels afterward, so
    ''' later edits to the callsign box do not change what the labels show.
    ''' </summary>
    Private strCallingCallsign As String
    Private intCallingFrequency As Integer
    ''' <summary>
    ''' Cleared on connect, disconnect and B2 abort, so each session starts as a non-binary
    ''' transfer.
    ''' </summary>
    Private blnBinaryTransfer As Boolean

#Disable Warning BC40000
#Enable Warning BC40000
    Private WithEvents objRadio As Radio
    Friend WithEvents objTNC As IPactorTNC

    ' Controlled invocation in UI threads
    Private Sub RunOnUiThread(action As MethodInvoker)
        ' Drops the call entirely when there is no action, the form is disposed, or closing has
        ' begun, so a late TNC event never reaches disposed controls.
        If action Is Nothing OrElse Me.IsDisposed OrElse blnFormClosing Then Exit Sub

        If Me.InvokeRequired Then
            Try
                ' BeginInvoke only posts the action to the UI thread and returns at once. This Try
                ' covers the posting alone, not any exception the action raises when it runs
                ' later.
                Me.BeginInvoke(action)
            Catch
            End Try
        Else
            Try
                ' Already on the UI thread, so the action runs synchronously; any exception it
                ' throws is swallowed here.
                action.Invoke()
            Catch
            End Try
        End If
    End Sub

    Private Function DoAutoPolling() As Boolean
        ' Disabled never polls and EnabledAlways always polls. Every other setting polls only when
        ' the interop layer reports no internet connection, which makes radio polling a fallback.
        Select Case enmEnablePolling
            Case Globals.HFAutoPolling.Disabled
                Return False
            Case Globals.HFAutoPolling.EnabledAlways
                Return True
            Case Else
                Return Not Globals.objSELSALORInterop.HaveInternetConnection("Pactor autopolling", False)
        End Select
    End Function

    Private Sub mnuAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbort.Click
        ' The order is fixed: stop the session and TNC first, then restore the radio's saved
        ' state, then rebuild the session with RestartSession.
        AbortSession()
        If objRadio IsNot Nothing Then objRadio.RestoreRadioState()
        RestartSession(True)
    End Sub

    Private Sub AbortSession()
        If blnFormClosing Or Me Is Nothing Then Exit Sub
        Try
            lblFree.Text = ""
            lblBusy.Text = ""
            Log("*** Aborting..." & vbCr)
            LogFile("Operator clicked Abort")

            ' Auto-connect is stopped before the TNC is reset.
            StopAutoConnect()

            ' SetStart(True) puts the form back in its not-calling state, the same call DoStart
            ' uses on every failed start.
            SetStart(True)

            ' Reset TNC
            If objTNC IsNot Nothing Then
                Try
                    ' A TNC in the Failed state is not sent Abort; the buffers below are still
                    ' cleared.
                    If objTNC.ReadyState <> ReadyState.Failed Then
                        objTNC.Abort()
                        ' Four passes of 100 ms sleep plus DoEvents give about 400 ms for the TNC
                        ' to act on the abort, while the UI keeps pumping messages and can process
                        ' the TNC's resulting events.
                        For intCount As Integer = 0 To 3
                            System.Threading.Thread.Sleep(100)
                            Application.DoEvents()
                        Next intCount
                    End If

                    ' Clear buffers
                    If objTNC IsNot Nothing Then
                        ' Emptying the received queue and the outbound buffers keeps leftover data
                        ' from the aborted link out of the next session.
                        objTNC.DataReceived.Clear()
                        objTNC.ClearOutboundBuffers()
                    End If
                Catch
                End Try

            End If
        Catch ex As Exception
            ' Possibility of error when abort is active and session is closing normally. Not an issue.
            Exceptions("Exception in PactorSELSALORSession.AbortSession: " & Err.Description, True)
        End Try
    End Sub

    Private Sub mnuChannelSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChannelSelection.Click
        If blnFormClosing Then Exit Sub
        Dim frmSelector As New HFChannelSelector
        ' SetChannel returns at once if the selector yields Nothing or a channel without a mode,
        ' so nothing is retuned in that case.
        Dim stcChannel As HFChannel = frmSelector.ShowSelector(10, 20, objRadio)
        SetChannel(stcChannel)

        If blnRecomputeFavoritePaths Then RecomputeFavoritesPaths()
    End Sub

    Private Sub SetChannel(ByVal stcChannel As HFChannel, Optional ByVal blnLog As Boolean = True)
        If stcChannel Is Nothing Then Exit Sub
        If stcChannel.Mode Is Nothing Then Exit Sub
        Dim strLastStep As String = "Starting"
        Try
            ' Store channel bandwidth...this is limited for Pactor 1 or 2 modes, but could be 2,400 Hz for Pactor 3+ modes, depending on TNC capabilities
            If stcChannel.Mode.Contains("P3") Or stcChannel.Mode.Contains("P4") Then
                intChannelBandwidth = 2400
            Else
                intChannelBandwidth = 500
            End If

            ' The level is derived from the mode text and stored for OnCheckTNCLinkLevel, which
            ' shows it while no link is up.
            Dim intCode As Integer = PactorLevelFromChannelMode(stcChannel.Mode)
            SetSelectedChannelPactorLevel(intCode)

            ' Channel frequencies are in Hz. Example: 14,105,000 Hz becomes center "14105.000"
            ' kHz; with an offset of 1500 from GetOffset the dial shows 14105.000 - 1.5 =
            ' "14103.500".
            If stcChannel.Frequency > 1800000 Then
                txtRemoteCallsign.Text = stcChannel.Callsign
                txtCenterFrequency.Text = Format((ConvertIntToDouble(stcChannel.Frequency) / 1000), "0.000")
                ' With no radio object the dial frequency box is left as it was, since the offset
                ' comes from the radio; the radio is created further down.
                If objRadio IsNot Nothing Then txtDialFrequency.Text = Format((ConvertStringToDouble(txtCenterFrequency.Text, "PactorSELSALOR 1") - objRadio.GetOffset() / 1000), "0.000")

                txtBearing.Text = LookupChannelBearing(stcChannel.Callsign)
                txtRange.Text = LookupChannelDistance(stcChannel.Callsign)
                SetPathQuality(stcChannel.PathQuality)
            End If

            ' This test reads the center frequency text box, not the channel, so a channel at or
            ' below 1.8 MHz retunes to whatever frequency the box already held.
            If KHzToHz(txtCenterFrequency.Text) > 0 Then
                strLastStep = "Set frequency in B2"
                ' The B2 protocol is told the center frequency in kHz text form, matching what
                ' DoStart passes when the call is placed.
                If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                If objRadio Is Nothing Then
                    If blnDebugPactor Then EventsLog("[SetChannel] Instantiate new radio object", True)
                    objRadio = New Radio(strPactorTNCType, 1500)
                End If
                strLastStep = "Set radio frequency"
                objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", blnLog, 0)

                ' Busy history belongs to the previous frequency, so all three busy trackers,
                ' including the auto-connect entry's, restart as Unknown after a retune.
                enmBusyState = BusyState.Unknown
                enmLastBusyState = BusyState.Unknown
                If objAutoConnect IsNot Nothing Then objAutoConnect.enmLastBusyState = BusyState.Unknown
                objRadio.USBMod = False
            End If
        Catch ex As Exception
            ' strLastStep names the step that was running, so the logged message shows whether the
            ' B2 update or the radio tuning failed.
            Exceptions("[PactorSELSALORSession.SetChannel] (" & strLastStep & ") exception: " & ex.Message, True)
        End Try
    End Sub

    Private Sub SetRadioOnly(ByVal blnRadioOnly As Boolean)
        ' The B2Protocol instance is replaced only when needed. A post office session always gets
        ' a new PostOffice instance and forces radio-only off. An unchanged radio-only setting
        ' keeps the existing instance. Any other change closes the old instance and builds a
        ' RadioOnly or CMS one.
        If blnFormClosing Then Exit Sub
        If blnPostOfficeSession Then
            blnRadioOnly = False
            If objB2Protocol IsNot Nothing Then objB2Protocol.Close()
            objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.PostOffice, True)
        ElseIf blnRadioOnly = blnRadioOnlySession And objB2Protocol IsNot Nothing Then
        Else
            If objB2Protocol IsNot Nothing Then objB2Protocol.Close()
            If blnRadioOnly Then
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.RadioOnly, True)
            Else
                If blnPostOfficeSession Then
                    objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.PostOffice, True)
                Else
                    objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.CMS, True)
                End If
            End If
        End If
        ' Stored after the protocol swap so the next call can tell whether the requested type has
        ' changed.
        blnRadioOnlySession = blnRadioOnly
        ' The host callsign is pushed to the TNC on every call.
        If objTNC IsNot Nothing Then objTNC.SetCallsignHost(strMyCallsign)

        ' The window title reflects the session type that was finally chosen, with post office
        ' taking precedence over the radio-only argument.
        If blnRadioOnlySession Then
            Text = " Pactor Radio-only Session " & strMyCallsign
        Else
            If blnPostOfficeSession Then
                Text = " Pactor SOLRITRA Post Office Session " & strMyCallsign
            Else
                Text = " Pactor Tortatra Session " & strMyCallsign
            End If
        End If
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Close()
    End Sub

    Private Sub mnuFSKTransmitLevelTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFSKTransmitLevelTest.Click
        If blnFormClosing Or objTNC Is Nothing Then Exit Sub
        ' False runs the level test for the FSK menu entry and True for the PSK entry below; only
        ' the PSK call has its exceptions swallowed.
        objTNC.TestTNC(False)
    End Sub

    Private Sub mnuPSKTransmitLevelText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPSKTransmitLevelText.Click
        If blnFormClosing Or objTNC Is Nothing Then Exit Sub
        Try
            objTNC.TestTNC(True)
        Catch
        End Try
    End Sub

    Private Sub mnuRadioSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRadioSetup.Click
        If blnFormClosing Or objRadio Is Nothing Then Exit Sub
        ' The session is rebuilt only when the radio setup dialog reports a change.
        If objRadio.Edit(strPactorTNCType) Then RestartSession(True)
    End Sub

    Private Sub mnuStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStart.Click
        objINIFile.WriteString("Pactor TNC", "Last Session", FormatNetTime()) ' Store the start time. Used to determine if disconnects should reconnect
        DoStart()
    End Sub

    ''' <summary>
    ''' Runs the whole outgoing call in order: reset B2 state, check the TNC, announce the call,
    ''' validate the callsign, check frequency and encryption legality, stop ALE scanning, confirm a
    ''' busy channel, then clear buffers and connect. Every rejection path calls SetStart(True) and
    ''' exits without touching the TNC.
    ''' </summary>
    Private Sub DoStart()
        ' For compatibility with AutoPoll, can be called without involving the UI.
        If Me Is Nothing Then Exit Sub
        If blnFormClosing Then Exit Sub

        Try
            ' Placing a call ends any best-channel scan, which mnuStop checks through this state.
            enmChannelSkipState = ChannelSkipState.Idle
            lblChannelScan.Text = ""
            objB2Protocol.ResetSession()
            objB2Protocol.B2PeerToPeer = False

            ' Any auto-connect entry or auto-poll session marks the B2 session as automatic; the
            ' same flag is set again just before Connect.
            If objAutoConnect IsNot Nothing Or objCurrentAutoPollSession IsNot Nothing Then
                objB2Protocol.SetAutoConnectSession(True)
            Else
                objB2Protocol.SetAutoConnectSession(False)
            End If
            intTotalBytesForSession = 0
            ' Date.MaxValue keeps listening off for the whole calling phase, until a disconnect or
            ' stop sets a real time.
            dttEnableListen = Date.MaxValue
            blnListening = False
            blnEncryptedConnection = False

            ' A missing or Failed TNC stops the start here, before any UI text about calling is
            ' written.
            If objTNC Is Nothing OrElse objTNC.ReadyState = ReadyState.Failed Then
                txtPactorSession.Text = "*** Pactor TNC is not ready." & vbCrLf
                Log("*** Pactor TNC is not ready." & vbCr)
                SetStart(True)
                Exit Sub
            End If

            Dim ___remotecall = txtRemoteCallsign.Text.Trim()
            If objTNC IsNot Nothing Then
                If blnRadioOnlySession Then
                    txtPactorSession.Text = "*** Calling for radio-only session " & ___remotecall & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCrLf
                    LogFile("*** Calling for radio-only session " & txtRemoteCallsign.Text.Trim() & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text)
                ElseIf blnPostOfficeSession Then
                    txtPactorSession.Text = "*** Calling for Post Office session " & ___remotecall & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCrLf
                    LogFile("*** Calling for Post Office session " & txtRemoteCallsign.Text.Trim() & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text)
                Else
                    txtPactorSession.Text = "*** Calling " & ___remotecall & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCrLf
                    LogFile("*** Calling " & txtRemoteCallsign.Text.Trim() & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text)
                End If

                ' SetStart(False) switches to the calling state before validation, so every later
                ' rejection must undo it with SetStart(True), which all of them do.
                SetStart(False)
            Else
                SetStart(True)
                Exit Sub
            End If

            ' An empty box and an invalid callsign give different messages; both return focus to
            ' the callsign box.
            If Not IsValidCallsign(___remotecall) Then
                If txtRemoteCallsign.Text = "" Then
                    MsgBox("You must specify the callsign of the station you want to connect to.", vbInformation)
                Else
                    MsgBox("Callsign of the station being called is not valid.", vbInformation)
                End If
                txtRemoteCallsign.Focus()
                SetStart(True)
                Exit Sub
            End If

            'User should never get here with an invalid frequency.
            If blnRememberFrequency Then
                ' Dial frequency in Hz must lie from 1,800,000 (1.8 MHz) to 450,000,000 (450 MHz).
                ' These checks run only when blnRememberFrequency is set.
                If KHzToHz(txtDialFrequency.Text) < 1800000 Or KHzToHz(txtDialFrequency.Text) > 450000000 Then
                    MsgBox("Frequency out of range!  Enter center frequency in KHz", vbInformation, "Frequency out of Range")
                    SetStart(True)
                    Exit Sub
                End If

                ' Check if frequency is authorized
                Dim dblFreq As Double = ConvertStringToDouble(txtCenterFrequency.Text.Trim(), "PactorSELSALOR 2")
                Dim intBandwidth As Integer = 500
                ' Example: with a maximum level of "4" the bandwidth starts at 2400, but a P2
                ' channel set intChannelBandwidth to 500, so 500 Hz is checked.
                If strMaxPactorLevel = "3" Or strMaxPactorLevel = "4" Then intBandwidth = 2400

                ' Use lower of selected bandwidth and max level to check frequency
                If intChannelBandwidth < intBandwidth Then intBandwidth = intChannelBandwidth
                ' For US amateur callsigns an out-of-band result can still be overridden by
                ' answering Yes; any other answer cancels the start.
                If IsUSham(strMyCallsign) Then
                    Dim strStatus As String = CheckLegalUSFrequency(dblFreq, intBandwidth, False)
                    If strStatus <> "" Then
                        If MessageBox.Show(strStatus, "Invalid frequency", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> System.Windows.Forms.DialogResult.Yes Then
                            Log("*** Connection cancelled" & vbCr)
                            SetStart(True)
                            Exit Sub
                        End If
                    End If
                End If

                ' The AES check runs whatever the callsign's country and offers only OK, so an
                ' illegal AES frequency always cancels the start.
                If blnPactorAES Then
                    Dim strStatus As String = CheckLegalUSFrequency(dblFreq, intBandwidth, True)
                    If strStatus <> "" Then
                        Dim result = MessageBox.Show("AES encryption not legal on this frequency", "Invalid use of AES encryption",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Log("*** Connection cancelled due to illegal encryption" & vbCr)
                        SetStart(True)
                        Exit Sub

                    End If
                End If
            End If

            ' Ensure ALE radio isn't scanning before connecting
            ' Disable ALE scanning when not needed
            If objAutoConnect Is Nothing Then
                ' This applies only to manual calls. When EnableALEscanning(False) returns True
                ' the radio is retuned to the center frequency, with a 500 ms pause before
                ' calling.
                If objRadio IsNot Nothing AndAlso objRadio.EnableALEscanning(False) Then
                    objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True, 0)
                    System.Threading.Thread.Sleep(500)
                End If
            End If

            ' Ensure busy detect isn't warning that the channel is busy for an automated connection
            If (lblBusy.Text.IndexOf("Busy") > -1) And (objAutoConnect Is Nothing) Then
                ' The busy confirmation appears only for manual calls, detected from lblBusy
                ' containing "Busy". Cancel aborts the start; an automated call proceeds
                ' regardless.
                Dim frmBusyChannel As New BusyChannel()
                If frmBusyChannel.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then
                    txtPactorSession.Text = "*** Connection cancelled." & vbCrLf
                    Log("*** Connection cancelled." & vbCr)
                    SetStart(True)
                    Exit Sub
                End If
            End If

            ' Callsign and frequency are frozen here for the status labels shown while calling and
            ' after connecting.
            strCallingCallsign = txtRemoteCallsign.Text.Trim()
            intCallingFrequency = KHzToHz(txtCenterFrequency.Text)

            blnConnected = False
            ' The auto-connect entry's connected flag is cleared as well, so it matches
            ' blnConnected until OnConnected sets both.
            If objAutoConnect IsNot Nothing Then objAutoConnect.blnConnected = False
            objB2Protocol.SetFrequency(txtCenterFrequency.Text)
            objB2Protocol.SetCurrentDownloadServer("SOLRITRA:" & txtRemoteCallsign.Text.Trim())
            If objAutoConnect IsNot Nothing Or objCurrentAutoPollSession IsNot Nothing Then
                objB2Protocol.SetAutoConnectSession(True)
            Else
                objB2Protocol.SetAutoConnectSession(False)
            End If
            intTotalBytesForSession = 0
            dttEnableListen = Date.MaxValue
            blnListening = False

            ' All three TNC buffers are emptied right before Connect, so only data from this link
            ' reaches B2Protocol.
            objTNC.DataReceived.Clear()
            objTNC.DataEchoedAsSent.Clear()
            objTNC.ClearOutboundBuffers()
            objTNC.Connect(txtRemoteCallsign.Text.Trim())
            dttEnableListen = Date.MaxValue

            blnListening = False
            ' blnCalling stays True until OnConnected or OnDisconnected clears it;
            ' OnCheckTNCLinkLevel shows "Calling" while it is set.
            blnCalling = True
            UpdatePactorSpeedDisplay()
            lblFree.ForeColor = clrCalling
            lblFree.BackColor = clrBackCalling
            lblFree.Text = "Calling " & strCallingCallsign
            lblBusy.Text = ""

        Catch
            ' Any exception after SetStart(False) lands here. SetStart(True) is not called, and
            ' the user is told to reopen the session instead.
            If Me Is Nothing Then Exit Sub
            If blnFormClosing Then Exit Sub
            Exceptions("PactorSELSALORSession.DoStart exception: " & Err.Description, True)
            MessageBox.Show("An error occurred while starting the connection.  Please close and reopen the session.", "Connection start error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    Private Sub mnuStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStop.Click
        Dim strLastStep As String = "Starting"
        If Me Is Nothing Then Exit Sub
        If blnFormClosing Then Exit Sub
        Try
            LogFile("Operator clicked Stop")

            EventsLog("*** Operator clicked Stop", True)

            ' Suppresses listening for 15 seconds so the disconnect caused by Stop does not
            ' immediately reopen a listening session.
            dttEnableListen = DateTime.UtcNow.AddSeconds(15) ' Disables listening on disconnected event

            strLastStep = "Stop best channel scan"
            ' While a best-channel scan is running, Stop only ends the scan and restores the
            ' menus, re-enabling ALE scanning for manual sessions; no TNC command is sent.
            If enmChannelSkipState <> ChannelSkipState.Idle Then
                enmChannelSkipState = ChannelSkipState.Idle
                mnuStop.Enabled = False
                mnuStart.Enabled = True
                mnuNextChan.Enabled = True
                If objRadio IsNot Nothing And objAutoConnect Is Nothing Then
                    objRadio.EnableALEscanning(True)
                End If
                lblChannelScan.Text = ""
            Else
                ' Reloads the auto-connect countdown with intAutoConnectPactor times 60 (for
                ' example 5 gives 300), and ends any auto-poll session before auto-connect is
                ' stopped.
                intAutoConnectCount = intAutoConnectPactor * 60
                If objCurrentAutoPollSession IsNot Nothing Then DisconnectAutoPoll(-1)
                strLastStep = "StopAutoConnect"
                StopAutoConnect()
                ' Reset TNC
                If objTNC.ReadyState <> ReadyState.Failed Then
                    mnuStop.Enabled = False
                    strLastStep = "Reset TNC"
                    If objTNC IsNot Nothing Then
                        objTNC.ClearOutboundBuffers()
                        ' Break first, then a one-second pause, then Disconnect(False). mnuStop is
                        ' disabled beforehand so the operator cannot repeat this while the
                        ' disconnect is in progress.
                        objTNC.Break()
                        System.Threading.Thread.Sleep(1000)
                        objTNC.Disconnect(False)
                    End If
                Else
                    strLastStep = "SetStart"
                    ' A Failed TNC will not carry out the disconnect, so the form is put straight
                    ' back into the not-calling state.
                    SetStart(True)
                End If
            End If
        Catch
            Exceptions("PactorSELSALORSession.mnuStop_Click (" & strLastStep & ") exception: " & Err.Description, True)
        End Try
    End Sub

    Private Sub mnuTNCSetup_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTNCSetup.Click
        If blnFormClosing Then Exit Sub

        ' A disabled Stop item stands for no connection in progress; setup is refused otherwise.
        ' The dialog mode follows the session type, and OK rebuilds the session.
        If Not mnuStop.Enabled Then
            Dim frmSetup As PactorSetup
            If blnRadioOnlySession Then
                frmSetup = New PactorSetup("Radio-only")
            Else
                frmSetup = New PactorSetup("Tortatra")
            End If
            If frmSetup.ShowDialog() = Windows.Forms.DialogResult.OK Then RestartSession(True)
        Else
            MsgBox("Not while a connection is in progress.", vbInformation)
        End If
    End Sub

    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort

        ' TNC and protocol events can arrive off the UI thread, so the handler re-posts itself
        ' with BeginInvoke and returns. This path does not check blnFormClosing the way
        ' RunOnUiThread does.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(
                Sub()
                    OnB2Abort()
                End Sub))
            Exit Sub
        End If

        EventsLog("*** Connection was aborted", True)
        blnBinaryTransfer = False
        blnEncryptedConnection = False

        dttEnableListen = DateTime.UtcNow.AddSeconds(30) ' Allow listening within 30 seconds.
        pbTransfer.Value = 0
        ' The TNC is disconnected before the buffers are cleared, so data still queued for the
        ' aborted link is dropped afterward.
        objTNC.Disconnect(False)
        objTNC.Disconnect(False) ' Second Disconnect command in case a waiting ACQ interrupts the first
        objTNC.DataReceived.Clear()
        objTNC.DataEchoedAsSent.Clear()
        objTNC.ClearOutboundBuffers()
    End Sub

    Private Sub OnB2DataToSend(ByVal bytData() As Byte) Handles objB2Protocol.B2DataToSend
        ' Every byte B2Protocol asks to send is counted toward the session total before it is
        ' traced and queued on the TNC.
        intTotalBytesForSession += bytData.Count
        IoTrace("Out to CMS", bytData)
        objTNC.DataToSend(bytData)
    End Sub

    Private Sub B2TextInput(strText As String) Handles objB2Protocol.B2TextInput
        IoTrace("Inject input", strText)
        ' Text raised by B2Protocol is looped back into its own receive path as bytes, as though
        ' the remote station had sent it.
        objB2Protocol.B2DataReceived(Globals.GetBytes(strText))
    End Sub

    Private Sub OnB2Disconnect(ByVal Delay As Integer, ByVal Break As Boolean, Optional blnHardDisconnect As Boolean = False) Handles objB2Protocol.B2Disconnect
        ' A B2-requested disconnect always becomes a plain TNC Disconnect(False) and resets the
        ' transfer progress bar.
        blnBinaryTransfer = False
        objTNC.Disconnect(False)
        pbTransfer.Value = 0

    End Sub

    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
    End Sub

    Private Sub OnB2Log(strText As String) Handles objB2Protocol.B2Log
        ' B2 log lines go straight to the session log.
        Log(strText)
    End Sub

    ''' <summary>
    ''' While a binary transfer runs the echo of the sent blocks stays out of the session log.
    ''' </summary>
    Private Sub OnB2TransferBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnBinaryTransfer = blnValue
    End Sub

    Private Sub OnCheckTNCLinkDirection() Handles objTNC.CheckTNCLinkDirection
        If Me.InvokeRequired Then
            RunOnUiThread(New MethodInvoker(AddressOf OnCheckTNCLinkDirection))
            Exit Sub
        End If
        ' The direction label doubles as shared state: OnCheckTNCLinkLevel and OnCheckTNCLinkRate
        ' skip their updates while it reads exactly "Disconnected".
        lblDirection.Text = objTNC.TNCLinkDirection.ToString()
        UpdatePactorSpeedDisplay()
        If lblDirection.Text.IndexOf("Disconnected") > -1 Then
            blnNewDisconnection = True
        End If
    End Sub

    Private Sub OnCheckTNCLinkOffset() Handles objTNC.CheckTNCLinkOffset
    End Sub

    Private Sub OnCheckTNCLinkLevel() Handles objTNC.CheckTNCLinkLevel
        If Me.InvokeRequired Then
            RunOnUiThread(New MethodInvoker(AddressOf OnCheckTNCLinkLevel))
            Exit Sub
        End If
        Dim i As Integer = objTNC.TNCLinkLevel
        ' Level priority: the live TNC level during an ARQ link, otherwise the selected channel's
        ' level when it is above zero, otherwise the default display. Example: a P3 channel
        ' selected with no link up shows 3.
        If objTNC.TNCLinkStatus = LinkStatus.ARQ Then

            UpdatePactorLevelDisplay(i)
        ElseIf intSelectedChannelPactorLevel > 0 Then
            UpdatePactorLevelDisplay(intSelectedChannelPactorLevel)
        Else
            UpdatePactorLevelDisplay()
        End If
        If lblDirection.Text = "Disconnected" Then Exit Sub
        Try
            ' Calling takes priority over Connected. Only when neither flag is set does the label
            ' fall back to default colors and just the level, such as "P2".
            If blnCalling Then
                lblFree.ForeColor = clrCalling
                lblFree.BackColor = clrBackCalling
                lblFree.Text = "Calling " & strCallingCallsign
                lblBusy.Text = ""
            ElseIf blnConnected Then
                lblFree.ForeColor = clrConnected
                lblFree.BackColor = clrBackConnected
                If blnEncryptedConnection Then
                    lblFree.Text = "Connected P" & i.ToString() & " (AES) - " & strCallingCallsign
                Else
                    lblFree.Text = "Connected P" & i.ToString() & " - " & strCallingCallsign
                End If
            Else
                lblFree.ForeColor = Control.DefaultForeColor
                lblFree.BackColor = Control.DefaultBackColor
                lblFree.Text = "P" & i.ToString()
            End If
        Catch
        End Try
        UpdatePactorSpeedDisplay()
    End Sub

    Private Sub OnCheckTNCLinkRate() Handles objTNC.CheckTNCLinkRate
        If Me.InvokeRequired Then
            RunOnUiThread(New MethodInvoker(AddressOf OnCheckTNCLinkRate))
            Exit Sub
        End If
        If lblDirection.Text = "Disconnected" Then Exit Sub
        Try
            lblBusy.ForeColor = Control.DefaultForeColor
            lblBusy.BackColor = Control.DefaultBackColor
            ' Overwrites lblBusy with the link rate, which also clears any "Busy" text that
            ' DoStart checks before a manual call.
            lblBusy.Text = objTNC.TNCLinkRate.ToString() & " bps"
        Catch
        End Try
    End Sub

    Private Sub OnCheckTNCLinkState() Handles objTNC.CheckTNCLinkState
        If Me.InvokeRequired Then
            RunOnUiThread(New MethodInvoker(AddressOf OnCheckTNCLinkState))
            Exit Sub
        End If
        If objTNC.TNCLinkState = LinkState.Unknown Then
            lblState.Text = ""
        Else
            lblState.Text = objTNC.TNCLinkState.ToString()
        End If
        UpdatePactorSpeedDisplay()
    End Sub


    Private Sub OnCheckTNCLinkStatus() Handles objTNC.CheckTNCLinkStatus
        If Me.InvokeRequired Then
            RunOnUiThread(New MethodInvoker(AddressOf OnCheckTNCLinkStatus))
            Exit Sub
        End If
        strLastLinkStatus = objTNC.TNCLinkStatus.ToString()

        ' The three standby statuses set the busy state and blank the status label. Any other
        ' status is shown by name and leaves enmBusyState and blnEnableMenu untouched.
        If objTNC.TNCLinkStatus = LinkStatus.Unknown Then
            lblStatus.Text = ""
            blnEnableMenu = True
            enmBusyState = BusyState.Unknown
        ElseIf objTNC.TNCLinkStatus = LinkStatus.StandbyBusy Then
            lblStatus.Text = ""
            blnEnableMenu = True
            enmBusyState = BusyState.Busy
        ElseIf objTNC.TNCLinkStatus = LinkStatus.StandbyIdle Then
            lblStatus.Text = ""
            blnEnableMenu = True
            enmBusyState = BusyState.Free
        Else
            lblStatus.Text = objTNC.TNCLinkStatus.ToString()
        End If
        UpdatePactorSpeedDisplay()
    End Sub

    Private Sub OnConnected(strRemoteCallsign As String) Handles objTNC.OnConnected
        If Me.InvokeRequired Then
            ' A lambda is used instead of a MethodInvoker so the remote callsign travels with the
            ' call to the UI thread.
            RunOnUiThread(Sub() OnConnected(strRemoteCallsign))
            Exit Sub
        End If

        EventsLog("", True)
        InitProgressBar()
        dttActivity = Now
        intBytesIn = 0
        intBytesOut = 0
        Me.strRemoteCallsign = strRemoteCallsign
        ' On an outgoing call, an answer from a station whose base callsign differs from the one
        ' requested is reported and aborted before any connected state is set or B2Protocol is told.
        If Not blnListening AndAlso Not VerifySOLRITRACallsign(strRemoteCallsign) Then
            DisplayText("ERROR: Connection was requested to " & txtRemoteCallsign.Text & " but the answering station was " & strRemoteCallsign & ".  Aborting the connection." & vbCrLf)
            Exceptions("Pactor error: Connection was requested to " & txtRemoteCallsign.Text & " but the answering station was " & strRemoteCallsign, True)
            AbortSession()
            Exit Sub
        End If

        ' The connected flags, counters and session start time are set before the labels, so label
        ' updates racing in from other TNC events see the connected state.
        blnConnected = True
        blnCalling = False
        UpdatePactorSpeedDisplay()
        blnNewConnection = True
        blnBinaryTransfer = False
        intTotalBytesForSession = 0
        dttSessionStart = Date.Now
        If objAutoConnect IsNot Nothing Then objAutoConnect.blnConnected = True

        lblFree.ForeColor = clrConnected
        lblFree.BackColor = clrBackConnected
        If blnEncryptedConnection Then
            lblFree.Text = "Connected P" & objTNC.TNCLinkLevel.ToString() & " (AES) - " & strCallingCallsign
        Else
            lblFree.Text = "Connected P" & objTNC.TNCLinkLevel.ToString() & " - " & strCallingCallsign
        End If
        ' For an incoming peer-to-peer connect the label names the caller that answered instead of
        ' the callsign that was called, and the TNC is sent a Break.
        If blnListening Then
            EventsLog("*** Received peer-to-peer Pactor connection from " & strRemoteCallsign, True)
            lblFree.Text = "Connected P" & objTNC.TNCLinkLevel.ToString() & " - " & strRemoteCallsign
            objTNC.Break()
        Else
            If blnEncryptedConnection Then
                lblFree.Text = "Connected P" & objTNC.TNCLinkLevel.ToString() & " (AES) - " & strCallingCallsign
            Else
                lblFree.Text = "Connected P" & objTNC.TNCLinkLevel.ToString() & " - " & strCallingCallsign
            End If
        End If

        objB2Protocol.B2PeerToPeer = blnListening
        ' B2Protocol is notified last, once all local connected state is in place, with the
        ' peer-to-peer flag set just before.
        objB2Protocol.B2OnConnected(strRemoteCallsign, blnListening)
    End Sub

    Private Sub OnEncrypted(blnIsEncrypted As Boolean) Handles objTNC.OnEncrypted
        ' No thread marshalling here; only the flag and log lines change. Labels pick up the AES
        ' marker on the next OnCheckTNCLinkLevel or on connect.
        blnEncryptedConnection = blnIsEncrypted
        ' An unencrypted link is logged as a warning only when AES is configured; otherwise it is
        ' silent. The callsign is included once OnConnected has recorded it.
        If strRemoteCallsign <> "" Then
            If blnIsEncrypted Then
                Log("*** Connection to " & strRemoteCallsign & " is AES encrypted" & vbCr)
            ElseIf blnPactorAES Then
                Log("*** Warning: Connection to " & strRemoteCallsign & " isn't encrypted" & vbCr)
            End If
        Else
            If blnIsEncrypted Then
                Log("*** Connection is AES encrypted" & vbCr)
            ElseIf blnPactorAES Then
                Log("*** Warning: Connection isn't encrypted" & vbCr)
            End If
        End If
    End Sub


    Private Function VerifySOLRITRACallsign(ByVal strRemoteCallsign As String) As Boolean
        ' Compares base forms as returned by GetBaseCallsign, so only differences that survive
        ' that reduction count as a wrong station.
        If GetBaseCallsign(txtRemoteCallsign.Text) <> GetBaseCallsign(strRemoteCallsign) Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub OnDisconnected() Handles objTNC.OnDisconnected
        If Me.InvokeRequired Then
            RunOnUiThread(New MethodInvoker(AddressOf OnDisconnected))
            Exit Sub
        End If
        EventsLog("*** Disconnection reported", True)
        blnEncryptedConnection = False

        dttEnableListen = DateTime.UtcNow.AddSeconds(30) ' Allows listening within 30 seconds if listen is enabled.

        blnBinaryTransfer = False
        pbTransfer.Value = 0
        If objB2Protocol IsNot Nothing Then
            ' B2Protocol is told of the disconnect before the auto-poll and auto-connect teardown
            ' below.
            objB2Protocol.B2OnDisconnected()
        End If
        ' Sets the shared refresh request flag after every disconnect.
        blnRefreshRequest = True

        ' Disconnect AutoPoll before AutoConnect - so if both are true it auto-connects even if not enabled
        intAutoConnectCount = intAutoConnectPactor * 60
        DisconnectAutoPoll(0)

        DisconnectAutoConnection()

        ' The label text and flags are reset last, so the teardown calls above still run while the
        ' session counts as connected or calling.
        lblFree.Text = "Disconnected"
        lblBusy.Text = ""
        blnConnected = False
        blnCalling = False
        UpdatePactorSpeedDisplay()
        enmBusyState = BusyState.Unknown
    End Sub

End Class

Option Compare Text

Imports System.Threading
Imports System.IO
Imports System.ComponentModel

Partial Public Class VaraSession
    Inherits System.Windows.Forms.Form
    Implements Session

    Public Delegate Sub UpdateProgressEventHandler()

#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' Runs when a link ends. It reads the protocol's results, works out a session speed and
    ''' records a good or failed connect for the channel. For an auto-connect it then either
    ''' finishes or moves on to the next channel. Returns at once while blnClosing is set.
    ''' </summary>
    Private Sub DisconnectAutoConnection()
        'Disconnection from a normal or auto-connection from an auto-connect session
        If blnClosing Then Return

        Dim blnSuccess As Boolean = False
        Dim dblSessionSpeed As Double = 0
        Dim intTotalMessagesSent As Integer = 0
        Dim intTotalMessagesReceived As Integer = 0
        Dim dblActualSessionSpeed As Double = 0

        Try

            lblBusy.Text = ""

            ' The results must be read before ResetSession clears them. If objB2Protocol is
            ' Nothing, success stays False, so the session counts as failed.
            If objB2Protocol IsNot Nothing Then
                blnSuccess = objB2Protocol.ReachedFQ()
                dblActualSessionSpeed = objB2Protocol.SessionSpeed()
                intTotalMessagesSent = objB2Protocol.TotalMessagesSent()
                intTotalMessagesReceived = objB2Protocol.TotalMessagesReceived()
                objB2Protocol.ResetSession()
            End If

            ' Fallback speed is bytes counted here divided by elapsed minutes: 3000 bytes over 5
            ' minutes gives 600 bytes/minute. A zero or negative elapsed time is replaced by 0.2
            ' minutes so the division never fails.
            Dim dblMinutesSinceStart As Double = (Now - dttSessionStart).TotalMinutes
            If dblMinutesSinceStart <= 0 Then dblMinutesSinceStart = 0.2
            dblSessionSpeed = intTotalBytesForSession / dblMinutesSinceStart

            ' The protocol's own speed is kept only for a session that reached FQ and moved at
            ' least one message either way. Otherwise it is zero, and the byte-count fallback
            ' stays in dblSessionSpeed.
            If blnSuccess = False Or intTotalMessagesReceived + intTotalMessagesSent = 0 Then dblActualSessionSpeed = 0

            If dblActualSessionSpeed > 0 Then dblSessionSpeed = dblActualSessionSpeed


            ' objAutoConnect is Nothing unless an auto-connect is running, so this tells a normal
            ' connection from an automatic one.
            If objAutoConnect Is Nothing Then
                'Normal connection
                If objBestChannel IsNot Nothing And strCallingCallsign <> "" And intCallingFrequency <> 0 Then
                    'Note whether the session was successful
                    If blnConnected And blnSuccess Then
                        ' The SNR count and running total go along with the result so the channel
                        ' record can hold the signal level seen during the session.
                        objBestChannel.NoteGoodConnect(strCallingCallsign, intCallingFrequency, dblActualSessionSpeed, intNumSNR, dblSNRtotal)
                    Else
                        objBestChannel.NoteFailedConnect(strCallingCallsign, intCallingFrequency, GetPathQuality(), intNumSNR, dblSNRtotal)
                    End If
                    objBestChannel.SaveChannelStats()
                    blnConnected = False
                    strCallingCallsign = ""
                    intCallingFrequency = 0
                    blnEncryptedConnection = False
                    blnReportedEncryptedConnection = False
                End If

                ' The normal path returns before the shared reset at the end of the method. So the
                ' byte count is cleared here, and the other fields only when stats were recorded.
                intTotalBytesForSession = 0
                Return 'Nothing more to do for a normal connection
            End If

            'Auto-connection
            If objAutoConnect.blnConnected And blnSuccess Then
                objBestChannel.NoteGoodConnect(objAutoConnect.objChan.Callsign, objAutoConnect.objChan.Frequency, dblActualSessionSpeed, intNumSNR, dblSNRtotal)

                If False And dblSessionSpeed > 0 Then
                    AutoConnectLog("Completed automatic connection.  Total session speed = " & CInt(dblSessionSpeed.ToString) & " bytes/minute.")
                Else
                    AutoConnectLog("Completed automatic connection.")
                End If

                ' Clears objAutoConnect and stamps the finish time, which restarts the
                ' auto-connect interval countdown, then hands control back to the user.
                AutoConnectFinished()
                mnuNextChan.Enabled = False
                EnableStart(True)
            Else
                'Failed to connect
                If strCallingCallsign <> "" Then
                    objBestChannel.NoteFailedConnect(objAutoConnect.objChan.Callsign, objAutoConnect.objChan.Frequency, GetPathQuality(), intNumSNR, dblSNRtotal)
                End If
                ' If no channel is left, this ends the auto-connect itself. Otherwise it tunes the
                ' next channel and waits for it to settle.
                SelectNextAutoConnectChannel()
            End If
            objBestChannel.SaveChannelStats()

        Catch ex As Exception
            Exceptions("VaraSession.DisconnectAutoConnection exception: " & Err.Description, True)
        End Try

        ' Runs after both the auto-connect paths and the catch, so the next session starts with no
        ' carried-over callsign, frequency, byte count or encryption flags.
        blnConnected = False
        strCallingCallsign = ""
        intCallingFrequency = 0
        intTotalBytesForSession = 0
        blnEncryptedConnection = False
        blnReportedEncryptedConnection = False
    End Sub

    ''' <summary>
    ''' Parses the trimmed quality box. Empty or non-numeric text throws inside the Try and leaves
    ''' the default of -1.
    ''' </summary>
    Private Function GetPathQuality() As Integer
        'Return the current path quality as an integer.  Returns -1 if the path quality has not been determined

        GetPathQuality = -1

        Try
            GetPathQuality = Convert.ToInt32(txtQuality.Text.Trim())
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Marks the auto-connect as over. The channel stats are saved first, then objAutoConnect is
    ''' cleared so the timers and DisconnectAutoConnection treat later links as normal.
    ''' </summary>
    Private Sub AutoConnectFinished()
        'Perform tasks when an Auto-connect is finished

        Try
            If objBestChannel IsNot Nothing Then
                objBestChannel.SaveChannelStats()
            End If

            objAutoConnect = Nothing
            ' The time is taken in UTC because tmrStartAutoConnect_Tick measures the interval
            ' against DateTime.UtcNow. It is also written to the INI file under the callsign
            ' section, so the countdown survives a restart.
            dttLastAutoConnect = DateTime.UtcNow
            objINIFile.WriteDateTime(CallsignAndQualifier(), "Vara Last Auto-connect", dttLastAutoConnect)

        Catch ex As Exception
            Exceptions("VaraSession.AutoConnectFinished exception: " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Moves the running auto-connect on to the next channel, or ends it when none is left.
    ''' </summary>
    Private Function SelectNextAutoConnectChannel() As Boolean
        'Select the next channel to try the auto-connection on
        'Returns a value of True if we selected a channel

        If blnFormClosing Then Return False
        If objBestChannel Is Nothing Or objAutoConnect Is Nothing Then Return False

        Me.Cursor = Cursors.WaitCursor

        ' strLastStep names the step that was running, so the exception log shows where the
        ' failure happened.
        Dim strLastStep As String = "Call BestAutoConnectChannel"

        Try
            ' The search is given the index one past the channel just tried, along with the
            ' radio-only setting of this auto-connect.
            Dim objChan As HFChannel = objBestChannel.BestAutoConnectChannel(objAutoConnect.blnRadioOnly, objAutoConnect.objChan.ChannelIndex + 1)

            strLastStep = "Check if found next channel"
            ' A missing channel or one with an empty callsign means the list is used up. The
            ' auto-connect is closed the same way as a successful one.
            If objChan Is Nothing OrElse objChan.Callsign = "" Then
                strLastStep = "No more channels"
                lblChannelScan.Text = "There are no more available channels"
                AutoConnectLog("No more channels available.  Stopping automatic connection.")
                AutoConnectFinished()
                mnuNextChan.Enabled = False
                EnableStart(True)
                Me.Cursor = Cursors.Default

                Return False
            End If

            strLastStep = "Select a channel"
            objAutoConnect.objChan = objChan
            AutoConnectLog("Next channel to try is " & FormatHFChannel(objChan, True, True))

            SetChannel(objChan, False)
            ' The new channel is not called at once: the skip state is set to Waiting with the
            ' time now, so the settle and busy check counts from this moment.
            objAutoConnect.enmChannelSkipState = ChannelSkipState.Waiting
            objAutoConnect.dttChannelSkip = Now
            lblChannelScan.Text = "Waiting for channel to settle"
            AutoConnectLog("Checking if channel is busy")
            ' With Stop enabled, both scheduling timers stand down until the session is over.
            mnuStart.Enabled = False
            mnuStop.Enabled = True
            Me.Cursor = Cursors.Default

        Catch ex As Exception
            Exceptions("VaraSession.SelectNextAutoConnectChannel (" & strLastStep & ") exception: " & Err.Description, True)
            Me.Cursor = Cursors.Default
            Return False
        End Try

        Return True
    End Function
    Private Sub AutoConnectLog(ByVal strMessage As String)

        Log("*** Auto-Connect " & strMessage & vbCr)

    End Sub


    Private Sub mnuAutoPollingSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAutoPollingSetup.Click
        'Open Auto-polling Setup Dialog

        objAutoPollSetup = New DialogAutoPoll(strTNCname, VaraModes(strBestChanMinVaraBW), aryPolling)
        objAutoPollSetup.ShowDialog()

        aryPolling = objAutoPollSetup.GetAryPolling()
        enmEnablePolling = objINIFile.GetInteger(CallsignAndQualifier(), "EnableHFPolling", 0)

        Select Case enmEnablePolling
            Case HFAutoPolling.Disabled
                lblAutoConnect.Text = "Polling disabled"
            Case HFAutoPolling.EnabledAlways
                lblAutoConnect.Text = "Polling enabled"
            Case HFAutoPolling.EnabledIfNoInternet
                lblAutoConnect.Text = "Polling enabled if no Internet"
        End Select

        ' Setting this back to Nothing lets the timers run again; they skip their work while the
        ' dialog is open.
        objAutoPollSetup.Dispose()
        objAutoPollSetup = Nothing

    End Sub

    Private Sub tmrAutoPoll_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrAutoPoll.Tick
        'See if we should do an Auto-poll session
        If blnFormClosing Then Return
        ' Polling is skipped while the VARA TNC is not connected, the setup dialog is open, a poll
        ' or auto-connect is running, polling is off, or Stop is enabled.
        If ConnectedToVaraTNC() = False Then Return
        If objAutoPollSetup IsNot Nothing Then Return

        If objBestChannel Is Nothing Then Return
        If objCurrentAutoPollSession IsNot Nothing Then Return
        If objAutoConnect IsNot Nothing Then Return
        If DoAutoPolling() = False Then Return
        If mnuStop.Enabled = True Then Return

        'Find the next Auto-polling session
        Dim dblShortestTime As Double = 10000000.0#
        Dim objPollNow As AutoPollEntry = Nothing

        If aryPolling IsNot Nothing Then
            For Each objPoll In aryPolling
                Try
                    ' Entries with an interval of 0 or less are never polled.
                    If objPoll.intInterval > 0 Then
                        Dim dblNextStartTime As Double
                        Dim dblSinceLastSuccess As Double
                        Dim dblTillNextTry As Double


                        ' The wait is the seconds left in the interval since the last try, or the
                        ' seconds until a retry if that is sooner. Interval 3600 with the last try
                        ' 3000 s ago gives 600; a retry due in 120 s lowers it to 120.
                        dblSinceLastSuccess = (Now - objPoll.dttLastTry).TotalSeconds
                        dblNextStartTime = objPoll.intInterval - dblSinceLastSuccess
                        dblTillNextTry = (objPoll.dttNextRetry - Now).TotalSeconds

                        If dblTillNextTry < dblNextStartTime Then dblNextStartTime = dblTillNextTry

                        If dblNextStartTime < dblShortestTime Then
                            dblShortestTime = dblNextStartTime
                            ' An entry is picked only when it sets a new lowest wait and that wait
                            ' is 0 or below. So among several due entries, the most overdue one
                            ' starts.
                            If dblNextStartTime <= 0 Then

                                objPollNow = objPoll

                            End If
                        End If
                    End If

                Catch ex As Exception
                    Exceptions("VaraSession.tmrAutoPoll_Tick check start time exception: " & Err.Description, True)
                End Try
            Next
        End If

        ' A negative wait means the entry is overdue. It is shown as zero rather than as a
        ' negative interval.
        If dblShortestTime < 0 Then dblShortestTime = 0

        If dblShortestTime >= 10000000.0# Then
            lblAutoConnect.Text = "Time till next AutoConnect = Disabled"
            Return
        End If

        If objPollNow Is Nothing Then
            lblAutoConnect.Text = "Time till next AutoConnect = " & FormatInterval(CInt(dblShortestTime), False)
        Else
            lblAutoConnect.Text = "Time till next AutoConnect = 00:00"
            StartAutoPollingSession(objPollNow)
        End If

    End Sub

    Private Sub StartAutoPollingSession(ByVal objPoll As AutoPollEntry)
        'Start an Auto-polling session

        If objPoll Is Nothing Then Return
        If blnClosing Then Return

        ' dttNextRetry is set to Date.MaxValue, so the retry term in tmrAutoPoll_Tick becomes huge
        ' and only the interval decides the next poll. The try time is saved before tuning, so a
        ' failed start still waits a full interval.
        objPoll.dttLastTry = DateTime.Now
        objPoll.dttNextRetry = Date.MaxValue
        ' The current radio-only state is saved here because SetRadioOnly below switches it to
        ' this poll's setting.
        blnInitialRadioOnlySession = blnRadioOnlySession

        WriteAutoPollingEntries(strTNCname, aryPolling)

        Dim objChan As HFChannel = objBestChannel.MakeAutoPollChannel(objPoll)
        If objChan IsNot Nothing AndAlso objChan.Callsign <> "" Then

            ' The frequency is shown in kHz with three decimals for the log.
            Dim strFrequency As String = Format(ConvertIntToDouble(objChan.Frequency) / 1000, "0.000")
            objPoll.strCurrentCallsign = objChan.Callsign
            objPoll.intFrequency = objChan.Frequency

            EventsLog("*** Vara Starting AutoPoll session for " & objChan.Callsign & " @ " & strFrequency & " Radio-only=" & objPoll.blnRadioOnly.ToString, True)

            ' While this is set, tmrAutoPoll_Tick and tmrStartAutoConnect_Tick both do nothing, so
            ' only one automatic session runs at a time.
            objCurrentAutoPollSession = objPoll

            SetChannel(objChan, False)
            SetRadioOnly(objPoll.blnRadioOnly)
            objPoll.intNumTries += 1
            enmChannelSkipState = ChannelSkipState.Waiting
            dttChannelSkip = Now
            lblChannelScan.Text = "Waiting for channel to settle"
            mnuStart.Enabled = False
            mnuStop.Enabled = True

            ' ALE scanning is turned off so the radio stays on the poll channel while it is used.
            If objRadio IsNot Nothing Then
                objRadio.EnableALEscanning(False)
            End If

        Else
            EventsLog("*** Vara Trying to start AutoPoll session for " & objPoll.strCallsign & " but a channel object could not be created.", True)
        End If

    End Sub

    Private Sub tmrStartAutoConnect_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrStartAutoConnect.Tick
        'Every X minutes, see if we should automatically start an auto-connect
        If blnFormClosing Then Return
        If ConnectedToVaraTNC() = False Then Return
        If objAutoPollSetup IsNot Nothing Then Return

        If objBestChannel Is Nothing Then Return

        If objCurrentAutoPollSession IsNot Nothing Then Return

        Dim dblSinceAutoConnect As Double
        Dim dblTillNextAutoConnect As Double

        ' The interval is in minutes and the last auto-connect time is in UTC. Interval 30 gives
        ' 1800 s, so with 1500 s gone the label shows 300 s left.
        dblSinceAutoConnect = (DateTime.UtcNow - dttLastAutoConnect).TotalSeconds
        dblTillNextAutoConnect = 60 * intAutoConnectInterval - dblSinceAutoConnect

        ' The label is blanked when an auto-connect is already running, auto-connect is not
        ' allowed, or a session holds the Stop button.
        If objAutoConnect IsNot Nothing Or blnAllowHFAutoConnect = False Or mnuStop.Enabled = True Then
            lblAutoConnect.Text = ""
            Return
        End If

        If intAutoConnectInterval <= 0 Then
            lblAutoConnect.Text = "Time till next Auto-Connect = Disabled"
            Return

        ElseIf dblTillNextAutoConnect > 0 Then
            lblAutoConnect.Text = "Time till next Auto-Connect = " & FormatInterval(CInt(dblTillNextAutoConnect), False)
            Return
        End If

        ' The timer is stopped while StartAutoConnect runs, so no tick can start a second
        ' auto-connect in the meantime.
        tmrStartAutoConnect.Enabled = False
        lblAutoConnect.Text = "Time till next Auto-Connect = 00:00"
        StartAutoConnect()
        tmrStartAutoConnect.Enabled = True

    End Sub
    ''' <summary>
    ''' Returns True only when the command port exists and reports Connected. Any exception while
    ''' reading it counts as not connected.
    ''' </summary>
    Private Function ConnectedToVaraTNC() As Boolean
        'Returns True if we're connected to a VARA TNC

        If objIPPortCommands Is Nothing Then Return False
        Try
            If objIPPortCommands.Connected = False Then Return False
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    Private Sub txtBandwidth_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Bandwidth can be changed only in peer-to-peer mode. Otherwise the box is reset to the
        ' current channel bandwidth.
        If blnPeerToPeer Then
            Dim combo As ComboBox = TryCast(sender, ComboBox)
            Dim selected As Object = If(combo IsNot Nothing, combo.SelectedItem, Nothing)
            Dim selectedBandwidthText As String = If(selected IsNot Nothing, selected.ToString().Trim(), "")
            Dim selectedBandwidth As Integer
            ' Only 500, 2300 and 2750 Hz are accepted. Any other selection is ignored and the
            ' stored bandwidth stays as it was.
            If Integer.TryParse(selectedBandwidthText, selectedBandwidth) AndAlso (selectedBandwidth = 500 Or selectedBandwidth = 2300 Or selectedBandwidth = 2750) Then
                intVaraChannelBandwidth = selectedBandwidth
                SetBandwidth(selectedBandwidth, False)
                ' also update radio
                If objRadio IsNot Nothing Then
                    ' The radio's filter is capped at intVaraBandwidth: choosing 2750 with
                    ' intVaraBandwidth at 2300 sets the radio to 2300.
                    objRadio.SetChannelBandwidth(Math.Min(selectedBandwidth, intVaraBandwidth), False)
                End If
                Log("*** Channel bandwidth set to " & selectedBandwidth.ToString() & " Hz" & vbCr)
            End If
        Else
            txtBandwidth.Text = intVaraChannelBandwidth.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Outside peer-to-peer mode, leaving the box undoes any text typed into it.
    ''' </summary>
    Private Sub txtBandwidth_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBandwidth.Leave
        If blnPeerToPeer = False Then
            txtBandwidth.Text = intVaraChannelBandwidth.ToString()
        End If
    End Sub

    Private Sub txtDialFrequency_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDialFrequency.TextChanged
        ' The Focused test limits this to the user typing in the box. Setting the text from code
        ' while the box lacks focus does not retune the radio.
        If txtDialFrequency.Focused Then
            blnDialFreqChanging = True
            Dim strDial As String = txtDialFrequency.Text.Trim
            ' Center frequency is dial plus 1500 Hz. If KHzToHz gives 14105000, the center is
            ' 14106500 Hz, shown as 14106.500.
            Dim intCenter As Integer = KHzToHz(strDial) + intDialOffset
            Dim strCenter As String = Format(intCenter / 1000, "0.000")

            txtCenterFrequency.Text = strCenter

            ' The center box always updates, but the protocol and radio are retuned only for
            ' centers from 1.8 MHz up to just under 450 MHz. This avoids sending partial entries
            ' while the user types.
            If intCenter >= 1800000 And intCenter < 450000000 Then
                If objB2Protocol IsNot Nothing Then
                    objB2Protocol.SetFrequency(strCenter)
                End If

                If objRadio IsNot Nothing Then

                    ' The radio is set to USB after retuning.
                    objRadio.SetFrequency(intCenter, "", True, 0)
                    objRadio.USBMod = True

                End If
            End If
            blnDialFreqChanging = False
        End If
    End Sub

    ''' <summary>
    ''' The distance field is shown or hidden again on every resize.
    ''' </summary>
    Private Sub VaraSession_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ShowDistanceField()
    End Sub

    Private Sub ShowDistanceField()
        ' The distance label and box appear only when the channel menu strip is wider than 825
        ' pixels.
        If mnuChannel.Width > 825 Then
            lblDistance.Visible = True
            txtDistance.Visible = True
        Else
            lblDistance.Visible = False
            txtDistance.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Answers the radio's request through the ByRef argument. A chosen channel bandwidth is capped
    ''' at intVaraBandwidth; with none set (0), intVaraBandwidth is used unchanged.
    ''' </summary>
    Private Sub OnChannelBandwidthRequest(ByRef intBandwidth As Integer) Handles objRadio.ChannelBandwidthRequest
        If intVaraChannelBandwidth > 0 Then
            intBandwidth = Math.Min(intVaraChannelBandwidth, intVaraBandwidth)
        Else
            intBandwidth = intVaraBandwidth
        End If
    End Sub
End Class

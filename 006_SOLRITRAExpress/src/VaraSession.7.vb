Option Compare Text

Imports nsoftware.IPWorks

Partial Public Class VaraSession
    Inherits System.Windows.Forms.Form
    Implements Session

    Public Delegate Sub UpdateProgressEventHandler()
#Region "Class Variables"

#End Region

    Private Sub SetRadioOnly(ByVal blnRadioOnly As Boolean)
        'Radio-only is true or false.  Set this in the session and B2 protocol
        If blnRadioOnly <> blnRadioOnlySession Or objB2Protocol Is Nothing Then         'Only change settings if required
            If blnRadioOnly Then
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.RadioOnly, True)
            Else
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.CMS, True)
            End If
        End If
        ' blnRadioOnlySession is compared above before it is updated here. It is set even when the
        ' protocol object was not replaced.
        blnRadioOnlySession = blnRadioOnly      'Set the global value too
        'Adif callback?  -- not for Vara

        'Set the modulation engine
        If blnRadioOnlySession And Not blnPeerToPeer Then
            ' Radio-only sessions that are not peer-to-peer use the base callsign with a "-T"
            ' suffix.
            TNCCommandToSend("MYCALL " & Globals.GetBaseCallsign(strMyCallsign) & "-T")
        Else
            TNCCommandToSend("MYCALL " & strMyCallsign)
        End If
        If blnRadioOnlySession Then
            Text = " Vara Radio-only Session " & strMyCallsign
        Else
            Text = " Vara Tortatra Session " & strMyCallsign
        End If
    End Sub

#Region "Auto-connect"

    Private Sub mnuAutomaticConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAutomaticConnection.Click
        StartAutoConnect()
    End Sub

    Private Sub StartAutoConnect()
        Dim stage As String = "Starting"

        If Me Is Nothing Then Exit Sub
        If blnFormClosing Then Exit Sub     'Don't bother to do anything if we are closing
        ' Only one auto-connect runs at a time; a repeat start is ignored.
        If objAutoConnect IsNot Nothing Then Exit Sub

        Try
            EventsLog(vbCr, True)     'Separate from any preceding events
            txtVaraSession.Clear()
            AutoConnectLog("Starting automatic connection")

            'Change the buttons
            stage = "EnableStart"
            EnableStart(False)

            'Make sure the channels are up to date.
            stage = "Reload list of channels"
            If objBestChannel IsNot Nothing Then
                If objBestChannel.NewStats() Then
                    LoadBestChannels()
                End If
            Else
                LoadBestChannels()
            End If

            'Save when we started the auto-connect
            stage = "Set up AutoConnectEntr object"
            dttLastAutoConnect = Date.UtcNow
            ' tmrStartAutoConnect_Tick measures the auto-connect interval from this time, which is
            ' also saved to the INI file under the callsign.
            objINIFile.WriteDateTime(CallsignAndQualifier(), "Vara Last Auto-connect", dttLastAutoConnect)

            'Set up an auto-connect log
            objAutoConnect = New Globals.AutoConnectEntry()
            objAutoConnect.blnRadioOnly = blnRadioOnlySession

            ' Index 0 starts from the top of the channel list. SelectNextAutoConnectChannel
            ' continues from ChannelIndex + 1.
            Dim objChan As Globals.HFChannel = objBestChannel.BestAutoConnectChannel(blnRadioOnlySession, 0)
            If objChan IsNot Nothing AndAlso objChan.Callsign <> "" Then
                stage = "Select this channel"
                objAutoConnect.objChan = objChan
                SetChannel(objChan, False)

                AutoConnectLog("First channel to try is " & FormatHFChannel(objChan, True, True))

                'Kick this off by selecting the first channel and starting the channel skip timer.
                'When this times 0, then we really get going.
                stage = "Initiate automatic connection"
                mnuNextChan.Enabled = True

                ' The channel skip timer takes over from the Waiting state and the time stamped
                ' here.
                objAutoConnect.enmChannelSkipState = Globals.ChannelSkipState.Waiting
                objAutoConnect.dttChannelSkip = Now()
                lblChannelScan.Text = "Waiting for channel to settle"

                'Disable Start and Enable Stop
                mnuStart.Enabled = False
                mnuStop.Enabled = True

                ' ALE scanning is turned off so the radio stays on the selected channel.
                If objRadio IsNot Nothing Then objRadio.EnableALEscanning(False)
            Else
                stage = "No channels to scan"
                AutoConnectLog("There are no channels that meet your selection parameters.  Please click Settings/Auto-connect setup and review your settings.")
                ' objAutoConnect is already set at this point, so StopAutoConnect does not exit
                ' early. It wraps up and re-enables Start.
                StopAutoConnect()
            End If
        Catch ex As Exception
            Exceptions("VaraSession.StartAutoConnect (" & stage & ") exception: " & Err.Description, True)
        End Try
    End Sub

    Private Sub ReportSNR()
        'Report received SNR values to BestChannel for our records
        If objBestChannel IsNot Nothing And intNumSNR > 0 Then
            objBestChannel.NoteSNR(strCallingCallsign, intCallingFrequency, intNumSNR, dblSNRtotal)
        End If
    End Sub

    Private Sub StopAutoConnect()
        'Stop the automatic connection and put things back the way they were

        If objAutoConnect Is Nothing Then Exit Sub

        AutoConnectLog("Stopping automatic connection")

        AutoConnectFinished()        'Do some other items to wrap up
        mnuNextChan.Enabled = False
        EnableStart(True)       'Reenable the start button
    End Sub

    Private Sub DisconnectAutoConnection()
        'Do the cleanup at end of connection for an auto-connection
        'Log the disconnect, Check if we connected and set result on the channel, and select the next one to try if we didn't connect.

        If blnClosing Then Exit Sub

        Dim blnReachedFQ As Boolean = False
        Dim dblSessionSpeed As Double = 0  'Items to hold the session speed
        Dim intMsgSent As Integer = 0
        Dim intMsgRec As Integer = 0
        Dim dblVaraSpeed As Double = 0

        Try
            lblBusy.Text = ""   'Clear any indication of channel busy

            If objB2Protocol IsNot Nothing Then
                blnReachedFQ = objB2Protocol.ReachedFQ()
                dblVaraSpeed = objB2Protocol.SessionSpeed()
                intMsgSent = objB2Protocol.TotalMessagesSent()
                intMsgRec = objB2Protocol.TotalMessagesReceived()

                objB2Protocol.ResetSession()
            End If

            ' Session speed is bytes per minute. For example, 6000 bytes over 3 minutes gives
            ' 2000. A zero or negative elapsed time is replaced by 0.2 minutes, so 100 bytes then
            ' gives 500.
            Dim dblMinutes As Double = (Now - dttSessionStart).TotalMinutes
            If dblMinutes <= 0 Then dblMinutes = 0.2
            dblSessionSpeed = intTotalBytesForSession / dblMinutes  'Bytes per minute

            ' The VARA speed is kept only if FQ was reached and at least one message was sent or
            ' received. Otherwise it is recorded as 0.
            If Not blnReachedFQ Or intMsgSent + intMsgRec = 0 Then dblVaraSpeed = 0     'Don't record speed if we failed to deliver something.  This generally means the failure happened near the end of the connection

            'Use VARA speed if it available
            If dblVaraSpeed > 0 Then dblSessionSpeed = dblVaraSpeed


            ' Incoming call: its result is recorded only when the caller's callsign and frequency
            ' are known. The byte count is always reset, and the auto-connect path below is
            ' skipped.
            If objAutoConnect Is Nothing Then  'If this is an incoming call
                'Save if successful or not
                If objBestChannel IsNot Nothing And strCallingCallsign <> "" And intCallingFrequency <> 0 Then
                    If blnConnected And blnReachedFQ Then
                        objBestChannel.NoteGoodConnect(strCallingCallsign, intCallingFrequency, dblVaraSpeed, intNumSNR, dblSNRtotal)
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
                intTotalBytesForSession = 0
                Exit Sub
            End If

            ' Success needs both a connection and FQ reached. Anything else counts as a failure
            ' and moves on to the next channel.
            If objAutoConnect.blnConnected And blnReachedFQ Then   'if AutoConnect and we were successful
                'Save that we had a successful connection.   Information is logged in BestChannels
                objBestChannel.NoteGoodConnect(objAutoConnect.objChan.Callsign, objAutoConnect.objChan.Frequency, dblVaraSpeed, intNumSNR, dblSNRtotal)

                If False And dblSessionSpeed > 0 Then        'Log the speed observed during this connection
                    Dim intByteSpeed As Integer = CType(dblSessionSpeed.ToString, Integer)
                    AutoConnectLog("Completed automatic connection.  Total session speed = " & intByteSpeed & " bytes/minute.")
                Else
                    AutoConnectLog("Completed automatic connection.")
                End If

                AutoConnectFinished()
                mnuNextChan.Enabled = False
                EnableStart(True)       'Reenable the start button
            Else
                'Since we failed (didn't get on the channel where we sent a message)
                ' Save that we had a failed connection.   Information is logged in BestChannels
                If strCallingCallsign <> "" Then
                    objBestChannel.NoteFailedConnect(objAutoConnect.objChan.Callsign, objAutoConnect.objChan.Frequency, GetPathQuality(), intNumSNR, dblSNRtotal)
                End If

                'Go on to the next channel
                SelectNextAutoConnectChannel()
            End If
            ' Channel stats are saved after either branch.
            objBestChannel.SaveChannelStats()
        Catch ex As Exception
            Exceptions("VaraSession.DisconnectAutoConnection exception: " & Err.Description, True)
        End Try

        ' These resets sit outside the Try, so they also run after an exception.
        blnConnected = False
        strCallingCallsign = ""
        intCallingFrequency = 0
        intTotalBytesForSession = 0
        blnEncryptedConnection = False
        blnReportedEncryptedConnection = False
    End Sub

    Private Function GetPathQuality() As Integer
        'Try to get the path quality number.  Return -1 if none.
        Dim intQual As Integer = -1
        Try
            ' Empty or non-numeric quality text leaves the -1 default.
            intQual = Convert.ToInt32(txtQuality.Text.Trim)
        Catch
        End Try
        Return intQual
    End Function

    Private Sub AutoConnectFinished()
        'Stop auto connecting and clear the object
        Try
            If objBestChannel IsNot Nothing Then objBestChannel.SaveChannelStats()      'Save results every time we finish an auto-connection just in case we crash
            objAutoConnect = Nothing
            ' Because this time is reset when an auto-connect finishes, the next interval counts
            ' from the end of the attempt, not its start.
            dttLastAutoConnect = Date.UtcNow
            objINIFile.WriteDateTime(CallsignAndQualifier(), "Vara Last Auto-connect", dttLastAutoConnect)      'Save that we did an auto-connect.  We will do no more than one per session per day.
        Catch ex As Exception
            Exceptions("VaraSession.AutoConnectFinished exception: " & Err.Description, True)
        End Try
    End Sub


    Private Function SelectNextAutoConnectChannel() As Boolean
        'Get the next channel and select it.
        If Me Is Nothing Then Return False
        If blnFormClosing Then Return False     'Don't do anything if we have closed the form or are closing the form

        'Don't try if we don't have a BestChannel object
        If objBestChannel Is Nothing Or objAutoConnect Is Nothing Then Return False

        ' Every return path below restores the default cursor.
        Me.Cursor = Cursors.WaitCursor

        Dim stage As String = "Call BestAutoConnectChannel"
        Try
            ' Channels are tried in list order, starting just after the current one.
            Dim objChan As Globals.HFChannel = objBestChannel.BestAutoConnectChannel(objAutoConnect.blnRadioOnly, objAutoConnect.objChan.ChannelIndex + 1)

            stage = "Check if found next channel"
            'If objChan is nothing or objChan.Callsign = "" then we are out of channels to try.  
            If objChan Is Nothing OrElse objChan.Callsign = "" Then
                stage = "No more channels"
                lblChannelScan.Text = "There are no more available channels"

                AutoConnectLog("No more channels available.  Stopping automatic connection.")

                AutoConnectFinished()
                mnuNextChan.Enabled = False
                EnableStart(True)       'Reenable the start button

                Me.Cursor = Cursors.Default
                Return False      'return false to indicate we are done
            End If

            stage = "Select a channel"

            'Save what we are connecting on
            objAutoConnect.objChan = objChan

            AutoConnectLog("Next channel to try is " & FormatHFChannel(objChan, True, True))

            'Let the TNC and the transceiver settle down for 2 seconds before changing the channel
            SetChannel(objChan, False)      'Also changes band

            objAutoConnect.enmChannelSkipState = Globals.ChannelSkipState.Waiting
            objAutoConnect.dttChannelSkip = Now()
            lblChannelScan.Text = "Waiting for channel to settle"

            AutoConnectLog("Checking if channel is busy")

            'Disable Start and Enable Stop
            'This has probably already been done, but just in case make sure the start Button is disabled
            mnuStart.Enabled = False
            mnuStop.Enabled = True
            Me.Cursor = Cursors.Default
            Return True
        Catch ex As Exception
            Exceptions("VaraSession.SelectNextAutoConnectChannel (" & stage & ") exception: " & Err.Description, True)
            Me.Cursor = Cursors.Default
            Return False
        End Try
    End Function

    Private Sub AutoConnectLog(ByVal strMessage As String)
        'Log a message communicating information about an automatic connection
        Log("*** Auto-Connect " & strMessage & vbCr)
    End Sub

#End Region

#Region "Message Polling"

    Private Sub mnuAutoPollingSetup_Click(sender As Object, e As EventArgs) Handles mnuAutoPollingSetup.Click
        'Set up Automatic polling enable and frequencies

        objAutoPollSetup = New DialogAutoPoll("Vara", VaraModes(strBestChanMinVaraBW), aryPolling)
        objAutoPollSetup.ShowDialog()
        aryPolling = objAutoPollSetup.GetAryPolling()       'Capture the new polling entries.   The dialog will have validated

        ' The polling mode is read back from the INI file after the dialog closes, not taken from
        ' the dialog object.
        enmEnablePolling = CType(objINIFile.GetInteger(CallsignAndQualifier(), "EnableHFPolling", Globals.HFAutoPolling.Disabled), Globals.HFAutoPolling)
        Select Case enmEnablePolling
            Case Globals.HFAutoPolling.Disabled
                lblAutoConnect.Text = "Polling disabled"
            Case Globals.HFAutoPolling.EnabledAlways
                lblAutoConnect.Text = "Polling enabled"
            Case Globals.HFAutoPolling.EnabledIfNoInternet
                lblAutoConnect.Text = "Polling enabled if no Internet"
        End Select

        ' While objAutoPollSetup is set, both timer handlers skip their work.
        objAutoPollSetup.Dispose()
        objAutoPollSetup = Nothing      'Destroy dialog object
    End Sub

    Private Sub tmrAutoPoll_Tick(sender As Object, e As EventArgs) Handles tmrAutoPoll.Tick

        If Me Is Nothing Then Exit Sub
        If blnFormClosing Then Exit Sub     'Don't do anything if we have closed the form or are closing the form
        If Not ConnectedToVaraTNC() Then Exit Sub    'Don't do anything if we are not connected to the TNC

        ' Polling is not started while the setup dialog is open.
        If objAutoPollSetup IsNot Nothing Then Exit Sub 'Don't do this if we are in the process of setting up polling

        'Don't do anything if we don't have a BestChannel object
        If objBestChannel Is Nothing Then Exit Sub

        If objCurrentAutoPollSession IsNot Nothing Then Exit Sub       'Don't do this if we are already in the process of a session

        ' No poll is started while an auto-connect is running.
        If objAutoConnect IsNot Nothing Then Exit Sub       'included "Call in progress" in the test below

        If Not DoAutoPolling() Then Exit Sub

        'Don't do anything if there is a channel busy, or one selected and waiting to connect, or a session in progress
        If mnuStop.Enabled Then      'This should mean one is selected					
            Exit Sub
        End If

        'Figure out if we should initiate an auto-connection
        Dim dblMinSeconds As Double = 10000000     'Shortest number of seconds we have to wait
        Dim objNextPoll As Globals.AutoPollEntry = Nothing      'Next endtry to poll

        If aryPolling IsNot Nothing Then
            For Each objPoll As Globals.AutoPollEntry In aryPolling
                Try
                    ' Entries with an interval of zero or less are never polled.
                    If objPoll.intInterval > 0 Then
                        Dim dblSecondsSinceLastPoll As Double = (DateTime.Now - objPoll.dttLastTry).TotalSeconds
                        ' Seconds left before this entry's interval runs out, replaced by the time
                        ' to dttNextRetry when that comes sooner. For example, interval 3600 with
                        ' the last try 3000 s ago leaves 600. A retry due in 120 s lowers it to
                        ' 120.
                        Dim dblSecondsSinceInterval As Double = objPoll.intInterval - dblSecondsSinceLastPoll
                        ' When dttNextRetry is Date.MaxValue, as StartAutoPollingSession sets it,
                        ' this value is huge and only the interval counts.
                        Dim dblSecondsToNextTry As Double = (objPoll.dttNextRetry - DateTime.Now).TotalSeconds
                        If dblSecondsToNextTry < dblSecondsSinceInterval Then dblSecondsSinceInterval = dblSecondsToNextTry

                        ' Keeps the smallest wait over all entries. A lower overdue value replaces
                        ' an earlier one, so the most overdue entry is the one polled.
                        If dblSecondsSinceInterval < dblMinSeconds Then         'Every time we find a lower value save it.
                            dblMinSeconds = dblSecondsSinceInterval             'Save how many seconds we will wait to either connect or check
                            ' An entry is due only when its remaining time is zero or less.
                            ' Otherwise it just sets the countdown shown on the label.
                            If dblSecondsSinceInterval <= 0 Then
                                objNextPoll = objPoll
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Exceptions("VaraSession.tmrAutoPoll_Tick check start time exception: " & Err.Description, True)
                End Try
            Next
        End If

        ' An overdue wait would be negative, so it is clamped to zero before it is formatted.
        If dblMinSeconds < 0 Then dblMinSeconds = 0
        If dblMinSeconds >= 10000000 Then
            lblAutoConnect.Text = "Time till next AutoConnect = Disabled"
        ElseIf objNextPoll Is Nothing Then
            lblAutoConnect.Text = "Time till next AutoConnect = " & FormatInterval(CType(dblMinSeconds, Integer), False)
        Else
            lblAutoConnect.Text = "Time till next AutoConnect = 00:00"    'Show that we are starting the next autoconnect
            StartAutoPollingSession(objNextPoll)        'Start connecting for this item
        End If
    End Sub

    Private Sub StartAutoPollingSession(objPoll As Globals.AutoPollEntry)
        'Start an auto poll
        'Set up lastTry and NextRetry times

        If objPoll Is Nothing Or blnClosing Then Exit Sub


        ' The last try is stamped now and the retry is pushed to Date.MaxValue, so only the
        ' interval governs the next poll until a retry time is set.
        objPoll.dttLastTry = Date.Now
        objPoll.dttNextRetry = Date.MaxValue
        ' The radio-only state is saved before SetRadioOnly below changes it for this poll.
        blnInitialRadioOnlySession = blnRadioOnlySession    'Save the current state
        ' The updated times are written out before the connection is attempted.
        WriteAutoPollingEntries("Vara", aryPolling)

        Dim objChan As HFChannel = objBestChannel.MakeAutoPollChannel(objPoll)

        If objChan IsNot Nothing AndAlso objChan.Callsign <> "" Then
            Dim strFreqMhz As String = Format(ConvertIntToDouble(objChan.Frequency) / 1000#, "0.000")
            objPoll.strCurrentCallsign = objChan.Callsign
            objPoll.intFrequency = objChan.Frequency
            EventsLog("*** Vara Starting AutoPoll session for " & objChan.Callsign & " @ " & strFreqMhz & " Radio-only=" & objPoll.blnRadioOnly.ToString(), True)

            ' While this is set, both timer handlers exit, so no second poll or auto-connect
            ' starts.
            objCurrentAutoPollSession = objPoll             'Record the current session so that we can remove it if successful
            SetChannel(objChan, False)          'this should start the session (Also changes bands)
            SetRadioOnly(objPoll.blnRadioOnly)
            ' Counts this attempt even though the connection has not happened yet.
            objPoll.intNumTries += 1               'Increment the number of tries for message delivery

            'Set objects to allow the session to connect automatically
            enmChannelSkipState = ChannelSkipState.Waiting
            dttChannelSkip = Now()
            lblChannelScan.Text = "Waiting for channel to settle"

            'Disable Start and Enable Stop
            'This has probably already been done, but just in case make sure the start Button is disabled
            mnuStart.Enabled = False
            mnuStop.Enabled = True

            'Change the setting so we don't start scanning
            If objRadio IsNot Nothing Then objRadio.EnableALEscanning(False)
        Else
            EventsLog("*** Vara Trying to start AutoPoll session for " & objPoll.strCallsign & " but a channel object could not be created.", True)
        End If
    End Sub

    Private Sub tmrStartAutoConnect_Tick(sender As Object, e As EventArgs) Handles tmrStartAutoConnect.Tick
        'Check if it is time for the next automatic connection.  Initiate one if it is time.

        If Me Is Nothing Then Exit Sub
        If blnFormClosing Then Exit Sub     'Don't do anything if we have closed the form or are closing the form
        If Not ConnectedToVaraTNC() Then Exit Sub    'Don't do anything if we are not connected to the TNC

        If objAutoPollSetup IsNot Nothing Then Exit Sub 'Don't do this if we are in the process of setting up polling

        'Don't do anything if we don't have a BestChannel object
        If objBestChannel Is Nothing Then Exit Sub

        If objCurrentAutoPollSession IsNot Nothing Then Exit Sub       'Don't do this if we are already in the process of a session

        'How many seconds since the last auto-connect
        Dim dblSecondsSinceLastAutoConnect As Double = (Date.UtcNow - dttLastAutoConnect).TotalSeconds
        ' intAutoConnectInterval is in minutes. For example, 60 minutes with the last auto-connect
        ' 3000 s ago leaves 3600 - 3000 = 600 s.
        Dim dblSecondsToNextAutoConnect As Double = (60 * intAutoConnectInterval) - dblSecondsSinceLastAutoConnect

        'If we are in the process of auto-connecting or there is a channel busy, or one selected and waiting to connect, or a session in progress
        'then don't change the auto-connect time
        If objAutoConnect IsNot Nothing Or Not blnAllowHFAutoConnect Or mnuStop.Enabled Then
            lblAutoConnect.Text = ""
            Exit Sub
        End If


        ' An interval of zero or less disables automatic connection.
        If intAutoConnectInterval <= 0 Then
            lblAutoConnect.Text = "Time till next Auto-Connect = Disabled"
        ElseIf dblSecondsToNextAutoConnect > 0 Then
            lblAutoConnect.Text = "Time till next Auto-Connect = " & FormatInterval(CType(dblSecondsToNextAutoConnect, Integer), False)
        Else
            ' The timer is off while StartAutoConnect runs and is turned back on afterwards, even
            ' if no connection was started.
            tmrStartAutoConnect.Enabled = False  'Don't bother to check for a while if the timer is going off
            lblAutoConnect.Text = "Time till next Auto-Connect = 00:00"
            StartAutoConnect()       'If it is time for the next auto-connection initiate one
            tmrStartAutoConnect.Enabled = True  'Start looking for an auto-connect
        End If
    End Sub


#End Region

    Private Function ConnectedToVaraTNC() As Boolean
        'True if the command port to the TNC is connected
        If objIPPortCommands Is Nothing Then
            Return False
        ElseIf Not objIPPortCommands.Connected Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub txtBandwidth_SelectedIndexChanged(sender As Object, e As EventArgs) Handles txtBandwidth.SelectedIndexChanged
        'If yuou change the bandwidth manually, the value in the combo box
        'will immediately change due to this event, even if you change it with the down-arrow rather than hitting return.
        If blnPeerToPeer Then
            Dim intBandwidth As Integer = Convert.ToInt32(txtBandwidth.Text.Trim)
            ' Only 500, 2300 and 2750 Hz are applied. Any other number is ignored and left in the
            ' box.
            If intBandwidth = 500 Or intBandwidth = 2300 Or intBandwidth = 2750 Then
                intVaraChannelBandwidth = intBandwidth
                SetBandwidth(intBandwidth, False)
                Log("*** Channel bandwidth set to " & intBandwidth.ToString & " Hz" & vbCr)
            End If
        Else
            ' Outside peer-to-peer sessions the bandwidth cannot be changed here, so the box is
            ' reset to the current value.
            txtBandwidth.Text = intVaraChannelBandwidth.ToString       'Reset to the current bandwidth.
        End If
    End Sub

    Private Sub txtBandwidth_Leave(sender As Object, e As EventArgs) Handles txtBandwidth.Leave
        'Set the bandwidth back to the current value rather than the incorrect value the user may have entered.
        If Not blnPeerToPeer Then txtBandwidth.Text = intVaraChannelBandwidth.ToString
    End Sub

    Private Sub txtDialFrequency_TextChanged(sender As Object, e As EventArgs) Handles txtDialFrequency.TextChanged
        'Changing the Dial Frequency automatically changes the center frequency
        'DO NOT change the dial frequency programmatically or we will land in a loop with this code and the ChangeChannel code both changing
        'the other frequency.

        If txtDialFrequency.Focused Then        'Change center frequency if dial frequency changes
            ' Stays true while the radio and protocol are updated from a user edit, and is cleared
            ' before the handler returns.
            blnDialFreqChanging = True

            Dim strFrequency As String = txtDialFrequency.Text.Trim
            ' Only user edits propagate; the Focused check keeps programmatic changes from
            ' looping. KHzToHz turns the dial text into the Hz value the range check below
            ' expects, and the center sits 1500 Hz above the dial. For example, dial 14105.000
            ' gives 14,105,000 + 1500 = 14,106,500 and the text "14106.500".
            Dim intFrequency As Integer = KHzToHz(txtDialFrequency.Text.Trim) + 1500
            Dim strFrequencyMHz As String = Format(intFrequency / 1000, "0.000")

            txtCenterFrequency.Text = strFrequencyMHz

            ' Only values from 1,800,000 up to but not including 450,000,000 reach the protocol
            ' and the radio. Anything outside that range updates the center field and nothing
            ' else.
            If intFrequency >= 1800000 And intFrequency < 450000000 Then
                If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(strFrequencyMHz)
                If objRadio IsNot Nothing Then
                    objRadio.SetFrequency(intFrequency, "", True)
                    objRadio.USBMod = True
                End If
            End If
            blnDialFreqChanging = False
        End If
    End Sub

    Private Sub VaraSession_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        'Hide the distance indicator if the form is too narrow
        ShowDistanceField()
    End Sub
    Private Sub ShowDistanceField()
        ' Below 825 pixels of menu width the distance label and box are hidden.
        If mnuChannel.Width > 825 Then
            lblDistance.Visible = True      'Show if enough room on the form
            txtDistance.Visible = True
        Else
            lblDistance.Visible = False     'Hide if the form is too narrow
            txtDistance.Visible = False
        End If
    End Sub

End Class

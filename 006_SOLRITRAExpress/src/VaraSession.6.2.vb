' Runs a radio session form whose poll timer drains queued modem status messages, received data
' and buffer reports, updates the display, and feeds received bytes to objB2Protocol. The same
' tick drives two channel-skip state machines that wait for a channel to settle, listen for a free
' channel and then call DoStart or move to another channel: one for AutoPoll or manual
' best-channel scans, one held in objAutoConnect. The remaining handlers keep the center and dial
' frequencies and the radio in step, keep the favourites list in files, load and step through best
' channels, map single keys to menu items and close out AutoPoll sessions. blnFormClosing is set
' once the form starts closing, and most handlers check it first and do nothing after that. Option
' Compare Text makes the string comparisons here ignore case.
Option Compare Text

Imports System.Threading

Partial Public Class VaraSession
    Inherits Form
    Implements Session

    ''' <summary>
    ''' Each tick first does the one-time propagation check, then the forced-disconnect deadline,
    ''' the status queue, display flags, the skip timers and finally the data queues. While the
    ''' session is inactive or closing it returns at once and leaves every queue untouched for later
    ''' ticks.
    ''' </summary>
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick
        ' Interruptible loop to process received data

        If Me Is Nothing OrElse blnActive = False OrElse blnFormClosing Then Exit Sub

        ' intCheckedPropagation counts ticks while it is zero or more. Starting from 0, the check
        ' runs on the tenth tick and the counter is then set to -1, so the check runs only once.
        If intCheckedPropagation >= 0 Then
            intCheckedPropagation += 1
            If intCheckedPropagation >= 10 Then
                intCheckedPropagation = -1
                Dim objProp As New UpdatePropagation
                ' Peer-to-peer sessions never show the propagation prompt. Answering Yes reloads
                ' the best-channel list so it uses the updated data.
                If blnPeerToPeer = False AndAlso objProp.NeedPropagationUpdate Then
                    Dim objDialog As New DialogNeedPropUpdate
                    If objDialog.ShowDialog() = DialogResult.Yes Then
                        LoadBestChannels()
                    End If
                End If
                ' HF auto-connect is enabled only here, so it cannot start before the propagation
                ' check has run.
                If blnAllowHFAutoConnect Then
                    tmrStartAutoConnect.Enabled = True
                End If
            End If
        End If

        ' dttDisconnect works as a deadline. Once it passes, it is moved 10 seconds ahead, so a
        ' connected session gets DISCONNECT sent again at most every 10 seconds until it drops.
        If dttDisconnect < Now Then
            dttDisconnect = Now.AddSeconds(10)
            If blnConnected Then
                EventsLog("*** Forced disconnect. Disconnect timer triggered", True)
                TNCCommandToSend("DISCONNECT")
            End If
        End If
        Do While queTNCStatus.Count > 0
            ' Each status entry is a one-character type code followed by its text, e.g. "AChannel
            ' Busy" is type A with the text "Channel Busy".
            Dim str As String = queTNCStatus.Dequeue.ToString

            'Other side busy and Vara Busy flag reset messages fro Winmor interfer too much - don't record them #2349
            If str <> "AChannel Free" And str <> "AChannel Busy" Then
                VaraLog("Status change: " & str, True)
            End If


            Select Case str.Chars(0)
                Case "A"c	' Busy up/down
                    Try
                        ' While connected the label keeps showing the link and blnBusy is left
                        ' alone. Busy or free is tracked only while not connected and Start is
                        ' enabled.
                        If blnConnected = True Then
                            'set display text for busy down only
                            lblBusy.ForeColor = clrConnected
                            lblBusy.BackColor = clrBackConnected
                            lblBusy.Text = "Connected " & strRemoteCallsign
                        ElseIf mnuStart.Enabled Then
                            ' Any A message other than "AChannel Busy" counts as free. blnBusy is
                            ' later passed to AutoPollingTimer and copied to objAutoConnect.
                            If str = "AChannel Busy" Then
                                lblBusy.ForeColor = clrBusy
                                lblBusy.BackColor = clrBackBusy
                                blnBusy = True
                            Else
                                lblBusy.ForeColor = clrFree
                                lblBusy.BackColor = clrBackFree
                                blnBusy = False
                            End If
                            lblBusy.Text = str.Substring(1)
                        End If
                    Catch
                    End Try
                ' A B message only replaces the label text and does not change blnBusy.
                Case "B"c	' Vara busy flag reset
                    lblBusy.Text = str.Substring(1)
                Case "C"c	' Connect status
                    OnNewLinkStatus(str.Substring(1))
                Case "D"c	' New connection
                    OnNewConnection()
                Case "F"c	' Link fault
                    OnLinkFault(str.Substring(1))
                Case "S"c	' Rig signal strength measurement
                    Try
                        ' Skipping by SNR needs a live connection and an auto-connect run.
                        ' blnDoingSNRskip stops later S messages from calling NextChannel again
                        ' while a skip is already under way.
                        If blnConnected And Not blnDoingSNRskip And objAutoConnect IsNot Nothing Then
                            ' During a binary transfer the running average is used, and only after
                            ' at least 3 samples. For example, a total of 12 over 4 samples is
                            ' 3.0, and against a minimum of 5.0 that causes a skip. Outside
                            ' transfers the single value in the message is compared directly.
                            If blnBinaryTransfer Then
                                If intNumSNR >= 3 Then
                                    Dim dblAveSNR As Double = dblSNRtotal / intNumSNR
                                    If dblAveSNR < dblMinAutoSNR Then
                                        Log("*** Vara SNR of " & dblAveSNR.ToString("0.0") & " is less than minimum allowed of " & dblMinAutoSNR.ToString("0.0") & "; skipping to next channel." & vbCr)
                                        blnDoingSNRskip = True
                                        NextChannel()
                                    End If
                                End If
                            Else
                                ' If the text does not parse, the exception is caught by the empty
                                ' Catch below, and that reading is simply ignored.
                                Dim dblSNR As Double = ConvertStringToDouble(str.Substring(1), "Vara SN")
                                If dblSNR < dblMinAutoSNR Then
                                    Log("*** Vara SNR of " & dblSNR.ToString("0.0") & " is less than minimum allowed of " & dblMinAutoSNR.ToString("0.0") & "; skipping to next channel." & vbCr)
                                    blnDoingSNRskip = True
                                    NextChannel()
                                End If
                            End If
                        End If
                    Catch
                    End Try
                ' E messages get no handling beyond the status log entry written above.
                Case "E"c	' error messages
            End Select


        Loop

        ' The tune label is rewritten only when the offset changes.
        If dg <> intOffset Then
            dg = intOffset
            ' A negative offset already carries its minus sign, while a positive one gets an
            ' explicit plus, e.g. 25 shows as "Tune: +25". Zero clears the label.
            If intOffset < 0 Then
                lblTune.Text = "Tune: " & intOffset.ToString
            ElseIf intOffset > 0 Then
                lblTune.Text = "Tune: +" & intOffset.ToString
            Else
                lblTune.Text = ""
            End If
        End If

        ' Each notice is logged once while its reported flag stays set, and only when no
        ' connection is up, so it does not land in the middle of a session transcript.
        If blnGotVaraRegistration And Not blnReportedVaraRegistration And Not blnConnected Then
            blnReportedVaraRegistration = True
            If blnVaraTNCRegistered Then
                Log("*** This is a registered version of Vara TNC that can operate at full speed." & vbCr)
            Else
                Log("*** This is an unregistered version of Vara TNC that is speed restricted." & vbCr)
            End If
        End If

        If blnEncryptionReady And Not blnReportedEncryptionReady And Not blnConnected Then
            blnReportedEncryptionReady = True
            Log("*** AES-256 encryption is enabled in the Vara TNC" & vbCr)
        End If

        ' The encryption notice waits until the remote callsign is known, so the message can name
        ' it.
        If blnEncryptedConnection And Not blnReportedEncryptedConnection And blnConnected And strRemoteCallsign <> "" Then
            blnReportedEncryptedConnection = True
            Log("*** Connection to " & strRemoteCallsign & " is encrypted." & vbCr)
        End If

        ' Do any AutoPoll stuff
        If objAutoConnect IsNot Nothing Then
            ' The busy state from this tick is copied to objAutoConnect before its timer runs, so
            ' AutoConnectTimer sees the latest channel state.
            objAutoConnect.blnChannelBusy = blnBusy
            AutoConnectTimer()
        End If

        AutoPollingTimer(blnBusy)

        ' Received data is held in the queue until objB2Protocol exists. Each chunk adds to the
        ' session byte total and refreshes the activity timestamp.
        Do While queTNCData.Count > 0 And Not objB2Protocol Is Nothing
            Dim bytData() As Byte = CType(queTNCData.Dequeue, Byte())
            intTotalBytesForSession += bytData.Count
            objB2Protocol.B2DataReceived(bytData)
            dttActivity = Now
        Loop
        Do While queBufferStatus.Count > 0
            ' Only the newest buffer report stays on the label, because earlier ones in the same
            ' tick are overwritten.
            lblProgress.Text = GetString(CType(queBufferStatus.Dequeue, Byte()), 0, -1)
        Loop

        If blnConnected Then
            ' When the protocol turns the connection timeout off, the activity time is kept
            ' current so no idle time builds up.
            If objB2Protocol.EnableConnectionTimeout = False Then
                dttActivity = Now
            End If
            ' After more than 60 seconds without activity, the timestamp is moved to now, which
            ' restarts the idle span measured here.
            If (Now - dttActivity).TotalSeconds > 60.0 Then
                dttActivity = Now
            End If
        End If
    End Sub

    ''' <summary>
    ''' State machine for AutoPoll and manual best-channel scans: Waiting lasts for the settle time,
    ''' then Checking lasts for the free time, and then the session either starts or moves on.
    ''' SelectNextBestChannel sets Waiting, and this method is the only thing here that moves the
    ''' state forward.
    ''' </summary>
    Private Sub AutoPollingTimer(ByVal blnBusy As Boolean)

        If enmChannelSkipState = ChannelSkipState.Idle Then Exit Sub

        ' The elapsed time is measured from dttChannelSkip. That clock is reset when Checking
        ' begins, so Checking times the free period from its own start.
        Dim dblElapsedMS As Double = Now.Subtract(dttChannelSkip).TotalMilliseconds

        Select Case enmChannelSkipState
            Case ChannelSkipState.Waiting
                ' The settle time is in seconds, e.g. 5 gives 5000 ms. The method always returns
                ' after this branch, so free-channel timing starts on a later tick.
                If dblElapsedMS > intBestChanChannelSettleTime * 1000 Then
                    enmChannelSkipState = ChannelSkipState.Checking
                    dttChannelSkip = Now
                    lblChannelScan.Text = "Checking free channel"
                End If
                Exit Sub
            Case ChannelSkipState.Checking

            Case Else
                Exit Sub
        End Select

        ' The channel counts as free once no busy was seen for the whole free period, e.g. 10
        ' seconds is 10000 ms. A busy report before then ends the check at once.
        If dblElapsedMS > intBestChanFreeSeconds * 1000 Then
            enmChannelSkipState = ChannelSkipState.Idle
            mnuStart.Enabled = True
            mnuStop.Enabled = False
            ' For an AutoPoll, tmrAutoPoll is stopped while DoStart runs and then started again,
            ' which also restarts its interval. A manual scan only asks the user to start.
            If objCurrentAutoPollSession IsNot Nothing Then
                ' This is an AutoPoll completion
                enmChannelSkipState = ChannelSkipState.Idle
                lblChannelScan.Text = "Trying to connect"
                lblAutoConnect.Text = "Time to next Autoconnect = 00:00"
                EventsLog("", True)
                tmrAutoPoll.Stop()
                DoStart()
                tmrAutoPoll.Start()
            Else
                lblChannelScan.Text = "Found free channel. Click Start."
            End If
        ElseIf blnBusy Then
            ' An AutoPoll aimed at one station gives up on busy: the busy connect and frequency
            ' are recorded, and a retry is scheduled after intBusyAutoPollRetryTime.
            If objCurrentAutoPollSession IsNot Nothing AndAlso objCurrentAutoPollSession.strCallsign <> "(Auto)" Then
                EventsLog("Busy signal on AutoPoll attempt to " & objCurrentAutoPollSession.strCurrentCallsign, True)
                If objBestChannel IsNot Nothing Then
                    objBestChannel.NoteBusyConnect(objCurrentAutoPollSession.strCurrentCallsign, objCurrentAutoPollSession.intFrequency)
                    objBestChannel.NoteBusyFrequency(objCurrentAutoPollSession.intFrequency)
                End If
                enmChannelSkipState = ChannelSkipState.Idle
                lblChannelScan.Text = ""
                DisconnectAutoPoll(intBusyAutoPollRetryTime)
                mnuStart.Enabled = True
                mnuStop.Enabled = False
                ' ALE scanning is turned back on only when no auto-connect run is active.
                If objRadio IsNot Nothing And objAutoConnect Is Nothing Then objRadio.EnableALEscanning(True)
            Else
                ' A manual scan, or an AutoPoll with callsign "(Auto)", moves on to the next best
                ' channel, which starts Waiting again.
                SelectNextBestChannel()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same Waiting and Checking sequence as AutoPollingTimer, but the state, the clock and the
    ''' busy flag all live on objAutoConnect. The busy flag is the copy made in tmrPoll_Tick.
    ''' </summary>
    Private Sub AutoConnectTimer()

        If objAutoConnect Is Nothing OrElse objAutoConnect.enmChannelSkipState = ChannelSkipState.Idle Then Exit Sub

        Dim dblElapsedMS As Double = Now.Subtract(objAutoConnect.dttChannelSkip).TotalMilliseconds

        Select Case objAutoConnect.enmChannelSkipState
            Case ChannelSkipState.Waiting
                If dblElapsedMS > intBestChanChannelSettleTime * 1000 Then
                    objAutoConnect.enmChannelSkipState = ChannelSkipState.Checking
                    objAutoConnect.dttChannelSkip = Now
                    lblChannelScan.Text = "Checking free channel"
                End If
                Exit Sub
            Case ChannelSkipState.Checking

            Case Else
                Exit Sub
        End Select

        ' Once the channel has been free for the full period, the state returns to Idle before
        ' DoStart, so later ticks do not start the connection again.
        If dblElapsedMS > intBestChanFreeSeconds * 1000 Then
            objAutoConnect.enmChannelSkipState = ChannelSkipState.Idle
            objAutoConnect.enmChannelSkipState = ChannelSkipState.Idle
            lblChannelScan.Text = "Trying to connect to " & objAutoConnect.objChan.Callsign
            EventsLog("", True)
            DoStart()
        ElseIf objAutoConnect.blnChannelBusy Then
            AutoConnectLog("Detected busy channel")
            objAutoConnect.enmChannelSkipState = ChannelSkipState.Idle
            If objBestChannel IsNot Nothing Then
                objBestChannel.NoteBusyFrequency(objAutoConnect.objChan.Frequency)
            End If
            SelectNextAutoConnectChannel()
        End If

    End Sub


    ''' <summary>
    ''' Text that is not numeric becomes "0", and every value is then rewritten with three decimals,
    ''' e.g. "7.1" becomes "7.100". Setting Text raises TextChanged, so the dial frequency and the
    ''' radio follow.
    ''' </summary>
    Private Sub txtCenterFrequency_Leave(sender As Object, e As EventArgs) Handles txtCenterFrequency.Leave
        If Not IsNumeric(txtCenterFrequency.Text) Then
            txtCenterFrequency.Text = "0"
        End If
        txtCenterFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "VaraHF 4"), "0.000")

    End Sub

    ''' <summary>
    ''' Nothing runs while blnDialFreqChanging is set, so the dial and center boxes do not keep
    ''' updating each other.
    ''' </summary>
    Private Sub txtCenterFrequency_TextChanged(sender As Object, e As EventArgs) Handles txtCenterFrequency.TextChanged
        'Update dial frequency in real time

        If Me Is Nothing OrElse blnFormClosing OrElse blnDialFreqChanging Then Exit Sub

        Dim strCFKHz As String = txtCenterFrequency.Text.Trim
        ' Clearing the center frequency also clears the dial frequency and sends nothing to the
        ' radio.
        If strCFKHz = "" Then
            txtDialFrequency.Clear()
            Exit Sub
        End If

        Dim intHzCenterFrequency As Integer = KHzToHz(strCFKHz)
        ' The dial value is the KHzToHz result divided by 1000, minus 1.5. For example, 7103500
        ' gives a dial frequency of 7102.000.
        Dim dblKHzDialFrequency As Double = intHzCenterFrequency / 1000 - 1.5
        txtDialFrequency.Text = Format(dblKHzDialFrequency, "0.000")

        ' The protocol and the radio are tuned only for values from 1800000 up to, but not
        ' including, 450000000. Values outside that range only update the dial text. The radio is
        ' also set to USB.
        If intHzCenterFrequency >= 1800000 And intHzCenterFrequency < 450000000 Then
            If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(strCFKHz)
            If objRadio IsNot Nothing Then
                objRadio.SetFrequency(intHzCenterFrequency, "", True)
                objRadio.USBMod = True
            End If
        End If

    End Sub

    Private Sub txtDialFrequency_Click(sender As Object, e As EventArgs) Handles txtDialFrequency.Click
        If blnFormClosing Then Exit Sub

    End Sub

    Private Sub txtCenterFrequency_Click(sender As Object, e As EventArgs) Handles txtCenterFrequency.Click
    End Sub

    Private Sub SetupFavoriteChannelList()
        ' blnFavoritesInitialized stays False while the combo box is refilled, so
        ' SelectedIndexChanged does not apply a channel halfway through the reload.
        blnFavoritesInitialized = False

        If blnPeerToPeer Then
            ' Peer-to-peer and SELSALOR sessions keep separate favourites files.
            ' StoreFavoriteChannelList must use the same names.
            strFavorites = GetFavoriteChannels("Vara P2P Favorites.dat", False)
        Else
            strFavorites = GetFavoriteChannels("Vara SELSALOR Favorites.dat", True)
        End If
        cmbFavoriteChannels.Items.Clear()
        For i As Integer = 0 To strFavorites.Count - 1
            cmbFavoriteChannels.Items.Add(strFavorites(i))
        Next
        ' The first entry becomes the current selection, and an empty list leaves the text blank.
        If strFavorites.Count > 0 Then
            cmbFavoriteChannels.Text = strFavorites(0)
        Else
            cmbFavoriteChannels.Text = ""
        End If
        blnFavoritesInitialized = True

    End Sub

    Private Sub cmbFavoriteChannels_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFavoriteChannels.SelectedIndexChanged
        If blnFavoritesInitialized Then SelectFavoriteChannel()
    End Sub

    Private Sub btnSelectFavorite_Click(sender As Object, e As EventArgs) Handles btnSelectFavorite.Click
        If Me Is Nothing OrElse blnFormClosing Then Exit Sub
        SelectFavoriteChannel()

    End Sub

    ''' <summary>
    ''' Both the callsign and the frequency must be filled in. The new entry stores the current
    ''' bandwidth and the path quality found by lookup. CheckFavoriteEntry decides whether it counts
    ''' as a duplicate.
    ''' </summary>
    Private Sub btnAddToFavorites_Click(sender As Object, e As EventArgs) Handles btnAddToFavorites.Click
        If Me Is Nothing OrElse blnFormClosing Then Exit Sub

        Dim strCallsign As String = txtRemoteCallsign.Text
        Dim strFrequency As String = txtCenterFrequency.Text
        If strCallsign <> "" And strFrequency <> "" Then
            Dim intQ As Integer = LookupChannelPathQuality(strCallsign, strFrequency)
            Dim strNewChannel As String = FormatFavoriteChannel(strCallsign, strFrequency, intCurrentBW, intQ, "", "")
            Dim blnGotEntry As Boolean = CheckFavoriteEntry(cmbFavoriteChannels, strNewChannel)
            If blnGotEntry = False Then
                Dim strMsg As String = "Add " & StripPathQuality(strNewChannel) & " to favorites?"
                Dim intChoice As Integer = MessageBox.Show(strMsg, "Confirm adding favorite", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
                ' The entry is only inserted, shown and stored on OK.
                If intChoice = DialogResult.OK Then
                    ' The new entry goes in at index 0, so SetupFavoriteChannelList shows it first
                    ' the next time the list loads.
                    cmbFavoriteChannels.Items.Insert(0, strNewChannel)
                    cmbFavoriteChannels.Text = strNewChannel
                    StoreFavoriteChannelList()
                End If
            Else
                MessageBox.Show("You already have an entry for this channel in your favorites list")
            End If
        End If

    End Sub

    Private Sub btnRemoveFromFavorites_Click(sender As Object, e As EventArgs) Handles btnRemoveFromFavorites.Click
        If Me Is Nothing OrElse blnFormClosing Then Exit Sub
        ' With an empty list there is nothing to remove, and no prompt is shown.
        If cmbFavoriteChannels.Items.Count <= 0 Then Exit Sub

        Dim strChannel As String = cmbFavoriteChannels.Text
        If strChannel <> "" Then
            Dim strMsg As String = "Remove " & StripPathQuality(strChannel) & " from favorites?"
            Dim intChoice As Integer = MessageBox.Show(strMsg, "Confirm removing favorite", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
            If intChoice = DialogResult.OK Then
                ' The item removed is the selected item, not one matched by the typed text.
                ' Afterwards the first remaining entry is applied to the form, and the list is
                ' saved either way.
                cmbFavoriteChannels.Items.Remove(cmbFavoriteChannels.SelectedItem)
                If cmbFavoriteChannels.Items.Count > 0 Then
                    cmbFavoriteChannels.Text = cmbFavoriteChannels.Items(0).ToString
                    SelectFavoriteChannel()
                Else
                    cmbFavoriteChannels.Text = ""
                End If
                StoreFavoriteChannelList()
            End If
        End If

    End Sub

    ''' <summary>
    ''' These file names must match the ones SetupFavoriteChannelList reads. Otherwise favourites
    ''' would be saved to a file that is never loaded.
    ''' </summary>
    Private Sub StoreFavoriteChannelList()
        If blnPeerToPeer Then
            StoreFavorites(cmbFavoriteChannels, "Vara P2P Favorites.dat")
        Else
            StoreFavorites(cmbFavoriteChannels, "Vara SELSALOR Favorites.dat")
        End If
    End Sub

    Private Sub SelectFavoriteChannel()

        Dim strCallsign As String, strCenterFrequency As String
        Dim intQ As Integer, strGridSquare As String, strMode As String
        ' strStep records the stage reached, so an exception message says where selection failed.
        Dim strStep As String = "Starting"

        ' Called to select the specific station and frequency of the selected channel

        If Me Is Nothing OrElse cmbFavoriteChannels Is Nothing OrElse blnFormClosing Then Exit Sub

        Try
            If cmbFavoriteChannels.Items.Count > 0 Then
                Dim strChannel As String = cmbFavoriteChannels.Text
                ' Nothing is applied unless blnRememberFrequency is set.
                If strChannel IsNot Nothing AndAlso strChannel <> "" And blnRememberFrequency Then
                    strStep = "ParseFavoriteChannel"
                    ' The parsed bandwidth goes straight into intVaraChannelBandwidth, and the
                    ' other outputs fill the local variables.
                    If ParseFavoriteChannel(strChannel, strCallsign, strCenterFrequency, intVaraChannelBandwidth, intQ, strGridSquare, strMode) Then
                        strStep = "Set bandwidth"
                        Dim sngBW As Integer = intVaraChannelBandwidth
                        ' A missing bandwidth falls back to intVaraBandwidth. Outside peer-to-peer
                        ' it is also capped there, e.g. a 2750 favourite with a 2300 limit uses
                        ' 2300.
                        If sngBW <= 0 Then sngBW = intVaraBandwidth
                        If blnPeerToPeer = False And sngBW > intVaraBandwidth Then sngBW = intVaraBandwidth
                        txtBandwidth.Text = sngBW.ToString
                        SetBandwidth(sngBW, False)

                        txtRemoteCallsign.Text = strCallsign
                        ' Setting this text runs txtCenterFrequency_TextChanged, which fills in
                        ' the dial with the 1.5 offset. With a radio present, the next step
                        ' overwrites the dial using the radio's own offset, so this order matters.
                        txtCenterFrequency.Text = strCenterFrequency
                        strStep = "Set frequency"

                        'At this point, txtCenterFrequency.Text contains the right value
                        If objRadio IsNot Nothing Then
                            Dim dblDialFreq As Double = ConvertStringToDouble(txtCenterFrequency.Text, "VaraHF 5") - objRadio.GetOffset / 1000
                            txtDialFrequency.Text = Format(dblDialFreq, "0.000")
                        End If

                        txtBandwidth.Text = sngBW.ToString

                        strStep = "Set bearing and distance"
                        txtBearing.Text = LookupChannelBearing(strCallsign)
                        txtDistance.Text = LookupChannelDistance(strCallsign)

                        SetPathQuality(intQ)

                        'At this point, txtCenterFrequency.Text contains the right value
                        strStep = "Tune the radio"
                        ' Tuning is skipped when the frequency does not convert to a positive
                        ' value.
                        If KHzToHz(txtCenterFrequency.Text) > 0 Then
                            If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                            If objRadio IsNot Nothing Then
                                objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True)
                                objRadio.USBMod = True
                            End If
                        End If
                    End If

                End If
            End If
        Catch
            ' Exceptions raised while the form is closing are dropped with no report.
            If Me Is Nothing OrElse cmbFavoriteChannels Is Nothing OrElse blnFormClosing Then Exit Sub
            Exceptions("Exception in SelectFavoriteChannel (" & strStep & "): " & Err.Description, True)
            MessageBox.Show("Error encountered while selecting favorite channel.  Please close the session and try again. " & Err.Description, "Favorite channel error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Rechecks the path quality of every favourite and rewrites an entry only when its quality has
    ''' changed. Each entry has its own Try, so one bad entry does not stop the rest.
    ''' </summary>
    Private Sub RecomputeFavoritesPaths()

        Dim strCallsign As String, strCenterFrequency As String
        Dim intBW As Integer, intQ As Integer, strGridSquare As String, strMode As String
        Dim intPQ As Integer

        If Me Is Nothing OrElse blnFormClosing OrElse cmbFavoriteChannels Is Nothing Then Exit Sub
        Dim strStep As String = ""

        ' Called to recompute quality of each favorite channel
        For i As Integer = 0 To cmbFavoriteChannels.Items.Count - 1
            Try
                ' strStep holds the entry text, so the error message names the entry that failed.
                strStep = cmbFavoriteChannels.Items(i).ToString
                If ParseFavoriteChannel(strStep, strCallsign, strCenterFrequency, intBW, intQ, strGridSquare, strMode) Then
                    ' A bandwidth of zero or less is saved back as 2300 when the entry is
                    ' rewritten.
                    If intBW <= 0 Then
                        intBW = 2300
                    End If
                    intPQ = LookupChannelPathQuality(strCallsign, strCenterFrequency)
                    If intPQ <> intQ Then
                        cmbFavoriteChannels.Items(i) = FormatFavoriteChannel(strCallsign, strCenterFrequency, intBW, intPQ, strGridSquare, strMode)
                    End If
                End If
            Catch
                If Me Is Nothing OrElse blnFormClosing OrElse cmbFavoriteChannels Is Nothing Then
                    Exit Sub
                Else
                    Exceptions("VaraSession.RecomputeFavoritesPaths.ParseFavoriteChannel (" & strStep & ") Exception: " & Err.Description, True)
                    MessageBox.Show("Error recomputing path for favorite channel: " & strStep, "Error computing paths", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Try
        Next
        ' The flag is cleared even if some entries failed.
        blnRecomputeFavoritePaths = False
    End Sub

    Private Sub txtRemoteCallsign_Leave(sender As Object, e As EventArgs) Handles txtRemoteCallsign.Leave
        txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
        txtDistance.Text = LookupChannelDistance(txtRemoteCallsign.Text)
        ' A path quality of -1 is used because a typed callsign has no known path quality yet.
        SetPathQuality(-1)
    End Sub

    Private Sub mnuBestChannelSetup_Click(sender As Object, e As EventArgs) Handles mnuBestChannelSetup.Click
        If Me Is Nothing OrElse blnFormClosing Then Exit Sub
        ' Channel stats are saved before the setup dialog opens, and the list is reloaded only
        ' when the user confirms with OK.
        If objBestChannel IsNot Nothing Then objBestChannel.SaveChannelStats()
        Dim frmBestChannels As New BestChannelSetup("Vara")
        If frmBestChannels.ShowDialog() = DialogResult.OK Then
            LoadBestChannels()
        End If
    End Sub

    Private Sub mnuBestChan_Click(sender As Object, e As EventArgs) Handles mnuBestChan.Click
        If Me Is Nothing OrElse blnFormClosing Then Exit Sub
        If LoadBestChannels() Then
            SelectNextBestChannel()
        End If
    End Sub

    Private Sub mnuNextChan_Click(sender As Object, e As EventArgs) Handles mnuNextChan.Click
        ReportSNR()
        NextChannel()
    End Sub

    ''' <summary>
    ''' This needs an auto-connect run. While connected or connecting it only sends ABORT, and a new
    ''' channel is picked directly only when the link is idle.
    ''' </summary>
    Private Sub NextChannel()
        If Me Is Nothing OrElse blnFormClosing OrElse objAutoConnect Is Nothing Then Exit Sub
        lblBusy.Text = ""
        AutoConnectLog("Skipping to next best channel")
        If blnConnected Or blnConnecting Then
            TNCCommandToSend("ABORT")
        Else
            SelectNextAutoConnectChannel()
        End If
    End Sub

    Private Sub SelectNextBestChannel()
        If Me Is Nothing OrElse blnFormClosing OrElse objBestChannel Is Nothing Then Exit Sub
        Me.Cursor = Cursors.WaitCursor
        ' An empty callsign is treated the same as no channel, which ends the scan and enables
        ' Start again.
        Dim objChan As HFChannel = objBestChannel.NextBestChannel(blnRadioOnlySession, -1)
        If objChan Is Nothing OrElse objChan.Callsign = "" Then
            lblChannelScan.Text = "There are no more available channels"
            enmChannelSkipState = ChannelSkipState.Idle
            EnableStart(True)
        Else
            SetChannel(objChan, True)
            ' With auto-skip on, the Waiting state is set for AutoPollingTimer and Start stays
            ' disabled while it runs. With auto-skip off, the user must listen and start by hand.
            If blnBestChanAutoSkip Then
                enmChannelSkipState = ChannelSkipState.Waiting
                dttChannelSkip = Now
                lblChannelScan.Text = "Waiting for channel to settle"
                EnableStart(False)
            Else
                lblChannelScan.Text = "Listen before transmitting."
            End If
            mnuNextChan.Enabled = True
        End If
        Me.Cursor = Cursors.Default
    End Sub

    Private Function LoadBestChannels() As Boolean
        If Me Is Nothing OrElse blnFormClosing Then Return False
        Me.Cursor = Cursors.WaitCursor
        ' Stats from the old instance are saved before it is replaced, so the new instance loads
        ' current data.
        If objBestChannel IsNot Nothing Then objBestChannel.SaveChannelStats()
        objBestChannel = New BestChannel

        LoadBestChannelParameters()
        objBestChannel.LoadChannelStats()

        ' The current strFavorites is passed in, so favourites should be loaded first. A non-empty
        ' return string means the load failed: it is shown, objBestChannel is cleared and Next
        ' Channel is disabled.
        Dim strRet As String = objBestChannel.LoadChannels(VaraModes(strBestChanMinVaraBW), blnRadioOnlySession, strFavorites)
        Me.Cursor = Cursors.Default
        If strRet <> "" Then
            MessageBox.Show(strRet)
            objBestChannel = Nothing
            mnuNextChan.Enabled = False
            Return False
        End If
        Return True
    End Function

    Private Sub VaraSession_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' blnFormClosing is set only on the first close event, and it makes the other handlers
            ' stop working. The short sleep and DoEvents give the Closing label a chance to paint
            ' before the form goes away.
            If Not blnFormClosing Then
                blnFormClosing = True
                lblBusy.ForeColor = clrClosing
                lblBusy.BackColor = clrBackClosing
                lblBusy.Text = "Closing"
                lblBusy.Invalidate()
                Log("*** Closing" & vbCr)
                Thread.Sleep(100)
                Application.DoEvents()
            End If
        Catch
        End Try
    End Sub

    Private Sub mnuForecast_Click(sender As Object, e As EventArgs) Handles mnuForecast.Click
        If txtRemoteCallsign.Text.Trim = "" Then Exit Sub
        Dim intBandwidths As New List(Of Integer)
        intBandwidths.Add(intVara500)
        intBandwidths.Add(intVara2300)
        intBandwidths.Add(intVara2750)

        ' The chosen channel is read before Dispose. It is applied only on OK while Start is
        ' enabled, and bearing and range must parse as whole numbers or nothing is applied.
        Dim objForecast As New PropagationForecast(txtRemoteCallsign.Text.Trim, intBandwidths)
        Dim enmResult As DialogResult = objForecast.ShowDialog
        Dim objChan As HFChannel = objForecast.GetHFchannel()
        objForecast.Dispose()
        If enmResult = DialogResult.OK And mnuStart.Enabled = True Then
            If objChan IsNot Nothing Then
                Try
                    objChan.Bearing = CInt(txtBearing.Text.Trim)
                    objChan.Range = CInt(txtDistance.Text.Trim)
                Catch
                    Exceptions("VaraSession.mnuForecast_Click exception: " & Err.Description, True)
                    MessageBox.Show("Bearing or Range field does not have a valid number", "Invalid number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
                SetChannel(objChan, True)
            End If
        End If
    End Sub

    Private Sub VaraSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    Private Sub txtVaraSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtVaraSession.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    ''' <summary>
    ''' Letters ignore case. Each one runs its menu action only while that item is enabled, and X
    ''' always closes the form. Both the form and the session text box send key presses here.
    ''' </summary>
    Private Sub CheckShortcut(chrIn As Char)
        Select Case Char.ToUpper(chrIn)
            Case "A"c
                If mnuAbort.Enabled Then
                    mnuAbort_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "B"c
                If mnuBestChan.Enabled Then
                    mnuBestChan_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "C"c
                If mnuChannelSelection.Enabled Then
                    mnuChannelSelection_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "F"c
                If mnuForecast.Enabled Then
                    mnuForecast_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "M"c
                If mnuMap.Enabled Then
                    mnuMap_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "N"c
                If mnuNextChan.Enabled Then
                    mnuNextChan_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "O"c
                If mnuStop.Enabled Then
                    mnuStop_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "S"c
                If mnuStart.Enabled Then
                    mnuStart_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "X"c
                Me.Close()
        End Select
    End Sub

    Private Sub mnuMap_Click(sender As Object, e As EventArgs) Handles mnuMap.Click
        ' The three bandwidth values are passed to the map as one string separated by semicolons.
        Dim strBWs As String = intVara500.ToString & ";" & intVara2300.ToString & ";" & intVara2750.ToString
        Dim strSessionType As String
        If blnRadioOnlySession = True Then
            strSessionType = "Hybrid Vara SOLRITRA Map"
        Else
            strSessionType = "Vara SOLRITRA Map"
        End If
        Dim objChan As HFChannel = ShowSOLRITRAMap(strSessionType, blnRadioOnlySession, strBWs, txtRemoteCallsign.Text.Trim)
        If objChan IsNot Nothing And mnuStart.Enabled Then
            SetChannel(objChan, True)
        End If

    End Sub

    ''' <summary>
    ''' intSpecifiedRetry: 0 uses intNoConnectRetryTime, -1 schedules no retry, and any other value
    ''' is used as the retry time. The retry time is then capped at the session interval, e.g. 600
    ''' with an interval of 300 retries in 300 seconds.
    ''' </summary>
    Private Sub DisconnectAutoPoll(Optional ByVal intSpecifiedRetry As Integer = 0)
        If objCurrentAutoPollSession IsNot Nothing Then
            If objB2Protocol IsNot Nothing Then
                ' ReachedFQ is read before ResetSession is called, and that value decides between
                ' the success and failure paths.
                Dim blnWasSuccess As Boolean = objB2Protocol.ReachedFQ
                If objB2Protocol IsNot Nothing Then objB2Protocol.ResetSession()
                If blnWasSuccess Then
                    objCurrentAutoPollSession.dttLastSuccess = DateTime.Now
                    objCurrentAutoPollSession.dttLastTry = DateTime.Now
                    objCurrentAutoPollSession.intNumConnections += 1
                    If objBestChannel IsNot Nothing Then objBestChannel.NoteGoodConnect(objCurrentAutoPollSession.strCurrentCallsign, objCurrentAutoPollSession.intFrequency, -1, 0, 0)
                    EventsLog("*** Vara SELSALOR Completed successful AutoPoll session to " & objCurrentAutoPollSession.strCurrentCallsign & " Total connections = " & objCurrentAutoPollSession.intNumConnections.ToString, True)
                Else
                    If intSpecifiedRetry = -1 Then
                        EventsLog("*** Vara SELSALOR End of unsuccessful AutoPoll session to " & objCurrentAutoPollSession.strCurrentCallsign, True)
                    Else
                        Dim intRetry As Integer = intNoConnectRetryTime
                        If intSpecifiedRetry <> 0 Then intRetry = intSpecifiedRetry
                        If objCurrentAutoPollSession.intInterval < intRetry Then intRetry = objCurrentAutoPollSession.intInterval
                        objCurrentAutoPollSession.dttNextRetry = DateTime.Now.AddSeconds(intRetry)
                        EventsLog("*** Vara SELSALOR End of unsuccessful AutoPoll session to " & objCurrentAutoPollSession.strCurrentCallsign & " Retry in " & intRetry.ToString & " seconds.", True)
                    End If
                End If
            End If
            ' The polling entries are written even when there is no protocol object. After that
            ' the current session is cleared, and radio-only mode is set back to its value at the
            ' start of the session.
            WriteAutoPollingEntries("Vara", aryPolling)
            objCurrentAutoPollSession = Nothing
            SetRadioOnly(blnInitialRadioOnlySession)
        End If
    End Sub

End Class

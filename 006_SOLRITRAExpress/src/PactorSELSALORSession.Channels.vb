Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports nsoftware.IPWorks
Imports System.ComponentModel
Imports System.Threading

Partial Public Class PactorSELSALORSession
    Inherits Form
    Implements Session

    ''' <summary>
    ''' Runs on every poll timer tick and drives the whole session from the UI thread. In order, it
    ''' advances the one-shot propagation check, refreshes the byte and tune labels, polls the TNC,
    ''' and runs the busy display and channel-skip state machines while disconnected. It then drains
    ''' the received and echoed data queues, reports new connections and disconnections, enforces
    ''' the inactivity timeout, re-enables listening, and finally handles a scheduled restart or
    ''' close. The Static locals keep their values across ticks, so labels are rewritten only when
    ''' their values change.
    ''' </summary>
    Private Sub tmrPoll_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrPoll.Tick
        ' Starts at 0, which matches the blank tune label, so no text is written until the modem
        ' reports a non-zero offset.
        Static intLastTuneOffset As Integer
        Static intLastByteTotal As Integer

        ' Nothing below runs while the session is inactive or the form is closing, so controls and
        ' the TNC are not touched during teardown.
        If ((Me Is Nothing OrElse Not blnActive) Or blnFormClosing) Then Exit Sub

        ' intCheckedPropagation counts ticks, and any negative value turns the check off. Starting
        ' from 0, it reaches 10 on the tenth tick, then is set to -1, so the update prompt and the
        ' auto-connect start happen exactly once.
        If intCheckedPropagation >= 0 Then
            intCheckedPropagation += 1
            If intCheckedPropagation >= 10 Then
                intCheckedPropagation = -1
                Dim upd As New UpdatePropagation
                If upd.NeedPropagationUpdate() Then
                    ' Best channels are rebuilt only when the user answers Yes; otherwise the
                    ' channel list already loaded stays in use.
                    If (New DialogNeedPropUpdate).ShowDialog = DialogResult.Yes Then

                        LoadBestChannels()
                    End If
                End If
                ' The auto-connect timer is enabled after the propagation check whichever way the
                ' user answered, so automatic connection cannot begin before that tenth tick.
                If blnAllowHFAutoConnect Then
                    tmrStartAutoConnect.Enabled = True
                End If
            End If
        End If

        ' The label is refreshed only when the sum changes. For example, In 100 and Out 50 give
        ' 150, and a new block in either direction changes the total and repaints the label.
        If intLastByteTotal <> intBytesIn + intBytesOut Then
            intLastByteTotal = intBytesIn + intBytesOut
            lblProgress.Text = "In: " + intBytesIn.ToString + "  Out: " + intBytesOut.ToString
        End If

        If Not (objTNC Is Nothing) Then

            ' The version is checked on every tick. The poll timer is stopped before the modal
            ' message box, because WinForms timers keep firing while a dialog is open and would
            ' show the message again.
            If Not objTNC.IsValidTNCVersion Then
                ' Stop the pactor interface
                Try
                    tmrPoll.Stop()
                Catch
                End Try

                MsgBox("The SCS PTC-II controller must have a firmware version of 4.0 or later.", vbInformation)

                Me.Close()
                Exit Sub
            End If

            ' The sign picks the format. An offset of +3 gives "Tune: +3", -3 gives "Tune: -3",
            ' and 0 blanks the label.
            Dim intOffset As Integer = objTNC.TNCLinkOffset
            If intLastTuneOffset <> intOffset Then
                intLastTuneOffset = intOffset

                If intOffset > 0 Then
                    lblTune.Text = "Tune: +" & objTNC.TNCLinkOffset.ToString

                ElseIf intOffset < 0 Then

                    lblTune.Text = "Tune: " & objTNC.TNCLinkOffset.ToString
                Else
                    lblTune.Text = ""
                End If
            End If

            ' The modem is polled on every tick before its ready state and data queues are read
            ' below.
            objTNC.Poll()

            If enmLastReadyState <> objTNC.ReadyState Then
                enmLastReadyState = objTNC.ReadyState
            End If

            ' Busy/free display and channel-skip handling run only while the direction label reads
            ' "Disconnected", so a live session is never interrupted by channel scanning.
            If Me.lblDirection.Text = "Disconnected" Then

                ' Unknown clears both labels, Busy shows the busy label in its colours, and Free
                ' shows the free label and blanks the busy one. Any error while painting the
                ' labels is swallowed so the tick continues.
                If enmLastBusyState <> enmBusyState Then
                    enmLastBusyState = enmBusyState
                    Try
                        Select Case enmBusyState
                            Case Globals.BusyState.Unknown
                                lblFree.Text = ""
                                lblBusy.ForeColor = Color.Green
                                lblBusy.Text = ""
                                lblBusy.ForeColor = Color.Red
                            Case Globals.BusyState.Busy
                                lblFree.Text = ""
                                lblBusy.Text = "Channel Busy"
                                lblBusy.ForeColor = clrBusy
                                lblBusy.BackColor = clrBackBusy
                            Case Globals.BusyState.Free
                                lblFree.Text = "Channel Free"
                                lblFree.ForeColor = clrFree
                                lblFree.BackColor = clrBackFree
                                lblBusy.ForeColor = Color.Green
                                lblBusy.Text = ""
                        End Select
                    Catch
                    End Try
                End If
                ' The auto-connect object keeps its own copy of the busy state, which
                ' AutoConnectTimer reads to run its separate skip sequence.
                If Not (objAutoConnect Is Nothing) Then
                    If objAutoConnect.enmLastBusyState <> enmBusyState Then
                        objAutoConnect.enmLastBusyState = enmBusyState
                    End If
                    AutoConnectTimer()

                End If

                ' The manual best-channel skip moves Waiting to Checking to Idle, and
                ' dttChannelSkip marks when the current state began. With a 5-second settle time,
                ' the state stays Waiting at 4000 ms; at 5200 ms with a known busy state it moves
                ' to Checking and restarts the clock.
                If enmChannelSkipState <> Globals.ChannelSkipState.Idle Then
                    Dim dttNow As Date = Now
                    Dim TimeSpan As TimeSpan = dttNow.Subtract(dttChannelSkip)
                    Dim msWait As Double = TimeSpan.TotalMilliseconds

                    Select Case enmChannelSkipState
                        Case Globals.ChannelSkipState.Waiting
                            ' The state stays Waiting while inside the settle time, and also for
                            ' as long as the busy state is still Unknown, however long that lasts.
                            If msWait <= (Globals.intBestChanChannelSettleTime * 1000) Or enmLastBusyState = Globals.BusyState.Unknown Then
                            ElseIf msWait > (Globals.intBestChanChannelSettleTime * 1000) Then
                                enmChannelSkipState = Globals.ChannelSkipState.Checking
                                dttChannelSkip = Now
                                lblChannelScan.Text = "Checking free channel"
                            End If

                        Case Globals.ChannelSkipState.Checking
                            ' The channel stayed non-busy for the whole free interval. An
                            ' auto-poll session connects at once; otherwise the user is told to
                            ' press Start.
                            If msWait > (Globals.intBestChanFreeSeconds * 1000) Then
                                enmChannelSkipState = Globals.ChannelSkipState.Idle
                                mnuStart.Enabled = True
                                mnuStop.Enabled = False

                                ' The auto-connect timer is stopped around DoStart and restarted
                                ' after it. Exit Sub then skips the rest of this tick, including
                                ' queue draining, which resumes on the next tick.
                                If objCurrentAutoPollSession IsNot Nothing Then
                                    enmChannelSkipState = Globals.ChannelSkipState.Idle
                                    lblChannelScan.Text = "Trying to connect"
                                    lblAutoConnect.Text = "Time to next Autoconnect = 00:00"
                                    Globals.EventsLog("", True)
                                    Try
                                        tmrAutoConnect.Stop()
                                    Catch
                                    End Try
                                    DoStart()
                                    tmrAutoConnect.Start()
                                    Exit Sub
                                Else
                                    lblChannelScan.Text = "Found free channel. Click Start."
                                End If
                            Else
                                ' During Checking, any state other than Free, Unknown included,
                                ' ends the check early.
                                If enmLastBusyState <> Globals.BusyState.Free Then
                                    ' For a named auto-poll target (not "(Auto)"), the busy
                                    ' attempt is recorded against the callsign and frequency, the
                                    ' auto-poll is dropped with the busy retry time, and ALE
                                    ' scanning resumes if no auto-connect is running. Otherwise
                                    ' the next best channel is tried, which restarts Waiting.
                                    If Not objCurrentAutoPollSession Is Nothing AndAlso objCurrentAutoPollSession.strCallsign <> "(Auto)" Then
                                        LogFile("Busy signal on AutoPoll attempt to " & objCurrentAutoPollSession.strCurrentCallsign)
                                        objBestChannel.NoteBusyConnect(objCurrentAutoPollSession.strCurrentCallsign, objCurrentAutoPollSession.intFrequency)
                                        objBestChannel.NoteBusyFrequency(objCurrentAutoPollSession.intFrequency)
                                        enmChannelSkipState = Globals.ChannelSkipState.Idle
                                        lblChannelScan.Text = ""
                                        DisconnectAutoPoll(intBusyAutoPollRetryTime)
                                        mnuStart.Enabled = True
                                        mnuStop.Enabled = False
                                        'Starting new automatic connection
                                        If Not objRadio Is Nothing And (objAutoConnect Is Nothing) Then
                                            objRadio.EnableALEscanning(True)
                                        End If
                                    Else
                                        SelectNextBestChannel()
                                    End If
                                End If
                            End If
                    End Select

                End If

            End If
            ' Every queued block is handled on this tick, in arrival order. Each one refreshes
            ' dttActivity, which feeds the inactivity timeout below, adds to the byte counters and
            ' trace, and is passed to the B2 protocol.
            While objTNC.DataReceived.Count > 0
                dttActivity = Now

                Dim bytsDataToProcess() As Byte = objTNC.DataReceived.Dequeue
                intBytesIn += bytsDataToProcess.Length
                ByteArrayToString(bytsDataToProcess)
                IoTrace("In from CMS", bytsDataToProcess)
                intTotalBytesForSession = intTotalBytesForSession + bytsDataToProcess.Count
                objB2Protocol.B2DataReceived(bytsDataToProcess)

            End While

            ' Echoed outbound blocks always add to intBytesOut. Unless a binary transfer is
            ' running, they are also assembled into lines for the session log.
            While objTNC.DataEchoedAsSent.Count > 0

                ' Static, so a line that is split across queue entries or ticks keeps building
                ' until its carriage return arrives.
                Static sbEchoLine As New StringBuilder
                Dim bytEchoed() As Byte
                Dim bytLast As Byte

                dttActivity = Now

                bytEchoed = objTNC.DataEchoedAsSent.Dequeue
                intBytesOut += bytEchoed.Length

                For Each bytLast In bytEchoed
                    If Not blnBinaryTransfer Then
                        ' Bytes from space (32) upward are appended, and CR (13) writes the line
                        ' with a three-space indent. Other control bytes are dropped, so "OK" CR
                        ' LF logs "   OK" and ignores the LF.
                        If bytLast >= Asc(" ") Then

                            sbEchoLine.Append(Chr(bytLast))
                        Else
                            If bytLast = 13 Then
                                Log("   " + sbEchoLine.ToString + vbCr)
                                sbEchoLine.Length = 0
                            End If
                        End If
                    End If
                Next
            End While
        End If

        ' The flag is cleared before anything else, so each new connection is reported once. Start
        ' is disabled, the session text is cleared, the connection is counted, and the log line is
        ' chosen by category: peer-to-peer, radio-only, post office, or Tortatra CMS, each with an
        ' encrypted variant.
        If blnNewConnection Then
            blnNewConnection = False
            SetStart(False)
            txtPactorSession.Clear()
            objUsageStats.CountConnection()
            If objB2Protocol.B2PeerToPeer Then
                objUsageStats.CountConnectionP2P()
                If blnEncryptedConnection Then
                    Log("*** Peer-to-peer Pactor Encrypted Connection to " + strRemoteCallsign + " @ " & Globals.TimestampEx & "  USB Dial: " + txtDialFrequency.Text + vbCr)
                Else
                    Log("*** Peer-to-peer Pactor Connection to " + strRemoteCallsign + " @ " & Globals.TimestampEx & "  USB Dial: " + txtDialFrequency.Text + vbCr)
                End If
            Else
                If blnRadioOnlySession Then
                    If blnEncryptedConnection Then
                        Log("*** Radio-Only Pactor Encrypted Connection to " + strRemoteCallsign + " @ " & Globals.TimestampEx & "  USB Dial: " + txtDialFrequency.Text + vbCr)
                    Else
                        Log("*** Radio-Only Pactor Connection to " + strRemoteCallsign + " @ " & Globals.TimestampEx & "  USB Dial: " + txtDialFrequency.Text + vbCr)
                    End If
                    objUsageStats.CountConnectionRadio()
                Else
                    If blnPostOfficeSession Then
                        If blnEncryptedConnection Then
                            Log("*** Post Office Pactor Encrypted Connection to " + strRemoteCallsign + " @ " & Globals.TimestampEx & "  USB Dial: " + txtDialFrequency.Text + vbCr)

                        Else
                            Log("*** Post Office Pactor Connection to " + strRemoteCallsign + " @ " & Globals.TimestampEx & "  USB Dial: " + txtDialFrequency.Text + vbCr)
                        End If
                        objUsageStats.CountConnectionRadio()
                    Else
                        objUsageStats.CountConnectionCMS()

                        If blnEncryptedConnection Then
                            Log("*** Tortatra Pactor Encrypted Connection to " + strRemoteCallsign + " @ " & Globals.TimestampEx & "  USB Dial: " + txtDialFrequency.Text + vbCr)
                        Else
                            Log("*** Tortatra Pactor Connection to " + strRemoteCallsign + " @ " & Globals.TimestampEx & "  USB Dial: " + txtDialFrequency.Text + vbCr)
                        End If
                    End If
                End If

                ' Bearing and range are logged only for connections that are not peer-to-peer, and
                ' only when the bearing is non-empty and the kilometre range is positive. In miles
                ' mode the range is looked up again in miles.
                strBearing = LookupChannelBearing(strRemoteCallsign)
                intRange = LookupChannelRange(strRemoteCallsign)
                If strBearing <> "" And intRange > 0 Then
                    If blnDistanceMiles Then
                        intRange = LookupChannelRangeMiles(strRemoteCallsign)
                        Log("*** Station Bearing: " + strBearing + ",  Range: " + intRange.ToString + " miles" + vbCr)
                    Else
                        Log("*** Station Bearing: " + strBearing + ",  Range: " + intRange.ToString + " km" + vbCr)
                    End If
                End If
            End If

        End If

        ' A one-shot disconnection report: Start is re-enabled, the time is logged, and the
        ' auto-poll is dropped with zero where the busy path passes intBusyAutoPollRetryTime.
        If blnNewDisconnection Then
            blnNewDisconnection = False
            SetStart(True)
            Log("*** Disconnected at " & TimeStampText(True) & vbCr)
            DisconnectAutoPoll(0)
        End If
        If blnConnected Then
            ' When the protocol turns connection timeouts off, the activity time is refreshed on
            ' every tick, so the timeout can never expire.
            If Not objB2Protocol.EnableConnectionTimeout Then
                dttActivity = Date.Now
            End If

            ' The limit is 300 seconds for peer-to-peer and 120 otherwise. For example, on a CMS
            ' link idle for 130 seconds, 130 > 120, so a notice is sent and a disconnect is
            ' requested.
            Dim ts As TimeSpan = Date.Now - dttActivity
            Dim intTimeout As Integer
            If objB2Protocol.B2PeerToPeer Then
                intTimeout = 300
            Else
                intTimeout = 120
            End If
            If ts.TotalSeconds > intTimeout Then
                ' We are connected, but the other end is no longer responding to polls.
                Log("*** Session inactivity timeout.  Aborting connection." + vbCr)
                If Not objTNC Is Nothing Then
                    objTNC.DataToSend(vbCr + "*** Inactivity timeout - disconnecting" & vbCr)
                    objTNC.Disconnect(False)
                    ' Resetting the activity time gives the disconnect a full timeout period
                    ' before the notice and disconnect would be repeated.
                    dttActivity = Date.Now
                End If
            End If
        End If

        If Not blnListening Then
            ' Listening comes back once UTC time passes dttEnableListen. Setting it to MaxValue
            ' makes this a one-shot until a new time is stored.
            If Date.UtcNow > dttEnableListen Then
                dttEnableListen = Date.MaxValue
                blnListening = True
                blnCalling = False
            End If
        End If

        ' Both timers are disabled first so no tick runs during Close. The session type and a
        ' start time 10 seconds ahead are stored before closing so the session can be reopened.
        If blnRestartNeeded And Date.Now >= dttRestartTime Then
            tmrPoll.Enabled = False
            tmrAutoConnect.Enabled = False
            ' Restart itself after an error, but try shutting down gracefully first
            Exceptions("Automatically restarting Pactor session due to error.", True)
            strAutoSessionType = "Pactor Tortatra"
            dttAutoSessionStart = Date.UtcNow.AddSeconds(10)
            Me.Close()
        End If

        ' A pending close request is carried out at the end of the tick, after data and state
        ' handling.
        If blnCloseSession Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Runs the same Waiting, Checking and Idle sequence as the manual skip in tmrPoll_Tick, but on
    ''' objAutoConnect's own state, timestamp and busy copy. It differs in two ways: only an
    ''' explicit Busy aborts the check, and a busy channel moves on to the next auto-connect
    ''' channel.
    ''' </summary>
    Private Sub AutoConnectTimer()
        If objAutoConnect Is Nothing Then Exit Sub

        If objAutoConnect.enmChannelSkipState = Globals.ChannelSkipState.Idle Then Exit Sub

        Dim ts As TimeSpan = Now.Subtract(objAutoConnect.dttChannelSkip)
        Dim msWait As Double = ts.TotalMilliseconds

        With objAutoConnect

            Select Case .enmChannelSkipState

                Case Globals.ChannelSkipState.Waiting
                    ' As with the manual skip, an Unknown busy state holds the sequence in Waiting
                    ' indefinitely.
                    If msWait <= (Globals.intBestChanChannelSettleTime * 1000) Or objAutoConnect.enmLastBusyState = Globals.BusyState.Unknown Then
                    ElseIf msWait > (Globals.intBestChanChannelSettleTime * 1000) Then
                        .enmChannelSkipState = Globals.ChannelSkipState.Checking
                        .dttChannelSkip = Now
                        lblChannelScan.Text = "Checking free channel"
                    End If

                Case Globals.ChannelSkipState.Checking

                    ' The channel stayed clear for the free interval. DoStart connects to
                    ' objAutoConnect.objChan, with the auto-connect timer stopped around the call
                    ' and restarted after it.
                    If msWait > (Globals.intBestChanFreeSeconds * 1000) Then
                        objAutoConnect.enmChannelSkipState = Globals.ChannelSkipState.Idle
                        mnuStart.Enabled = True
                        mnuStop.Enabled = False
                        .enmChannelSkipState = Globals.ChannelSkipState.Idle
                        lblChannelScan.Text = "Trying to connect to " & objAutoConnect.objChan.Callsign
                        Call EventsLog("", True)
                        Try
                            tmrAutoConnect.Stop()
                        Catch
                        End Try
                        DoStart()
                        tmrAutoConnect.Start()
                    Else

                        ' Unlike the manual skip, Unknown and Free both let the check run its full
                        ' time; only Busy notes the frequency and advances the channel.
                        If objAutoConnect.enmLastBusyState = Globals.BusyState.Busy Then
                            Call AutoConnectLog("Detected busy channel")
                            objAutoConnect.enmChannelSkipState = Globals.ChannelSkipState.Idle
                            objBestChannel.NoteBusyFrequency(objAutoConnect.objChan.Frequency)
                            SelectNextAutoConnectChannel()
                            Exit Sub
                        End If

                    End If

            End Select
        End With
    End Sub

    ''' <summary>
    ''' Loads the favourites file into strFavorites, which LoadBestChannels also uses. Entries that
    ''' parse have their Pactor level normalized in place, and entries that do not parse are added
    ''' unchanged. The first entry is then shown. Any exception is swallowed and leaves the list
    ''' partly filled.
    ''' </summary>
    Private Sub SetupFavoriteChannelList()
        Try
            strFavorites = GetFavoriteChannels("Pactor SELSALOR Favorites.dat", True)

            ' This exit comes after strFavorites is loaded, so best-channel loading still gets the
            ' favourites even when the combo is unavailable.
            If cmbFavoriteChannels Is Nothing OrElse _
               cmbFavoriteChannels.Items Is Nothing Then
                Exit Sub
            End If

            For i As Integer = 0 To strFavorites.Count - 1
                Dim callsign As String = ""
                Dim fav_frequency As String = ""
                Dim pactor_level As Integer = 0
                Dim pathQuality As Integer = 0
                Dim fav_last As String = ""

                Dim fav_description As String = ""
                If ParseFavoriteChannel(strFavorites(i), callsign, fav_frequency, pactor_level, pathQuality, fav_last, fav_description) Then
                    Dim normalized_pactor_level As Integer = NormalizeFavoritePactorLevel(pactor_level)
                    strFavorites(i) = FormatFavoriteChannel(callsign, fav_frequency, normalized_pactor_level, pathQuality, fav_last, fav_description)
                End If


                cmbFavoriteChannels.Items.Add(strFavorites(i))
            Next
            If strFavorites.Count > 0 Then
                cmbFavoriteChannels.Text = strFavorites(0)
            Else
                cmbFavoriteChannels.Text = ""
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Leaving the centre frequency shows it with three decimals; text that is no number becomes 0.000.
    ''' </summary>
    Private Sub txtCenterFrequency_Leave(sender As Object, e As EventArgs) Handles txtCenterFrequency.Leave
        If Not IsNumeric(txtCenterFrequency.Text) Then
            txtCenterFrequency.Text = "0"
        End If
        txtCenterFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "PactorSELSALOR 5"), "0.000")
    End Sub

    ''' <summary>
    ''' A centre frequency typed from 1800 kHz up to 450 MHz sets the dial, the centre minus the
    ''' radio offset, and tunes B2Protocol and the radio; below that the dial is cleared. A favourite
    ''' being applied tunes itself.
    ''' </summary>
    Private Sub txtCenterFrequency_TextChanged(sender As Object, e As EventArgs) Handles txtCenterFrequency.TextChanged
        If blnFormClosing OrElse blnSelectingFavoriteChannel Then Exit Sub
        Dim strCenterFreq As String = txtCenterFrequency.Text.Trim
        If KHzToHz(strCenterFreq) < 1800000 Then
            txtDialFrequency.Clear()
        ElseIf KHzToHz(strCenterFreq) < 450000000 And objRadio IsNot Nothing Then
            txtDialFrequency.Text = Format((KHzToHz(strCenterFreq) / 1000) - (objRadio.GetOffset / 1000), "0.000")
            If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
            objRadio.SetFrequency(KHzToHz(strCenterFreq), "", True, 0)
            objRadio.USBMod = False
        End If
    End Sub

    Private Sub cmbFavoriteChannels_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFavoriteChannels.SelectedIndexChanged
        SelectFavoriteChannel()
    End Sub

    ''' <summary>
    ''' Needs both a remote callsign and a center frequency. The entry is built with the current
    ''' Pactor level and a freshly looked-up path quality, and with empty last-time and description
    ''' fields. CheckFavoriteEntry rejects duplicates against the combo list.
    ''' </summary>
    Private Sub btnAddToFavorites_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddToFavorites.Click
        Dim strCallsign As String
        Dim strFrequency As String
        Dim strBearing As String

        If blnFormClosing Then Exit Sub

        strCallsign = txtRemoteCallsign.Text
        strFrequency = txtCenterFrequency.Text

        strBearing = txtBearing.Text

        If strCallsign <> "" And strFrequency <> "" Then
            ' The general favorite format includes a bandwidth indicator that we are cleverly
            ' calling Pactor Level for simplicity
            Dim intPactorLevel As Integer = CurrentFavoritePactorLevel()
            Dim intPathQuality As Integer = LookupChannelPathQuality(strCallsign, strFrequency)
            Dim strNewFavorite As String = FormatFavoriteChannel(strCallsign, strFrequency, intPactorLevel, intPathQuality, "", "")
            If Not CheckFavoriteEntry(cmbFavoriteChannels, strNewFavorite) Then
                ' The prompt shows the entry without its path quality. Confirmed entries are
                ' inserted at the top of the list.
                If MessageBox.Show("Add " + StripPathQuality(strNewFavorite) + " to favorites?", "Confirm adding favorite", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                    cmbFavoriteChannels.Items.Insert(0, strNewFavorite)
                    cmbFavoriteChannels.Text = strNewFavorite
                    StoreFavoriteChannelList()
                End If
            Else

                MessageBox.Show("You already have an entry for this channel in your favorites list")

            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the selected item, then selects and applies the new first entry if one remains. Any
    ''' change is saved to the favourites file.
    ''' </summary>
    Private Sub btnRemoveFromFavorites_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveFromFavorites.Click
        Dim strItem As String
        If blnFormClosing Then Exit Sub

        If cmbFavoriteChannels.Items.Count <= 0 Then Exit Sub
        strItem = cmbFavoriteChannels.Text
        If strItem <> "" Then
            If MessageBox.Show("Remove " + StripPathQuality(strItem) + " from favorites?", "Confirm removing favorite", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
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

    Private Sub btnSelectFavorite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectFavorite.Click
        SelectFavoriteChannel()
    End Sub

    ''' <summary>
    ''' Writes the combo items to the same file that SetupFavoriteChannelList reads.
    ''' </summary>
    Private Sub StoreFavoriteChannelList()
        ' Save the list of favorites
        Globals.StoreFavorites(cmbFavoriteChannels, "Pactor SELSALOR Favorites.dat")
    End Sub

    ''' <summary>
    ''' Does anything only when remembering frequencies is on. The favourite is parsed, and a
    ''' normalized level of 2 sets a 500 Hz channel bandwidth while any other level sets 2400. The
    ''' callsign and center frequency are then applied.
    ''' </summary>
    Private Sub SelectFavoriteChannel()
        If cmbFavoriteChannels.Items.Count <= 0 Then Exit Sub
        Dim strItem = cmbFavoriteChannels.Text

        If strItem = "" Then Exit Sub

        If Globals.blnRememberFrequency Then
            ' Select favorite callsign and frequency

            Dim strCallsign As String
            Dim strFrequency As String
            Dim strDescription As String
            Dim strLast As String

            Dim intPactorLevel As Integer
            Dim intPathQuality As Integer

            Globals.ParseFavoriteChannel(strItem, strCallsign, strFrequency, intPactorLevel, intPathQuality, strLast, strDescription)
            Dim normalized_pactor_level As Integer = NormalizeFavoritePactorLevel(intPactorLevel)

            If normalized_pactor_level = 2 Then
                intChannelBandwidth = 500
            Else
                intChannelBandwidth = 2400
            End If

            SetSelectedChannelPactorLevel(normalized_pactor_level)

            txtRemoteCallsign.Text = strCallsign

            ' The flag is raised while the frequency text changes, and the Finally clears it even
            ' if a change handler throws.
            blnSelectingFavoriteChannel = True
            Try
                txtCenterFrequency.Text = strFrequency
            Finally
                blnSelectingFavoriteChannel = False
            End Try

            ' The rest needs a radio. The dial frequency is the center frequency in kHz minus the
            ' offset divided by 1000, so center 14100 with an offset of 1500 gives 14098.500.
            If Not objRadio Is Nothing Then
                ' Update the USB dial frequency based on the new center frequency
                txtDialFrequency.Text = Format(Globals.ConvertStringToDouble(txtCenterFrequency.Text, "PactorSELSALOR 4") - objRadio.GetOffset() / 1000, "0.000")
                txtBearing.Text = LookupChannelBearing(strCallsign)
                txtRange.Text = LookupChannelDistance(strCallsign)
                SetPathQuality(intPathQuality)
                If Globals.KHzToHz(txtCenterFrequency.Text) > 0 Then
                    If Not objB2Protocol Is Nothing Then
                        objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                    End If

                    If objRadio Is Nothing Then
                        objRadio = New Radio(strPactorTNCType, 1500)
                    End If

                    'we always want the radio to tune, even if the vfo is already on the selected frequency
                    objRadio.SetFrequency(Globals.KHzToHz(txtCenterFrequency.Text), "", True, 0)

                    ' After retuning, both busy copies go back to Unknown, so a reading from the
                    ' old frequency does not carry over. Unknown also holds both skip sequences in
                    ' Waiting.
                    enmBusyState = Globals.BusyState.Unknown
                    enmLastBusyState = Globals.BusyState.Unknown
                    If objAutoConnect IsNot Nothing Then
                        objAutoConnect.enmLastBusyState = Globals.BusyState.Unknown
                    End If
                    objRadio.USBMod = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the path quality of each favourite. An entry is rewritten only when its quality
    ''' or normalized level differs, and a rewritten entry keeps its last-time and description
    ''' fields. A failing entry is logged and shown, and the loop moves on to the next
    ''' one.
    ''' </summary>
    Private Sub RecomputeFavoritesPaths()

        If Me Is Nothing OrElse blnFormClosing Then Exit Sub

        Dim current_item As String = ""

        Dim odd_frequency As String
        Dim odd_pactor_level As Integer
        Dim pathQuality As Integer


        Dim callsign As String
        Dim Description As String
        Dim LastTime As String

        For c As Integer = 0 To cmbFavoriteChannels.Items.Count - 1
            Try

                current_item = cmbFavoriteChannels.Items(c).ToString()
                ParseFavoriteChannel(current_item, callsign, odd_frequency, odd_pactor_level, pathQuality, LastTime, Description)
                Dim normalized_pactor_level As Integer = NormalizeFavoritePactorLevel(odd_pactor_level)

                Dim newPathQual = LookupChannelPathQuality(callsign, odd_frequency)

                If newPathQual <> pathQuality OrElse odd_pactor_level <> normalized_pactor_level Then
                    cmbFavoriteChannels.Items(c) = FormatFavoriteChannel(callsign, odd_frequency, normalized_pactor_level, newPathQual, LastTime, Description)
                End If

            Catch
                ' Leaving from inside the handler also skips clearing blnRecomputeFavoritePaths at
                ' the end.
                If Me Is Nothing OrElse blnFormClosing Then Exit Sub
                Call Exceptions("PactorSELSALORSession.RecomputeFavoritesPaths.ParseFavoriteChannel (" & current_item & ") Exception: " & Err.Description, True)
                MessageBox.Show("Error recomputing path for favorite channel: " & current_item, "Error computing paths", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End Try
        Next
        blnRecomputeFavoritePaths = False
    End Sub
    Private Sub mnuBestChan_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuBestChan.Click
        If blnFormClosing Then Exit Sub

        SelectNextBestChannel()

    End Sub

    ''' <summary>
    ''' Asks BestChannel for the next channel for the current radio-only setting, and an empty
    ''' callsign means the list is exhausted. With auto-skip on, the method tunes the channel,
    ''' enters Waiting for tmrPoll_Tick to advance, and stops ALE scanning so the radio stays put
    ''' during the check. Nothing happens when no BestChannel is loaded.
    ''' </summary>
    Private Sub SelectNextBestChannel()
        Dim objChan As HFChannel
        If blnFormClosing Then Exit Sub
        If Not objBestChannel Is Nothing Then
            Me.Cursor = Cursors.WaitCursor
            objChan = objBestChannel.NextBestChannel(blnRadioOnlySession, -1)
            If objChan.Callsign = "" Then

                lblChannelScan.Text = "There are no more available channels"

                enmChannelSkipState = Globals.ChannelSkipState.Idle

                SetStart(True)

            Else

                SetChannel(objChan, False)

                If Globals.blnBestChanAutoSkip Then
                    enmChannelSkipState = Globals.ChannelSkipState.Waiting
                    dttChannelSkip = Now

                    lblChannelScan.Text = "Waiting for channel to settle"
                    mnuStart.Enabled = False
                    mnuStop.Enabled = True

                    If Not objRadio Is Nothing Then
                        objRadio.EnableALEscanning(False)
                    End If
                Else
                    lblChannelScan.Text = "Listen before transmitting."
                End If

                mnuNextChan.Enabled = True
            End If
            Me.Cursor = Cursors.Default

        End If
    End Sub

    ''' <summary>
    ''' Works only while auto-connect is active. Busy labels and state are cleared, and the B2
    ''' session is reset and marked as automatic. A call in progress is aborted and its buffers
    ''' cleared, without choosing a channel; otherwise the next auto-connect channel is selected.
    ''' </summary>
    Private Sub mnuNextChan_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNextChan.Click
        If blnFormClosing Then Exit Sub
        If objAutoConnect Is Nothing Then Exit Sub
        Call AutoConnectLog("Skipping to next best channel")
        lblBusy.Text = ""
        lblFree.Text = ""
        enmBusyState = BusyState.Unknown

        If Not objB2Protocol Is Nothing Then
            objB2Protocol.ResetSession()
        End If

        If Not objAutoConnect Is Nothing Or Not objCurrentAutoPollSession Is Nothing Then
            objB2Protocol.SetAutoConnectSession(True)
        Else
            objB2Protocol.SetAutoConnectSession(False)
        End If

        If strCallingCallsign <> "" Then
            objTNC.Abort()

            ' Four 20 ms pauses, each pumping messages, give the abort about 80 ms to take effect
            ' before the queues are cleared.
            For i As Integer = 0 To 3
                Thread.Sleep(20)
                Application.DoEvents()
            Next
            objTNC.DataReceived.Clear()
            objTNC.ClearOutboundBuffers()
        Else

            Call SelectNextAutoConnectChannel()
        End If
    End Sub

    ''' <summary>
    ''' Searches from the index after the current auto-connect channel, so current index 3 starts
    ''' the search at 4. If none is found, auto-connect ends, Next is disabled, and the function
    ''' returns False. Otherwise it tunes the new channel, enters Waiting with a fresh timestamp,
    ''' stops ALE scanning, and returns True. It needs objAutoConnect and its objChan to be set.
    ''' </summary>
    Private Function SelectNextAutoConnectChannel() As Boolean
        Dim objChan As HFChannel
        If blnFormClosing Then Return False
        If objBestChannel Is Nothing Then Return False

        lblBusy.Text = ""
        lblFree.Text = ""
        enmBusyState = BusyState.Unknown

        Me.Cursor = Cursors.WaitCursor
        objChan = objBestChannel.BestAutoConnectChannel(objAutoConnect.blnRadioOnly, objAutoConnect.objChan.ChannelIndex + 1)

        If objChan.Callsign = "" Then
            lblChannelScan.Text = "There are no more available channels"

            Call AutoConnectLog("No more channels available.  Stopping automatic connection.")
            AutoConnectFinished()
            mnuNextChan.Enabled = False

            SetStart(True)
            Me.Cursor = Cursors.Default
            Return False
        End If

        objAutoConnect.objChan = objChan
        Call AutoConnectLog("Next channel to try is " + FormatHFChannel(objChan, True, blnShowChannelModes))
        SetChannel(objChan, False)

        objAutoConnect.enmChannelSkipState = Globals.ChannelSkipState.Waiting
        objAutoConnect.dttChannelSkip = Now
        lblChannelScan.Text = "Waiting for channel to settle"
        Call AutoConnectLog("Checking if channel is busy")

        mnuStart.Enabled = False
        mnuStop.Enabled = True

        If Not objRadio Is Nothing Then
            objRadio.EnableALEscanning(False)
        End If

        Me.Cursor = Cursors.Default
        Return True
    End Function

    ''' <summary>
    ''' Saves the old instance's statistics before replacing it, so busy notes carry over. The new
    ''' instance loads its parameters and statistics, then loads the channels allowed by the minimum
    ''' Pactor level's bandwidths, the radio-only setting, and the favourites. On error,
    ''' objBestChannel becomes Nothing and the best-channel methods above do nothing.
    ''' </summary>
    Private Function LoadBestChannels() As Boolean
        Dim strError As String

        Me.Cursor = Cursors.WaitCursor
        If Not objBestChannel Is Nothing Then
            objBestChannel.SaveChannelStats()
        End If
        objBestChannel = New BestChannel

        LoadBestChannelParameters()
        objBestChannel.LoadChannelStats()
        Dim acceptableBandwidths() As Integer = MinPactorModes(intBestChanMinPactorLevel)
        strError = objBestChannel.LoadChannels(acceptableBandwidths, blnRadioOnlySession, strFavorites)
        Me.Cursor = Cursors.Default

        If strError <> "" Then
            MessageBox.Show(strError)
            objBestChannel = Nothing
            mnuNextChan.Enabled = False
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The best-channel list is rebuilt only when the setup dialog closes with OK.
    ''' </summary>
    Private Sub mnuBestChannelSetup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuBestChannelSetup.Click
        Dim dlg As BestChannelSetup
        If blnFormClosing Then Exit Sub
        dlg = New BestChannelSetup("Pactor")
        If dlg.ShowDialog() = DialogResult.OK Then
            LoadBestChannels()
        End If
    End Sub
End Class

Option Compare Text
Imports Microsoft.Win32
Imports System.IO
Imports nsoftware.IPWorks

Partial Public Class VaraSession
    Inherits System.Windows.Forms.Form
    Implements Session

#Region "Properties"

#End Region

#Region "Timers"

    ''' <summary>
    ''' Advances the manual and autopoll channel-skip state machine on each call. The blnBusy
    ''' parameter, not the field with the same name, is the busy flag read in the Checking branch.
    ''' </summary>
    Private Sub AutoPollingTimer(ByVal blnBusy As Boolean)
        ' Auto polling
        Dim intSkipTime As Double

        ' In the Idle state there is nothing to time.
        If enmChannelSkipState <> ChannelSkipState.Idle Then
            ' Milliseconds since the current phase began. For example, if
            ' intBestChanChannelSettleTime is 5, Waiting turns into Checking on the first call
            ' after more than 5000 ms.
            intSkipTime = Now.Subtract(dttChannelSkip).TotalMilliseconds
            Select Case enmChannelSkipState
                Case ChannelSkipState.Waiting
                    If intSkipTime > (intBestChanChannelSettleTime * 1000) Then
                        ' Restarting the clock here makes the Checking phase measure free time
                        ' from the end of settling, not from the channel change.
                        enmChannelSkipState = ChannelSkipState.Checking
                        dttChannelSkip = Now
                        lblChannelScan.Text = "Checking free channel"
                    End If
                Case ChannelSkipState.Checking
                    ' This test runs before the busy test below, so once the free time has elapsed
                    ' the call proceeds.
                    If intSkipTime > (intBestChanFreeSeconds * 1000) Then
                        ' Clear signal long enough...we can now try the call
                        enmChannelSkipState = ChannelSkipState.Idle
                        ' The channel is judged clear, so Start is offered again and Stop
                        ' withdrawn.
                        mnuStart.Enabled = True
                        mnuStop.Enabled = False
                        ' With an autopoll entry active the connection starts on its own;
                        ' otherwise the user is told to click Start.
                        If Not objCurrentAutoPollSession Is Nothing Then
                            enmChannelSkipState = ChannelSkipState.Idle
                            lblChannelScan.Text = "Trying to connect"
                            ' Reset the autoconnect status
                            lblAutoConnect.Text = "Time to next Autoconnect = 00:00"
                            EventsLog("", True)
                            Try
                                ' The timer is stopped around DoStart and started again
                                ' afterwards, so it does not fire while the connection is being
                                ' started.
                                tmrAutoPoll.Stop()
                            Catch
                            End Try

                            DoStart()

                            tmrAutoPoll.Start()
                        Else
                            lblChannelScan.Text = "Found free channel. Click Start."
                        End If
                        ' Leaving here keeps the busy handling below from acting on a channel that
                        ' has already been accepted.
                        Exit Sub
                    End If

                    If blnBusy Then
                        ' Entries with a fixed callsign are logged, recorded as busy and
                        ' rescheduled. "(Auto)" entries, and the case with no entry at all, move
                        ' on to the next best channel instead.
                        If Not objCurrentAutoPollSession Is Nothing AndAlso objCurrentAutoPollSession.strCallsign <> "(Auto)" Then
                            ' Log busy channel and try again in the specific scan time
                            EventsLog("Busy signal on AutoPoll attempt to " & objCurrentAutoPollSession.strCurrentCallsign, True)
                            If Not objBestChannel Is Nothing Then
                                ' The busy result is stored twice, once against the callsign and
                                ' frequency pair and once against the frequency alone.
                                objBestChannel.NoteBusyConnect(objCurrentAutoPollSession.strCurrentCallsign, objCurrentAutoPollSession.intFrequency)
                                objBestChannel.NoteBusyFrequency(objCurrentAutoPollSession.intFrequency)
                            End If

                            enmChannelSkipState = ChannelSkipState.Idle
                            lblChannelScan.Text = ""
                            ' Ends the poll with the busy retry time. For example, a busy retry of
                            ' 300 with an entry interval of 600 schedules a retry in 300 seconds.
                            ' DisconnectAutoPoll also clears objCurrentAutoPollSession and
                            ' restores the starting radio-only mode.
                            DisconnectAutoPoll(intBusyAutoPollRetryTime)

                            mnuStart.Enabled = True
                            mnuStop.Enabled = False
                            ' ALE scanning is turned back on only when a radio exists and no
                            ' automatic connection is running.
                            If Not objRadio Is Nothing And objAutoConnect Is Nothing Then objRadio.EnableALEscanning(True)

                        Else
                            ' Tunes the next candidate and restarts the Waiting phase.
                            SelectNextBestChannel()
                        End If
                    End If
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Runs the same settle-then-check sequence for an automatic connection. Here the state, the
    ''' start time and the busy flag all live on objAutoConnect.
    ''' </summary>
    Private Sub AutoConnectTimer()
        Dim intSkipTime As Double

        If Not objAutoConnect Is Nothing Then
            If objAutoConnect.enmChannelSkipState <> ChannelSkipState.Idle Then
                intSkipTime = Now.Subtract(objAutoConnect.dttChannelSkip).TotalMilliseconds
                Select Case objAutoConnect.enmChannelSkipState
                    Case ChannelSkipState.Waiting
                        If intSkipTime > (intBestChanChannelSettleTime * 1000) Then
                            objAutoConnect.enmChannelSkipState = ChannelSkipState.Checking
                            objAutoConnect.dttChannelSkip = Now
                            lblChannelScan.Text = "Checking free channel"
                        End If

                    Case ChannelSkipState.Checking
                        ' Because of the ElseIf, the busy flag is only looked at while the
                        ' free-time window is still open.
                        If intSkipTime > (intBestChanFreeSeconds * 1000) Then
                            ' Clear signal long enough...we can now try the call
                            objAutoConnect.enmChannelSkipState = ChannelSkipState.Idle
                            objAutoConnect.enmChannelSkipState = ChannelSkipState.Idle
                            lblChannelScan.Text = "Trying to connect to " & objAutoConnect.objChan.Callsign

                            EventsLog("", True)

                            ' Unlike the autopoll path, the timer is not stopped here and the
                            ' Start and Stop menus are left as they are.
                            DoStart()

                        ElseIf objAutoConnect.blnChannelBusy Then
                            AutoConnectLog("Detected busy channel")
                            objAutoConnect.enmChannelSkipState = ChannelSkipState.Idle
                            ' The frequency is recorded as busy before the next auto-connect
                            ' channel is selected.
                            If Not objBestChannel Is Nothing Then objBestChannel.NoteBusyFrequency(objAutoConnect.objChan.Frequency)
                            SelectNextAutoConnectChannel()
                        End If

                End Select
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Normalizes the field on leaving. Non-numeric text becomes "0", and numbers get three
    ''' decimals, so "14.1" becomes "14.100". Changing Text raises TextChanged, which updates the
    ''' dial field from the formatted value.
    ''' </summary>
    Private Sub txtCenterFrequency_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCenterFrequency.Leave
        ' Force to our three digit display when we leave
        Dim dblNum As Double

        If Not IsNumeric(txtCenterFrequency.Text) Then txtCenterFrequency.Text = "0"
        dblNum = ConvertStringToDouble(txtCenterFrequency.Text, "VaraHF 4")
        txtCenterFrequency.Text = Format(dblNum, "0.000")

    End Sub

    ''' <summary>
    ''' Keeps the dial field and the radio in step with a typed centre frequency. Three guard flags
    ''' suppress this during closing, dial edits and favorite selection.
    ''' </summary>
    Private Sub txtCenterFrequency_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtCenterFrequency.TextChanged
        ' We also need to keep the dial frequency in sync.
        Dim strFrequency As String
        Dim intFreq As Integer

        If blnFormClosing Then Exit Sub
        If blnDialFreqChanging Then Exit Sub
        If blnSelectingFavoriteChannel Then Exit Sub

        strFrequency = txtCenterFrequency.Text.Trim
        If strFrequency = "" Then
            txtDialFrequency.Clear()
            Exit Sub
        End If
        ' Hz value; the dial field below divides it by 1000 to get kHz. When KHzToHz gives
        ' 14105000, the dial shows 14103.500.
        intFreq = KHzToHz(strFrequency)

        ' Adjust dial freq to 1.5 kHz lower.

        txtDialFrequency.Text = Format((intFreq / 1000) - intDialOffset / 1000, "0.000")

        ' Now make sure the frequency will work with our radio
        If intFreq >= 1800000 And intFreq < 450000000 Then
            ' Outside the 1.8 MHz to 450 MHz range only the dial text changes, and nothing is
            ' tuned.
            If Not objB2Protocol Is Nothing Then objB2Protocol.SetFrequency(strFrequency)

            If Not objRadio Is Nothing Then
                objRadio.SetFrequency(intFreq, "", True, 0)
                objRadio.USBMod = True
            End If
        End If
    End Sub

    Private Sub txtDialFrequency_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDialFrequency.Click
        If blnFormClosing Then Exit Sub
    End Sub

    Private Sub txtCenterFrequency_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCenterFrequency.Click

    End Sub

#Region "Favorites"

    ''' <summary>
    ''' Loads the favorites file for this TNC name, with separate P2P and Tortatra files. The
    ''' initialized flag stays False while the combo is refilled, so SelectedIndexChanged does not
    ''' select or tune during loading. The first entry becomes the current text.
    ''' </summary>
    Private Sub SetupFavoriteChannelList()
        Dim intI As Integer

        blnFavoritesInitialized = False
        If blnPeerToPeer Then
            strFavorites = GetFavoriteChannels(strTNCname & " P2P Favorites.dat", False)
        Else
            strFavorites = GetFavoriteChannels(strTNCname & " SELSALOR Favorites.dat", True)
        End If
        cmbFavoriteChannels.Items.Clear()
        For intI = 0 To strFavorites.Count - 1
            cmbFavoriteChannels.Items.Add(strFavorites(intI))
        Next intI
        If strFavorites.Count > 0 Then
            cmbFavoriteChannels.Text = strFavorites(0)
        Else
            cmbFavoriteChannels.Text = ""
        End If
        blnFavoritesInitialized = True
    End Sub

    Private Sub cmbFavoriteChannels_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbFavoriteChannels.SelectedIndexChanged
        ' Ignores the changes raised while SetupFavoriteChannelList fills the list.
        If Not blnFavoritesInitialized Then Exit Sub
        SelectFavoriteChannel()
    End Sub

    Private Sub btnSelectFavorite_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSelectFavorite.Click
        If blnFormClosing Then Exit Sub
        SelectFavoriteChannel()

    End Sub

    ''' <summary>
    ''' Builds a favorite entry from the current callsign, centre frequency, intCurrentBW and the
    ''' looked-up path quality. Nothing happens when the callsign or frequency is empty.
    ''' CheckFavoriteEntry rejects duplicates, and a new entry is inserted at the top of the list
    ''' after confirmation.
    ''' </summary>
    Private Sub btnAddToFavorites_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddToFavorites.Click
        Dim strCallsign As String
        Dim strCenterFrequency As String
        Dim strFavoriteEntry As String
        Dim intPathQuality As Integer

        If blnFormClosing Then Exit Sub
        strCallsign = txtRemoteCallsign.Text
        strCenterFrequency = txtCenterFrequency.Text

        If strCallsign <> "" And strCenterFrequency <> "" Then
            intPathQuality = LookupChannelPathQuality(strCallsign, strCenterFrequency)
            strFavoriteEntry = FormatFavoriteChannel(strCallsign, strCenterFrequency, intCurrentBW, intPathQuality, "", "")
            If CheckFavoriteEntry(cmbFavoriteChannels, strFavoriteEntry) Then
                MessageBox.Show("You already have an entry for this channel in your favorites list")
            Else
                If MessageBox.Show("Add " & StripPathQuality(strFavoriteEntry) & " to favorites?",
                                   "Confirm adding favorite", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                    cmbFavoriteChannels.Items.Insert(0, strFavoriteEntry)
                    cmbFavoriteChannels.Text = strFavoriteEntry
                    StoreFavoriteChannelList()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Removes the selected item after confirmation. The first remaining entry then becomes current
    ''' and is tuned through SelectFavoriteChannel, or the text is blanked if none remain. The list
    ''' is then saved.
    ''' </summary>
    Private Sub btnRemoveFromFavorites_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemoveFromFavorites.Click
        Dim strCurrentEntry As String

        If blnFormClosing Then Exit Sub
        If cmbFavoriteChannels.Items.Count <= 0 Then Exit Sub
        strCurrentEntry = cmbFavoriteChannels.Text

        If strCurrentEntry <> "" Then
            If MessageBox.Show("Remove " & StripPathQuality(strCurrentEntry) & " from favorites?",
                               "Confirm removing favorite", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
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
    ''' Uses the same file names as SetupFavoriteChannelList, so P2P and Tortatra favorites never
    ''' mix.
    ''' </summary>
    Private Sub StoreFavoriteChannelList()
        If blnPeerToPeer Then
            StoreFavorites(cmbFavoriteChannels, strTNCname & " P2P Favorites.dat")
        Else
            StoreFavorites(cmbFavoriteChannels, strTNCname & " SELSALOR Favorites.dat")
        End If
    End Sub

    ''' <summary>
    ''' Applies the selected favorite: bandwidth, callsign, centre and dial frequency, bearing,
    ''' distance and path quality, then tunes the radio. It does nothing unless blnRememberFrequency
    ''' is set. strOp names the current step for the error message.
    ''' </summary>
    Private Sub SelectFavoriteChannel()
        ' Here when a favorite channel is selected.
        Dim strOp As String
        Dim strCallsign As String = Nothing
        Dim strCenterFreq As String = Nothing
        Dim strNotes As String = Nothing
        Dim strDialFreq As String = Nothing
        Dim intPAth As Integer = Nothing

        ' Put up the selected center freq and call.
        If blnFormClosing Then Exit Sub
        If cmbFavoriteChannels Is Nothing Then Exit Sub

        strOp = "Starting"
        Try
            If cmbFavoriteChannels.Items.Count > 0 Then
                Select Case cmbFavoriteChannels.Text
                    Case Nothing, ""
                    Case Else
                        If blnRememberFrequency Then
                            strOp = "ParseFavoriteChannel"
                            If ParseFavoriteChannel(cmbFavoriteChannels.Text, strCallsign, strCenterFreq, intVaraChannelBandwidth, intPAth, strDialFreq, strNotes) Then
                                strOp = "Set bandwidth"
                                Dim intBW As Integer = intVaraChannelBandwidth
                                ' Bandwidth rule: for example, an entry of 0 uses
                                ' intVaraBandwidth, and an entry of 2750 is cut to an
                                ' intVaraBandwidth of 2300 unless the session is peer-to-peer.
                                If intBW <= 0 Then intBW = intVaraBandwidth
                                If Not blnPeerToPeer And intBW > intVaraBandwidth Then intBW = intVaraBandwidth

                                txtBandwidth.Text = intBW.ToString
                                SetBandwidth(intBW, False)

                                txtRemoteCallsign.Text = strCallsign
                                ' The flag keeps TextChanged from retuning with its fixed offset.
                                ' Try/Finally clears it even if the assignment throws.
                                blnSelectingFavoriteChannel = True
                                Try
                                    txtCenterFrequency.Text = strCenterFreq
                                Finally
                                    blnSelectingFavoriteChannel = False
                                End Try
                                strOp = "Set frequency"
                                ' Without a radio, only the bandwidth, callsign and centre
                                ' frequency are updated.
                                If objRadio Is Nothing Then Exit Sub
                                ' The radio offset is divided by 1000 to match the kHz field. A
                                ' centre of 7102.000 with an offset of 1500 gives a dial of
                                ' 7102.000 - 1.5 = 7100.500.
                                txtDialFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "VaraHF 5") - (objRadio.GetOffset / 1000), "0.000")
                                txtBandwidth.Text = intBW.ToString

                                strOp = "Set bearing and distance"
                                txtBearing.Text = LookupChannelBearing(strCallsign)
                                txtDistance.Text = LookupChannelDistance(strCallsign)

                                SetPathQuality(intPAth)

                                strOp = "Tune the radio"
                                ' Unlike TextChanged, this only requires a positive frequency and
                                ' applies no band range check.
                                If KHzToHz(txtCenterFrequency.Text) > 0 Then
                                    If Not objB2Protocol Is Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)

                                    If Not objRadio Is Nothing Then
                                        objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True, 0)
                                        objRadio.USBMod = True
                                    End If
                                End If
                            End If
                        End If

                End Select
            End If
        Catch
            ' Errors raised while the form is closing are dropped silently.
            If cmbFavoriteChannels Is Nothing OrElse blnFormClosing Then Exit Sub
            Exceptions("Exception in SelectFavoriteChannel (" & strOp & "): " & Err.Description, True)
            MessageBox.Show("Error encountered while selecting favorite channel.  Please close the session and try again. " & Err.Description,
                            "Favorite channel error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Re-runs the path-quality lookup for every favorite and rewrites only the entries whose
    ''' quality changed, keeping their position in the list. Each entry has its own Try, so one
    ''' entry that fails to parse is reported and the rest are still processed. The global request
    ''' flag is cleared at the end.
    ''' </summary>
    Private Sub RecomputeFavoritesPaths()
        ' RE-compute paths for items in the favorites list
        Dim strEntry As String
        Dim strCallsign As String = Nothing
        Dim strDialFreq As String = Nothing
        Dim intPathQuality As Integer
        Dim intCurrentPQ As Integer = Nothing
        Dim strCenterFreq As String = Nothing
        Dim strNotes As String = Nothing
        Dim intBW As Integer = Nothing
        Dim intI As Integer

        If blnFormClosing Then Exit Sub
        If cmbFavoriteChannels Is Nothing Then Exit Sub

        strEntry = ""
        For intI = 0 To cmbFavoriteChannels.Items.Count - 1
            Try
                strEntry = cmbFavoriteChannels.Items(intI).ToString
                If ParseFavoriteChannel(strEntry, strCallsign, strCenterFreq, intBW, intCurrentPQ, strDialFreq, strNotes) Then
                    ' The default here is the fixed value 2300, whereas SelectFavoriteChannel
                    ' falls back to intVaraBandwidth.
                    If intBW <= 0 Then intBW = 2300

                    intPathQuality = LookupChannelPathQuality(strCallsign, strCenterFreq)
                    If intPathQuality <> intCurrentPQ Then
                        ' The rebuilt entry keeps the entry's last two fields.
                        cmbFavoriteChannels.Items(intI) = FormatFavoriteChannel(strCallsign, strCenterFreq, intBW, intPathQuality, strDialFreq, strNotes)
                    End If
                End If
            Catch
                If blnFormClosing OrElse cmbFavoriteChannels Is Nothing Then Exit Sub
                Exceptions("VaraSession.RecomputeFavoritesPaths.ParseFavoriteChannel (" & strEntry & ") Exception: " & Err.Description, True)
                MessageBox.Show("Error recomputing path for favorite channel: " & strEntry, "Error computing paths", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Next intI
        blnRecomputeFavoritePaths = False
    End Sub

#End Region

    ''' <summary>
    ''' After the callsign is edited, bearing and distance are looked up again, and SetPathQuality
    ''' is given -1 because no channel quality is known.
    ''' </summary>
    Private Sub txtRemoteCallsign_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRemoteCallsign.Leave

        txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
        txtDistance.Text = LookupChannelDistance(txtRemoteCallsign.Text)
        SetPathQuality(-1)
    End Sub

#Region "BestChannel"

    ''' <summary>
    ''' Saves the current channel statistics before the setup dialog opens, and reloads the channel
    ''' list only if the dialog returns OK.
    ''' </summary>
    Private Sub mnuBestChannelSetup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuBestChannelSetup.Click
        If blnFormClosing Then Exit Sub
        If Not objBestChannel Is Nothing Then objBestChannel.SaveChannelStats()
        Dim frmBestChannelSetup As New BestChannelSetup(strTNCname)
        If frmBestChannelSetup.ShowDialog() = DialogResult.OK Then
            LoadBestChannels()
        End If
    End Sub

    Private Sub mnuBestChan_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuBestChan.Click
        ' Here to select the Best chan button.  We need to re-scan and load the
        ' list of channels.
        If blnFormClosing Then Exit Sub
        ' The list is rebuilt on every click, so changed settings or favorites are picked up
        ' before the next channel is chosen.
        If LoadBestChannels() Then
            SelectNextBestChannel()
        End If
    End Sub

    Private Sub mnuNextChan_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNextChan.Click
        ' Skip to next channel
        ReportSNR()
        NextChannel()
    End Sub

    ''' <summary>
    ''' Works only during automatic connection. During a connection or connection attempt it sends
    ''' ABORT and leaves the channel unchanged; otherwise it selects the next auto-connect channel
    ''' at once.
    ''' </summary>
    Private Sub NextChannel()
        ' Here to skip to the next available channel.
        If blnFormClosing Or objAutoConnect Is Nothing Then Exit Sub
        lblBusy.Text = ""

        AutoConnectLog("Skipping to next best channel")

        If blnConnected Or blnConnecting Then
            TNCCommandToSend("ABORT")
        Else
            SelectNextAutoConnectChannel()
        End If
    End Sub

    ''' <summary>
    ''' Asks BestChannel for the next candidate and tunes it. With auto-skip on, it starts the
    ''' Waiting phase and disables Start; otherwise the user is asked to listen first. When no
    ''' channel remains, the state returns to Idle and Start is enabled again.
    ''' </summary>
    Private Sub SelectNextBestChannel()
        ' Here to move to the next best available channel.
        Dim objChan As HFChannel

        If blnFormClosing Then Exit Sub
        If objBestChannel Is Nothing Then Exit Sub

        Me.Cursor = Cursors.WaitCursor

        objChan = objBestChannel.NextBestChannel(blnRadioOnlySession, -1)

        If objChan Is Nothing OrElse objChan.Callsign = "" Then
            lblChannelScan.Text = "There are no more available channels"
            enmChannelSkipState = ChannelSkipState.Idle
            EnableStart(True)
        Else

            SetChannel(objChan, True)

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

    ''' <summary>
    ''' Replaces the BestChannel object, saving the old object's statistics first, then loads
    ''' parameters, statistics and channels at the minimum bandwidth mode. A non-empty result string
    ''' is an error: it is shown, the object is set to Nothing, Next is disabled and the function
    ''' returns False.
    ''' </summary>
    Private Function LoadBestChannels() As Boolean
        Dim strRes As String

        If blnFormClosing Then Return False
        Me.Cursor = Cursors.WaitCursor
        If Not objBestChannel Is Nothing Then objBestChannel.SaveChannelStats()
        objBestChannel = New BestChannel()
        LoadBestChannelParameters()
        objBestChannel.LoadChannelStats()
        strRes = objBestChannel.LoadChannels(VaraModes(strBestChanMinVaraBW), blnRadioOnlySession, strFavorites)
        Me.Cursor = Cursors.Default
        If strRes <> "" Then
            MessageBox.Show(strRes)
            objBestChannel = Nothing
            mnuNextChan.Enabled = False
            Return False
        End If
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Runs its body only once. blnFormClosing is set first so other handlers stop doing work, and
    ''' the label shows the closing colors. Any exception is swallowed, and the closing is never
    ''' cancelled here.
    ''' </summary>
    Private Sub VaraSession_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing

        Try
            If blnFormClosing Then Exit Sub
            blnFormClosing = True
            lblBusy.ForeColor = clrClosing
            lblBusy.BackColor = clrBackClosing
            lblBusy.Text = "Closing"
            lblBusy.Invalidate()

            Log("*** Closing" & vbCr)

            Threading.Thread.Sleep(100)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Opens the forecast for the entered callsign at three bandwidths and applies the returned
    ''' channel only when the dialog returns OK and Start is enabled. Numeric bearing and distance
    ''' fields override the channel's values. A value too large for CInt is reported and the channel
    ''' is not set.
    ''' </summary>
    Private Sub mnuForecast_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuForecast.Click
        Dim objFore As PropagationForecast
        Dim objChan As HFChannel
        Dim objbandwidth As New List(Of Integer)

        ' Select a channel based on forecast
        If txtRemoteCallsign.Text.Trim = "" Then Exit Sub

        objbandwidth.Add(intVara500)
        objbandwidth.Add(intVara2300)
        objbandwidth.Add(intVara2750)
        objFore = New PropagationForecast(txtRemoteCallsign.Text.Trim, objbandwidth)
        Dim enmResult As DialogResult = objFore.ShowDialog()
        objChan = objFore.GetHFchannel
        objFore.Dispose()
        If enmResult = DialogResult.OK And mnuStart.Enabled Then
            If objChan Is Nothing Then Exit Sub
            Try
                If IsNumeric(txtBearing.Text.Trim) Then objChan.Bearing = CInt(txtBearing.Text.Trim)
                If IsNumeric(txtDistance.Text.Trim) Then objChan.Range = CInt(txtDistance.Text.Trim)
            Catch ex As Exception
                Exceptions("VaraSession.mnuForecast_Click exception: " & Err.Description, True)
                MessageBox.Show("Bearing or Range field does not have a valid number", "Invalid number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
            SetChannel(objChan, True)
        End If

    End Sub

    Private Sub VaraSession_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    Private Sub txtVaraSession_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtVaraSession.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    ''' <summary>
    ''' Each letter acts only when its menu item is enabled, so a shortcut never does more than the
    ''' menu would; X always closes the form. Handlers are called with Nothing for sender and args.
    ''' </summary>
    Private Sub CheckShortcut(ByVal chrIn As Char)
        ' Handle keyboard shortcuts.
        ' A = Abort
        ' B = Best chan
        ' C = channel
        ' F = forecast
        ' M = Map
        ' N = Next channel
        ' O = stOp
        ' S = Start
        ' X = eXit form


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
                Close()
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' The map title follows the session mode. Post office and radio-only sessions pass True as the
    ''' second argument. Bandwidths are passed as a semicolon-separated list, and a chosen channel
    ''' is applied only while Start is enabled.
    ''' </summary>
    Private Sub mnuMap_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuMap.Click
        Dim objChan As HFChannel
        Dim strBWs As String
        Dim strTitle As String

        strBWs = intVara500.ToString & ";" & intVara2300.ToString & ";" & intVara2750.ToString
        If blnRadioOnlySession Then
            strTitle = "Hybrid Vara SOLRITRA Map"
        Else
            If blnPostOfficeSession Then
                strTitle = "Vara SOLRITRA Post Office Map"
            Else
                strTitle = "Vara SOLRITRA Map"
            End If
        End If
        objChan = ShowSOLRITRAMap(strTitle, blnRadioOnlySession Or blnPostOfficeSession, strBWs, txtRemoteCallsign.Text.Trim)
        If Not objChan Is Nothing And mnuStart.Enabled Then
            SetChannel(objChan, True)
        End If

    End Sub

#Region "Autopoll"

    ''' <summary>
    ''' Closes out the current autopoll entry. A reached FQ counts as success and updates the entry
    ''' and BestChannel. Otherwise intSpecifiedRetry selects the retry: -1 logs without
    ''' rescheduling, 0 uses intNoConnectRetryTime, and any other value overrides it. The entry's
    ''' interval caps the wait.
    ''' </summary>
    Private Sub DisconnectAutoPoll(Optional ByVal intSpecifiedRetry As Integer = 0)
        ' Here at the end of an autopoll session.

        If objCurrentAutoPollSession Is Nothing Then Exit Sub
        If Not objB2Protocol Is Nothing Then
            ' The success result is read before ResetSession is called.
            Dim blnReachedFQ As Boolean = objB2Protocol.ReachedFQ()
            If Not objB2Protocol Is Nothing Then objB2Protocol.ResetSession()   ' Reset the session or an ABORT will put us into busy detect when we re-try the session.
            If blnReachedFQ Then
                objCurrentAutoPollSession.dttLastSuccess = DateTime.Now
                objCurrentAutoPollSession.dttLastTry = DateTime.Now
                objCurrentAutoPollSession.intNumConnections += 1
                If Not objBestChannel Is Nothing Then objBestChannel.NoteGoodConnect(objCurrentAutoPollSession.strCurrentCallsign, objCurrentAutoPollSession.intFrequency, -1.0, 0, 0.0)
                EventsLog("*** Vara SELSALOR Completed successful AutoPoll session to " & objCurrentAutoPollSession.strCurrentCallsign & " Total connections = " & objCurrentAutoPollSession.intNumConnections.ToString, True)
            Else
                If intSpecifiedRetry = -1 Then
                    EventsLog("*** Vara SELSALOR End of unsuccessful AutoPoll session to " & objCurrentAutoPollSession.strCurrentCallsign, True)
                Else

                    ' Connect failed.  See if we want to re-try this one faster than the default value
                    Dim intSecondsToWait As Integer = intNoConnectRetryTime
                    If intSpecifiedRetry <> 0 Then intSecondsToWait = intSpecifiedRetry
                    ' For example, a no-connect retry of 600 with an entry interval of 120
                    ' schedules the retry in 120 seconds.
                    If objCurrentAutoPollSession.intInterval < intSecondsToWait Then intSecondsToWait = objCurrentAutoPollSession.intInterval
                    objCurrentAutoPollSession.dttNextRetry = DateTime.Now.AddSeconds(intSecondsToWait)
                    EventsLog("*** Vara SELSALOR End of unsuccessful AutoPoll session to " & objCurrentAutoPollSession.strCurrentCallsign & " Retry in " & intSecondsToWait.ToString & " seconds.", True)
                End If
            End If
        End If
        ' The entries are saved even when no protocol object exists, so earlier changes persist.
        WriteAutoPollingEntries(strTNCname, aryPolling)

        objCurrentAutoPollSession = Nothing
        ' Puts back the radio-only mode that the session started with.
        SetRadioOnly(blnInitialRadioOnlySession)
    End Sub

    ''' <summary>
    ''' Builds a new protocol object only when the mode changes or none exists, closing the old one
    ''' first. It then always resends MYCALL: the base callsign with -T for radio-only, with -L for
    ''' post office (neither when peer-to-peer), otherwise the full callsign. The title is updated
    ''' to match.
    ''' </summary>
    Private Sub SetRadioOnly(ByVal blnRadioOnly As Boolean)
        ' Change the mode to Radio only or back to internet mode
        If blnRadioOnly <> blnRadioOnlySession Or objB2Protocol Is Nothing Then
            If Not objB2Protocol Is Nothing Then objB2Protocol.Close()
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
        blnRadioOnlySession = blnRadioOnly
        If blnRadioOnlySession And Not blnPeerToPeer Then
            TNCCommandToSend("MYCALL " & GetBaseCallsign(strMyCallsign) & "-T")
        Else
            If blnPostOfficeSession And Not blnPeerToPeer Then
                TNCCommandToSend("MYCALL " & GetBaseCallsign(strMyCallsign) & "-L")
            Else
                TNCCommandToSend("MYCALL " & strMyCallsign)
            End If
        End If
        If blnRadioOnlySession Then
            Me.Text = " " & strTNCname & " Radio-only Session " & strMyCallsign
        Else
            Me.Text = " " & strTNCname & " Tortatra Session " & strMyCallsign
        End If
    End Sub

    Private Sub mnuAutomaticConnection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAutomaticConnection.Click
        StartAutoConnect()
    End Sub

    ''' <summary>
    ''' Validates that no automatic connection is running, reloads channels only if none are loaded
    ''' or the statistics are new, records the start time, then tunes the best auto-connect channel.
    ''' It then enters the Waiting phase for AutoConnectTimer to advance and turns ALE scanning off.
    ''' </summary>
    Private Sub StartAutoConnect()
        ' Implement automatic connect based on best channel information.  User is notified about sessions
        ' that are expected to succeed while we scan the spots list looking for a channel to try.
        Dim objChan As HFChannel = Nothing
        Dim strOperation As String = "Starting"

        If blnFormClosing OrElse Not objAutoConnect Is Nothing Then Exit Sub
        Try
            EventsLog(vbCr, True)
            txtVaraSession.Clear()
            AutoConnectLog("Starting automatic connection")

            strOperation = "EnableStart"
            EnableStart(False)

            strOperation = "Reload list of channels"
            If Not objBestChannel Is Nothing Then
                If objBestChannel.NewStats Then
                    LoadBestChannels()
                End If
            Else
                LoadBestChannels()
            End If

            strOperation = "Set up AutoConnectEntr object"
            dttLastAutoConnect = DateTime.UtcNow
            objINIFile.WriteDateTime(CallsignAndQualifier, "Vara Last Auto-connect", dttLastAutoConnect)
            ' objAutoConnect is created before the channel search, so StopAutoConnect below has an
            ' active connection to end when no channel is found.
            objAutoConnect = New AutoConnectEntry
            objAutoConnect.blnRadioOnly = blnRadioOnlySession

            If Not objBestChannel Is Nothing Then objChan = objBestChannel.BestAutoConnectChannel(blnRadioOnlySession, 0)
            If Not objChan Is Nothing AndAlso objChan.Callsign <> "" Then
                strOperation = "Select this channel"
                objAutoConnect.objChan = objChan
                SetChannel(objChan, False)
                AutoConnectLog("First channel to try is " & FormatHFChannel(objChan, True, True))

                strOperation = "Initiate automatic connection"
                mnuNextChan.Enabled = True
                objAutoConnect.enmChannelSkipState = ChannelSkipState.Waiting
                objAutoConnect.dttChannelSkip = Now
                lblChannelScan.Text = "Waiting for channel to settle"

                mnuStart.Enabled = False
                mnuStop.Enabled = True
                If Not objRadio Is Nothing Then
                    objRadio.EnableALEscanning(False)
                End If
            Else
                strOperation = "No channels to scan"
                AutoConnectLog("There are no channels that meet your selection parameters.  Please click Settings/Auto-connect setup and review your settings.")
                StopAutoConnect()
            End If

        Catch
            Exceptions("VaraSession.StartAutoConnect (" & strOperation & ") exception: " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Records SNR only when at least one reading exists, keyed by the calling callsign and
    ''' frequency.
    ''' </summary>
    Private Sub ReportSNR()
        ' Here if we have SNR information for the current channel.
        If Not objBestChannel Is Nothing And intNumSNR > 0 Then
            objBestChannel.NoteSNR(strCallingCallsign, intCallingFrequency, intNumSNR, dblSNRtotal)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no automatic connection exists. Otherwise it finishes the connection,
    ''' disables Next and enables Start.
    ''' </summary>
    Private Sub StopAutoConnect()
        ' Stop automatic connection.
        If objAutoConnect Is Nothing Then Exit Sub
        AutoConnectLog("Stopping automatic connection")
        AutoConnectFinished()
        mnuNextChan.Enabled = False
        EnableStart(True)
    End Sub

#End Region

End Class

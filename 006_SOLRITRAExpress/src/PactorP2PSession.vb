Option Compare Text

''' <summary>
''' Hosts one peer-to-peer Pactor session and implements Session so the main window can query and
''' drive it. Data moves in a loop: tmrPoll polls the TNC and drains its received queue into
''' objB2Protocol, and objB2Protocol hands outbound bytes back to the TNC through B2DataToSend. TNC
''' status events may arrive on other threads and are marshalled to the UI thread before they touch
''' controls. New links and dropped links are only flagged there; the UI work for them is done on
''' the next poll tick.
''' </summary>
Public Class PactorP2PSession
    Implements Session

    ''' <summary>
    ''' Reported by Active. Load sets it True and it goes False only once the form has closed.
    ''' tmrPoll does nothing while it is False.
    ''' </summary>
    Private blnActive As Boolean
    ''' <summary>
    ''' Starts True so the AES combo's change handler ignores everything until SetAES first runs
    ''' during Load. After that, SetAES raises and lowers it around its own change to the combo
    ''' text.
    ''' </summary>
    Private blnIgnoreAESchange As Boolean = True
    ''' <summary>
    ''' Set in FormClosing and again in FormClosed. Nearly every handler checks it first, so late
    ''' timer ticks, marshalled callbacks and menu clicks do nothing once teardown has begun.
    ''' </summary>
    Private blnFormClosing As Boolean = False
    Private blnConnected As Boolean
    ''' <summary>
    ''' True from the moment Start places a call until OnConnected or OnDisconnected clears it.
    ''' While it is set, the speed box shows "C" whatever the TNC reports.
    ''' </summary>
    Private blnCalling As Boolean = False
    Private blnCloseSession, blnEnableMenu As Boolean
    ''' <summary>
    ''' True means this side is answering rather than calling. SetStart(True) sets it and Start
    ''' clears it before dialling. It is passed to B2OnConnected, decides whether a finished session
    ''' is reported, and picks "from" or "to" in the connection log line.
    ''' </summary>
    Private blnListening As Boolean = True
    ''' <summary>
    ''' Set by TNC event handlers and consumed by the next tmrPoll tick. That tick does the UI work
    ''' for a new or dropped link exactly once, on the UI thread.
    ''' </summary>
    Private blnNewConnection, blnNewDisconnection As Boolean
    ''' <summary>
    ''' While blnSuppressEcho is True, echoed outbound bytes are counted but not written to the
    ''' session text. It follows B2Protocol's binary-transfer event.
    ''' </summary>
    Private blnSuppressEcho, blnSwitchSessionType As Boolean
    Private blnFavoritesInitialized As Boolean = False
    Private blnUpdatingPactorLevel As Boolean = False
    Private blnPactorLevelRestartPending As Boolean = False
    ''' <summary>
    ''' Raised while a favorite writes the center frequency. This keeps
    ''' txtCenterFrequency_TextChanged from tuning the radio before SelectFavoriteChannel has
    ''' decided whether a level restart is due.
    ''' </summary>
    Private blnSelectingFavoriteChannel As Boolean = False
    ''' <summary>
    ''' Taken from the TNC's encryption report and cleared when a call starts, on Stop and on
    ''' disconnect. It is only read when the new-connection log line is written.
    ''' </summary>
    Private blnEncryptedConnection As Boolean = False

    ''' <summary>
    ''' True while the user is typing in the dial box. It stops the center-frequency change this
    ''' causes from recomputing the dial box and overwriting what the user typed.
    ''' </summary>
    Private blnDialFreqChanging As Boolean = False
    ''' <summary>
    ''' Time of the last data in either direction. tmrPoll drops the link after 300 seconds with no
    ''' activity.
    ''' </summary>
    Private dttActivity As DateTime
    ''' <summary>
    ''' Channel occupancy mapped from the TNC link status. tmrPoll shows it in the status bar only
    ''' while disconnected.
    ''' </summary>
    Private enmBusyState As BusyState
    ''' <summary>
    ''' Running byte totals for the status bar, zeroed on each new connection.
    ''' </summary>
    Private intBytesIn, intBytesOut As Integer
    ''' <summary>
    ''' The last Pactor level the TNC reported, kept so the report after a disconnect can name the
    ''' mode. For example, 3 gives "Pactor3".
    ''' </summary>
    Private intLastLinkLevel As Integer = 0
    Private WithEvents objB2Protocol As B2Protocol
    Private WithEvents objRadio As Radio
    Friend WithEvents objTNC As IPactorTNC

    Private strRemoteCallsign As String
    ''' <summary>
    ''' Bookkeeping for the progress bar. The state says which direction is in progress. Each Start
    ''' value holds the TNC byte counter when the current message began, and the bar shows the
    ''' difference.
    ''' </summary>
    Private enmMsgTransferState As MsgTransferState
    Private intMsgTransmitBytesStart As Integer
    Private intMsgTransmitBytes As Integer
    Private intMsgReceiveBytesStart As Integer
    Private intMsgReceiveBytes As Integer
    Private blnBinaryTransfer As Boolean

    ''' <summary>
    ''' Unknown is zero, so a fresh field or static of this type starts as Unknown.
    ''' </summary>
    Public Enum BusyState
        Unknown = 0
        Busy = 1
        Free = 2
    End Enum


    ''' <summary>
    ''' Reflects blnActive, which only becomes False after FormClosed has run.
    ''' </summary>
    Public Function Active() As Boolean Implements Session.Active
        Active = blnActive
    End Function

    Public Sub CenterFrequency(strCenterFrequency As String) Implements Session.CenterFrequency
        txtCenterFrequency.Text = strCenterFrequency
    End Sub

    Public Sub CloseSession() Implements Session.CloseSession
        Close()
    End Sub

    ''' <summary>
    ''' SetStart(False) enables Stop and SetStart(True) disables it, so the item's state doubles as
    ''' the in-progress flag. mnuStop_Click disables it only briefly while it runs.
    ''' </summary>
    Public Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
        ' Returns True if the BBS is currently connected or trying to connect, False otherwise

        ConnectionInProgress = mnuStop.Enabled

    End Function

    Public Function Radio() As Radio Implements Session.Radio
        Radio = objRadio
    End Function

    ''' <summary>
    ''' Besides filling in the callsign, this refreshes bearing and range from the channel lookup
    ''' for that callsign. The center frequency is set separately through CenterFrequency.
    ''' </summary>
    Public Sub RemoteCallsign(strRemoteCallsign As String) Implements Session.RemoteCallsign
        txtRemoteCallsign.Text = strRemoteCallsign
        txtBearing.Text = LookupChannelBearing(strRemoteCallsign)
        txtRange.Text = LookupChannelDistance(strRemoteCallsign)
    End Sub

    Public Sub ShowSession() Implements Session.ShowSession
        DialogForeground(Me)
    End Sub

    ''' <summary>
    ''' True only means Start was clicked. mnuStart_Click may still cancel the call for a bad
    ''' callsign, an out-of-range frequency or a busy channel.
    ''' </summary>
    Public Function StartAutoSend() As Boolean Implements Session.StartAutoSend
        ' Starts autosend if we are allowed to, return False if Start menu item is disabled or hidden

        If mnuStart.Enabled Then
            mnuStart.PerformClick()
            StartAutoSend = True
        Else
            StartAutoSend = False
        End If

    End Function

    Public Sub StartAutomaticConnection(strCallsign As String,
                                        intFrequency As Integer,
                                        Optional strMode As String = "",
                                        Optional strRelayOne As String = "",
                                        Optional strRelayTwo As String = "") _
                Implements Session.StartAutomaticConnection

    End Sub

    Public Function TNCCommandToSend(strCommand As String) As Boolean Implements Session.TNCCommandToSend
    End Function

    ''' <summary>
    ''' Zeroes every byte counter and the bar and returns the transfer state to Idle. When called
    ''' from another thread the reset is posted and runs later, so the caller cannot rely on it
    ''' being done on return. A failure to post, for example to a disposed form, is dropped.
    ''' </summary>
    Private Sub InitProgressBar()
        ' Initialize progress bar

        If InvokeRequired Then
            Try
                BeginInvoke(New MethodInvoker(AddressOf InitProgressBar))
            Catch
            End Try

            Exit Sub
        End If

        intMsgTransmitBytes = 0
        intMsgTransmitBytesStart = 0
        intMsgReceiveBytes = 0
        intMsgReceiveBytesStart = 0
        pbTransfer.Value = 0
        blnBinaryTransfer = False
        enmMsgTransferState = MsgTransferState.Idle

    End Sub

    ''' <summary>
    ''' Raised by the TNC byte-count handlers and handled by OnProgressUpdate in this same class.
    ''' </summary>
    Public Event UpdateProgress()

    ''' <summary>
    ''' Shows the bytes moved since the current message started, clamped to the bar's maximum.
    ''' Example: with Maximum 5000, a receive start of 1200 and a count of 3700 give 2500. A count
    ''' of 7000 would give 5800, which is clamped to 5000. A count at or below the start shows zero.
    ''' Any state other than Receiving, Idle included, uses the transmit counters.
    ''' </summary>
    Private Sub OnProgressUpdate() Handles MyClass.UpdateProgress
        ' Update the progress bar

        If InvokeRequired Then
            Try
                BeginInvoke(New MethodInvoker(AddressOf OnProgressUpdate))
            Catch
            End Try

            Exit Sub
        End If

        If enmMsgTransferState = MsgTransferState.Receiving Then
            If intMsgReceiveBytesStart < intMsgReceiveBytes Then
                If pbTransfer.Maximum >= intMsgReceiveBytes - intMsgReceiveBytesStart Then
                    pbTransfer.Value = intMsgReceiveBytes - intMsgReceiveBytesStart
                Else
                    pbTransfer.Value = pbTransfer.Maximum
                End If
            Else
                pbTransfer.Value = 0
            End If
        Else
            If intMsgTransmitBytesStart < intMsgTransmitBytes Then
                If pbTransfer.Maximum >= intMsgTransmitBytes - intMsgTransmitBytesStart Then
                    pbTransfer.Value = intMsgTransmitBytes - intMsgTransmitBytesStart
                Else
                    pbTransfer.Value = pbTransfer.Maximum
                End If
            Else
                pbTransfer.Value = 0
            End If
        End If

    End Sub

    ''' <summary>
    ''' Called by B2Protocol at the start of each message. The bar is zeroed first, and the maximum
    ''' takes the message size only when the size is positive. The current byte counter becomes the
    ''' start mark, so later counts are measured from here. For receiving, the bar is mirrored so it
    ''' fills from the right, which shows the direction.
    ''' </summary>
    Private Sub OnB2MsgTransfer(intSize As Integer, enmXfer As MsgTransferState) Handles objB2Protocol.B2MsgTransfer
        ' Process message transfer event from B2Protocol

        If InvokeRequired Then
            Try
                BeginInvoke(New MethodInvoker(Sub() OnB2MsgTransfer(intSize, enmXfer)))
            Catch
            End Try

            Exit Sub
        End If

        pbTransfer.Value = 0
        If intSize > 0 Then pbTransfer.Maximum = intSize
        enmMsgTransferState = enmXfer
        If enmXfer = MsgTransferState.Receiving Then
            intMsgReceiveBytesStart = intMsgReceiveBytes
            pbTransfer.RightToLeft = RightToLeft.Yes
            pbTransfer.RightToLeftLayout = True
        Else
            intMsgTransmitBytesStart = intMsgTransmitBytes
            pbTransfer.RightToLeft = RightToLeft.Inherit
            pbTransfer.RightToLeftLayout = False
        End If

    End Sub

    ''' <summary>
    ''' B2TransferBinary also drives OnB2SendingBinary. One event therefore turns on progress
    ''' tracking here and suppresses the echo log there.
    ''' </summary>
    Private Sub OnB2TransferBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        ' Set binary transfer flag

        blnBinaryTransfer = blnValue

    End Sub

    ''' <summary>
    ''' TNC counts only move the bar while a message is being sent in binary form. The count is
    ''' taken as a running total, not an increment.
    ''' </summary>
    Private Sub OnTNCBytesSent(intBytes As Integer) Handles objTNC.TNCBytesSent
        ' Set bytes transmitted to modem

        If enmMsgTransferState = MsgTransferState.Sending And blnBinaryTransfer Then
            intMsgTransmitBytes = intBytes
            RaiseEvent UpdateProgress()
        End If
    End Sub

    ''' <summary>
    ''' Same rule as for sent bytes: only a binary receive in progress updates the receive counter.
    ''' </summary>
    Private Sub OnTNCBytesReceived(intBytes As Integer) Handles objTNC.TNCBytesReceived
        ' Set bytes received

        If enmMsgTransferState = MsgTransferState.Receiving And blnBinaryTransfer Then
            intMsgReceiveBytes = intBytes
            RaiseEvent UpdateProgress()
        End If
    End Sub

    ''' <summary>
    ''' Appends one "callsign|frequency" line to the peer stations file in the data directory.
    ''' Nothing is written for an invalid callsign, a non-numeric frequency or one below 1800 kHz.
    ''' Example: a center of 14101.5 becomes "CALL|14101.500" plus CRLF, and it is skipped if that
    ''' exact text is already in the file.
    ''' </summary>
    Private Sub AddStationToP2PFile()
        ' Add station and frequency to our Pactor Peer Stations file if it isn't alread there

        Dim strCallsign, strFrequency, strPeerStations, strLine As String
        Dim dblFrequency As Double

        strCallsign = txtRemoteCallsign.Text.Trim.ToUpper
        If Not IsValidCallsign(strCallsign) Then Exit Sub

        Try
            If IsNumeric(txtCenterFrequency.Text) Then
                dblFrequency = ConvertStringToDouble(txtCenterFrequency.Text, "PactorP2P 1")
                If dblFrequency < 1800.0 Then Exit Sub

                ' Read our peer stations file
                If My.Computer.FileSystem.FileExists(strDataDirectory & "Pactor Peer Stations.dat") Then
                    strPeerStations = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Pactor Peer Stations.dat")
                Else
                    strPeerStations = ""
                End If

                ' Formatting to three decimals makes the duplicate check independent of how the
                ' user typed the number, so 14101.5 and 14101.500 produce the same line.
                strFrequency = ConvertDoubleToString(dblFrequency, "0.000")
                strLine = strCallsign & "|" & strFrequency & vbCrLf

                ' If our callsign and frequency are already there, don't add them again
                If (vbCrLf & strPeerStations).IndexOf(vbCrLf & strLine) <> -1 Then Exit Sub

                ' Update the peer stations string and write it back to the peer stations file
                strPeerStations = strPeerStations & strLine
                ' A failed write is reported to the user. Other exceptions while reading or
                ' parsing go to the shared exception handler.
                Try
                    My.Computer.FileSystem.WriteAllText(strDataDirectory & "Pactor Peer Stations.dat", strPeerStations, False)
                Catch
                    MsgBox("Unable to create Pactor Peer Stations.dat: " & Err.Description)
                End Try
            End If
        Catch ex As Exception
            Exceptions("PactorP2PSession.AddStationToP2PFile exception: " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one entry to the session box and to the events log. Entries end lines with a bare CR,
    ''' which is widened to CRLF for the text box. Calls from other threads are posted to the box's
    ''' thread. Nothing is logged for Nothing or once closing has begun.
    ''' </summary>
    Private Sub Log(strEntry As String)
        ' Log the in q text

        If strEntry Is Nothing Or blnFormClosing Then Exit Sub

        If txtPactorSession.InvokeRequired Then
            Try
                txtPactorSession.BeginInvoke(New MethodInvoker(Sub() Log(strEntry)))
            Catch
            End Try

            Exit Sub
        End If

        Try
            AppendBoundedP2PSessionText(txtPactorSession, strEntry.Replace(vbCr, vbCrLf), True)
            EventsLog("PTC " & strEntry, True)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Runs the action on the UI thread, posting it when called from elsewhere. The action is
    ''' dropped when the form is disposed or closing, and any exception it throws is swallowed, so
    ''' the caller never hears of a failure.
    ''' </summary>
    Private Sub RunOnUiThread(action As MethodInvoker)
        If action Is Nothing OrElse IsDisposed OrElse blnFormClosing Then Exit Sub
        If InvokeRequired Then
            Try
                BeginInvoke(action)
            Catch
            End Try
        Else
            Try
                action.Invoke()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the UI to idle first, then aborts the TNC link unless the TNC failed to initialise.
    ''' It then puts the radio back to its saved state and restarts the whole session.
    ''' </summary>
    Private Sub mnuAbort_Click(sender As Object, e As EventArgs) Handles mnuAbort.Click
        ' Abort a Pactor session (not user-friendly)

        If blnFormClosing Then Exit Sub

        SetStart(True)
        If objTNC IsNot Nothing AndAlso objTNC.ReadyState <> ReadyState.Failed Then objTNC.Abort()
        If objRadio IsNot Nothing Then objRadio.RestoreRadioState()
        RestartSession(True)

    End Sub

    ''' <summary>
    ''' The selector is modal, so this handler returns only after the dialog closes.
    ''' </summary>
    Private Sub mnuChannelSelection_Click(sender As Object, e As EventArgs) Handles mnuChannelSelection.Click
        ' Channel selection menu item for P2P dialing

        If blnFormClosing Then Exit Sub
        Dim objChannelSelector As New P2PChannelSelector
        objChannelSelector.ShowDialog()
        objChannelSelector.Dispose()

    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        ' Close the P2P form

        Close()

    End Sub

    ''' <summary>
    ''' False selects the FSK test; the PSK handler passes True.
    ''' </summary>
    Private Sub mnuFSKTransmitLevelTest_Click(sender As Object, e As EventArgs) Handles mnuFSKTransmitLevelTest.Click
        ' Start a FSK transmit audio level test
        ' End if we clicked No to stop the test

        If blnFormClosing Then Exit Sub
        objTNC.TestTNC(False)

    End Sub

    Private Sub mnuPSKTransmitLevelTest_Click(sender As Object, e As EventArgs) Handles mnuPSKTransmitLevelTest.Click
        ' Start a PSK transmit audio level test
        ' End when we press No

        If blnFormClosing Then Exit Sub
        objTNC.TestTNC(True)

    End Sub

    ''' <summary>
    ''' Edit returns True when settings changed, and only then is the session restarted to apply
    ''' them.
    ''' </summary>
    Private Sub mnuRadioSetup_Click(sender As Object, e As EventArgs) Handles mnuRadioSetup.Click
        ' Launch the radio instance Edit dialog as a nested modal dialog and restart if there are changes

        If blnFormClosing OrElse objRadio Is Nothing Then Exit Sub
        If objRadio.Edit(strPactorTNCType) Then
            RestartSession(True)
        End If

    End Sub

    ''' <summary>
    ''' Validates and places an outgoing call. On the normal path it shows the callsign and switches
    ''' the UI to busy. It then checks the callsign, the frequency range, US band limits, AES
    ''' legality and channel occupancy, and returns to idle on any refusal. When the TNC reports
    ''' Failed, every check is skipped and the call goes straight to LaunchSession.
    ''' </summary>
    Private Sub mnuStart_Click(sender As Object, e As EventArgs) Handles mnuStart.Click
        ' Send a P2P message

        If blnFormClosing Then Exit Sub

        ' Records when a session was last started.
        objINIFile.WriteString("Pactor TNC", "Last Session", FormatNetTime())

        If objTNC.ReadyState = ReadyState.Failed Then GoTo LaunchSession

        If objTNC IsNot Nothing Then
            ' Display the callsign we are calling
            txtPactorSession.Text = "*** Calling " & txtRemoteCallsign.Text.Trim & vbCrLf
            SetStart(False)
        Else
            SetStart(True)
            Exit Sub
        End If

        If Not IsValidCallsign(txtRemoteCallsign.Text) Then
            MsgBox("A valid callsign is required.", MsgBoxStyle.Information)
            txtRemoteCallsign.Focus()
            SetStart(True)
            Exit Sub
        End If

        ' The frequency checks apply only when the frequency fields are remembered and in use.
        If blnRememberFrequency Then
            ' Check if our frequency is in range

            If KHzToHz(txtDialFrequency.Text) < 1800000 Or KHzToHz(txtDialFrequency.Text) > 450000000 Then
                ' The accepted range is 1800 kHz to 450 MHz inclusive, measured on the dial
                ' frequency.
                MsgBox("Frequency out of range!  Enter center frequency in KHz", MsgBoxStyle.Information, "Frequency out of Range")
                SetStart(True)
                Exit Sub
            End If
            Dim dblFrequency As Double = ConvertStringToDouble(txtCenterFrequency.Text.Trim, "PactorP2P 2")
            ' Occupied bandwidth for the band check is 500 Hz for P1/P2 and 2400 Hz for P3/P4,
            ' matching PactorLevelBandwidth for levels 2 to 4.
            Dim intBandwidth = 500
            If strMaxPactorLevel = "3" Or strMaxPactorLevel = "4" Then intBandwidth = 2400

            If IsUSham(strMyCallsign) Then
                Dim strMessage As String = CheckLegalUSFrequency(dblFrequency, intBandwidth, True)

                ' A non-empty message means the center frequency failed the US band check. The
                ' user may still go ahead, but AES is switched off first.
                If strMessage <> "" Then
                    blnPactorAES = False        'AES not allowed out of band
                    If MessageBox.Show(strMessage, "Invalid frequency", MessageBoxButtons.YesNo,
                                       MessageBoxIcon.Exclamation) <> DialogResult.Yes Then
                        Log("*** Connection cancelled" & vbCr)
                        SetStart(True)
                        Exit Sub
                    End If
                End If
            End If

            ' Don't make illegal AES calls

            If blnPactorAES AndAlso CheckLegalUSFrequency(dblFrequency, intBandwidth, True) = "" Then
                ' Reached when AES is on and the band check returned no message, meaning the
                ' frequency passed it. This refusal applies to every callsign. For US callsigns on
                ' a failing frequency, AES was already turned off above.
                MessageBox.Show("AES encryption not legal on this frequency", "Invalid use of AES encryption", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Log("*** Connection cancelled due to illegal encryption" & vbCr)
                SetStart(True)
                Exit Sub
            End If
        End If

        ' Check the modulation type to see if the channel is busy

        If lblBusy.Text.IndexOf("Busy") > -1 Then
            ' lblBusy reads "Channel Busy" only while disconnected with a busy standby reported.
            ' The dialog lets the user call anyway or cancel.
            Dim frmInfo As New BusyChannel
            If frmInfo.ShowDialog(Me) = DialogResult.Cancel Then
                txtPactorSession.Text = "*** Connection cancelled."
                SetStart(True)

                Exit Sub
            End If
        End If

LaunchSession:
        ' Shared launch path. B2Protocol is reset for a new session and given the frequency and
        ' peer label, and the session is marked as calling rather than listening. Stale data is
        ' cleared from the queues in both directions so nothing left over reaches the new link,
        ' and then the call is dialled.
        objB2Protocol.ResetSession()
        objB2Protocol.SetFrequency(txtCenterFrequency.Text)
        objB2Protocol.SetCurrentDownloadServer("Peer-to-peer:" & txtRemoteCallsign.Text.Trim)
        blnListening = False
        blnEncryptedConnection = False
        AddStationToP2PFile()                           ' Add station to peer stations file
        objTNC.DataReceived.Clear()
        objTNC.DataEchoedAsSent.Clear()
        objTNC.ClearOutboundBuffers()
        objTNC.Connect(txtRemoteCallsign.Text.Trim)     ' Place the call 
        ' Set after Connect so the speed box shows "C" until OnConnected or OnDisconnected clears
        ' it.
        blnCalling = True
        UpdatePactorSpeedDisplay()

    End Sub

    ''' <summary>
    ''' Clears pending output, sends a break, waits one second and then sends a disconnect. The UI
    ''' stays busy until the TNC reports the disconnection and tmrPoll calls SetStart(True). With a
    ''' failed TNC it simply returns to idle.
    ''' </summary>
    Private Sub mnuStop_Click(sender As Object, e As EventArgs) Handles mnuStop.Click
        ' End the current P2P session by breaking and sending DISC

        If blnFormClosing Then Exit Sub
        If objTNC.ReadyState = ReadyState.Failed Then
            SetStart(True)
        Else
            mnuStop.Enabled = False
            If objTNC IsNot Nothing Then
                objTNC.ClearOutboundBuffers()
                objTNC.Break()
                ' The one-second sleep blocks the UI thread, including tmrPoll, for that whole
                ' time.
                Threading.Thread.Sleep(1000)
                objTNC.Disconnect(False)
            End If
            mnuStop.Enabled = True
        End If
        blnEncryptedConnection = False
    End Sub

    ''' <summary>
    ''' The setup dialog is only offered while idle, and the session restarts whatever the dialog
    ''' returns.
    ''' </summary>
    Private Sub mnuTNCSetup_Click(sender As Object, e As EventArgs) Handles mnuTNCSetup.Click
        ' Setup Pactor dialog

        If blnFormClosing Then Exit Sub

        If Not mnuStop.Enabled Then
            Dim SetupForm As New PactorSetup("P2P")
            SetupForm.ShowDialog()
            RestartSession(True)
        Else
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Information)
        End If
    End Sub

    ''' <summary>
    ''' B2Protocol asks for the session to end. A disconnect is sent twice and both queues are
    ''' emptied, so nothing from the dying link reaches the next one.
    ''' </summary>
    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
        ' Abort this session      

        objTNC.Disconnect(False)
        objTNC.Disconnect(False)
        objTNC.DataReceived.Clear()
        objTNC.DataEchoedAsSent.Clear()
    End Sub

    ''' <summary>
    ''' Outbound path from B2Protocol to the TNC. The sent bytes come back through DataEchoedAsSent,
    ''' where tmrPoll counts and logs them.
    ''' </summary>
    Private Sub OnB2DataToSend(bytData() As Byte) Handles objB2Protocol.B2DataToSend
        ' Data to send to TNC
        objTNC.DataToSend(bytData)
    End Sub

    ''' <summary>
    ''' Text input raised by B2Protocol is fed straight back into it as received bytes.
    ''' </summary>
    Private Sub B2TextInput(strText As String) Handles objB2Protocol.B2TextInput
        objB2Protocol.B2DataReceived(GetBytes(strText))
    End Sub

    ''' <summary>
    ''' Delay, Break and the hard-disconnect flag are all ignored. Every request becomes a plain TNC
    ''' disconnect.
    ''' </summary>
    Private Sub OnB2Disconnect(Delay As Integer, Break As Boolean, Optional blnHardDisconnect As Boolean = False) Handles objB2Protocol.B2Disconnect
        ' Disconnect this session
        objTNC.Disconnect(False)
    End Sub

    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
        ' Session FQ, not allowed on peer-to-peer sessions
    End Sub

    Private Sub OnB2Log(strText As String) Handles objB2Protocol.B2Log
        Log(strText)
    End Sub

    Private Sub OnB2SendingBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnSuppressEcho = blnValue
    End Sub

    ''' <summary>
    ''' Marshalled to the UI thread. A direction containing "Disconnected" raises
    ''' blnNewDisconnection, so the next poll tick reports the session and resets the UI. The label
    ''' text also decides whether the link level, link rate and busy displays are used.
    ''' </summary>
    Private Sub OnCheckTNCLinkDirection() Handles objTNC.CheckTNCLinkDirection
        ' Update link direction field on P2P form to panel

        If InvokeRequired Then
            RunOnUiThread(New MethodInvoker(AddressOf OnCheckTNCLinkDirection))
            Exit Sub
        End If

        lblDirection.Text = objTNC.TNCLinkDirection.ToString
        UpdatePactorSpeedDisplay()

        If lblDirection.Text.IndexOf("Disconnected") > -1 Then
            blnNewDisconnection = True
        End If

    End Sub

    Private Sub OnCheckTNCLinkOffset() Handles objTNC.CheckTNCLinkOffset

    End Sub

    ''' <summary>
    ''' The level is ignored while disconnected, because lblFree then shows "Channel Free". The
    ''' displayed level, such as P3, is also kept for the session report.
    ''' </summary>
    Private Sub OnCheckTNCLinkLevel() Handles objTNC.CheckTNCLinkLevel
        ' Update radio level field on SOLRITRA form

        If InvokeRequired Then
            RunOnUiThread(New MethodInvoker(AddressOf OnCheckTNCLinkLevel))
            Exit Sub
        End If

        If lblDirection.Text = "Disconnected" Then Exit Sub
        lblFree.ForeColor = DefaultForeColor
        lblFree.Text = "P" & objTNC.TNCLinkLevel.ToString
        intLastLinkLevel = objTNC.TNCLinkLevel

    End Sub

    ''' <summary>
    ''' While connected, lblBusy is reused to show the link rate in bps. It therefore only reads
    ''' "Channel Busy" while disconnected.
    ''' </summary>
    Private Sub OnCheckTNCLinkRate() Handles objTNC.CheckTNCLinkRate
        ' Update link rate field on P2P form

        If InvokeRequired Then
            RunOnUiThread(New MethodInvoker(AddressOf OnCheckTNCLinkRate))
            Exit Sub
        End If

        If lblDirection.Text = "Disconnected" Then
            ' Ignore link rate if disconnected
        Else
            Try
                lblBusy.ForeColor = DefaultForeColor
                lblBusy.Text = objTNC.TNCLinkRate.ToString & "bps"
            Catch
            End Try
        End If
        UpdatePactorSpeedDisplay()

    End Sub

    Private Sub OnCheckTNCLinkState() Handles objTNC.CheckTNCLinkState
        ' Update link direction field on SOLRITRA form

        If InvokeRequired Then
            RunOnUiThread(New MethodInvoker(AddressOf OnCheckTNCLinkState))
            Exit Sub
        End If

        ' An Unknown link state shows nothing rather than the enum name.
        If objTNC.TNCLinkState = LinkState.Unknown Then
            lblState.Text = ""
        Else
            lblState.Text = objTNC.TNCLinkState.ToString
        End If
        UpdatePactorSpeedDisplay()

    End Sub

    ''' <summary>
    ''' The three standby statuses set the busy state that tmrPoll shows while disconnected, and
    ''' they leave the status label blank. Any other status is shown by name and leaves the busy
    ''' state unchanged.
    ''' </summary>
    Private Sub OnCheckTNCLinkStatus() Handles objTNC.CheckTNCLinkStatus
        ' Update link status field on SOLRITRA form
        ' There is also some special processing here

        If InvokeRequired Then
            RunOnUiThread(New MethodInvoker(AddressOf OnCheckTNCLinkStatus))
            Exit Sub
        End If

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
            lblStatus.Text = objTNC.TNCLinkStatus.ToString
        End If
        UpdatePactorSpeedDisplay()

    End Sub

    ''' <summary>
    ''' Called after every link change so the small speed box keeps up with the TNC.
    ''' </summary>
    Private Sub UpdatePactorSpeedDisplay()
        txtPactorState.Text = CurrentPactorSpeedIndicator()
    End Sub
    ''' <summary>
    ''' The checks run in priority order: a call placed from Start, no TNC, a calling direction or
    ''' state, no ARQ link, repeating, and finally the speed level. Example: an ARQ link at speed
    ''' level 4 that isn't repeating shows "4". A level outside 1 to 10 leaves the box empty.
    ''' </summary>
    Private Function CurrentPactorSpeedIndicator() As String
        If blnCalling Then
            Return "C"
        End If

        If objTNC Is Nothing Then
            Return "D"
        End If

        If objTNC.TNCLinkDirection = LinkDirection.Calling OrElse objTNC.TNCLinkState = LinkState.Calling Then
            Return "C"
        End If

        If objTNC.TNCLinkDirection = LinkDirection.Unknown OrElse objTNC.TNCLinkStatus <> LinkStatus.ARQ Then
            Return "D"
        End If

        If objTNC.TNCLinkState = LinkState.Repeating Then
            Return "R"
        End If

        Dim intSpeedLevel As Integer = objTNC.TNCLinkSpeedLevel
        If intSpeedLevel >= 1 AndAlso intSpeedLevel <= 10 Then
            Return intSpeedLevel.ToString()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Marshalled to the UI thread. It resets the counters and the bar, records the peer callsign
    ''' for logging and the session report, and flags the new connection for tmrPoll. The TNC is
    ''' then broken out of its calling state before B2Protocol starts negotiating. blnListening
    ''' tells B2Protocol whether this side answered or called.
    ''' </summary>
    Private Sub OnConnected(strRemoteCallsign As String) Handles objTNC.OnConnected
        ' Initialize for a new connection

        If InvokeRequired Then
            RunOnUiThread(New MethodInvoker(Sub() OnConnected(strRemoteCallsign)))
            Exit Sub
        End If

        EventsLog("", True)
        InitProgressBar()
        dttActivity = Now
        intBytesIn = 0
        intBytesOut = 0

        Me.strRemoteCallsign = strRemoteCallsign
        blnConnected = True
        blnCalling = False
        UpdatePactorSpeedDisplay()
        blnNewConnection = True
        blnSuppressEcho = False

        ' Get us out of a calling state and get back to Command or Converse state

        objTNC.Break()

        ' Do our B2F negotiatiions

        objB2Protocol.B2OnConnected(strRemoteCallsign, blnListening)
    End Sub

    ''' <summary>
    ''' Marshalled to the UI thread. It clears the link flags and the bar and tells B2Protocol the
    ''' link is gone. The UI itself returns to idle only after the direction handler flags the
    ''' disconnection for tmrPoll.
    ''' </summary>
    Private Sub OnDisconnected() Handles objTNC.OnDisconnected
        ' Clean up on disconnect
        If InvokeRequired Then
            RunOnUiThread(New MethodInvoker(AddressOf OnDisconnected))
            Exit Sub
        End If

        blnConnected = False
        blnCalling = False
        UpdatePactorSpeedDisplay()
        blnSuppressEcho = False
        blnEncryptedConnection = False
        objB2Protocol.B2OnDisconnected()
        pbTransfer.Value = 0
        blnRefreshRequest = True
    End Sub

    ''' <summary>
    ''' Not marshalled, because it only sets a flag and logs, and Log posts to the UI thread itself.
    ''' An unencrypted link while AES is requested logs a warning but stays up.
    ''' </summary>
    Private Sub OnEncrypted(blnIsEncrypted As Boolean) Handles objTNC.OnEncrypted
        Dim suffix As String
        If strRemoteCallsign <> "" Then
            suffix = " to " & strRemoteCallsign
        Else
            suffix = ""
        End If

        blnEncryptedConnection = blnIsEncrypted
        If blnIsEncrypted Then
            Log("*** Connection" & suffix & " is AES encrypted" & vbCr)
        Else
            If blnPactorAES Then
                Log("*** Warning: Connection" & suffix & " isn't encrypted" & vbCr)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Waits one second on the raising thread before asking the TNC to change over.
    ''' </summary>
    Private Sub OnForceIRR() Handles objB2Protocol.B2ForceIRR
        Threading.Thread.Sleep(1000)
        objTNC.Over()
    End Sub

    ''' <summary>
    ''' Radio control passes through the modem. Commands from the Radio object go out through the
    ''' TNC, response polls are forwarded to it, and replies come back through RadioDataReceived.
    ''' </summary>
    Private Sub OnRadioCommand(bytCommand() As Byte) Handles objRadio.RadioCommand
        objTNC.SendRadioCommand(bytCommand)
    End Sub

    Private Sub OnRadioResponseRequest() Handles objRadio.RadioResponseRequest
        objTNC.PollRadioResponse()
    End Sub

    ''' <summary>
    ''' PactorLevelBandwidth maps levels 1 and 2 to 500 Hz and everything else to 2400 Hz.
    ''' </summary>
    Private Sub OnChannelBandwidthRequest(ByRef intBandwidth As Integer) Handles objRadio.ChannelBandwidthRequest
        ' The PTC requires bandwidth of 500 Hz for P1/P2 and 2400 Hz for P3/P4. Return that bandwidth
        intBandwidth = PactorLevelBandwidth(strMaxPactorLevel)
    End Sub

    ''' <summary>
    ''' Attached by AddHandler in Load to the inner ComboBox. During a connection the box is set
    ''' back to the current level. Otherwise the text is reduced to a number, so "P3" becomes "3",
    ''' and ApplyPactorP2PLevel saves it and queues a restart without rebuilding the list.
    ''' </summary>
    Private Sub cmbPactorLevel_SelectionChangeCommitted(sender As Object, e As EventArgs)
        If blnFormClosing OrElse blnUpdatingPactorLevel Then Exit Sub

        If mnuStop.Enabled Then
            ' Connection is in progress so the speed can't be changed
            cmbPactorLevel.Text = "P" & strMaxPactorLevel
            MessageBox.Show("The Pactor level cannot be changed while a connection is in progress.", "Pactor level", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Get the new level and carry out change if necessary
        Dim strNewLevel As String
        strNewLevel = cmbPactorLevel.Text.Trim.ToUpper.Replace("P", "")
        ApplyPactorP2PLevel(strNewLevel, True, False)
    End Sub

    ''' <summary>
    ''' Returns True only when the level changed and a restart was queued. An unsupported level, a
    ''' non-P4 choice while AES is on, or an unchanged level each return False after putting the
    ''' combo back to the current level. An unchanged level, or a change without a restart, also
    ''' resets the radio's channel bandwidth to match the level.
    ''' </summary>
    Private Function ApplyPactorP2PLevel(strNewLevel As String, blnRestartIfChanged As Boolean, Optional blnUpdateControls As Boolean = True) As Boolean
        ' Saves the Pactor level for future P2P sessions and restarts if necessary

        If Not IsSupportedPactorP2PLevel(strNewLevel) Then
            ' Only level 4 gets a message; other unsupported values are reverted silently.
            If strNewLevel = "4" Then
                MessageBox.Show("This Pactor modem does not support Pactor 4. The current Pactor level will be retained.", "Pactor level", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            If blnUpdateControls Then
                UpdatePactorLevelControls()
            Else
                cmbPactorLevel.Text = "P" & strMaxPactorLevel
            End If
            Return False
        End If

        If blnPactorAES AndAlso strNewLevel <> "4" Then
            MessageBox.Show("AES operation requires Pactor 4. Turn AES off before selecting P2 or P3.", "Pactor level", MessageBoxButtons.OK, MessageBoxIcon.Information)
            If blnUpdateControls Then
                UpdatePactorLevelControls()
            Else
                cmbPactorLevel.Text = "P" & strMaxPactorLevel
            End If

            Return False
        End If

        ' If it's the same level the user selected, do nothing
        If strMaxPactorLevel = strNewLevel Then
            If blnUpdateControls Then
                UpdatePactorLevelControls()
            End If
            If objRadio IsNot Nothing Then
                objRadio.SetChannelBandwidth(PactorLevelBandwidth(strMaxPactorLevel), False)
            End If
            Return False
        End If

        ' The new level becomes the shared maximum and is saved per callsign before the restart,
        ' so the restarted session begins at it.
        strMaxPactorLevel = strNewLevel
        SavePactorP2PLevel()
        If blnUpdateControls Then
            UpdatePactorLevelControls()
        End If
        Log("*** Pactor P2P level set to P" & strMaxPactorLevel & vbCr)

        If blnRestartIfChanged Then             ' Restart the session if necessary
            QueuePactorLevelRestart()
            Return True
        End If

        If objRadio IsNot Nothing Then
            objRadio.SetChannelBandwidth(PactorLevelBandwidth(strMaxPactorLevel), False)
        End If
        Return False
    End Function

    ''' <summary>
    ''' The restart is posted to the main window's queue, so it runs after the current handler has
    ''' returned. The pending flag drops duplicate requests and makes SelectFavoriteChannel ignore
    ''' selections until the restart has run.
    ''' </summary>
    Private Sub QueuePactorLevelRestart()
        If blnPactorLevelRestartPending Then
            Exit Sub
        End If

        blnPactorLevelRestartPending = True
        objMain.BeginInvoke(New MethodInvoker(AddressOf RestartSessionAfterPactorLevelChange))
    End Sub

    Private Sub RestartSessionAfterPactorLevelChange()
        ' The flag is cleared before the closing check, so a later change can queue a restart
        ' again even if this one is skipped.
        blnPactorLevelRestartPending = False
        If blnFormClosing OrElse IsDisposed Then
            Exit Sub
        End If

        RestartSession(True)
    End Sub

    ''' <summary>
    ''' Rebuilds the level list for the modem: P2 and P3 always, P4 only on a P4 modem. AES on a P4
    ''' modem forces level 4, and any unsupported level falls back to 3 before the box is set. The
    ''' guard flag makes the selection handler ignore these changes.
    ''' </summary>
    Private Sub UpdatePactorLevelControls()
        blnUpdatingPactorLevel = True
        Try
            cmbPactorLevel.Items.Clear()
            cmbPactorLevel.Items.AddRange({"P2", "P3"})

            If P4modem(strPactorTNCType) Then
                cmbPactorLevel.Items.Add("P4")
            End If

            If blnPactorAES AndAlso P4modem(strPactorTNCType) Then
                ' Pactor AES restart, set Pactor level to 4
                strMaxPactorLevel = "4"
            End If

            If Not IsSupportedPactorP2PLevel(strMaxPactorLevel) Then
                strMaxPactorLevel = "3"
            End If

            cmbPactorLevel.Text = "P" & strMaxPactorLevel
        Finally
            blnUpdatingPactorLevel = False
        End Try
    End Sub

    ''' <summary>
    ''' Unsupported levels are never written, so a stored value is always 2, 3 or 4, with 4 only
    ''' when a P4 modem was configured.
    ''' </summary>
    Private Sub SavePactorP2PLevel()
        If Not IsSupportedPactorP2PLevel(strMaxPactorLevel) Then
            Exit Sub
        End If

        objINIFile.WriteString(CallsignAndQualifier(), "Pactor P2P Level", strMaxPactorLevel)
    End Sub

    ''' <summary>
    ''' Level 1 is never accepted for P2P, and level 4 needs a P4 modem.
    ''' </summary>
    Private Function IsSupportedPactorP2PLevel(strPactorLevel As String) As Boolean
        If strPactorLevel = "2" OrElse strPactorLevel = "3" Then
            Return True
        End If

        Return strPactorLevel = "4" AndAlso P4modem(strPactorTNCType)
    End Function

    Private Function PactorLevelBandwidth(strPactorLevel As String) As Integer
        If strPactorLevel = "1" OrElse strPactorLevel = "2" Then
            Return 500
        End If

        Return 2400
    End Function

    ''' <summary>
    ''' Second half of the radio path: replies the TNC captured are handed to the Radio object.
    ''' </summary>
    Private Sub OnTncRadioDataReceived(bytData() As Byte) Handles objTNC.RadioDataReceived
        objRadio.ProcessTncRadioResponse(bytData)
    End Sub

    ''' <summary>
    ''' Marshalled to the UI thread. Failed shows the error and still enables Start, whose handler
    ''' then skips its checks. Host or command readiness saves and redisplays the level and puts the
    ''' UI in idle. Other states change nothing here.
    ''' </summary>
    Private Sub OnTNCReadyState() Handles objTNC.TNCReadyState
        ' Handle a ReadyState event from the Pactor TNC.

        If InvokeRequired Then
            RunOnUiThread(New MethodInvoker(AddressOf OnTNCReadyState))
            Exit Sub
        End If

        If objTNC.ReadyState = ReadyState.Failed Then
            txtPactorSession.AppendText("WARNING: There is a problem with the Pactor TNC or serial port or network connection" & vbCrLf)
            txtPactorSession.AppendText(objTNC.ErrorDescription & vbCrLf)
            lblDirection.Text = "Initialization Failed"
            SetStart(True)
        ElseIf objTNC.ReadyState = ReadyState.ReadyHost Or
               objTNC.ReadyState = ReadyState.ReadyCommand Then
            SavePactorP2PLevel()
            UpdatePactorLevelControls()
            lblDirection.Text = "Disconnected"
            SetStart(True)
        End If
    End Sub

    Private Sub Pactor_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated

    End Sub

    ''' <summary>
    ''' Releases B2Protocol, the radio and the TNC, then saves the channel fields, the level and the
    ''' window position per callsign. If a switch of session type was requested, the main window's
    ''' start-session item is clicked; otherwise the main window is brought forward.
    ''' </summary>
    Private Sub Pactor_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed

        If objB2Protocol IsNot Nothing Then objB2Protocol.Close()
        If objRadio IsNot Nothing Then objRadio.CloseRadio()
        If objTNC IsNot Nothing Then objTNC.Close()

        Try
            blnFormClosing = True

            objINIFile.WriteString(CallsignAndQualifier(), "Pactor P2P Remote Callsign", txtRemoteCallsign.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Pactor P2P Center Frequency", txtCenterFrequency.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Pactor P2P Bearing", txtBearing.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Pactor P2P Range", txtRange.Text.Trim)
            SavePactorP2PLevel()
            If WindowState = FormWindowState.Normal Then SaveSessionWindow(Me, "Pactor P2P")
            blnActive = False
            If blnSwitchSessionType Then
                objMain.mnuStartSession.PerformClick()
            Else
                MainForeground()
            End If
        Catch ex As Exception
            Exceptions("PactorP2PSession.Pactor_FormClosed exception: " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Closing is refused while Stop is enabled, that is during a call or a link. Once closing is
    ''' allowed, blnFormClosing stops further handler work and the main status bar is cleared.
    ''' </summary>
    Private Sub Pactor_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Don't allow exit if a connection is in progress
        If mnuStop.Enabled Then
            MsgBox("Not during an active link.", MsgBoxStyle.Exclamation)
            e.Cancel = True
            Exit Sub
        End If

        blnFormClosing = True
        Cursor = Cursors.WaitCursor

        objMain.UpdateMainStatusBar("No active session.", "", False)
    End Sub

    ''' <summary>
    ''' Reads the Pactor settings into shared variables, resolves this session's level and AES
    ''' state, and disables every session control. The TNC, radio and B2Protocol are not created
    ''' here; Load only enables tmrStartup, whose first tick does that work.
    ''' </summary>
    Private Sub Pactor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        AddHandler cmbPactorLevel.ComboBox.SelectionChangeCommitted, AddressOf cmbPactorLevel_SelectionChangeCommitted

        blnActive = True
        blnFormClosing = False

        mnuAbort.Enabled = False
        mnuStart.Enabled = False
        mnuStop.Enabled = False
        mnuChannelSelection.Enabled = False
        lblFavoriteChannels.Enabled = False
        cmbFavoriteChannels.Enabled = False
        btnSelectFavorite.Enabled = False
        btnAddToFavorites.Enabled = False
        btnRemoveFromFavorites.Enabled = False
        lblPactorLevel.Enabled = False
        cmbPactorLevel.Enabled = False

        If blnDistanceMiles Then
            mnuRange.Text = "Range (mi)"
        Else
            mnuRange.Text = "Range (km)"
        End If
        ShowRangeField()

        SetSessionWindow(Me, "Pactor P2P", 640, 400)

        SetTextFontAndColors(txtPactorSession, True)

        strPactorAESkey = objINIFile.GetString("Pactor", "AES Firmware Key", "")

        strPactorTNCType = objINIFile.GetString("Pactor TNC", "Type", "")
        strPactorSerialPort = objINIFile.GetString("Pactor TNC", "Port", "")
        strPactorIPaddress = objINIFile.GetString("Pactor TNC", "IP Address", "")
        strPactorIPport = objINIFile.GetString("Pactor TNC", "IP Port", "3000")
        intPactorFSKLevel = GetBoundedINIInteger("Pactor TNC", "FSKA", 150, 0, 4000)
        intPactorPSKLevel = GetBoundedINIInteger("Pactor TNC", "PSKA", 150, 0, 4000)
        intPactorTxDelay = GetBoundedINIInteger("Pactor TNC", "TX Delay", 30, 0, 80)
        intPactorCsDelay = GetBoundedINIInteger("Pactor TNC", "CS Delay", 50, 1, 155)
        intPactorSerialBaud = objINIFile.GetInteger("Pactor TNC", "Baud", 57600)
        blnPactorBusy = objINIFile.GetBoolean("Pactor TNC", "Pactory Busy Detection", False)
        blnPactorLongpath = objINIFile.GetBoolean("Pactor TNC", "Pactor Longpath", False)
        blnPactorFecIdEnabled = objINIFile.GetBoolean(CallsignAndQualifier(), "Pactor FEC ID", False)
        blnPactorAES = objINIFile.GetBoolean(CallsignAndQualifier(), "Pactor AES", False)
        intPactorCallTries = GetBoundedINIInteger("Pactor TNC", "Pactor Call Tries", 35, 30, 255)
        intPactorRetries = objINIFile.GetInteger("Pactor TNC", "Pactor Retries", 35)

        If HamUser() Then blnPactorAES = False      ' No encryption for ham users

        ' Get the maximum speed for this session for display when selecting channels

        Dim strMaxSpeedForSession As String = objINIFile.GetString(CallsignAndQualifier(), "Max Pactor Level", "")
        ' The level is resolved in order: the per-callsign session maximum, else the TNC-wide
        ' maximum, else 3. That result is the default for the saved P2P level, and an unsupported
        ' level falls back to 3. Example: with no per-callsign entries and a TNC maximum of 4 on a
        ' non-P4 modem, the level ends at 3.
        If strMaxSpeedForSession = "" Then
            strMaxSpeedForSession = objINIFile.GetString("Pactor TNC", "Max Level", "3")
        End If
        strMaxPactorLevel = objINIFile.GetString(CallsignAndQualifier(), "Pactor P2P Level", strMaxSpeedForSession)
        If Not IsSupportedPactorP2PLevel(strMaxPactorLevel) Then
            strMaxPactorLevel = "3"
        End If

        If Not P4modem(strPactorTNCType) And strMaxPactorLevel = "4" Then strMaxPactorLevel = "3"   ' Don't let us run P4 on this modem

        ' Don't run FEC_ID or AES for hams

        If Not P4modem(strPactorTNCType) Then blnPactorAES = False
        ' Ham users get no busy detection, FEC ID or AES, and the AES box is locked. SetAES runs
        ' in both branches so the box matches the final flag.
        If HamUser() Then            ' Be sure we don't transmit encoded messages
            blnPactorBusy = False
            blnPactorFecIdEnabled = False
            blnPactorAES = False
            SetAES()
            mnuAES.Enabled = False
        Else
            mnuAES.Enabled = True
            SetAES()
        End If

        ' AES requires level 4, so it overrides the chosen level. Level 4 also polls faster, every
        ' 80 ms instead of 100.
        If blnPactorAES Then strMaxPactorLevel = "4"
        If strMaxPactorLevel = "4" Then
            tmrPoll.Interval = 80
        Else
            tmrPoll.Interval = 100
        End If

        ' The resolved level and flags are written back so the next session starts from them.
        SavePactorP2PLevel()
        UpdatePactorLevelControls()
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Pactor FEC ID", blnPactorFecIdEnabled)
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Pactor AES", blnPactorAES)

        tmrStartup.Enabled = True
    End Sub

    ''' <summary>
    ''' One-shot start-up, run once per form instance: the timer disables itself and the static flag
    ''' stops later ticks from repeating the work. It checks the port and TNC type, offering the
    ''' setup dialog once. It then creates B2Protocol and the TNC, checks the callsign length,
    ''' starts the TNC, creates the radio, loads the favorites and restores the last channel.
    ''' strTrace names the step reached, for the exception report.
    ''' </summary>
    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick
        tmrStartup.Enabled = False

        ' This code is moved out of the activated event handler and performed
        '   as a timer event to avoid deadlock issues.

        ' Everything done in this subroutine once and only once unless restarted

        Static blnFirstTime As Boolean
        Dim strTrace As String = ""

        Application.DoEvents()
        Try
            If Not blnFirstTime Then
                blnFirstTime = True

                ' Record position in code in case we get an exception

                strTrace = "First check of strPactorSerialPort and strPactorTNCType"

                ' Check shared variables once to be sure we can continue

                If strPactorSerialPort Is Nothing Or strPactorTNCType Is Nothing Then
                    Close()
                    Exit Sub
                End If

                Text = " Pactor Peer-to-Peer Session"
                txtPactorSession.Clear()

                Log("*** Starting peer-to-peer Pactor session." & vbCr)
                Dim strPortInUse As String = "Port " & strPactorSerialPort & ", " & intPactorSerialBaud.ToString & " baud"
                If strPactorSerialPort = "(TCP/IP)" Then strPortInUse = "IP address " & strPactorIPaddress & ":" & strPactorIPport
                If blnPactorAES Then
                    Log("*** Initializing the " & strPactorTNCType & " TNC,  Pactor " & strMaxPactorLevel & ", " & strPortInUse & ", AES encryption enabled." & vbCr)
                Else
                    Log("*** Initializing the " & strPactorTNCType & " TNC,  Pactor " & strMaxPactorLevel & ", " & strPortInUse & vbCr)
                End If

                txtPactorSession.Refresh()
                Application.DoEvents()

                strTrace = "Second check of strPactorSerialPort and strPactorTNCType"

                ' If setup ends with OK the session restarts and this pass stops. Otherwise the
                ' next check closes the window when the settings are still blank.
                If (strPactorSerialPort = "" Or strPactorTNCType = "") Then
                    If New PactorSetup("P2P").ShowDialog = DialogResult.OK Then
                        RestartSession(True)
                        Exit Sub
                    End If
                End If

                strTrace = "Third check of strPactorSerialPort and strPactorTNCType"

                If (strPactorSerialPort = "" Or strPactorTNCType = "") Then
                    Close()     ' We couldn't run Pactor, so we are dead in the water. 
                    Exit Sub
                End If

                strTrace = "Creating B2Protocol"

                If objB2Protocol IsNot Nothing Then objB2Protocol.Close()
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.P2P, True)
                objB2Protocol.B2PeerToPeer = True           ' No CMS connects here

                ' Allocate the Pactor TNC object
                If strPactorTNCType.StartsWith("PTC-") Then
                    ' Only TNC types starting with "PTC-" are handled. Any other type stops
                    ' start-up before the TNC object is created.
                    objTNC = New PactorSCS(True)
                    SetStart(True)
                Else
                    MsgBox("Pactor TNC type not recognized.", MsgBoxStyle.Information)
                    Exit Sub
                End If

                ' Callsigns over 8 characters are always refused, and exactly 8 characters is
                ' refused for radio-only sessions. In both cases start-up stops after the TNC
                ' object exists but before NewStart.
                Dim lngLength As Integer = strMyCallsign.Length
                If lngLength > 8 Then
                    MessageBox.Show("Your callsign, " & strMyCallsign & ", is " & lngLength.ToString & " characters long which exceeds the Pactor modem limit of 8 characters.", "Callsign too long", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                ElseIf lngLength = 8 And blnRadioOnlySession Then
                    MessageBox.Show("Your callsign, " & strMyCallsign & ", is " & lngLength.ToString & " characters long which exceeds the limit of 7 characters for radio-only calls.", "Callsign too long", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                strTrace = "Starting TNC"

                objTNC.NewStart()

                strTrace = "Allocating radio object"

                ' Set up the radio instance using the instance descriptor from the config file
                Dim strRadioDescriptor As String = GetRadioDescription()

                If strRadioDescriptor <> "" Then
                    Log("*** Using " & strRadioDescriptor & vbCr)
                Else
                    Log("*** No radio has been selected." & vbCr)
                End If

                ' An existing radio is kept. A new one gets the TNC type and 1500.
                If objRadio Is Nothing Then
                    objRadio = New Radio(strPactorTNCType, 1500)
                End If

                strTrace = "Setting up list of favorite channels"

                SetupFavoriteChannelList()

                strTrace = "Setting screen field values"

                ' When the channel is remembered, callsign, center frequency, bearing and range
                ' are restored per callsign. Bearing and range are looked up when nothing was
                ' stored. B2Protocol and the radio are only tuned when the center is above 1800
                ' kHz.
                If blnRememberFrequency Then

                    ' Set last channel if we remember it and if we have a valid value

                    txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier(), "Pactor P2P Remote Callsign", "")
                    txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier(), "Pactor P2P Center Frequency", "0.000")
                    txtBearing.Text = objINIFile.GetString(CallsignAndQualifier(), "Pactor P2P Bearing", "")
                    If txtBearing.Text = "" Then txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
                    txtRange.Text = objINIFile.GetString(CallsignAndQualifier(), "Pactor P2P Range", "")
                    If txtRange.Text = "" Then
                        txtRange.Text = LookupChannelDistance(txtRemoteCallsign.Text)
                    End If

                    strTrace = "Checking center frequency"
                    If txtCenterFrequency IsNot Nothing AndAlso txtCenterFrequency.Text IsNot Nothing AndAlso KHzToHz(txtCenterFrequency.Text) > 1800000 Then
                        If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                        objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True, 0)
                        objRadio.USBMod = False ' Remember to set USB mode to false before attempting to connect
                    End If
                End If

                strTrace = "Finished"

                Log("*** Ready" & vbCr)
            End If      ' Do one time only
        Catch ex As Exception
            Exceptions("PactorP2PSession.Activated] " & strTrace & Err.Description, True)
        End Try     ' End of code section that executes once and only once unless restarted

        BringToFront()
    End Sub

    ''' <summary>
    ''' True switches to idle: Start and the channel controls on, Stop and Abort off, listening for
    ''' calls and ALE scanning on. False is busy, the reverse. The level box stays off while AES is
    ''' on, because AES fixes the level at 4. The transfer bar is zeroed either way.
    ''' </summary>
    Private Sub SetStart(blnIdle As Boolean)

        If blnIdle Then
            mnuAbort.Enabled = False
            mnuStart.Enabled = True
            mnuStop.Enabled = False
            mnuChannelSelection.Enabled = True
            lblFavoriteChannels.Enabled = True
            cmbFavoriteChannels.Enabled = True
            btnSelectFavorite.Enabled = True
            btnAddToFavorites.Enabled = True
            btnRemoveFromFavorites.Enabled = True
            lblPactorLevel.Enabled = True
            cmbPactorLevel.Enabled = Not blnPactorAES

            blnListening = True
        Else
            mnuAbort.Enabled = True
            mnuStart.Enabled = False
            mnuStop.Enabled = True
            mnuChannelSelection.Enabled = False
            lblFavoriteChannels.Enabled = False
            cmbFavoriteChannels.Enabled = False
            btnSelectFavorite.Enabled = False
            btnAddToFavorites.Enabled = False
            btnRemoveFromFavorites.Enabled = False
            lblPactorLevel.Enabled = False
            cmbPactorLevel.Enabled = False
        End If

        If objRadio IsNot Nothing Then objRadio.EnableALEscanning(blnIdle)

        pbTransfer.Value = 0

    End Sub

    ''' <summary>
    ''' Normalises the text to three decimals, so "14101.5" becomes "14101.500". Anything not
    ''' numeric becomes "0.000".
    ''' </summary>
    Private Sub txtCenterFrequency_Leave(sender As Object, e As EventArgs) Handles txtCenterFrequency.Leave
        ' Always show three digits after KHz decimal

        If Not IsNumeric(txtCenterFrequency.Text) Then
            txtCenterFrequency.Text = "0"
        End If
        txtCenterFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "PactorP2P 3"), "0.000")
    End Sub

    ''' <summary>
    ''' Keeps the dial box and the radio in step with a typed center frequency. Below 1800 kHz the
    ''' dial is cleared. From 1800 kHz up to 450 MHz, the dial is the center minus the radio offset,
    ''' and B2Protocol and the radio are tuned. Example: 14101.500 with an offset of 1500 Hz gives
    ''' 14100.000. Nothing happens while the dial box or a favorite drives the change, or when there
    ''' is no radio.
    ''' </summary>
    Private Sub txtCenterFrequency_TextChanged(sender As Object, e As EventArgs) Handles txtCenterFrequency.TextChanged
        Dim strCenterFreq As String

        If blnFormClosing OrElse blnDialFreqChanging OrElse blnSelectingFavoriteChannel Then Exit Sub

        strCenterFreq = txtCenterFrequency.Text.Trim
        If strCenterFreq = "" Then txtDialFrequency.Clear()

        If KHzToHz(strCenterFreq) < 1800000 Then
            txtDialFrequency.Clear()
            Exit Sub
        End If

        If KHzToHz(strCenterFreq) >= 1800000 And KHzToHz(strCenterFreq) < 450000000 Then
            If objRadio IsNot Nothing Then
                txtDialFrequency.Text = Format((KHzToHz(strCenterFreq) / 1000) - (objRadio.GetOffset / 1000), "0.000")

                If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                If objRadio IsNot Nothing Then objRadio.SetFrequency(KHzToHz(strCenterFreq), "", True, 0)
                If Not IsNothing(objRadio) Then objRadio.USBMod = False ' Remember to set USB mode to false before attempting to connect
            End If
        End If

    End Sub

    Private Sub txtDialFrequency_Click(sender As Object, e As EventArgs) Handles txtDialFrequency.Click
        If blnFormClosing Then Exit Sub
    End Sub

    ''' <summary>
    ''' Main pump, every 80 or 100 ms. It updates the counters and tuning, polls the TNC and shows
    ''' channel occupancy while disconnected. It moves received data into B2Protocol and echoed data
    ''' into the log, then handles new links, disconnections, the activity timeout and a pending
    ''' close. Static locals keep the last values shown, so labels are only rewritten when something
    ''' changes.
    ''' </summary>
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick
        ' Get timer ticks and update the UI

        Static intLastNotSent As Integer = -1

        If Me Is Nothing OrElse Not blnActive Or blnFormClosing Then Exit Sub

        ' Update the data bytes indicator

        Static intByteCount As Integer

        If intByteCount <> intBytesIn + intBytesOut Then
            intByteCount = intBytesIn + intBytesOut
            lblProgress.Text = "In: " & intBytesIn.ToString & "  Out: " & intBytesOut.ToString
        End If

        If objTNC IsNot Nothing Then

            ' A TNC that fails the version check stops the timer and closes the window.
            If Not objTNC.IsValidTNCVersion Then
                Try
                    tmrPoll.Stop()
                Catch
                End Try

                MsgBox("The SCS PTC-II controller must have a firmware version of 4.0 or later.",
                       MsgBoxStyle.Information)
                Close()
                Exit Sub
            End If

            ' Update our tuning field if necessary

            Static intLastTune As Integer
            Dim intTune As Integer = objTNC.TNCLinkOffset

            ' Positive tuning offsets show a plus sign, for example +3. A zero offset shows only
            ' the unsent count.
            If intLastTune <> intTune Or intPactorUnsentCount <> intLastNotSent Then
                If intTune > 0 Then
                    lblTune.Text = "Tune: +" & objTNC.TNCLinkOffset.ToString & "  Unsent: " & intPactorUnsentCount.ToString
                ElseIf intTune < 0 Then
                    lblTune.Text = "Tune: " & objTNC.TNCLinkOffset.ToString & "  Unsent: " & intPactorUnsentCount.ToString
                Else
                    lblTune.Text = "Unsent: " & intPactorUnsentCount.ToString
                End If
                intLastTune = intTune
                intLastNotSent = intPactorUnsentCount
            End If

            ' Poll and process raw data in and out

            objTNC.Poll()

            ' Process TNC ready state change

            Static enmLastPactorReadyState As ReadyState

            If enmLastPactorReadyState <> objTNC.ReadyState Then
                enmLastPactorReadyState = objTNC.ReadyState
            End If

            ' Hanle changes in busy state

            Static enmLastBusyState As BusyState
            If lblDirection.Text <> "Disconnected" Then enmLastBusyState = CType(-1, BusyState)

            ' Occupancy is only shown while disconnected, because the same labels show link level
            ' and rate during a link.
            If lblDirection.Text = "Disconnected" AndAlso enmLastBusyState <> enmBusyState Then
                enmLastBusyState = enmBusyState  ' Disconnected
                Try
                    Select Case enmBusyState
                        Case BusyState.Unknown
                            lblFree.Text = ""
                            lblBusy.Text = ""
                            lblBusy.ForeColor = Color.Red
                        Case BusyState.Busy
                            lblFree.Text = ""
                            lblBusy.Text = "Channel Busy"
                            lblBusy.ForeColor = Color.Red
                        Case BusyState.Free
                            lblFree.Text = "Channel Free"
                            lblBusy.Text = ""
                    End Select
                Catch
                End Try
            End If

            ' Process data in and out

            While objTNC.DataReceived.Count > 0
                Dim bytData() As Byte

                ' Each queued block resets the activity time and adds to bytes in before
                ' B2Protocol parses it.
                dttActivity = Now
                bytData = objTNC.DataReceived.Dequeue
                intBytesIn += bytData.Count
                objB2Protocol.B2DataReceived(bytData)
            End While

            ' Echoed outbound bytes are logged as text lines. Printable bytes are collected, a CR
            ' writes the line indented by three spaces, and other control bytes are dropped. The
            ' builder is static, so a line split across blocks or ticks is joined. During binary
            ' transfers the bytes are counted but not logged.
            While objTNC.DataEchoedAsSent.Count > 0
                Dim bytData() As Byte, bytByte As Byte
                Static stbLine As New System.Text.StringBuilder

                dttActivity = Now
                bytData = objTNC.DataEchoedAsSent.Dequeue
                intBytesOut += bytData.Length

                For Each bytByte In bytData
                    If Not blnSuppressEcho Then
                        If bytByte >= 32 Then
                            stbLine.Append(Chr(bytByte))
                        ElseIf bytByte = 13 Then
                            Log("   " & stbLine.ToString & vbCr)
                            stbLine.Length = 0
                        End If
                    End If
                Next
            End While
        End If

        ' Runs once per new link. The UI goes busy, the session box is cleared and usage stats are
        ' counted. One header line is logged whose wording depends on whether the link is
        ' peer-to-peer, whether it is encrypted, and whether this side answered ("from") or called
        ' ("to").
        If blnNewConnection Then
            blnNewConnection = False
            mnuChannelSelection.Enabled = False
            SetStart(False)
            txtPactorSession.Clear()

            objUsageStats.CountConnection()
            If objB2Protocol.B2PeerToPeer Then
                objUsageStats.CountConnectionP2P()
                If blnEncryptedConnection Then
                    ' Encrypted Pactor P2P connection
                    If blnListening Then
                        Log("*** Peer-to-peer Pactor Encrypted Connection from " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
                    Else
                        Log("*** Peer-to-peer Pactor Encrypted Connection to " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
                    End If
                Else
                    ' Pactor P2P connection
                    If blnListening Then
                        Log("*** Peer-to-peer Pactor Connection from " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
                    Else
                        Log("*** Peer-to-peer Pactor Connection to " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
                    End If
                End If
            Else
                objUsageStats.CountConnectionCMS()
                If blnEncryptedConnection Then
                    ' Encrypted Tortatra Pactor connection
                    Log("*** Tortatra Pactor Encrypted Connection to " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
                Else
                    ' Tortatra Pactor connection
                    Log("*** Tortatra Pactor Connection to " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
                End If
            End If
        End If

        ' Handle link disconnection timeouts and B2F session timeouts

        If blnNewDisconnection Then
            ' Only answered sessions are reported. A call placed with Start leaves blnListening
            ' False until SetStart(True) runs on the next line.
            blnNewDisconnection = False
            If blnListening Then ReportPactorP2PSession()
            SetStart(True)
            Log("*** Disconnected at " & TimeStampText(True) & vbCr)
        End If

        ' When B2Protocol disables the connection timeout, the activity time is refreshed on every
        ' tick, so the 300-second timer never fires. Otherwise, after 300 idle seconds a notice is
        ' sent to the peer and the link is dropped. The timer then restarts, so the notice is not
        ' resent on every tick.
        If blnConnected Then
            If Not objB2Protocol.EnableConnectionTimeout() Then
                dttActivity = Now
            End If
            If dttActivity.AddSeconds(300) < Now AndAlso objTNC IsNot Nothing Then
                objTNC.DataToSend(vbCr & "*** Activity timeout - disconnecting" & vbCr)
                objTNC.Disconnect(False)
                dttActivity = Now
            End If
        End If

        ' Close if we are running Pactor restart

        If blnCloseSession Then Close()

    End Sub
    ' Setup a list of favorite P2P channels
    Private Sub SetupFavoriteChannelList()
        ' Setup a list of ever listened to P2P servers

        Dim strChannels() As String

        ' The initialised flag is lowered while items are added and the first entry is shown, so
        ' SelectedIndexChanged does not tune to it. Items are appended without clearing the list
        ' first.
        blnFavoritesInitialized = False
        strChannels = GetFavoriteChannels("Pactor P2P Favorites.dat", False)

        For intI As Integer = 0 To strChannels.Count - 1
            cmbFavoriteChannels.Items.Add(strChannels(intI))
        Next

        If strChannels.Count > 0 Then
            cmbFavoriteChannels.Text = strChannels(0)
        Else
            cmbFavoriteChannels.Text = ""
        End If

        blnFavoritesInitialized = True

    End Sub

    ''' <summary>
    ''' Once setup is done, any change of selection applies the chosen favorite immediately.
    ''' </summary>
    Private Sub cmbFavoriteChannels_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFavoriteChannels.SelectedIndexChanged

        ' Select this entry if we changed the selection

        If blnFavoritesInitialized Then SelectFavoriteChannel()

    End Sub

    Private Sub btnSelectFavorite_Click(sender As Object, e As EventArgs) Handles btnSelectFavorite.Click
        ' Select a favorite from the list

        If blnFormClosing Then Exit Sub
        SelectFavoriteChannel()

    End Sub

    ''' <summary>
    ''' Builds an entry from the callsign, center frequency, current level and looked-up path
    ''' quality. A duplicate only gets a message. Otherwise the user is asked, a confirmed entry is
    ''' inserted first, shown and saved.
    ''' </summary>
    Private Sub btnAddToFavorites_Click(sender As Object, e As EventArgs) Handles btnAddToFavorites.Click
        ' Add this station to our favorites list

        Dim strRemoteCallsign, strCenterFrequency, strFavorite As String
        Dim intLevel, intPathQuality As Integer

        If blnFormClosing Then Exit Sub

        strRemoteCallsign = txtRemoteCallsign.Text
        strCenterFrequency = txtCenterFrequency.Text
        If (strRemoteCallsign <> "") And (strCenterFrequency <> "") Then
            intLevel = Convert.ToInt32(strMaxPactorLevel)
            intPathQuality = LookupChannelPathQuality(strRemoteCallsign, strCenterFrequency)

            strFavorite = FormatFavoriteChannel(strRemoteCallsign, strCenterFrequency, intLevel, intPathQuality, "", "")
            If Not CheckFavoriteEntry(cmbFavoriteChannels, strFavorite) Then
                ' Ask the user to confirm adding this station
                If MessageBox.Show("Add " & StripPathQuality(strFavorite) & " to favorites?",
                                   "Confirm adding favorite",
                                   MessageBoxButtons.OKCancel,
                                   MessageBoxIcon.Question) = DialogResult.OK Then
                    cmbFavoriteChannels.Items.Insert(0, strFavorite)
                    cmbFavoriteChannels.Text = strFavorite
                    StoreFavoriteChannelList()
                End If
            Else
                MessageBox.Show("You already have an entry for this channel in your favorites list")
            End If
        End If

    End Sub

    ''' <summary>
    ''' After confirmation, removes the selected entry, applies the first entry that remains and
    ''' saves the list.
    ''' </summary>
    Private Sub btnRemoveFromFavorites_Click(sender As Object, e As EventArgs) Handles btnRemoveFromFavorites.Click
        ' Remove this entry from our favorites

        Dim strChannel As String

        If blnFormClosing Then Exit Sub
        If cmbFavoriteChannels.Items.Count <= 0 Then Exit Sub

        strChannel = cmbFavoriteChannels.Text
        If strChannel = "" Then Exit Sub
        If MessageBox.Show("Remove " & StripPathQuality(strChannel) & " from favorites?",
                           "Confirm removing favorite",
                           MessageBoxButtons.OKCancel,
                           MessageBoxIcon.Question) = DialogResult.OK Then
            cmbFavoriteChannels.Items.Remove(cmbFavoriteChannels.SelectedItem)
            If cmbFavoriteChannels.Items.Count > 0 Then
                cmbFavoriteChannels.Text = cmbFavoriteChannels.Items(0).ToString
                SelectFavoriteChannel()
            Else
                cmbFavoriteChannels.Text = ""
            End If
            StoreFavoriteChannelList()
        End If

    End Sub

    Private Sub StoreFavoriteChannelList()
        StoreFavorites(cmbFavoriteChannels, "Pactor P2P Favorites.dat")
    End Sub

    ''' <summary>
    ''' Applies the favorite shown in the combo. The callsign and center frequency are set without
    ''' triggering the center box's tuning, then a stored level from 2 to 4 is applied. If that
    ''' queues a restart, tuning is left to the restarted session. Otherwise dial, bearing and range
    ''' are updated and B2Protocol and the radio are tuned. Nothing happens while closing, while a
    ''' restart is pending, with an empty list, or when frequencies are not remembered.
    ''' </summary>
    Private Sub SelectFavoriteChannel()
        Dim strCallsign, strCenterFrequency, strFavorite, strPathQuality, strFavoriteChannelError As String
        Dim intLevel, intPathQuality As Integer

        If blnFormClosing Or blnPactorLevelRestartPending Then Exit Sub
        If cmbFavoriteChannels.Items.Count <= 0 Then Exit Sub

        strFavorite = cmbFavoriteChannels.Text
        intLevel = 0
        If (strFavorite <> "") And blnRememberFrequency Then
            ParseFavoriteChannel(strFavorite, strCallsign, strCenterFrequency, intLevel, intPathQuality, strFavoriteChannelError, strPathQuality)
            txtRemoteCallsign.Text = strCallsign
            blnSelectingFavoriteChannel = True
            Try
                txtCenterFrequency.Text = strCenterFrequency
            Finally
                blnSelectingFavoriteChannel = False
            End Try
            ' A level left at 0, or one outside 2 to 4, skips ApplyPactorP2PLevel and goes
            ' straight to tuning.
            If Not (intLevel >= 2 AndAlso intLevel <= 4 AndAlso ApplyPactorP2PLevel(intLevel.ToString(), True)) Then
                If objRadio IsNot Nothing Then
                    txtDialFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "PactorP2P 4") - (objRadio.GetOffset / 1000), "0.000")
                    txtBearing.Text = LookupChannelBearing(strCallsign)
                    txtRange.Text = LookupChannelDistance(strCallsign)

                    If KHzToHz(txtCenterFrequency.Text) > 0 Then
                        If objB2Protocol IsNot Nothing Then
                            objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                        End If
                        If objRadio Is Nothing Then
                            objRadio = New Radio(strPactorTNCType, 1500)
                        End If
                        objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True, 0)
                        objRadio.USBMod = False          ' Remember to set USB mode to false before attempting to connect
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reports the finished session. The mode comes from the last link level, for example
    ''' "Pactor3". The frequency is the kHz text in Hz, so 14101.500 gives 14101500. Counts and
    ''' identifiers come from B2Protocol.
    ''' </summary>
    Private Sub ReportPactorP2PSession()
        ' Report message information to server

        Dim strMode As String = "Pactor" & intLastLinkLevel.ToString
        Dim intFrequency As Integer = CInt(ConvertStringToDouble(txtCenterFrequency.Text, "") * 1000)
        objLogP2PMessages.ReportP2PSession(strRemoteCallsign,
                                           objB2Protocol.RemoteSID,
                                           strMode,
                                           intFrequency,
                                           objB2Protocol.LastCommand,
                                           objB2Protocol.TotalMessagesReceived,
                                           objB2Protocol.TotalMessagesSent,
                                           objB2Protocol.B2BytesSent,
                                           objB2Protocol.B2BytesReceived,
                                           objB2Protocol.SessionTime,
                                           objB2Protocol.RemoteGridSquare,
                                           "")
    End Sub

    Private Sub txtRemoteCallsign_Leave(sender As Object, e As EventArgs) Handles txtRemoteCallsign.Leave
        ' Update the range and bearing if the user changed the station
        txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
        txtRange.Text = LookupChannelDistance(txtRemoteCallsign.Text)
    End Sub

    Private Sub txtRemoteCallsign_OwnerChanged(sender As Object, e As EventArgs) Handles txtRemoteCallsign.OwnerChanged
        ' Update the range and bearing if the user changed the station
        txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
        txtRange.Text = LookupChannelDistance(txtRemoteCallsign.Text)
    End Sub

    Private Sub PactorP2PSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        ' Check for hot key press

        CheckShortcut(e.KeyChar)

    End Sub

    Private Sub txtPactorSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtPactorSession.KeyPress
        ' Check for hot key press

        CheckShortcut(e.KeyChar)

    End Sub

    ''' <summary>
    ''' Single-key shortcuts A, C, O, S and X work in either case. Each runs its menu handler only
    ''' when that item is enabled. X always tries to close, and FormClosing can still refuse during
    ''' a link.
    ''' </summary>
    Private Sub CheckShortcut(chrIn As Char)
        ' Check for shortcut key combinations and close dialog if necessary

        Select Case Char.ToUpper(chrIn)

            Case "A"c                ' Abort
                If mnuAbort.Enabled Then
                    mnuAbort_Click(Nothing, Nothing)
                End If
                Exit Sub

            Case "C"c                ' Channel selection
                If mnuChannelSelection.Enabled Then
                    mnuChannelSelection_Click(Nothing, Nothing)
                End If
                Exit Sub

            Case "O"c                ' Stop
                If mnuStop.Enabled Then
                    mnuStop_Click(Nothing, Nothing)
                End If
                Exit Sub

            Case "S"c                ' Start
                If mnuStart.Enabled Then
                    mnuStart_Click(Nothing, Nothing)
                End If
                Exit Sub

            Case "X"c                ' Exit
                Close()

        End Select

    End Sub
    ''' <summary>
    ''' Setting the combo text can raise SelectedIndexChanged, and the flag makes that handler
    ''' ignore it.
    ''' </summary>
    Private Sub SetAES()
        ' Set our AES menu item to actual state

        blnIgnoreAESchange = True
        If blnPactorAES Then
            mnuAES.Text = "AES On"
        Else
            mnuAES.Text = "AES Off"
        End If
        blnIgnoreAESchange = False

    End Sub

    ''' <summary>
    ''' Only acts while idle, and ham users can never turn AES on. A real change is saved per
    ''' callsign and followed by a full restart, and UpdatePactorLevelControls forces level 4 when
    ''' AES is on with a P4 modem. During a link the box is put back to the current setting.
    ''' </summary>
    Private Sub mnuAES_SelectedIndexChanged(sender As Object, e As EventArgs) Handles mnuAES.SelectedIndexChanged
        Dim blnNewValue As Boolean

        If blnIgnoreAESchange Or blnFormClosing Then Exit Sub

        If Not mnuStop.Enabled Then
            blnNewValue = (mnuAES.Text = "AES On") AndAlso Not HamUser()
            If blnNewValue <> blnPactorAES Then
                blnPactorAES = blnNewValue
                objINIFile.WriteBoolean(CallsignAndQualifier(), "Pactor AES", blnPactorAES)
                RestartSession(True)
            End If
        Else
            SetAES()
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Information)
        End If

    End Sub

    ''' <summary>
    ''' Reacts only while the user is typing in the dial box. The center is the dial plus a fixed
    ''' 1500 Hz, so 14100.000 gives 14101.500. It is written with blnDialFreqChanging set so the
    ''' center handler does not rewrite the dial. B2Protocol and the radio are tuned to that center
    ''' only from 1800 kHz up to 450 MHz.
    ''' </summary>
    Private Sub txtDialFrequency_TextChanged(sender As Object, e As EventArgs) Handles txtDialFrequency.TextChanged
        ' Update center frequency if I change the dial frequency

        Dim intDialFrequency As Integer
        Dim strCenterFrequency As String

        If txtDialFrequency.Focused Then
            blnDialFreqChanging = True
            txtDialFrequency.Text.Trim()
            intDialFrequency = KHzToHz(txtDialFrequency.Text.Trim) + 1500
            strCenterFrequency = Format(intDialFrequency / 1000, "0.000")
            txtCenterFrequency.Text = strCenterFrequency
            If intDialFrequency >= 1800000 And intDialFrequency < 450000000 Then
                If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(strCenterFrequency)
                If objRadio IsNot Nothing Then
                    objRadio.SetFrequency(intDialFrequency, "", True, 0)
                    objRadio.USBMod = False         ' Remember to set USB mode to false before attempting to connect
                End If
            End If
            blnDialFreqChanging = False
        End If
    End Sub

    Private Sub PactorP2PSession_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ShowRangeField()
    End Sub
    ''' <summary>
    ''' The range label and box are shown only when the channel strip is wider than 715 pixels. This
    ''' runs on load and on every resize.
    ''' </summary>
    Private Sub ShowRangeField()
        If mnuChannel.Width > 715 Then
            mnuRange.Visible = True
            txtRange.Visible = True
        Else
            mnuRange.Visible = False
            txtRange.Visible = False
        End If
    End Sub
End Class

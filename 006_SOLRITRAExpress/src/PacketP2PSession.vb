Option Compare Text

Imports System.IO
Imports System.Threading

''' <summary>
''' Form that runs one packet peer-to-peer session and implements Session so the rest of the program
''' can start, query and close it. The B2Protocol object produces outgoing bytes that are passed to
''' the IPacketTNC object, and received bytes go back the other way. tmrStartup initializes and
''' opens the TNC once after the form loads. tmrPoll then drains the TNC event and status queues and
''' pumps received data. tmrAutoConnect counts down automatic calls and watches connection-script
''' timeouts, and Timer1 animates the frequency field. Script state, relays and TNC settings live in
''' shared globals, which several handlers reset.
''' </summary>
Public Class PacketP2PSession
    Implements Session

    ''' <summary>
    ''' Set in Load and cleared in FormClosed; all three timer handlers return immediately while it
    ''' is False.
    ''' </summary>
    Private blnActive As Boolean                ' true while form active
    ''' <summary>
    ''' Set to True only in FormClosed, just before settings are saved, so any tick still queued
    ''' after that point does nothing.
    ''' </summary>
    Private blnFormClosing As Boolean = False
    ''' <summary>
    ''' True from DoStart until Stop or Disconnected. When a CONNECTED event arrives, tmrPoll passes
    ''' Not blnCalling to B2OnConnected, so False there means the remote station called us.
    ''' </summary>
    Private blnCalling As Boolean               ' True while placing call
    ''' <summary>
    ''' Set from the result of TNC initialization in tmrStartup. While True, Disconnected keeps
    ''' Start and Baud disabled and does not restart the autoconnect countdown.
    ''' </summary>
    Private blnNoTNC As Boolean                 ' True if TNC not connected
    ''' <summary>
    ''' Set by OnB2SendingBinary; while True, OnB2DataToSend still sends the bytes but does not echo
    ''' them into the session log.
    ''' </summary>
    Private blnSuppressEcho As Boolean          ' True when binary image being echoed
    ''' <summary>
    ''' Read only in FormClosed. When True, closing the window clicks the main form's start-session
    ''' menu instead of bringing the main window forward.
    ''' </summary>
    Private blnSwitchSessionType As Boolean     ' True if response to session switch command
    ''' <summary>
    ''' Becomes True only after LoadKISSmodemProgram gets a process id; FormClosed kills the modem
    ''' only when this flag and intTNCProcessId are both set.
    ''' </summary>
    Private blnLaunchedKISSTNC As Boolean = False
    ''' <summary>
    ''' Deadline checked on every tmrPoll tick; once it passes, the TNC is told to disconnect. A
    ''' value a year ahead disables it. DoStart sets it to the maximum calling time, a CONNECTED
    ''' event pushes it out again, and B2 disconnect or FQ events pull it to one second away.
    ''' </summary>
    Private dttDisconnect As Date = Date.UtcNow.AddYears(1)     ' Disconnect time - 1 year
    ''' <summary>
    ''' Refreshed by every TNC byte sent or received and by every block of received data. tmrPoll
    ''' disconnects a connection in progress after 300 seconds without a refresh.
    ''' </summary>
    Private dttP2PActivity As Date = Date.UtcNow     ' Time of last P2P activity
    ''' <summary>
    ''' Chosen in tmrStartup along with the TNC class. Cleanup calls ExitKiss only when it is Kiss.
    ''' </summary>
    Private enmInterface As InterfaceType
    ''' <summary>
    ''' Written as the last field of each line that AddStationToP2PFile appends to the peer stations
    ''' file.
    ''' </summary>
    Private intVHFFrequency As Integer = 0
    ''' <summary>
    ''' Decremented once per tmrAutoConnect tick, and that timer's Interval is 1000 ms. A call
    ''' starts on the tick it reaches 0. It is set to -1 while a call is being started, and reloaded
    ''' from intAutoConnectInitCount after stops, disconnects and failed starts.
    ''' </summary>
    Private intAutoConnectCount As Integer = -1     ' Minutes to connect
    ''' <summary>
    ''' Result of ParseInterval on the configured setting. A value above zero enables timed calls;
    ''' zero or less leaves only call-if-pending, if that is enabled.
    ''' </summary>
    Private intAutoConnectInitCount As Integer = -1     ' Initialized value for minutes to connect
    ''' <summary>
    ''' Copied by DoStart into the calling deadline. A direct or digipeater call that has not
    ''' connected within 30 seconds is dropped by tmrPoll; scripts use 300 seconds instead.
    ''' </summary>
    Private intMaxCallingTime As Integer = 30   ' Default number of seconds to hold connection in call mode
    ''' <summary>
    ''' -1 means no launched modem. The id is also persisted to the INI file so a later
    ''' LoadKISSmodemProgram can kill a modem process left over from a previous run.
    ''' </summary>
    Private intTNCProcessId As Integer = -1
    ''' <summary>
    ''' Step counter for Timer1's frequency highlight. -1 means idle, and setting it to 0 starts the
    ''' sequence.
    ''' </summary>
    Private intLblStatus As Integer = -1
    ''' <summary>
    ''' Copy of the global strAutoConnectPacket from the last time it was parsed. Load sets it to
    ''' "", so the first tmrAutoConnect tick always parses the setting.
    ''' </summary>
    Private strAutoConnect As String = ""        ' Current auto-connect interval
    ''' <summary>
    ''' "Direct", "Digipeater" or "Script" as read back from the combo. EnableFields and DoStart
    ''' branch on it, and under Option Compare Text those comparisons ignore case.
    ''' </summary>
    Private strConnectionType As String = "Direct"
    Private strRemoteCallsign As String ' Callsign of station to call
    ''' <summary>
    ''' Per-callsign Scripts_P2P folder ending in a backslash. Script names are appended to it with
    ''' ".txt" to form file paths, and the folder length is used to strip the folder from listed
    ''' files.
    ''' </summary>
    Private strScriptsDirectory As String

    ''' <summary>
    ''' Created in Load and recreated in tmrStartup. Its events drive sending through the TNC,
    ''' logging, disconnect timing and the progress bar.
    ''' </summary>
    Private WithEvents objB2Protocol As B2Protocol     ' B2F protocol object
    ''' <summary>
    ''' Stays Nothing until tmrStartup chooses a class from the TNC type, so every use of it is
    ''' guarded.
    ''' </summary>
    Private WithEvents objTNC As IPacketTNC                 ' TNC object

    ''' <summary>
    ''' Set by OnB2MsgTransfer. The TNC byte handlers update progress only when this matches their
    ''' direction.
    ''' </summary>
    Private enmMsgTransferState As MsgTransferState
    ''' <summary>
    ''' Cumulative byte count captured when the current message started. OnProgressUpdate subtracts
    ''' it so the bar shows only this message's bytes.
    ''' </summary>
    Private intMsgTransmitBytesStart As Integer
    Private intMsgTransmitBytes As Integer
    ''' <summary>
    ''' Same baseline idea for receiving. For example, a baseline of 4000 and a current count of
    ''' 5500 gives a bar value of 1500.
    ''' </summary>
    Private intMsgReceiveBytesStart As Integer
    Private intMsgReceiveBytes As Integer
    ''' <summary>
    ''' Progress counters are updated only while this is True, so bytes exchanged outside the binary
    ''' phase do not move the bar.
    ''' </summary>
    Private blnBinaryTransfer As Boolean

    ''' <summary>
    ''' Raised from the TNC byte-count handlers and handled by OnProgressUpdate in this class, which
    ''' moves the work onto the UI thread.
    ''' </summary>
    Public Event UpdateProgress()   ' Notify progress bar that values have been updated

    ''' <summary>
    ''' Returns true if session is active.
    ''' </summary>
    ''' <returns>True if connection in progress</returns>
    Public Function Active() As Boolean Implements Session.Active
        Return blnActive
    End Function

    ''' <summary>
    ''' Selects specified Autoconnect method, used for non-SCS Hosts, has no effect for SCS Hosts.
    ''' </summary>
    ''' <param name="strCenterFrequency"></param>
    Public Sub CenterFrequency(strCenterFrequency As String) Implements Session.CenterFrequency

    End Sub

    ''' <summary>
    ''' Closes the requested type of session.
    ''' </summary>
    Public Sub CloseSession() Implements Session.CloseSession

        ' Reset packet script variables
        Globals.blnInScript = False
        Globals.strRelayOne = ""
        Globals.strRelayTwo = ""
        Globals.intConnectScriptLines = 0
        Globals.intConnectScriptPtr = -1
        Globals.lstUserScriptAbortWords = New List(Of String)

        ' Clears the peer that DoStart recorded with SetCurrentDownloadServer before the window
        ' goes away.
        If objB2Protocol IsNot Nothing Then objB2Protocol.SetCurrentDownloadServer("")
        ' Close raises FormClosing and then FormClosed, which close the protocol and TNC and save
        ' the entry fields.
        Me.Close()

    End Sub

    ''' <summary>
    ''' Returns true if connection in progress
    ''' </summary>
    ''' <returns>True when connection in progress</returns>
    Public Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
        ' The Stop menu's enabled state doubles as the in-progress flag. DoStart and CONNECTED
        ' events enable it; Disconnected and FormClosing disable it.
        Return mnuStop.Enabled
    End Function

    ''' <summary>
    ''' Returns subordinate Radio object, or Nothing if there's no subordinate Radio object
    ''' </summary>
    ''' <returns>Returns subordinate Radio object</returns>
    ''' <remarks>Returns Nothing if session does not have a subordinate Radio object</remarks>
    Public Function Radio() As Radio Implements Session.Radio
        ' No radio is controlled by this session, so callers always get Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Selects the remote callsign.
    ''' </summary>
    ''' <param name="strRemoteCallsign">Remote station callsign-qualifier</param>
    Public Sub RemoteCallsign(strRemoteCallsign As String) Implements Session.RemoteCallsign

    End Sub

    ''' <summary>
    ''' Brings the session to the foreground, doing a deiconify if necesary.
    ''' </summary>
    Public Sub ShowSession() Implements Session.ShowSession
        Globals.DialogForeground(Me)
    End Sub

    ''' <summary>
    ''' Sends the start command if possible.  Returns false if not possible, usually due to a remote callsign not being set.
    ''' Also returns False if the Start button is disabled due to a call already in progress or a Connection cannot
    ''' otherwise be established at this time.
    ''' </summary>
    ''' <returns>True if send request successful, False otherwise</returns>
    ''' <remarks>Start button text is ordinarily Start, but may show Dial on SCS Hosts</remarks>
    Public Function StartAutoSend() As Boolean Implements Session.StartAutoSend
        ' Start is enabled only after a successful TNC initialization and while no call is active.
        ' PerformClick goes through mnuStart_Click, so the Last Session time is written as well.
        If mnuStart.Enabled Then
            mnuStart.PerformClick()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Start an outbound connection for auto-connect.
    ''' Just a stub here, used only be Pactor.
    ''' </summary>
    ''' <param name="strCallsign">Callsign of remote station to call</param>
    ''' <param name="intFrequency">Frequency in Hertz</param>
    ''' <param name="strMode">Operating mode</param>
    Public Sub StartAutomaticConnection(strCallsign As String, intFrequency As Integer, Optional strMode As String = "", Optional strRelayOne As String = "", Optional strRelayTwo As String = "") Implements Session.StartAutomaticConnection

    End Sub

    Public Function TNCCommandToSend(strCommand As String) As Boolean Implements Session.TNCCommandToSend
        ' This session never accepts TNC commands from callers.
        Return False
    End Function

    ''' <summary>
    ''' May be called from a non-UI thread, so it reposts itself with BeginInvoke. A failure to
    ''' post, such as when the window handle no longer exists, is ignored.
    ''' </summary>
    Private Sub InitProgressBar()
        If (Me.InvokeRequired) Then
            Try
                Me.BeginInvoke(New MethodInvoker(AddressOf InitProgressBar))
            Catch ex As Exception
            End Try
        Else
            ' Zeroing both counter pairs and setting the state to Idle means the next
            ' OnB2MsgTransfer starts from clean baselines.
            intMsgTransmitBytes = 0
            intMsgTransmitBytesStart = 0
            intMsgReceiveBytes = 0
            intMsgReceiveBytesStart = 0
            pbTransfer.Value = 0
            blnBinaryTransfer = False
            enmMsgTransferState = MsgTransferState.Idle
        End If
    End Sub

    ''' <summary>
    ''' Bar value is the bytes moved since the transfer's baseline, clamped to Maximum. For example,
    ''' with Maximum 2000, a baseline of 1000 and a count of 3500, the difference of 2500 is pinned
    ''' to 2000. A count not above the baseline shows 0.
    ''' </summary>
    Private Sub OnProgressUpdate() Handles Me.UpdateProgress
        If (Me.InvokeRequired) Then
            Try
                Me.BeginInvoke(New MethodInvoker(AddressOf OnProgressUpdate))
            Catch ex As Exception
            End Try
        Else
            ' Every state other than Receiving, including Idle, is shown using the transmit
            ' counters.
            If enmMsgTransferState = MsgTransferState.Receiving Then
                ' Receiving
                If intMsgReceiveBytesStart < intMsgReceiveBytes Then
                    ' ProgressBar.Value throws if set above Maximum, which is why the clamp is
                    ' needed.
                    If pbTransfer.Maximum >= (intMsgReceiveBytes - intMsgReceiveBytesStart) Then
                        pbTransfer.Value = intMsgReceiveBytes - intMsgReceiveBytesStart
                    Else
                        pbTransfer.Value = pbTransfer.Maximum
                    End If
                Else
                    pbTransfer.Value = 0
                End If
            Else
                '   Sending
                If intMsgTransmitBytesStart < intMsgTransmitBytes Then
                    If pbTransfer.Maximum >= (intMsgTransmitBytes - intMsgTransmitBytesStart) Then
                        pbTransfer.Value = intMsgTransmitBytes - intMsgTransmitBytesStart
                    Else
                        pbTransfer.Value = pbTransfer.Maximum
                    End If
                Else
                    pbTransfer.Value = 0
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles message transfer events from B2 protocol object.  Used to update upload/download progress bar.
    ''' </summary>
    ''' <param name="intSize">Transfer size, -1 = transfer ended</param>
    ''' <param name="enmXfer">Transfer type</param>
    Private Sub OnB2MsgTransfer(intSize As Integer, enmXfer As MsgTransferState) Handles objB2Protocol.B2MsgTransfer

        ' The lambda captures both arguments so the posted call on the UI thread sees the same
        ' values.
        If (Me.InvokeRequired) Then
            Try
                Me.BeginInvoke(New MethodInvoker(Sub() OnB2MsgTransfer(intSize, enmXfer)))
            Catch ex As Exception
            End Try
        Else
            ' A size of zero or less, such as the end-of-transfer value, keeps the previous
            ' Maximum and only resets the bar and the state.
            pbTransfer.Value = 0
            If intSize > 0 Then pbTransfer.Maximum = intSize
            enmMsgTransferState = enmXfer
            ' Captures the current cumulative count as the baseline for the new message. Downloads
            ' are drawn mirrored so they fill from the right, and uploads fill normally.
            If enmXfer = MsgTransferState.Receiving Then
                intMsgReceiveBytesStart = intMsgReceiveBytes
                pbTransfer.RightToLeft = System.Windows.Forms.RightToLeft.Yes
                pbTransfer.RightToLeftLayout = True
            Else
                intMsgTransmitBytesStart = intMsgTransmitBytes
                pbTransfer.RightToLeft = System.Windows.Forms.RightToLeft.Inherit
                pbTransfer.RightToLeftLayout = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles binary transfer events from B2F protocol object.  Used to turn off console echo of binary data.
    ''' </summary>
    ''' <param name="blnValue">True if binary transfer in progress</param>
    Private Sub OnB2TransferBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        ' OnB2SendingBinary handles the same B2TransferBinary event, so blnBinaryTransfer and
        ' blnSuppressEcho always receive the same value.
        blnBinaryTransfer = blnValue
    End Sub

    ''' <summary>
    ''' Handles bytes sent events from TNC object.  Used to update upload progress bar.
    ''' </summary>
    ''' <param name="intBytes">Number of bytes sent for current transfer</param>
    Private Sub OnTNCBytesSent(intBytes As Integer) Handles objTNC.TNCBytesSent
        ' Any bytes sent count as activity, whatever the transfer state, which holds off the
        ' 300-second inactivity disconnect.
        dttP2PActivity = Date.UtcNow
        If enmMsgTransferState = MsgTransferState.Sending And blnBinaryTransfer Then
            intMsgTransmitBytes = intBytes
            RaiseEvent UpdateProgress()
        End If
    End Sub

    ''' <summary>
    ''' Handles bytes received events from TNC object.  Used to update download progress bar.
    ''' </summary>
    ''' <param name="intBytes">Number of bytes received for current transfer</param>
    Private Sub OnTNCBytesReceived(intBytes As Integer) Handles objTNC.TNCBytesReceived
        ' Received bytes also refresh the activity time even when no binary transfer is under way.
        dttP2PActivity = Date.UtcNow
        If enmMsgTransferState = MsgTransferState.Receiving And blnBinaryTransfer Then
            intMsgReceiveBytes = intBytes
            RaiseEvent UpdateProgress()
        End If
    End Sub

    ''' <summary>
    ''' After a successful connection, add the remote station information to the Packet Peer Stations.dat file,
    ''' with fields delimited by vertical bars.  It contains fields for station callsign, two relay digipeater stations,
    ''' the air data rate and the VHF frequency.
    ''' This file is used to populate the peer-to-peer channel selection list.
    ''' </summary>
    ''' <param name="strCallsign">Called station callsign</param>
    ''' <param name="strRelayOne">First relay callsign, if any</param>
    ''' <param name="strRelayTwo">Second relay callsign, if any</param>
    Private Sub AddStationToP2PFile(strCallsign As String, strRelayOne As String, strRelayTwo As String)
        ' The entry is skipped when IsValidCallsign rejects the callsign, so the favorites list
        ' never gets a line for it.
        If Not IsValidCallsign(strCallsign) Then Exit Sub                       ' Ignore if not valid callsign

        ' Read in the file
        Dim strDataIn As String
        ' The path is built by simple concatenation, so strDataDirectory must end with a separator
        ' for the file to sit inside that folder.
        If My.Computer.FileSystem.FileExists(Globals.strDataDirectory & "Packet Peer Stations.dat") Then
            Try
                strDataIn = My.Computer.FileSystem.ReadAllText(Globals.strDataDirectory & "Packet Peer Stations.dat")
            Catch
                ' Returning on a read failure avoids rewriting the file with only the new line and
                ' losing the existing entries.
                Exceptions("[AddStationToP2PFile] ReadAllText: " & Err.Description, True)
                Exit Sub
            End Try
        Else
            ' With no file, the content starts empty and the write below creates the file.
            strDataIn = ""
        End If

        ' Create the line
        Dim strLine As String = strCallsign & "|" & strRelayOne & "|" & strRelayTwo & "|" & Globals.intPacketAirDataRate.ToString() & "|" & intVHFFrequency.ToString & vbCrLf

        ' Find out if already in the file
        If (vbCrLf & strDataIn).IndexOf(vbCrLf & strLine) = -1 Then
            ' Add new station to end of data file
            strDataIn = strDataIn & strLine
            ' Duplicates are detected by searching for the whole line, including its CRLF. For
            ' example, N0CALL direct at 1200 baud with frequency 0 gives "N0CALL|||1200|0". The
            ' same station at 9600 baud produces a different line and is stored as a second entry.
            Try
                ' The append flag is False, so the whole file is rewritten as the old text plus
                ' the new line.
                My.Computer.FileSystem.WriteAllText(Globals.strDataDirectory & "Packet Peer Stations.dat", strDataIn, False)
            Catch
                Exceptions("[AddStationToP2PFile] WriteAllText: " & Err.Description, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Called from FormClosing, so for KISS interfaces ExitKiss runs before FormClosed closes the
    ''' TNC object.
    ''' </summary>
    Private Sub Cleanup()
        If enmInterface = InterfaceType.Kiss Then
            Try
                PacketInitializers.ExitKiss()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Can be called from protocol or TNC event threads, so it reposts itself through the text box.
    ''' Bare CRs are turned into CRLF because a multiline TextBox breaks lines only on CRLF, and
    ''' each entry is also copied to the events log with a "PAC " prefix.
    ''' </summary>
    Private Sub Log(strEntry As String)
        If txtPacketSession.InvokeRequired Then
            Try
                txtPacketSession.BeginInvoke(New MethodInvoker(Sub() Log(strEntry)))
            Catch
            End Try
        Else
            Try
                If txtPacketSession IsNot Nothing And strEntry IsNot Nothing Then
                    AppendBoundedP2PSessionText(txtPacketSession, strEntry.Replace(vbCr, vbCrLf), True)
                    EventsLog("PAC " & strEntry, True)
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Toggles the air data rate based on the menu text, saves it, and calls RestartSession so the
    ''' change is applied.
    ''' </summary>
    Private Sub mnuBaud_Click(sender As Object, e As EventArgs) Handles mnuBaud.Click
        ' "1200 Baud" switches to 9600. "9600 Baud" or the designer's "---- Baud" switches to
        ' 1200.
        If mnuBaud.Text.StartsWith("1200") Then
            intPacketAirDataRate = 9600
            objINIFile.WriteInteger("Packet TNC", "Air Data Rate", intPacketAirDataRate)
            mnuBaud.Text = "9600 Baud"
            RestartSession(True)
        Else
            intPacketAirDataRate = 1200
            objINIFile.WriteInteger("Packet TNC", "Air Data Rate", intPacketAirDataRate)
            mnuBaud.Text = "1200 Baud"
            RestartSession(True)
        End If
    End Sub

    ''' <summary>
    ''' The selector dialog is modal, and its stcP2PStation is read after it closes. A Nothing or
    ''' empty callsign means no station was chosen, and the fields are left alone.
    ''' </summary>
    Private Sub mnuChannelSelection_Click(sender As Object, e As EventArgs) Handles mnuChannelSelection.Click
        Dim objPacketP2PChannelSelector As PacketP2PChannelSelector = New PacketP2PChannelSelector()
        objPacketP2PChannelSelector.ShowDialog()
        Dim Station As P2PStation = objPacketP2PChannelSelector.stcP2PStation
        If Station.Callsign IsNot Nothing Then
            If Station.Callsign <> "" Then
                txtRemoteCallsign.Text = Station.Callsign
                txtRelayOne.Text = Station.RelayOne
                txtRelayTwo.Text = Station.RelayTwo
                ' Reading the combo text back keeps strConnectionType equal to what the drop-down
                ' list actually shows.
                cmbConnectionType.Text = Station.ConnectionType
                strConnectionType = cmbConnectionType.Text
                txtFrequency.Text = Station.Frequency
                ' Setting the counter to 0 starts Timer1's highlight, drawing attention to the
                ' stored frequency.
                If txtFrequency.Text <> "" Then intLblStatus = 0
                EnableFields()
                ' Only 1200 or 9600 from the favorite are applied, and the session restarts only
                ' when the rate actually changes.
                If IsNumeric(Station.Baud) Then
                    Dim intBaud As Integer = CInt(Station.Baud)
                    Select Case intBaud
                        Case 1200, 9600
                            If intBaud <> intPacketAirDataRate Then
                                intPacketAirDataRate = intBaud
                                objINIFile.WriteInteger("Packet TNC", "Air Data Rate", intPacketAirDataRate)
                                RestartSession(True)
                            End If
                    End Select
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the same shared script state as CloseSession before closing, since the globals
    ''' outlive this form.
    ''' </summary>
    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click

        ' Reset packet script variables
        blnInScript = False
        strRelayOne = ""
        strRelayTwo = ""
        intConnectScriptLines = 0
        intConnectScriptPtr = -1
        lstUserScriptAbortWords = New List(Of String)

        Me.Close()

    End Sub

    ''' <summary>
    ''' Settings can't change during a connection. An OK result calls RestartSession so the new
    ''' settings are applied.
    ''' </summary>
    Private Sub mnuSetup_Click(sender As Object, e As EventArgs) Handles mnuSetup.Click
        If mnuStop.Enabled Then
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Information)
            Exit Sub
        End If
        Dim fSetup As PacketSetup = New PacketSetup("P2P")
        Dim intResult As Integer = fSetup.ShowDialog()
        If intResult = DialogResult.OK Then
            RestartSession(True)
        End If
    End Sub

    Private Sub mnuStart_Click(sender As Object, e As EventArgs) Handles mnuStart.Click

        ' Only starts from the menu, the S key or StartAutoSend record this time. tmrAutoConnect
        ' calls DoStart directly, so automatic calls skip it.
        objINIFile.WriteString("Packet TNC", "Last Session", FormatNetTime())

        DoStart()

    End Sub

    ''' <summary>
    ''' Do the start here.  Split back to allow calls from Autcconnect.
    ''' </summary>
    Private Sub DoStart()

        Dim intMaxScriptLines, intCmdScriptLines As Integer
        ' Defaults to intMaxCallingTime (30 seconds). Script connections replace it with the
        ' 300-second total script time.
        Dim intMaxCallingSeconds As Integer = intMaxCallingTime

        ' Init for start
        blnCalling = True
        txtPacketSession.Clear()
        ' Reset the transfer progress bar
        pbTransfer.Value = 0
        ' Lets the cleared log and progress bar repaint before validation and any dialogs below.
        Application.DoEvents()

        ' Initialize the disconnect timing variable to 'never'
        dttDisconnect = Date.UtcNow.AddYears(1)

        ' Now get the remote station to call
        strConnectionType = cmbConnectionType.Text.Trim
        ' The cleaned-up callsign is written back into the box, so the user sees exactly what will
        ' be called.
        txtRemoteCallsign.Text = txtRemoteCallsign.Text.Trim.ToUpper
        strRemoteCallsign = txtRemoteCallsign.Text.ToUpper
        ' These are the shared relay globals that Connect later receives, not local copies.
        strRelayOne = txtRelayOne.Text.Trim.ToUpper
        strRelayTwo = txtRelayTwo.Text.Trim.ToUpper

        ' Script calls skip callsign validation because the target comes from the script itself.
        If strConnectionType <> "Script" Then
            ' In this branch the callsign is not empty, so an invalid entry shows the not-valid
            ' message. In the Else branch it is always empty, so the must-specify message appears.
            If strRemoteCallsign <> "" Then
                If Not (IsValidCallsign(strRemoteCallsign)) Then
                    ' Not a valid callsign
                    If strRemoteCallsign = "" Then
                        MsgBox("You must specify the callsign of the station you want to connect to.", MsgBoxStyle.Information)
                    Else
                        MsgBox("Callsign of the station being called is not valid.", MsgBoxStyle.Information)
                    End If
                    ' Set focus to the remote callsign entry box
                    txtRemoteCallsign.Focus()
                    blnCalling = False
                    ' Resetting the countdown means a failed automatic attempt waits a full
                    ' interval before trying again.
                    intAutoConnectCount = intAutoConnectInitCount
                    Exit Sub
                End If
                ' Writes an empty entry to the events log before the call.
                EventsLog("", True)
            Else
                ' No remote callsign specified
                If strRemoteCallsign = "" Then
                    MsgBox("You must specify the callsign of the station you want to connect to.", MsgBoxStyle.Information)
                Else
                    MsgBox("Callsign of the station being called is not valid.", MsgBoxStyle.Information)
                End If
                ' Set focus to the remote callsign entry box
                txtRemoteCallsign.Focus()
                blnCalling = False
                intAutoConnectCount = intAutoConnectInitCount
                Exit Sub
            End If
        End If

        ' Direct and Script calls drop any relays left in the boxes. For Script calls, the relays
        ' can be filled again from the script's first connect line.
        If strConnectionType <> "Digipeater" Then
            ' Make sure that no relay digis are specified
            strRelayOne = ""
            strRelayTwo = ""
            If objB2Protocol IsNot Nothing Then objB2Protocol.SetCurrentDownloadServer("")
        End If

        ' An empty TNC type or port triggers the settings dialog instead of a call, with polling
        ' stopped first.
        If strPacketTNCType = "" Or strPacketTNCSerialPort = "" Then

            ' If packet TNC not properly defined, ask them to define it
            Try
                tmrPoll.Stop()
            Catch
            End Try

            Dim fSetup As PacketSetup = New PacketSetup("P2P")
            If fSetup.ShowDialog() = DialogResult.OK Then
                RestartSession(True)
                intAutoConnectCount = intAutoConnectInitCount
                Exit Sub
            Else
                ' Cancelling while the settings are still incomplete closes the window, since no
                ' call can be made.
                If strPacketTNCType = "" Or strPacketTNCSerialPort = "" Then Me.Close()
                intAutoConnectCount = intAutoConnectInitCount
                Exit Sub
            End If

        End If

        ' If connection is via script, set up the script
        blnInScript = False
        ' The script pointer and counts are reset on every start, so a previous script's position
        ' never leaks into a direct call.
        intConnectScriptLines = 0
        intConnectScriptPtr = -1
        If strConnectionType = "Script" Then

            ' Get the requested script name
            Dim strScriptFileName As String = cmbConnectScript.Text.Trim
            ' Script problems are reported in the session log rather than in a message box, and no
            ' call is placed.
            If strScriptFileName = "" Then
                Log("*** Error.  No packet script was selected." & vbCr)
                blnCalling = False
                intAutoConnectCount = intAutoConnectInitCount
                Exit Sub
            End If

            ' Read the script text file contents
            strScriptFileName = strScriptsDirectory & strScriptFileName & ".txt"
            ' The full path is shown so a missing or misnamed file is easy to spot.
            Log("*** Attempting to open packet script: " & strScriptFileName & vbCr)
            Dim strScriptIn As String
            Try
                ' A missing or unreadable file throws and is reported in the log.
                strScriptIn = File.ReadAllText(strScriptFileName)
            Catch
                Log("*** Error.  Unable to open packet script: " & strScriptFileName & vbCr)
                blnCalling = False
                intAutoConnectCount = intAutoConnectInitCount
                Exit Sub
            End Try

            ' Split the contents of the file into separate lines so they can be read one by one.
            ' Remove LF, CR is used as the delimiter between commands, make sure that the file contents
            ' are uppercased.
            strScriptIn = strScriptIn.Replace(vbLf, "").Trim.Replace(vbCr & vbCr, vbCr).ToUpper
            ' Example: "C NODE1", LF removal, CRLF, "CONNECTED", CRLF, CRLF, "C N0CALL" becomes "C
            ' NODE1", "CONNECTED" and "C N0CALL" after one CR-pair collapse. Replace runs a single
            ' pass, so three CRs in a row become two and still leave one empty entry.
            strConnectScript = strScriptIn.Split(Convert.ToChar(13))
            ' Count on an array equals its Length, which is the number of CR-separated entries.
            intConnectScriptLines = strConnectScript.Count
            intConnectScriptPtr = 0
            ' 60 seconds per step and 300 seconds overall. tmrAutoConnect enforces both limits,
            ' and the overall limit also becomes the calling deadline.
            intConnectScriptTimelimit = 60
            intConnectScriptTotalTime = 300
            intMaxCallingSeconds = intConnectScriptTotalTime
            lstUserScriptAbortWords = New List(Of String)                       ' Init empty connection-retry keyword list

            ' Check the script format
            CountScriptLines(intMaxScriptLines, intCmdScriptLines)
            Log("*** Starting connection script with " & intMaxScriptLines.ToString & " connect/response lines and " _
                & intCmdScriptLines.ToString() & " command lines." & vbCr)
            ' Connect and response lines must pair up. For example, 4 such lines pass, while 3 or
            ' 1 are rejected before anything is sent.
            If intMaxScriptLines < 2 Then
                Log("*** Error: Connection script is less than 2 lines long." & vbCr)
                blnCalling = False
                intAutoConnectCount = intAutoConnectInitCount
                Exit Sub
            End If
            If intMaxScriptLines Mod 2 <> 0 Then
                Log("*** Error: There is an odd number of lines in the script.  Scripts must have matching Connect/Response lines." & vbCr)
                blnCalling = False
                intAutoConnectCount = intAutoConnectInitCount
                Exit Sub
            End If
            ' Leading lines for which CheckScriptCommand returns True are logged with 1-based
            ' numbers and stepped over, which leaves the pointer on the first connect line.
            Do While CheckScriptCommand()
                Log("*** Script command " & (intConnectScriptPtr + 1).ToString & ": " & strConnectScript(intConnectScriptPtr) & vbCr)
                intConnectScriptPtr += 1
            Loop

            ' Start the connection process
            dttLastScript = Date.UtcNow
            ' dttLastScript is the base for the 60-second step check and dttStartScript for the
            ' 300-second total check.
            dttStartScript = Date.UtcNow
            blnAbortScript = False
            ' Setting blnInScript enables the abort and timeout checks in tmrAutoConnect.
            blnInScript = True

            ' Find the initial node.  Skip over any commands to find it
            Dim strStation As String = GetConnectTarget(strConnectScript(intConnectScriptPtr), strRelayOne, strRelayTwo)     ' Looks for and parses 'C | CONNECT callsign'
            ' Moves past the connect line. After any further commands are skipped, the entry at
            ' the pointer is the response slot, and it is overwritten with "CONNECTED" to match
            ' the TNC's connect event.
            intConnectScriptPtr += 1
            If strStation <> "" Then
                ' The callsign actually dialed becomes the script's first node, not the contents
                ' of the callsign box.
                strRemoteCallsign = strStation
                If strRelayOne <> "" Then
                    If strRelayTwo <> "" Then
                        Log("*** Initial connection node for packet script is " & strStation & " via " & strRelayOne & ", " & strRelayTwo & vbCr)
                    Else
                        Log("*** Initial connection node for packet script is " & strStation & " via " & strRelayOne & vbCr)
                    End If
                Else
                    Log("*** Initial connection node for packet script is " & strStation & vbCr)
                End If

                ' Look for and execute any script commands
                While CheckScriptCommand()
                    Log("*** Script command " & (intConnectScriptPtr + 1).ToString & ": " & strConnectScript(intConnectScriptPtr) & vbCr)
                    intConnectScriptPtr += 1
                End While

                ' The expected response to the initial connection is CONNECTED
                strConnectScript(intConnectScriptPtr) = "CONNECTED"
            Else
                ' When no first node is found, all script state, relays and the recorded peer are
                ' cleared again.
                Log("*** Error: Unable to find initial node callsign in connection script: " & strConnectScript(0) & vbCr)
                blnInScript = False
                intConnectScriptLines = 0
                intConnectScriptPtr = -1
                strRelayOne = ""
                strRelayTwo = ""
                lstUserScriptAbortWords = New List(Of String)                       ' Init empty connection-retry keyword list
                If objB2Protocol IsNot Nothing Then objB2Protocol.SetCurrentDownloadServer("")
                blnCalling = False
                intAutoConnectCount = intAutoConnectInitCount
                Exit Sub
            End If

        Else
            ' Calling via CONNECT.
            If strMyShortenedCallsign <> "" Then
                ' Shown only when a shortened callsign is configured.
                Log("*** Starting packet connection using shortened call sign " & strMyShortenedCallsign & vbCr)
            End If
            If strRelayOne = "" Then
                Log("*** Calling " & strRemoteCallsign & vbCr)                  ' No relays
            ElseIf strRelayOne <> "" And strRelayTwo = "" Then
                Log("*** Calling " & strRemoteCallsign & " via " & strRelayOne & vbCr)      ' One relay
            ElseIf strRelayOne <> "" And strRelayTwo <> "" Then
                Log("*** Calling " & strRemoteCallsign & " via " & strRelayOne & ", " & strRelayTwo & vbCr)      ' Two relays
            End If
            ' Only direct and digipeater calls are added to the favorites file. The entry is
            ' written when the call is placed, before any connect result arrives.
            AddStationToP2PFile(strRemoteCallsign, strRelayOne, strRelayTwo)
        End If

        ' Set statuses
        mnuChannelSelection.Enabled = False
        ' Baud follows channel selection, so both stay disabled for the length of the call.
        mnuBaud.Enabled = mnuChannelSelection.Enabled
        mnuStart.Enabled = False
        mnuStop.Enabled = True

        ' Just in case they would call multiple stations
        dttDisconnect = Date.UtcNow.AddSeconds(intMaxCallingSeconds)

        ' Tell the usage tracker object that a connection was made
        If objUsageStats IsNot Nothing Then
            ' Usage counters and the protocol reset run only when the usage tracker exists. The
            ' peer is recorded as "Peer-to-peer:" plus the callsign, for example
            ' "Peer-to-peer:N0CALL".
            objUsageStats.CountConnection()
            objUsageStats.CountConnectionP2P()
            objB2Protocol.ResetSession()
            ' Allow recording of P2P session for later handling in case we reconnect to this station again and are able to pick up a pending message
            objB2Protocol.SetCurrentDownloadServer("Peer-to-peer:" & strRemoteCallsign)
        End If

        ' Any exception from Connect is swallowed. The outcome is handled later, when tmrPoll
        ' reads a CONNECTED or DISCONNECTED event from queTNCEvents.
        Try
            objTNC.Connect(strRemoteCallsign, strRelayOne, strRelayTwo, strConnectionType)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' User-forced stop: asks the TNC to disconnect, restarts the autoconnect countdown, then
    ''' resets the form through Disconnected without sending BYE.
    ''' </summary>
    Private Sub mnuStop_Click(sender As Object, e As EventArgs) Handles mnuStop.Click

        blnCalling = False
        Try
            If objTNC IsNot Nothing Then
                Try
                    objTNC.Disconnect(False)
                Catch
                End Try
            End If
        Catch
            Exceptions("[PacketSession.mnuStopClick] " & Err.Description, True)
        End Try

        ' Start timeout retry counter
        intAutoConnectCount = intAutoConnectInitCount

        Log("*** Forced disconnect" & vbCr)
        Disconnected(False)

    End Sub

    ''' <summary>
    ''' Abort is issued twice in a row, and any exception from either call is ignored.
    ''' </summary>
    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
        If objTNC IsNot Nothing Then
            Try
                objTNC.Abort()
                objTNC.Abort()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Forwards protocol output to the TNC and echoes it, indented by three spaces, unless binary
    ''' data is being sent.
    ''' </summary>
    Private Sub OnB2DataToSend(bytData() As Byte) Handles objB2Protocol.B2DataToSend
        If objTNC IsNot Nothing Then
            Try
                objTNC.DataToSend(bytData)
            Catch
            End Try
        End If
        If Not blnSuppressEcho Then
            Log("   " & GetString(bytData, 0, -1))
        End If
    End Sub

    ''' <summary>
    ''' Text from this event is fed back into the protocol as if it had been received from the
    ''' remote station.
    ''' </summary>
    Private Sub B2TextInput(strText As String) Handles objB2Protocol.B2TextInput
        objB2Protocol.B2DataReceived(GetBytes(strText))
    End Sub

    ''' <summary>
    ''' Any delay above one second is cut to one. For example, 5 becomes 1, while 0 or less sets a
    ''' deadline that the next poll tick treats as already passed. Break and blnHardDisconnect are
    ''' not used.
    ''' </summary>
    Private Sub OnB2Disconnect(Optional Delay As Integer = 1, Optional Break As Boolean = False, Optional blnHardDisconnect As Boolean = False) Handles objB2Protocol.B2Disconnect
        If Delay > 1 Then Delay = 1
        dttDisconnect = Date.UtcNow.AddSeconds(Delay)
    End Sub

    ''' <summary>
    ''' FQ ends the exchange, so the disconnect is scheduled one second out and carried out by
    ''' tmrPoll.
    ''' </summary>
    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
        dttDisconnect = Date.UtcNow.AddSeconds(1)
    End Sub

    Private Sub OnB2Log(strText As String) Handles objB2Protocol.B2Log
        Log(strText)
    End Sub


    ''' <summary>
    ''' Shares the B2TransferBinary event with OnB2TransferBinary, so echo suppression and progress
    ''' tracking switch together.
    ''' </summary>
    Private Sub OnB2SendingBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnSuppressEcho = blnValue
    End Sub

    Private Sub PacketSession_Activated(sender As Object, e As EventArgs) Handles Me.Activated

    End Sub

    ''' <summary>
    ''' Teardown order: close the protocol, close the TNC, kill a modem this window launched, clear
    ''' the script globals, save the fields and window, clear the active flags, then hand control
    ''' back to the main form. strStage names the step for the exception message.
    ''' </summary>
    Private Sub PacketSession_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        Dim strStage As String = "Starting"

        ' Close objects

        If objB2Protocol IsNot Nothing Then objB2Protocol.Close()

        Try
            strStage = "Closing TNC"
            If objTNC IsNot Nothing Then
                Try
                    objTNC.Close()
                Catch
                End Try
            End If

            ' If we launched a local KISS TNC, close it out
            If blnLaunchedKISSTNC And intTNCProcessId <> -1 Then
                ' Kills the modem process and waits for it to exit before the saved process id is
                ' cleared below.
                StopKISSmodem()
                intTNCProcessId = -1
            End If

            ' Reset packet script variables
            blnInScript = False
            strRelayOne = ""
            strRelayTwo = ""
            intConnectScriptLines = 0
            intConnectScriptPtr = -1
            lstUserScriptAbortWords = New List(Of String)

            blnLaunchedKISSTNC = False
            ' The saved id is cleared so the next LoadKISSmodemProgram does not try to kill a
            ' process that is already gone.
            objINIFile.WriteInteger("Packet TNC", "KISS Modem Process Id", -1)

            ' Save session info
            strStage = "Saving session info"
            blnFormClosing = True
            ' Saved under the section for the current callsign and qualifier, so each callsign
            ' keeps its own last peer.
            objINIFile.WriteString(CallsignAndQualifier(), "Packet P2P Remote Callsign", txtRemoteCallsign.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Packet P2P Relay One", txtRelayOne.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Packet P2P Relay Two", txtRelayTwo.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Packet P2P Connection Type", cmbConnectionType.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Packet P2P Frequency", txtFrequency.Text.Trim)

            ' Save window info
            strStage = "Saving Window info"
            ' Only a normal window's size and position are saved, so a minimized or maximized
            ' state is not stored as the geometry.
            If Me.WindowState = FormWindowState.Normal Then SaveSessionWindow(Me, "Packet P2P")

            ' Clear state variable for session close
            blnActive = False
            ' strPacketType is also cleared in the Catch block, so a failure while saving still
            ' ends the packet session type.
            strPacketType = ""

            ' Return to main window
            If blnSwitchSessionType Then
                strStage = "Setting main controls"
                ' The main form starts its next session by simulating a click on its start-session
                ' menu.
                objMain.mnuStartSession.PerformClick()
            Else
                MainForeground()
            End If

        Catch
            Exceptions("[PacketP2PSession_FormClosed] (" & strStage & ") : " & Err.Description, True)
            strPacketType = ""
        End Try

    End Sub

    ''' <summary>
    ''' Closing is never cancelled here. Menus are disabled and autoconnect is stopped so no call
    ''' can begin while FormClosed tears down the TNC.
    ''' </summary>
    Private Sub PacketSession_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Me.Cursor = Cursors.WaitCursor
        mnuChannelSelection.Enabled = False
        mnuBaud.Enabled = mnuChannelSelection.Enabled
        mnuStart.Enabled = False
        mnuStop.Enabled = False
        Try
            tmrAutoConnect.Stop()
        Catch
        End Try

        objMain.UpdateMainStatusBar("No active session.", "", False)
        txtPacketSession.Clear()
        Log("*** Closing..." & vbCr)
        ' Runs while the TNC object is still open, since FormClosed closes it afterwards.
        Cleanup()
    End Sub

    ' Added to shut down the modem if it was opened by the program.
    Private Sub StopKISSmodem()
        ' Check to see if still running
        Dim blnResult As Boolean = False
        ' The process list is scanned for the saved id first, because GetProcessById throws for a
        ' process that no longer exists.
        Dim objProcesses() As System.Diagnostics.Process
        Dim intI As Integer

        Try ' Shut down KISS modem if it is running
            ' First Check to see if it is running
            objProcesses = System.Diagnostics.Process.GetProcesses
            For intI = 0 To objProcesses.Length - 1
                If objProcesses(intI).Id = intTNCProcessId Then
                    blnResult = True
                    Exit For
                End If
            Next
            ' After Kill, exit is checked every 100 ms. The loop leaves once the count passes 150,
            ' which is 151 checks or about 15.1 seconds. The id is cleared only if exit was
            ' actually seen.
            If blnResult Then
                Try
                    Dim objProcess As Process = System.Diagnostics.Process.GetProcessById(intTNCProcessId)
                    If Not objProcess Is Nothing Then
                        ' Kill does not wait for the process to end, which is why the loop below
                        ' polls HasExited.
                        objProcess.Kill()
                        Dim intCountDown As Integer = 0
                        Do While True
                            System.Threading.Thread.Sleep(100)
                            If objProcess.HasExited Then
                                intTNCProcessId = -1
                                Exit Do
                            End If
                            intCountDown = intCountDown + 1
                            If intCountDown > 150 Then ' Limit the wait after calling Kill.
                                Exit Do
                            End If
                        Loop
                    End If
                Catch
                    Exceptions("[Packet stop modem] " & Err.Description, True)
                End Try
            End If
        Catch
            Exceptions("[Packet stop modem 2] " & Err.Description, True)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Runs before the window is shown. It loads saved entries and TNC settings into the shared
    ''' globals, builds the script list, optionally launches a soundcard modem and creates the
    ''' protocol object. TNC initialization is left to tmrStartup so the window can appear first.
    ''' </summary>
    Private Sub PacketSession_Load(sender As Object, e As EventArgs) Handles Me.Load

        blnActive = True
        blnFormClosing = False
        Log("*** Starting peer-to-peer packet session..." & vbCr)
        ' Reset flags, in case this is after a failed connection attempt
        blnPostOfficeSession = False
        blnRadioOnlySession = False
        strPacketSSIDPostOffice = ""
        strPacketSSIDRadioOnly = ""

        mnuChannelSelection.Visible = True
        ' Every call control stays disabled until tmrStartup reports the result of initialization.
        mnuChannelSelection.Enabled = False
        mnuBaud.Enabled = mnuChannelSelection.Enabled
        mnuStart.Enabled = False
        mnuStop.Enabled = False

        ' Reset packet script variables
        blnInScript = False
        strRelayOne = ""
        strRelayTwo = ""
        intConnectScriptLines = 0
        intConnectScriptPtr = -1
        lstUserScriptAbortWords = New List(Of String)

        ' Set the window location
        SetSessionWindow(Me, "Packet P2P", 680, 400)
        SetTextFontAndColors(txtPacketSession, True)

        strKISSmodem = objINIFile.GetString("Packet TNC", "KISS modem", "")
        blnKISSmodemEnable = objINIFile.GetBoolean("Packet TNC", "Kiss modem enable", False)

        ' Get last call information
        txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier(), "Packet P2P Remote Callsign", "")
        txtRelayOne.Text = objINIFile.GetString(CallsignAndQualifier(), "Packet P2P Relay One", "")
        txtRelayTwo.Text = objINIFile.GetString(CallsignAndQualifier(), "Packet P2P Relay Two", "")
        txtFrequency.Text = objINIFile.GetString(CallsignAndQualifier(), "Packet P2P Frequency", "")
        strConnectionType = objINIFile.GetString(CallsignAndQualifier(), "Packet P2P Connection Type", "Direct")
        ' The combo is a drop-down list, so reading it back keeps strConnectionType equal to what
        ' the list actually shows.
        cmbConnectionType.Text = strConnectionType
        strConnectionType = cmbConnectionType.Text
        ' Starts the frequency highlight when a saved frequency is present.
        If txtFrequency.Text <> "" Then intLblStatus = 0
        EnableFields()

        ' Get port information
        strPacketTNCType = objINIFile.GetString("Packet TNC", "Packet TNC", "")
        strPacketTNCModel = objINIFile.GetString("Packet TNC", "Packet TNC Model", "")
        strPacketTNCSerialPort = objINIFile.GetString("Packet TNC", "Packet Serial Port", "")
        intPacketSerialPortBaud = objINIFile.GetInteger("Packet TNC", "Serial Port Baud", 9600)
        ' The air data rate defaults to 1200 when no value is saved; mnuBaud_Click and favorites
        ' switch it between 1200 and 9600.
        intPacketAirDataRate = objINIFile.GetInteger("Packet TNC", "Air Data Rate", 1200)
        intPacketMaxFrames = objINIFile.GetInteger("Packet TNC", "Max Frames", 4)
        intPacketMaxFrameSize = objINIFile.GetInteger("Packet TNC", "Max Frame Size", 128)
        intPacketMaxRetries = objINIFile.GetInteger("Packet TNC", "Max Retries", 5)
        intPacketFrack = objINIFile.GetInteger("Packet TNC", "Frack", 2)
        intPacketPersistance = objINIFile.GetInteger("Packet TNC", "Persistance", 160)
        intPacketSlotTime = objINIFile.GetInteger("Packet TNC", "Slot Time", 30)
        intPacketRespTime = objINIFile.GetInteger("Packet TNC", "Resp Time", 500)
        intPacketTXDelay = objINIFile.GetInteger("Packet TNC", "TX Delay", 400)
        ' Read through GetBoundedINIInteger with a default of 300 and the limits 30 and 3000
        ' passed in.
        intPacketTXLevel = GetBoundedINIInteger("Packet TNC", "TX Level", 300, 30, 3000)
        bPacketIPoll = objINIFile.GetBoolean("Packet TNC", "Send I(P) Frames", False)
        strPacketTCPHost = objINIFile.GetString("Packet TNC", "TCPHost", "127.0.0.1")
        intPacketTCPPort = objINIFile.GetInteger("Packet TNC", "TCPPort", 8100)

        ' Retrieve the 9600 baud option values
        intPacket9600MaxFrames = objINIFile.GetInteger("Packet TNC", "9600 Max Frames", 7)
        intPacket9600MaxFrameSize = objINIFile.GetInteger("Packet TNC", "9600 Max Frame Size", 255)
        intPacket9600MaxRetries = objINIFile.GetInteger("Packet TNC", "9600 Max Retries", 5)
        intPacket9600Frack = objINIFile.GetInteger("Packet TNC", "9600 Frack", 2)
        intPacket9600Persistance = objINIFile.GetInteger("Packet TNC", "9600 Persistance", 224)
        intPacket9600SlotTime = objINIFile.GetInteger("Packet TNC", "9600 Slot Time", 20)
        intPacket9600RespTime = objINIFile.GetInteger("Packet TNC", "9600 Resp Time", 500)
        intPacket9600TXDelay = objINIFile.GetInteger("Packet TNC", "9600 TX Delay", 300)
        intPacket9600TXLevel = GetBoundedINIInteger("Packet TNC", "9600 TX Level", 300, 30, 3000)
        bPacket9600IPoll = objINIFile.GetBoolean("Packet TNC", "9600 Send I(P) Frames", False)
        blnDisableXmitAdjust = objINIFile.GetBoolean("Packet TNC", "Disable Xmit Adjust", False)

        ' tmrAutoConnect compares this shared setting with strAutoConnect on every tick, so a
        ' change made elsewhere is picked up within a second.
        strAutoConnectPacket = objINIFile.GetString("Packet TNC", "AutoConnect", "Disabled")
        blnCallIfPendingPacket = objINIFile.GetBoolean("Packet TNC", "Call if pending", False)

        ' For example, an execution directory of "C:\App\" and a callsign-qualifier of "N0CALL"
        ' give "C:\App\N0CALL\Scripts_P2P\".
        strScriptsDirectory = strExecutionDirectory & CallsignAndQualifier() & "\Scripts_P2P\"
        LoadScriptList()

        ' The modem is launched only for KISS types when it is enabled and a program path is set.
        ' This happens in Load, before tmrStartup opens the TNC port.
        If strPacketTNCType.StartsWith("KISS") And blnKISSmodemEnable And strKISSmodem <> "" Then
            LoadKISSmodemProgram()
        End If

        Text = " Packet Peer-to-Peer Session  (" & strMyCallsign & ")"

        ' Initialize B2 protocol handler
        If objB2Protocol IsNot Nothing Then objB2Protocol.Close()
        ' Creating the object here means its event handlers are attached before initialization
        ' starts.
        objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.P2P, True)
        objB2Protocol.B2PeerToPeer = True

        lblStatus.Text = ""
        ' An empty value never equals any configured setting, such as "Disabled", so the first
        ' autoconnect tick always parses the setting.
        strAutoConnect = ""           ' Set to invalid value for initial conditions
        ' tmrStartup has no Interval set in the designer, so it fires after the default 100 ms,
        ' once the form has been shown.
        tmrStartup.Enabled = True

    End Sub

    ''' <summary>
    ''' A Static local in an instance method is kept per form instance, so initialization runs only
    ''' once for this window even if the timer ticks again.
    ''' </summary>
    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick

        Static blnStarted As Boolean

        ' Work-around for old code that will not disable a timer
        tmrStartup.Enabled = False
        If blnStarted Then Exit Sub
        blnStarted = True

        If strPacketTNCSerialPort = "TCP" Then
            Log("*** Initializing KISS over TCP Host " & strPacketTCPHost & " Port " & intPacketTCPPort & vbCr)
        Else
            Log("*** Initializing " & strPacketTNCType & "; port " & strPacketTNCSerialPort & "; " & intPacketSerialPortBaud.ToString() & " baud" & vbCr)
        End If
        txtPacketSession.Refresh()
        Application.DoEvents()

        ' The result of Initialize decides whether calls can be made at all.
        Dim objInitializers As PacketInitializers = New PacketInitializers()
        If objInitializers IsNot Nothing Then
            If objInitializers.Initialize() Then
                blnNoTNC = False            ' Don't disable TNC setting
                mnuChannelSelection.Enabled = True
                mnuBaud.Enabled = mnuChannelSelection.Enabled
                mnuStart.Enabled = True
                Log("*** Initialization complete" & vbCr)
            Else
                ' On failure, channel selection stays available so favorites can be viewed, while
                ' Start and Baud stay off. blnNoTNC keeps them off after later disconnects too.
                Exceptions("[PacketSession.PacketSession_Activated] Initialization of " & strPacketTNCType & " failed - ", False)
                blnNoTNC = True
                mnuChannelSelection.Enabled = True
                mnuBaud.Enabled = False
                mnuStart.Enabled = False
                If objInitializers.strErrorDescription.Length > 0 Then
                    Log("*** Initialization failed - " & objInitializers.strErrorDescription & vbCr)
                Else
                    Log("*** Initialization failed - check packet settings and recycle TNC power" & vbCr)
                End If
                txtPacketSession.Refresh()
                Application.DoEvents()
                Exit Sub
            End If
            ' mnuBaud_Click reads this text to decide which way to toggle.
            mnuBaud.Text = intPacketAirDataRate.ToString & " Baud"

            ' The shared status text is moved into the label and then cleared so it is not shown
            ' twice.
            lblStatus.Text = strPacketSessionStatus
            strPacketSessionStatus = ""
            ' Polling starts before the TNC object exists, so tmrPoll_Tick guards objTNC against
            ' Nothing.
            tmrPoll.Start()
            If strPacketTNCType IsNot Nothing AndAlso (strPacketTNCType.Trim() = "" Or strPacketTNCSerialPort.Trim = "") Then
                ' Invalid TNC settings, disable starting calls
                ' Launch packet settings
                Dim fSetup As PacketSetup = New PacketSetup("P2P")
                If fSetup.ShowDialog() = DialogResult.OK Then
                    RestartSession(True)
                    Exit Sub
                Else
                    If strPacketTNCType = "" Or strPacketTNCSerialPort = "" Then
                        Me.Close()
                        Exit Sub
                    End If
                End If
            Else
                ' Initialize B2 protocol handler
                If objB2Protocol IsNot Nothing Then objB2Protocol.Close()
                ' Assigning a WithEvents field moves the Handles bindings from the old protocol
                ' instance to the new one.
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.P2P, True)
                objB2Protocol.B2PeerToPeer = True

                ' Any earlier TNC object is closed and dropped before a new one is created, so
                ' only one port is ever held.
                If objTNC IsNot Nothing Then
                    Try
                        objTNC.Close()
                    Catch
                    End Try
                    objTNC = Nothing
                End If
                ' Changed to allocate TNC based on selected type, so we can run pactor with packet - SCS Pactor only.
                ' Since Pactor is always in HOST mode, the Host interfaces to PacketTNC.
                If strPacketTNCType.StartsWith("Kantronics") Then
                    objTNC = New PacketKantronics
                    strPacketType = "Kantronics"
                    enmInterface = InterfaceType.KantronicsHost
                ElseIf strPacketTNCType.StartsWith("AEA/Timewave") Then
                    objTNC = New PacketTimewave
                    enmInterface = InterfaceType.TimewaveHost
                    strPacketType = "Timewave"
                ElseIf strPacketTNCType.StartsWith("SCS Tracker") Then
                    objTNC = New PacketSCSTracker
                    enmInterface = InterfaceType.SCSTrackerHost
                    strPacketType = "Tracker"
                ElseIf (strPacketTNCType.StartsWith("PTC-II") Or strPacketTNCType.StartsWith("PTC-7")) And blnPtcHostMode Then
                    objTNC = New PacketSCSTracker
                    enmInterface = InterfaceType.SCSPTCHost
                    strPacketType = "Pactor"
                Else
                    objTNC = New PacketKISS
                    enmInterface = InterfaceType.Kiss
                    strPacketType = "KISS"
                End If

                ' A port value of "TCP" means KISS over a TCP connection to the configured host
                ' and port instead of a serial port.
                If strPacketTNCSerialPort = "TCP" Then
                    Log("*** Opening KISS over TCP Host " & strPacketTCPHost & " Port " & intPacketTCPPort & vbCr)
                Else
                    Log("*** Opening serial port " & strPacketTNCSerialPort & "; " & intPacketSerialPortBaud.ToString() & " baud; " & strPacketTNCType & vbCr)
                End If
                txtPacketSession.Refresh()
                Application.DoEvents()
                ' A failure to open returns before tmrAutoConnect is started, so no autoconnect
                ' countdown runs for this window.
                If objTNC Is Nothing OrElse Not objTNC.Open(strPacketTNCSerialPort, intPacketSerialPortBaud) Then
                    '
                    '     P E R F O R M S   A C T U A L   O P E N   F U N C T I O N
                    '
                    queTNCEvents.Enqueue("*** The packet TNC failed to open - see the Exceptions log" & vbCr)
                    ' ErrorDescription is read only when a TNC object exists.
                    If objTNC IsNot Nothing Then
                        Exceptions("[PacketSession.mnuStart_Click E] " & objTNC.ErrorDescription(), False)
                    End If
                    Log("*** Unable to open " & strPacketTNCSerialPort & vbCr)
                    Exit Sub    ' Doesn't open, don't let them try to run a session
                End If
                If strMyShortenedCallsign <> "" Then
                    Log("*** Using shortened call sign " & strMyShortenedCallsign & vbCr)
                End If
                Log("*** Ready" & vbCr)
                Me.BringToFront()

                ' The autoconnect timer starts only after the TNC opened successfully.
                tmrAutoConnect.Start()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Load the list of scripts
    ''' </summary>
    Private Sub LoadScriptList()

        ' Create the scripts subdirectory if it doesn't exist
        If Not Directory.Exists(strScriptsDirectory) Then
            ' If the folder can't be created, the list is left as it was and the user is told.
            Try
                Directory.CreateDirectory(strScriptsDirectory)
            Catch
                Exceptions("Unable to create folder for scripts (" & strScriptsDirectory & "): " & Err.Description, True)
                MessageBox.Show("Unable to create folder for scripts (" & strScriptsDirectory & "): " & Err.Description, "Error creating folder", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
        End If

        ' Starting from an empty array means a failed GetFiles simply leaves the combo empty.
        Dim strScriptFiles() As String = {}
        Try
            ' Get the selected login script file
            strScriptFiles = Directory.GetFiles(strScriptsDirectory)
        Catch
        End Try

        ' Get last connect script
        Dim strLastConnectScript As String
        ' The remembered script is preselected when it still exists.
        strLastConnectScript = objINIFile.GetString(CallsignAndQualifier(), "Last P2P Connection Script", "")

        ' Set the combo box to contain the names of the available/existing script files
        Dim intFileCount As Integer = 0
        Dim intSelection As Integer = 0
        cmbConnectScript.Items.Clear()
        ' For example, a folder path of length L and the file "...\Scripts_P2P\Relay.txt" give
        ' Substring(L, index - L), which is "Relay". Files without ".txt" are skipped. IndexOf
        ' finds the first ".txt", so "Relay.txt.bak" is listed as "Relay".
        For Each strConnectScriptFile In strScriptFiles
            Dim intStart As Integer = strScriptsDirectory.Length
            Dim intTxt As Integer = strConnectScriptFile.IndexOf(".txt")
            If intTxt > 0 Then
                Dim strScriptName As String = strConnectScriptFile.Substring(intStart, intTxt - intStart)
                cmbConnectScript.Items.Add(strScriptName)
                ' If the remembered name is not found, intSelection stays 0 and the first listed
                ' script is shown.
                If strScriptName = strLastConnectScript Then intSelection = intFileCount
                intFileCount += 1
            End If
        Next
        ' With no scripts found, the item list is empty and the combo text is left as it was.
        If intFileCount > 0 Then cmbConnectScript.Text = cmbConnectScript.Items(intSelection).ToString

    End Sub

    ''' <summary>
    ''' Launches the selected virtual TNC program.
    ''' </summary>
    Public Sub LoadKISSmodemProgram()

        ' Check to see if modem is running.  If so shut it down and close it so we can run it.
        intTNCProcessId = objINIFile.GetInteger("Packet TNC", "KISS Modem Process Id", -1)
        ' A modem id saved by an earlier run is killed if it still runs the modem program, followed
        ' by a 500 ms wait, and the saved id is cleared and flushed so the new launch starts from a
        ' known state.
        If intTNCProcessId <> -1 Then
            Try
                Dim objOldModem As Process = System.Diagnostics.Process.GetProcessById(intTNCProcessId)
                If objOldModem.ProcessName = Path.GetFileNameWithoutExtension(strKISSmodem.Trim().Trim(""""c)) Then
                    objOldModem.Kill()
                    System.Threading.Thread.Sleep(500)
                End If
            Catch
            End Try
            intTNCProcessId = -1
            objINIFile.WriteInteger("Packet TNC", "KISS Modem Process Id", intTNCProcessId)
            objINIFile.Flush()
        End If

        ' Validate configured path early so accidental whitespace or bad paths
        ' produce a clear error instead of a confusing ProcessStartInfo error.
        If String.IsNullOrWhiteSpace(strKISSmodem) Then
            ' An empty or whitespace-only path is rejected before any launch is attempted.
            MessageBox.Show("KISS program file path is empty", "Missing KISS program specification", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' GetFullPath and ProcessStartInfo would throw on these characters, so the check reports a
        ' readable error first.
        If strKISSmodem.IndexOfAny(System.IO.Path.GetInvalidPathChars()) >= 0 Then
            MessageBox.Show("KISS program path contains invalid characters: " & strKISSmodem, "Invalid program path", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        intTNCProcessId = -1
        Dim strKISSProgramPath As String = Nothing
        Try
            ' Outer whitespace and then surrounding double quotes are removed before resolving.
            ' For example, '  "C:\Modem\modem.exe"  ' becomes C:\Modem\modem.exe. A relative path
            ' is resolved against the current directory.
            strKISSProgramPath = System.IO.Path.GetFullPath(strKISSmodem.Trim().Trim(Convert.ToChar(34)))
            If Not System.IO.File.Exists(strKISSProgramPath) Then
                MessageBox.Show("KISS program was not found: " & strKISSProgramPath, "Missing KISS program", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            Dim strWorkingDir As String = System.IO.Path.GetDirectoryName(strKISSProgramPath)
            Log("*** Launching " & strKISSProgramPath & vbCr)
            Dim psi As New System.Diagnostics.ProcessStartInfo(strKISSProgramPath)
            ' The program runs from its own folder, so any files it opens by relative path are
            ' found there.
            If strWorkingDir <> "" Then
                psi.WorkingDirectory = strWorkingDir
            End If
            psi.WindowStyle = ProcessWindowStyle.Minimized

            ' Disposing the Process object only releases the handle; the modem keeps running and
            ' is tracked by its id alone.
            Using ProcessKISSmodem As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
                If ProcessKISSmodem IsNot Nothing Then
                    intTNCProcessId = ProcessKISSmodem.Id
                End If
            End Using

        Catch ex As Exception
            ' Log the exception and report it
            Log("Exception launching " & strKISSProgramPath & "  " & ex.Message)
            Exceptions("Exception launching " & strKISSProgramPath & "  " & ex.Message, True)
            MessageBox.Show("Exception starting KISS program: " & ex.Message)
            Exit Sub
        End Try

        ' Process.Start can return Nothing, which leaves the id at -1 and ends up here.
        If intTNCProcessId <= 0 Then
            EventsLog("*** Failure to start " & strKISSmodem & vbCr, True)
            MsgBox("Failure to start " & strKISSmodem, MsgBoxStyle.Critical, "Virtual TNC Failure")
            Exit Sub
        End If

        ' The flag and the saved id are what let FormClosed, or a later launch, shut this modem
        ' down.
        blnLaunchedKISSTNC = True
        objINIFile.WriteInteger("Packet TNC", "KISS Modem Process Id", intTNCProcessId)
        objINIFile.Flush()
        EventsLog("*** Successfully launched soundcard modem", True)
        Log("*** Soundcard modem is running." & vbCr)
        ' Blocks the UI thread for one second before Load continues.
        Thread.Sleep(1000)
    End Sub

    ''' <summary>
    ''' Checks for timeouts on Autoconnect and script operation
    ''' </summary>
    ''' <param name="sender">Calling object</param>
    ''' <param name="e">Event arguments</param>
    Private Sub tmrAutoConnect_Tick(sender As Object, e As EventArgs) Handles tmrAutoConnect.Tick

        ' Work-around for old code that won't disable a timer
        If Me Is Nothing OrElse Not blnActive Or blnFormClosing Then Exit Sub

        ' Detect change in configured auto-connect interval.
        If strAutoConnectPacket <> strAutoConnect Then
            ' Runs on the first tick and whenever the shared setting changes, re-parsing the
            ' interval and restarting the countdown from the new value.
            strAutoConnect = strAutoConnectPacket
            Dim strDisplayText As String = ""
            intAutoConnectInitCount = ParseInterval(strAutoConnect)
            strDisplayText = "Time to next Autoconnect = " & FormatAutoConnectTime(intAutoConnectInitCount, False)
            tsAutoconnect.Text = strDisplayText
            intAutoConnectCount = intAutoConnectInitCount
        End If

        ' Check for autoconnect
        If mnuStart.Enabled Then
            ' Only acts while Start is enabled, meaning the TNC is ready and idle. For example,
            ' with an initial count of 3 the ticks show 2, 1 and 0, and the call is placed on the
            ' tick that reaches 0, about 3 seconds later.
            If intAutoConnectInitCount > 0 Or blnCallIfPendingPacket Then
                If intAutoConnectInitCount > 0 And intAutoConnectCount > 0 Then
                    intAutoConnectCount -= 1
                    tsAutoconnect.Text = "Time to next Autoconnect = " & FormatAutoConnectTime(intAutoConnectCount, True)
                End If

                ' Check to see if call if pending checked and conditions are set
                Dim blnCallNE As Boolean = False
                ' The shared pending flag is cleared after one check, so the database is queried
                ' once for each time the flag is raised.
                If blnCallIfPendingPacket And blnOutgoingMessagePending Then
                    ' Outgoing message is pending.  Check for pending messages to the entered callsign.
                    If CheckPendingMessageCall() Then
                        blnCallNE = True
                        ' A call triggered by pending mail also restarts the timed countdown from
                        ' its full value.
                        If intAutoConnectInitCount > 0 Then intAutoConnectCount = intAutoConnectInitCount
                    End If
                    blnOutgoingMessagePending = False
                End If

                ' Check for time to Autoconnect or Call if Pending conditions
                If (intAutoConnectInitCount > 0 And intAutoConnectCount = 0) Or blnCallNE Then
                    ' It's time to call for Autoconnect or Call if Pending
                    tsAutoconnect.Text = "Time to next Autoconnect = 0:00"
                    ' -1 stops further decrements during the call, and the count is reloaded when
                    ' the call ends or fails.
                    intAutoConnectCount = -1

                    ' Do autoconnect or call if pending
                    EventsLog("", True)
                    Try
                        ' DoStart can show modal message boxes and dialogs that keep processing
                        ' messages, so the timer is paused to keep this handler from running again
                        ' in the middle.
                        tmrAutoConnect.Stop()
                    Catch
                    End Try
                    DoStart()
                    tmrAutoConnect.Start()
                    Exit Sub
                End If
            Else
                ' intAutoConnectInitCount is zero.  Set to disabled value.
                If intAutoConnectCount <> intAutoConnectInitCount Then
                    ' With autoconnect off, the count is kept at the initial value and the label
                    ' is rewritten only when the two differ, not on every tick.
                    intAutoConnectCount = intAutoConnectInitCount
                    Dim strDisplayText As String = "Time to next Autoconnect = " & FormatAutoConnectTime(intAutoConnectCount, False)
                    tsAutoconnect.Text = strDisplayText
                End If
            End If
        End If


        ' Check for abort flag for unrecoverable condition in connection script
        If blnInScript And blnAbortScript Then
            ' blnAbortScript is a shared flag; when it is set during a script, the script ends and
            ' BYE is sent.
            Log("*** Aborting connection script." & vbCr)
            Disconnected(True)
        End If

        ' Check for timeout on a connecton script operation
        If blnInScript AndAlso dttLastScript.AddSeconds(intConnectScriptTimelimit) < Date.UtcNow Then
            ' Fires when more than 60 seconds have passed since dttLastScript. Disconnected clears
            ' blnInScript, so the total-time check below is skipped on the same tick.
            Log("*** Timeout on connection step while executing connection script." & vbCr)
            Disconnected(True)
        End If

        ' Check for timeout on connection script execution
        If blnInScript AndAlso dttStartScript.AddSeconds(intConnectScriptTotalTime) < Date.UtcNow Then
            ' Example: dttStartScript set at second 0 with a 300-second limit means the script is
            ' ended on the first tick after second 300.
            Log("*** Timeout on total elapsed time while executing connection script." & vbCr)
            Disconnected(True)
        End If

    End Sub

    ''' <summary>
    ''' Check if pending message.  Returns true if there are pending messages for the callsign already entered.
    ''' </summary>
    ''' <returns>True if pending messages to the entered callsign, else false</returns>
    Private Function CheckPendingMessageCall() As Boolean
        ' Uses the callsign box rather than strRemoteCallsign, so the check works while idle,
        ' before any call has been made.
        Dim strCallsign As String = txtRemoteCallsign.Text.Trim
        If strCallsign = "" Then
            Return False
        End If

        ' Get list of outbound messages pending delivery.
        Dim lstPendingMessages = objExpressDatabase.GetPendingOutboundMessages(SessionType.P2P, strCallsign, "")

        ' If there are pending messages, return True.
        If lstPendingMessages.Count > 0 Then
            ' Any outbound P2P message addressed to this callsign counts as pending.
            Return True
        End If

        ' If no pending messages, return false.
        Return False
    End Function

    ''' <summary>
    ''' Poll for input
    ''' </summary>
    ''' <param name="sender">Calling object</param>
    ''' <param name="e">Event arguments</param>
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick

        ' tmrPoll has no Interval set in the designer, so it uses the default 100 ms. It stops
        ' itself while working so a long tick can't re-enter, and restarts at the end.
        Dim bytDataIn() As Byte = Nothing

        ' Work-around for old code that won't disable a timer
        If Me Is Nothing OrElse Not blnActive Or blnFormClosing Then Exit Sub

        Try
            tmrPoll.Stop()
        Catch
        End Try

        ' Check events from TNC initialization thread
        While queTNCEvents.Count > 0
            Dim strEvent As String = queTNCEvents.Dequeue.ToString()
            ' The event is uppercased before the test, so the match ignores case.
            If strEvent.ToUpper.StartsWith("*** CONNECTED") Then
                ' Connection established
                ' Initialize progress bar
                InitProgressBar()
                ' Don't let it disconnect right away, otherwise it might not connect
                dttDisconnect = Date.UtcNow.AddYears(1)
                ' The activity time is reset so the 300-second inactivity timer starts from the
                ' connect.
                dttP2PActivity = Date.UtcNow
                ' For an incoming connection, the log is replaced with the connect event. For our
                ' own call, the event is appended through Log below.
                If Not blnCalling Then
                    ' Clear out any previous text
                    txtPacketSession.Clear()
                    txtPacketSession.Text = strEvent & vbCrLf
                End If
                ' Channel selection and Baud stay disabled for the length of the connection,
                ' whether we placed the call or the remote station did.
                mnuChannelSelection.Enabled = False
                mnuBaud.Enabled = mnuChannelSelection.Enabled
                mnuStart.Enabled = False
                mnuStop.Enabled = True

                ' Extract the callsign of the station we connected to, in case it's different
                ' from the one we specified (due to remote SSID hopping)
                Dim strConnectFields() As String = strEvent.Split(" "c)
                ' The fourth space-separated word is taken as the callsign. For example, "***
                ' CONNECTED TO N0CALL-1" splits into four words, and element 3 is "N0CALL-1".
                objB2Protocol.B2OnConnected(strConnectFields(3).ToUpper.Trim, Not blnCalling)

                If blnCalling Then Log(strEvent & vbCr)

            ElseIf strEvent.ToUpper.StartsWith("*** DISCONNECTED") Then
                ' Disconnected from remote station
                Log(strEvent)
                ' The link is already down, so no BYE is sent and the deadline is cleared.
                dttDisconnect = Date.UtcNow.AddYears(1)

                Disconnected(False)

            End If
        End While

        ' Handle status update events
        While queTNCStatus.Count > 0
            ' Every queued status is applied in turn, so only the latest one stays visible.
            lblStatus.Text = queTNCStatus.Dequeue.ToString()
        End While

        ' Check for disconnect timeout
        If dttDisconnect < Date.UtcNow Then
            blnRefreshRequest = True
            ' The deadline is pushed out first so this disconnect runs only once.
            dttDisconnect = Date.UtcNow.AddYears(1)
            If objTNC IsNot Nothing Then
                Try
                    objTNC.Disconnect(False)
                Catch
                End Try
                ' Disconnected runs right away rather than waiting for a DISCONNECTED event, so
                ' the controls are reset immediately.
                Log("*** Disconnecting" & vbCr)
                Disconnected(False)
            End If

            ' Restart the disconnect auto-connect timer
            intAutoConnectCount = intAutoConnectInitCount
        End If

        ' If we are connected or disconnecting
        ' send and receive data
        If objTNC IsNot Nothing Then
            ' Polled on every tick; Nothing means no data arrived since the last poll.
            Try
                ' Check for received data
                bytDataIn = objTNC.DataReceived()
            Catch
            End Try
        End If

        ' Pass whatever data has arrived through the protocol, if any
        If bytDataIn IsNot Nothing Then
            ' Received bytes go straight to the protocol, and the activity time is refreshed.
            objB2Protocol.B2DataReceived(bytDataIn)
            dttP2PActivity = Date.UtcNow
        End If

        ' Check for five-minute timeout.  Just disconnect
        If mnuStop.Enabled AndAlso dttP2PActivity.AddSeconds(300) < Date.UtcNow Then
            Log("*** P2P session inactivity timeout.  Disconnecting." & vbCr)
            If objTNC IsNot Nothing Then
                objTNC.Disconnect(False)
            End If
            dttP2PActivity = Date.UtcNow
        End If

        ' Restarting here means an exception above would leave polling stopped.
        tmrPoll.Start()

    End Sub

    ''' <summary>
    ''' Disconnected from host.  Update status and variables.
    ''' </summary>
    ''' <param name="blnSendDisconnect">True to send disconnect command before actual disconnect</param>
    Private Sub Disconnected(blnSendDisconnect As Boolean)

        ' Set the call to disconnected
        blnCalling = False

        ' Common reset after any call ends: controls are restored according to blnNoTNC, relays
        ' and abort words are cleared, the bar is reset, any script is ended, BYE is optionally
        ' sent, the protocol is notified, and the countdown restarts.
        mnuChannelSelection.Enabled = True
        ' Without a working TNC, Baud and Start stay disabled even after a disconnect.
        mnuBaud.Enabled = Not blnNoTNC
        mnuStart.Enabled = Not blnNoTNC
        mnuStop.Enabled = False
        strRelayOne = ""
        strRelayTwo = ""
        lstUserScriptAbortWords = New List(Of String)                       ' Initialize list of script retry failures

        ' Initialize the transfer progress bar
        pbTransfer.Value = 0

        ' Reset the connection script if it is running
        If blnInScript Then
            Log("*** Terminating connection script." & vbCr)
            blnInScript = False
            ' Only a running script clears the recorded peer here, and objB2Protocol is checked
            ' first.
            If objB2Protocol IsNot Nothing Then objB2Protocol.SetCurrentDownloadServer("")          ' Guard against null reference
            blnAbortScript = False
            intConnectScriptLines = 0
            intConnectScriptPtr = -1
        End If

        ' Send a disconnect request
        If objTNC IsNot Nothing Then
            If blnSendDisconnect Then
                ' Send a disconnect request
                Log("*** Sending BYE to drop the connection." & vbCr)
                Try
                    ' BYE is sent as raw text straight to the TNC, bypassing the protocol. The
                    ' one-second sleep that follows blocks the UI thread.
                    objTNC.DataToSend(GetBytes("BYE" & vbCr))
                Catch
                End Try
                ' Give it a little time to clear out before sending anything else
                Thread.Sleep(1000)
            End If
        End If

        ' Pass a disconnect notification into the B2Protocol state machine, in case it is active
        objB2Protocol.B2OnDisconnected()

        ' Restart the automatic connect countdown
        If Not blnNoTNC Then intAutoConnectCount = intAutoConnectInitCount

        ' Marks the end of the reset in the log, ready for the next call.
        Log("*** Ready" & vbCr)

    End Sub

    ''' <summary>
    ''' Trim all spaces from the Calling callsign
    ''' </summary>
    ''' <param name="sender">Calling object</param>
    ''' <param name="e">Event arguments</param>
    Private Sub txtRemoteCallsign_Leave(sender As Object, e As EventArgs) Handles txtRemoteCallsign.Leave
        ' Runs when focus leaves the box. For example, "N0CALL-0" becomes "N0CALL", so an SSID of
        ' zero is dropped.
        txtRemoteCallsign.Text = txtRemoteCallsign.Text.Trim.Replace("-0", "")
    End Sub

    ''' <summary>
    ''' Update connection type based on selection. 
    ''' </summary>
    ''' <param name="sender">Calling object</param>
    ''' <param name="e">Event arguments</param>
    Private Sub cmbConnectionType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbConnectionType.SelectedIndexChanged
        ' For a drop-down list, Text is the newly selected item.
        strConnectionType = cmbConnectionType.Text
        EnableFields()
    End Sub

    ''' <summary>
    ''' Script mode disables the callsign and relay fields and enables the script controls.
    ''' Digipeater enables the callsign and both relays. Any other value, as for Direct, enables
    ''' only the callsign.
    ''' </summary>
    Private Sub EnableFields()
        If strConnectionType = "Script" Then
            txtRemoteCallsign.Enabled = False
            txtRelayOne.Enabled = False
            txtRelayTwo.Enabled = False
            lblVia.Enabled = False
            lblComma.Enabled = False
            lblConnectScript.Enabled = True
            cmbConnectScript.Enabled = True
            btnEditScript.Enabled = True
            btnAddScript.Enabled = True
            btnRemoveScript.Enabled = True
        ElseIf strConnectionType = "Digipeater" Then
            ' Using digipeater
            txtRemoteCallsign.Enabled = True
            txtRelayOne.Enabled = True
            txtRelayTwo.Enabled = True
            lblVia.Enabled = True
            lblComma.Enabled = True
            lblConnectScript.Enabled = False
            cmbConnectScript.Enabled = False
            btnEditScript.Enabled = False
            btnAddScript.Enabled = False
            btnRemoveScript.Enabled = False
        Else
            ' Using direct
            txtRemoteCallsign.Enabled = True
            txtRelayOne.Enabled = False
            txtRelayTwo.Enabled = False
            lblVia.Enabled = False
            lblComma.Enabled = False
            lblConnectScript.Enabled = False
            cmbConnectScript.Enabled = False
            btnEditScript.Enabled = False
            btnAddScript.Enabled = False
            btnRemoveScript.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Invokes the form that edits the selected connection script
    ''' </summary>
    ''' <param name="sender">Calling object</param>
    ''' <param name="e">Event arguments</param>
    Private Sub btnEditScript_Click(sender As Object, e As EventArgs) Handles btnEditScript.Click

        ' The script file name is built from the combo text, and an empty name does nothing.
        Dim strScriptName As String = cmbConnectScript.Text.Trim
        If strScriptName <> "" Then
            Dim strScriptFileName As String = strScriptsDirectory & strScriptName & ".txt"

            ' Read the script text file contents
            Dim strScriptIn As String
            Try
                strScriptIn = File.ReadAllText(strScriptFileName)
            Catch
                MessageBox.Show("Unable to open script: " & strScriptFileName & vbCr)
                Exit Sub
            End Try

            ' Keep the old filename in case the script name is changed
            Dim strOldFileName As String = strScriptFileName

            ' Invoke the edit form for the file contents
            Dim fconEdit As New EditConnectScript
            ' The editor receives the file text and the name; after it closes, blnSave,
            ' strScriptName and txtScript hold the result.
            fconEdit.txtScript.Text = strScriptIn
            fconEdit.strScriptName = strScriptName

            ' The edit form is modal, so blnSave is read only after it has closed.
            fconEdit.ShowDialog()

            ' If save requested, write the script to the new file name to the scripts directory
            If fconEdit.blnSave Then
                ' A single leading slash or backslash is removed, so "\Relay" becomes "Relay" and
                ' the file stays inside the scripts folder.
                Dim strFileName As String = fconEdit.strScriptName.Trim
                If strFileName.StartsWith("/") Or strFileName.StartsWith("\") Then strFileName = strFileName.Substring(1)
                strScriptFileName = strScriptsDirectory & strFileName & ".txt"
                ' The old file is deleted only after the new one is written, so a renamed script
                ' replaces it and a failed write keeps it. An unchanged name is written again.
                Try
                    File.WriteAllText(strScriptFileName, fconEdit.txtScript.Text.Trim)
                    Try
                        ' Try to remove the old script file, if it fails, so what!
                        If Not strScriptFileName = strOldFileName Then File.Delete(strOldFileName)
                    Catch
                    End Try
                    ' Remembering the new name makes LoadScriptList preselect it.
                    objINIFile.WriteString(CallsignAndQualifier(), "Last P2P Connection Script", strFileName)
                Catch
                    MessageBox.Show("Error writing script to " & strScriptFileName & " -- " & Err.Description, "Error writing script", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

                ' Force reload of the script list
                LoadScriptList()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds a connection script.
    ''' </summary>
    ''' <param name="sender">Calling object</param>
    ''' <param name="e">Event arguments</param>
    Private Sub btnAddScript_Click(sender As Object, e As EventArgs) Handles btnAddScript.Click

        ' Invoke the edit form for the file contents
        Dim fconEdit As New EditConnectScript
        ' A new script starts with empty text and an empty name.
        fconEdit.txtScript.Text = ""
        fconEdit.strScriptName = ""

        fconEdit.ShowDialog()

        ' If save requested, write the script to the new file name to the scripts directory
        If fconEdit.blnSave Then
            Dim strScriptIn As String = fconEdit.txtScript.Text.Trim
            Dim strFileName As String = fconEdit.strScriptName.Trim
            ' Same single leading-separator strip as in the edit path.
            If strFileName.StartsWith("/") Or strFileName.StartsWith("\") Then strFileName = strFileName.Substring(1)
            Dim strScriptFileName As String = strScriptsDirectory & strFileName & ".txt"

            If Not Directory.Exists(strScriptsDirectory) Then
                ' The folder may have been removed since Load, so it is created again if needed.
                Try
                    Directory.CreateDirectory(strScriptsDirectory)
                Catch
                    Exceptions("Unable to create folder for scripts (" & strScriptsDirectory & "): " & Err.Description, True)
                    MessageBox.Show("Unable to create folder for scripts (" & strScriptsDirectory & "): " & Err.Description, "Error creating folder", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
            End If

            Try
                ' WriteAllText overwrites an existing script of the same name without asking.
                File.WriteAllText(strScriptFileName, strScriptIn)
                objINIFile.WriteString(CallsignAndQualifier(), "Last P2P Connection Script", strFileName)
            Catch
                MessageBox.Show("Error writing script to " & strScriptFileName & " -- " & Err.Description, "Error writing script", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            ' Force reload of the script list
            LoadScriptList()
        End If

    End Sub

    ''' <summary>
    ''' Removes the selected connection script
    ''' </summary>
    ''' <param name="sender">Calling object</param>
    ''' <param name="e">Event arguments</param>
    Private Sub btnRemoveScript_Click(sender As Object, e As EventArgs) Handles btnRemoveScript.Click

        ' The combo text names the script, and an empty name does nothing.
        Dim strScriptFileName As String = cmbConnectScript.Text.Trim
        If strScriptFileName <> "" Then
            If MessageBox.Show("Remove script " & strScriptFileName, "Confirm removal", MessageBoxButtons.OKCancel) = DialogResult.OK Then
                Try
                    ' Delete errors are ignored, and the remembered name is cleared so the
                    ' reloaded list selects its first script.
                    File.Delete(strScriptsDirectory & strScriptFileName & ".txt")
                Catch
                End Try
                objINIFile.WriteString(CallsignAndQualifier(), "Last P2P Connection Script", "")

                LoadScriptList()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Write new current connect script value
    ''' </summary>
    ''' <param name="sender">Calling object</param>
    ''' <param name="e">Event arguments</param>
    Private Sub cmbConnectScript_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbConnectScript.SelectedIndexChanged
        ' Every selection change is saved at once as the last script for this callsign.
        objINIFile.WriteString(CallsignAndQualifier(), "Last P2P Connection Script", cmbConnectScript.Text)
    End Sub

    Private Sub PacketP2PSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        ' KeyPreview is not set in the designer, so the form sees keys only when no child control
        ' takes them. The read-only log box therefore has its own handler below.
        CheckShortcut(e.KeyChar)
    End Sub

    Private Sub txtPacketSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtPacketSession.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    ''' <summary>
    ''' Single-letter shortcuts that ignore case: C opens favorites, O stops, S starts, X closes.
    ''' Each except X runs only when its menu is enabled. Keys typed in the tool-strip text boxes
    ''' never reach here.
    ''' </summary>
    Private Sub CheckShortcut(chrIn As Char)
        Select Case Char.ToUpper(chrIn)
            Case "C"c
                If mnuChannelSelection.Enabled Then mnuChannelSelection_Click(Nothing, Nothing)
            Case "O"c
                If mnuStop.Enabled Then mnuStop_Click(Nothing, Nothing)
            Case "S"c
                ' Going through mnuStart_Click means a keyboard start also records the Last
                ' Session time.
                If mnuStart.Enabled Then mnuStart_Click(Nothing, Nothing)
            Case "X"c
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Returns the time interval formatted for autoconnect time
    ''' </summary>
    ''' <param name="intInterval">Interval to format</param>
    ''' <param name="blnFormatZero">True to format zero value, false to indicate disabled</param>
    ''' <returns>String containing interval</returns>
    Private Function FormatAutoConnectTime(intInterval As Integer, Optional blnFormatZero As Boolean = False) As String

        ' The call-if-pending note is appended whether or not a timed interval is set.
        Dim strAutoConnectTime As String = FormatInterval(intInterval, blnFormatZero)
        If blnCallIfPendingPacket Then strAutoConnectTime &= ", Call when messages to send"

        Return strAutoConnectTime

    End Function

    ''' <summary>
    ''' Enabled in the designer with the default 100 ms Interval. Starting from intLblStatus 0, tick
    ''' 1 makes the text bold, tick 3 shows white on dark blue, and tick 30 restores the normal look
    ''' and stops. The highlight lasts about 3 seconds.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If Me Is Nothing OrElse Not blnActive Or blnFormClosing Then Exit Sub
        Try
            ' The timer is stopped while the font changes are made and restarted at the end, just
            ' like tmrPoll.
            Timer1.Stop()
        Catch
        End Try

        ' Manage frequency field highlighting
        If txtFrequency.Text <> "" And intLblStatus >= 0 Then
            intLblStatus += 1
            If intLblStatus = 1 Then
                txtFrequency.Font = New Font("Segoe UI", 9, FontStyle.Bold)
            ElseIf intLblStatus = 3 Then
                txtFrequency.Font = New Font("Segoe UI", 9, FontStyle.Bold)
                txtFrequency.ForeColor = Color.White
                txtFrequency.BackColor = Color.DarkBlue
            ElseIf intLblStatus = 30 Then
                txtFrequency.Font = New Font("Segoe UI", 9, FontStyle.Regular)
                txtFrequency.ForeColor = Color.Black
                txtFrequency.BackColor = Color.FromArgb(255, 240, 240, 240)
                intLblStatus = -1
            End If
        End If
        Timer1.Start()
    End Sub

    ''' <summary>
    ''' Set alongside the TNC class in tmrStartup; only Kiss changes behavior, in Cleanup.
    ''' </summary>
    Enum InterfaceType
        Kiss = 0
        SCSTrackerHost = 1
        KantronicsHost = 2
        TimewaveHost = 3
        SCSPTCHost = 4
    End Enum
End Class

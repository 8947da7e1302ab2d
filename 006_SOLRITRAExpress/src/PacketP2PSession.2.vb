' Runs a peer-to-peer packet radio session window that opens a TNC driver and passes data between
' it and a B2Protocol object. Load reads the INI settings and arms tmrStartup, whose one-time tick
' initializes the TNC, picks the driver class and opens its port. DoStart, reached from the Start
' menu, the S key or the autoconnect countdown, checks the form or a connect script and asks the
' driver to connect. tmrPoll then reads connect and disconnect notices from queTNCEvents, passes
' received bytes to the protocol and enforces the dttDisconnect deadline, and Disconnected resets
' the menus and the shared script globals. Option Compare Text makes string = and <> in this file
' ignore letter case.
Option Compare Text
Imports System.IO

''' <summary>
''' Session form for packet peer-to-peer use. mnuStop.Enabled is the form's "connection in progress"
''' state: DoStart and tmrPoll set it on a call or connect, and Disconnected and FormClosing clear
''' it.
''' </summary>
Public Class PacketP2PSession : Implements Session
    ''' <summary>
    ''' Set True in Load and False in FormClosed. Active() returns it, and the timer handlers skip
    ''' their work once it is False.
    ''' </summary>
    Private blnActive As Boolean
    ''' <summary>
    ''' Set True while FormClosed saves the session; the timer handlers exit when it is set so no
    ''' tick works on a closing form.
    ''' </summary>
    Private blnFormClosing As Boolean = False
    ''' <summary>
    ''' True from DoStart until Disconnected or a failed start. In tmrPoll it tells an outgoing call
    ''' apart from an incoming connect, and its negation goes to B2OnConnected.
    ''' </summary>
    Private blnCalling As Boolean
    ''' <summary>
    ''' Set when TNC initialization fails; Disconnected then keeps Start and baud disabled and does
    ''' not restart the autoconnect countdown.
    ''' </summary>
    Private blnNoTNC As Boolean
    ''' <summary>
    ''' Set by the B2TransferBinary event; while True, OnB2DataToSend sends the bytes but does not
    ''' echo them into the session log.
    ''' </summary>
    Private blnSuppressEcho As Boolean
    Private blnSwitchSessionType As Boolean
    ''' <summary>
    ''' True only after LoadKISSmodemProgram has started a modem process; FormClosed kills that
    ''' process only when this is set and intTNCProcessId is not -1.
    ''' </summary>
    Private blnLaunchedKISSTNC As Boolean = False
    ''' <summary>
    ''' Deadline that tmrPoll checks on each tick. A value one year ahead means no disconnect is
    ''' pending, and the protocol events pull it to one second away.
    ''' </summary>
    Private dttDisconnect As Date = Now.AddYears(1)
    Private enmInterface As InterfaceType
    Private intVHFFrequency As Integer = 0
    ''' <summary>
    ''' Ticks of tmrAutoConnect left before an automatic call; -1 stops the countdown until it is
    ''' reset from intAutoConnectInitCount.
    ''' </summary>
    Private intAutoConnectCount As Integer = -1
    ''' <summary>
    ''' Countdown start value parsed from the autoconnect setting; a value of 0 or less means
    ''' interval autoconnect is off.
    ''' </summary>
    Private intAutoConnectInitCount As Integer = -1
    ''' <summary>
    ''' Added as seconds to the call deadline in DoStart for Direct and Digipeater calls; script
    ''' calls use intConnectScriptTotalTime instead.
    ''' </summary>
    Private intMaxCallingTime As Integer = 30
    Private intTNCProcessId As Integer = -1
    ''' <summary>
    ''' Step counter for the frequency highlight in Timer1_Tick: -1 is idle, and setting it to 0
    ''' starts the sequence.
    ''' </summary>
    Private intLblStatus As Integer = -1
    ''' <summary>
    ''' Last autoconnect setting seen by tmrAutoConnect_Tick; a difference from strAutoConnectPacket
    ''' makes the countdown be parsed again.
    ''' </summary>
    Private strAutoConnect As String = ""
    ''' <summary>
    ''' Compared with "Direct", "Digipeater" and "Script" in DoStart and EnableFields.
    ''' </summary>
    Private strConnectionType As String = "Direct"
    Private strRemoteCallsign As String
    Private strScriptsDirectory As String

    ''' <summary>
    ''' Declared WithEvents, so the Handles clauses below follow whichever instance is assigned;
    ''' tmrStartup replaces it and its handlers move with it.
    ''' </summary>
    Private WithEvents objB2Protocol As B2Protocol
    ''' <summary>
    ''' Driver chosen in tmrStartup by TNC type; its byte-count events feed the progress bar.
    ''' </summary>
    Private WithEvents objTNC As IPacketTNC

    'Easy to use event for progress bar value updates
    Private enmMsgTransferState As Globals.MsgTransferState
    ''' <summary>
    ''' Each *Start field is a snapshot of the running byte count taken when a message transfer
    ''' begins, and the bar shows the count minus that snapshot.
    ''' </summary>
    Private intMsgTransmitBytesStart As Integer
    Private intMsgTransmitBytes As Integer
    Private intMsgReceiveBytesStart As Integer
    Private intMsgReceiveBytes As Integer
    Private blnBinaryTransfer As Boolean

    ''' <summary>
    ''' Raised by the TNC byte-count handlers and handled by OnProgressUpdate on this same form.
    ''' </summary>
    Public Event UpdateProgress()

    ''' <summary>
    ''' Called on each new connection in tmrPoll so counts from an earlier link do not carry over.
    ''' </summary>
    Private Sub InitProgressBar()
        intMsgTransmitBytes = 0
        intMsgTransmitBytesStart = 0
        intMsgReceiveBytes = 0
        intMsgReceiveBytesStart = 0
        pbTransfer.Value = 0
        blnBinaryTransfer = False
        enmMsgTransferState = Globals.MsgTransferState.Idle
    End Sub
    ''' <summary>
    ''' Shows bytes moved since the current transfer began, clamped to the bar maximum. For example,
    ''' receiving with start 1000, count 1500 and Maximum 400 gives 500 &gt; 400, so Value becomes
    ''' 400. A count not above its start gives 0.
    ''' </summary>
    Private Sub OnProgressUpdate() Handles Me.UpdateProgress
        If enmMsgTransferState = Globals.MsgTransferState.Receiving Then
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
    ''' The protocol announces a new message transfer. Maximum changes only for a positive size,
    ''' otherwise the previous maximum stays. The running count is snapshotted as the new start, and
    ''' a receive draws the bar right to left so direction is visible.
    ''' </summary>
    Private Sub OnB2MsgTransfer(intSize As Integer, enmXfer As Globals.MsgTransferState) Handles objB2Protocol.B2MsgTransfer
        pbTransfer.Value = 0
        If intSize > 0 Then pbTransfer.Maximum = intSize
        enmMsgTransferState = enmXfer
        If enmXfer = Globals.MsgTransferState.Receiving Then
            intMsgReceiveBytesStart = intMsgReceiveBytes
            pbTransfer.RightToLeft = Windows.Forms.RightToLeft.Yes
            pbTransfer.RightToLeftLayout = True
        Else
            intMsgTransmitBytesStart = intMsgTransmitBytes
            pbTransfer.RightToLeft = Windows.Forms.RightToLeft.Inherit
            pbTransfer.RightToLeftLayout = False
        End If
    End Sub
    ''' <summary>
    ''' OnB2SendingBinary handles the same event, so one flag both enables byte counting here and
    ''' suppresses echo there.
    ''' </summary>
    Private Sub OnB2TransferBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnBinaryTransfer = blnValue
    End Sub
    ''' <summary>
    ''' intBytes is stored, not added, so it is treated as a running total; only binary sends move
    ''' the bar.
    ''' </summary>
    Private Sub OnTNCBytesSent(intBytes As Integer) Handles objTNC.TNCBytesSent

        If enmMsgTransferState = Globals.MsgTransferState.Sending And blnBinaryTransfer Then
            intMsgTransmitBytes = intBytes
            RaiseEvent UpdateProgress()
        End If
    End Sub
    Private Sub OnTNCBytesReceived(intBytes As Integer) Handles objTNC.TNCBytesReceived
        If enmMsgTransferState = Globals.MsgTransferState.Receiving And blnBinaryTransfer Then
            intMsgReceiveBytes = intBytes
            RaiseEvent UpdateProgress()
        End If
    End Sub
    ''' <summary>
    ''' Appends a line "call|relay1|relay2|air rate|frequency" to Packet Peer Stations.dat unless
    ''' that exact line is already there. An invalid callsign or a read error leaves the file
    ''' untouched.
    ''' </summary>
    Private Sub AddStationToP2PFile(strCallsign As String, strRelayOne As String, strRelayTwo As String)
        Dim strInBuffer As String
        If Not IsValidCallsign(strCallsign) Then Exit Sub
        If My.Computer.FileSystem.FileExists(strDataDirectory & "Packet Peer Stations.dat") Then
            Try
                strInBuffer = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Packet Peer Stations.dat")
            Catch
                Exceptions("[AddStationToP2PFile] ReadAllText: " & Err.Description, True)
                Exit Sub
            End Try
        Else
            strInBuffer = ""
        End If
        Dim strNewStation As String = strCallsign & "|" & strRelayOne & "|" & strRelayTwo & "|" & intPacketAirDataRate.ToString & "|" & intVHFFrequency.ToString & vbCrLf
        ' Putting vbCrLf before both the file text and the new line makes the search match whole
        ' lines only, so "AB1C|..." is not found inside "XAB1C|...", and the first line of the
        ' file can still match.
        If (vbCrLf & strInBuffer).IndexOf(vbCrLf & strNewStation) = -1 Then
            strInBuffer = strInBuffer & strNewStation
            Try
                My.Computer.FileSystem.WriteAllText(strDataDirectory & "Packet Peer Stations.dat", strInBuffer, False)
            Catch
                Exceptions("[AddStationToP2PFile] WriteAllText: " & Err.Description, True)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Runs from FormClosing and acts only for the KISS interface; errors are ignored so closing
    ''' goes on.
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
    ''' Writes to the session text box and, prefixed "PAC ", to the events log. Null text is skipped
    ''' and any error is swallowed, so a logging failure never stops the caller.
    ''' </summary>
    Private Sub Log(strEntry As String)
        Try
            If txtPacketSession IsNot Nothing And strEntry IsNot Nothing Then
                txtPacketSession.AppendText(strEntry.Replace(vbCr, vbCrLf))
                EventsLog("PAC " & strEntry, True)
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Toggles the air data rate by the menu caption: text starting "1200" switches to 9600, and
    ''' any other text switches to 1200. The rate is saved to the INI file and the session restarted
    ''' so the TNC picks it up.
    ''' </summary>
    Private Sub mnuBaud_Click(sender As Object, e As EventArgs) Handles mnuBaud.Click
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
    ''' Copies the station picked in the selector dialog into the form fields, and does nothing if
    ''' the dialog returns no callsign.
    ''' </summary>
    Private Sub mnuChannelSelection_Click(sender As Object, e As EventArgs) Handles mnuChannelSelection.Click
        Dim objStationSelector As New PacketP2PChannelSelector
        objStationSelector.ShowDialog()
        Dim stcP2PStation As P2PStation = objStationSelector.stcP2PStation
        If stcP2PStation.Callsign Is Nothing Then Exit Sub
        If stcP2PStation.Callsign = "" Then Exit Sub
        txtRemoteCallsign.Text = stcP2PStation.Callsign
        txtRelayOne.Text = stcP2PStation.RelayOne
        txtRelayTwo.Text = stcP2PStation.RelayTwo
        cmbConnectionType.Text = stcP2PStation.ConnectionType
        strConnectionType = cmbConnectionType.Text
        txtFrequency.Text = stcP2PStation.Frequency
        ' A non-empty frequency starts the Timer1 highlight sequence.
        If txtFrequency.Text <> "" Then intLblStatus = 0
        EnableFields()

        Dim intBaud As Integer
        ' The stored baud is applied only if it is numeric, exactly 1200 or 9600, and different
        ' from the current rate, so the restart happens only when the rate really changes.
        If IsNumeric(stcP2PStation.Baud) Then
            intBaud = CInt(stcP2PStation.Baud)
            If intBaud <> 1200 AndAlso intBaud <> 9600 Then Exit Sub
            If intBaud = intPacketAirDataRate Then Exit Sub
            intPacketAirDataRate = intBaud
            objINIFile.WriteInteger("Packet TNC", "Air Data Rate", intPacketAirDataRate)
            RestartSession(True)
        End If
    End Sub
    ''' <summary>
    ''' Clears the shared connect-script globals before closing so a later session does not inherit
    ''' script state.
    ''' </summary>
    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        blnInScript = False
        strRelayOne = ""
        strRelayTwo = ""
        intConnectScriptLines = 0
        intConnectScriptPtr = -1
        lstUserScriptAbortWords = New List(Of String)
        Close()
    End Sub
    ''' <summary>
    ''' Setup is refused while mnuStop is enabled, that is, while a call or connection is active.
    ''' </summary>
    Private Sub mnuSetup_Click(sender As Object, e As EventArgs) Handles mnuSetup.Click
        If mnuStop.Enabled Then
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Information)
            Exit Sub
        End If
        Dim objSetup As New PacketSetup("P2P")
        If objSetup.ShowDialog = DialogResult.OK Then
            RestartSession(True)
        End If
    End Sub
    Private Sub mnuStart_Click(sender As Object, e As EventArgs) Handles mnuStart.Click
        ' Saves the time of this session start before connecting.
        objINIFile.WriteString("Packet TNC", "Last Session", FormatNetTime)
        DoStart()
    End Sub
    ''' <summary>
    ''' Starts an outgoing call. It checks the callsign unless a script is used, drops relays for
    ''' non-digipeater calls, requires a configured TNC, parses and checks a script when chosen, and
    ''' then sets the menus and deadline and calls objTNC.Connect. Each failure path clears
    ''' blnCalling and resets the autoconnect countdown to its full interval.
    ''' </summary>
    Private Sub DoStart()
        Dim strScriptText As String

        Dim intMinutes As Integer
        ' Seconds allowed before the call is abandoned: 30 from intMaxCallingTime, or 300 when a
        ' script runs.
        intMinutes = intMaxCallingTime
        blnCalling = True
        txtPacketSession.Clear()
        pbTransfer.Value = 0
        Application.DoEvents()      ' force buffer clears to show up

        ' Parks the deadline while the call is prepared so tmrPoll cannot disconnect in the
        ' middle.
        dttDisconnect = Now.AddYears(1)

        strConnectionType = cmbConnectionType.Text.Trim

        txtRemoteCallsign.Text = txtRemoteCallsign.Text.Trim.ToUpper
        strRemoteCallsign = txtRemoteCallsign.Text.ToUpper
        strRelayOne = txtRelayOne.Text.Trim.ToUpper
        strRelayTwo = txtRelayTwo.Text.Trim.ToUpper

        If strConnectionType <> "Script" Then
            If strRemoteCallsign <> "" AndAlso IsValidCallsign(strRemoteCallsign) Then
                ' A valid callsign only writes an empty events-log entry before the attempt.
                EventsLog("", True)
            Else
                If strRemoteCallsign = "" Then
                    MsgBox("You must specify the callsign of the station you want to connect to.", MsgBoxStyle.Information)
                Else
                    MsgBox("Callsign of the station being called is not valid.", MsgBoxStyle.Information)
                End If
                txtRemoteCallsign.Focus()
                blnCalling = False
                intAutoConnectCount = intAutoConnectInitCount
                Exit Sub
            End If
        End If

        ' Relays are kept only for Digipeater, so Direct calls ignore the relay boxes; the script
        ' branch may fill them again from its first connect line.
        If strConnectionType <> "Digipeater" Then
            strRelayOne = ""
            strRelayTwo = ""
            If Not objB2Protocol Is Nothing Then objB2Protocol.SetCurrentDownloadServer("")
        End If

        ' Check for a currently configured TNC.  If none, we're done
        If strPacketTNCType = "" Or strPacketTNCSerialPort = "" Then
            ' With no TNC type or port, polling stops and setup opens; a cancelled setup that
            ' leaves either value empty closes the window.
            tmrPoll.Stop()
            Dim objSetup As New PacketSetup("P2P")
            If objSetup.ShowDialog = DialogResult.OK Then
                RestartSession(True)
                intAutoConnectCount = intAutoConnectInitCount
            Else
                If strPacketTNCType = "" Or strPacketTNCSerialPort = "" Then
                    Close()
                End If
                intAutoConnectCount = intAutoConnectInitCount
            End If
            Exit Sub
        End If

        ' Script globals are reset before any parse so a failed or non-script start leaves none
        ' active.
        blnInScript = False
        intConnectScriptLines = 0
        intConnectScriptPtr = -1

        If strConnectionType = "Script" Then
            Dim strFileName As String = cmbConnectScript.Text.Trim
            If strFileName = "" Then
                Log("*** Error.  No packet script was selected." & vbCr)
                blnCalling = False
                intAutoConnectCount = intAutoConnectInitCount
                Exit Sub
            End If
            Dim strPath As String = strScriptsDirectory & strFileName & ".txt"
            Log("*** Attempting to open packet script: " & strPath & vbCr)
            Try
                strScriptText = System.IO.File.ReadAllText(strPath)
            Catch
                Log("*** Error.  Unable to open packet script: " & strPath & vbCr)
                blnCalling = False
                intAutoConnectCount = intAutoConnectInitCount
                Exit Sub
            End Try

            ' Convert the script to an array and grab the lines
            strScriptText = strScriptText.Replace(vbLf, "").Trim.Replace(vbCr & vbCr, vbCr).ToUpper
            strConnectScript = strScriptText.Split(vbCr)
            intConnectScriptLines = strConnectScript.Count
            intConnectScriptPtr = 0
            ' Limits checked by tmrAutoConnect_Tick: 60 seconds for each step and 300 for the
            ' whole script.
            intConnectScriptTimelimit = 60
            intConnectScriptTotalTime = 300
            intMinutes = intConnectScriptTotalTime
            lstUserScriptAbortWords = New List(Of String)

            Dim intConnectLines As Integer
            Dim intCommandLines As Integer

            ' The connect/response and command line counts are taken from CountScriptLines for the
            ' checks that follow.
            CountScriptLines(intConnectLines, intCommandLines)

            Log("*** Starting connection script with " & intConnectLines.ToString & " connect/response lines and " & intCommandLines.ToString & " command lines." & vbCr)

            '   Check the script for syntax lines
            '   Must have an even number of lines
            If intConnectLines < 2 Then
                Log("*** Error: Connection script is less than 2 lines long." & vbCr)
                blnCalling = False
                intAutoConnectCount = intAutoConnectInitCount
                Exit Sub
            ElseIf intConnectLines Mod 2 <> 0 Then
                Log("*** Error: There are an odd number of lines in script.  Scripts must have matching Connect/Response lines." & vbCr)
                blnCalling = False
                intAutoConnectCount = intAutoConnectInitCount
                Exit Sub
            End If

            ' Now process any initial script commands
            While CheckScriptCommand()
                Log("*** Script command " & (intConnectScriptPtr + 1).ToString & ": " & strConnectScript(intConnectScriptPtr) & vbCr)
                intConnectScriptPtr += 1
            End While

            dttLastScript = Now
            dttStartScript = Now
            blnAbortScript = False
            blnInScript = True

            '   Get the initial node callsign from the first line of the connection script
            Dim strTemp As String
            ' The first non-command line gives the first node to call, with strRelayOne and
            ' strRelayTwo passed in and then logged as its relays; an empty result ends the start.
            strTemp = GetConnectTarget(strConnectScript(intConnectScriptPtr), strRelayOne, strRelayTwo)
            intConnectScriptPtr += 1
            If strTemp <> "" Then
                strRemoteCallsign = strTemp
                If strRelayOne <> "" Then
                    If strRelayTwo <> "" Then
                        Log("*** Initial connection node for packet script is " & strTemp & " via " & strRelayOne & ", " & strRelayTwo & vbCr)
                    Else
                        Log("*** Initial connection node for packet script is " & strTemp & " via " & strRelayOne & vbCr)
                    End If
                Else
                    Log("*** Initial connection node for packet script is " & strTemp & vbCr)
                End If

                '   Now process any script commands leading up to the node line
                '   When we get to (and past) the node line itself, replace it with a
                '   fake because we assume we are connected.

                While CheckScriptCommand()
                    Log("*** Script command " & (intConnectScriptPtr + 1).ToString & ": " & strConnectScript(intConnectScriptPtr) & vbCr)
                    intConnectScriptPtr += 1
                End While
                ' The pointer is left on this line, so the replaced entry is the next one
                ' processed.
                strConnectScript(intConnectScriptPtr) = "CONNECTED"
            Else
                ' Undoes all script state set above, so the session returns to idle as if no
                ' script had started.
                Log("*** Error: Unable to find initial node callsign in connection script: " & strConnectScript(0) & vbCr)
                blnInScript = False
                intConnectScriptLines = 0
                intConnectScriptPtr = -1
                strRelayOne = ""
                strRelayTwo = ""
                lstUserScriptAbortWords = New List(Of String)
                If Not objB2Protocol Is Nothing Then objB2Protocol.SetCurrentDownloadServer("")
                blnCalling = False
                intAutoConnectCount = intAutoConnectInitCount
                Exit Sub
            End If

            '   Start the connection

        Else
            ' For Direct or Digipeater calls the log line reflects the relays kept, and the
            ' station is recorded in the peer file before connecting.
            If strMyShortenedCallsign <> "" Then Log("*** Starting packet connection using shortened call sign " & strMyShortenedCallsign & vbCr)
            If strRelayOne = "" Then
                Log("*** Calling " & strRemoteCallsign & vbCr)
            ElseIf strRelayOne <> "" And strRelayTwo = "" Then
                Log("*** Calling " & strRemoteCallsign & " via " & strRelayOne & vbCr)
            ElseIf strRelayOne <> "" And strRelayTwo <> "" Then
                Log("*** Calling " & strRemoteCallsign & " via " & strRelayOne & ", " & strRelayTwo & vbCr)
            End If
            '   Add the packet station to the peer station file
            AddStationToP2PFile(strRemoteCallsign, strRelayOne, strRelayTwo)
        End If

        ' Menu state during a call: only Stop is usable, and mnuStop.Enabled now reports a
        ' connection in progress.
        mnuChannelSelection.Enabled = False
        mnuBaud.Enabled = mnuChannelSelection.Enabled
        mnuStart.Enabled = False
        mnuStop.Enabled = True

        ' If no connect notice arrives before this time, tmrPoll disconnects; a connect notice
        ' moves it to 60 minutes ahead.
        dttDisconnect = Now.AddSeconds(intMinutes)

        objUsageStats.CountConnection()
        objUsageStats.CountConnectionP2P()
        objB2Protocol.ResetSession()
        ' The protocol is reset and labelled "Peer-to-peer:" plus the target callsign before the
        ' link exists.
        objB2Protocol.SetCurrentDownloadServer("Peer-to-peer:" & strRemoteCallsign)
        ' Returns before the link is up; the result arrives later as a queTNCEvents notice read by
        ' tmrPoll.
        objTNC.Connect(strRemoteCallsign, strRelayOne, strRelayTwo, strConnectionType)
    End Sub
    ''' <summary>
    ''' A failed TNC disconnect is logged, but Disconnected still runs so the menus and script state
    ''' reset anyway.
    ''' </summary>
    Private Sub mnuStop_Click(sender As Object, e As EventArgs) Handles mnuStop.Click
        blnCalling = False
        Try
            If Not objTNC Is Nothing Then
                objTNC.Disconnect(False)
            End If
        Catch
            Exceptions("[PacketSession.mnuStopClick] " & Err.Description, True)
        End Try
        intAutoConnectCount = intAutoConnectInitCount

        Log("*** Forced disconnect" & vbCr)
        Disconnected(False)
    End Sub
    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
        If Not objTNC Is Nothing Then
            objTNC.Abort()
            objTNC.Abort()
        End If
    End Sub
    ''' <summary>
    ''' Sends protocol bytes to the TNC and echoes them into the log with a three-space indent
    ''' unless a binary transfer is under way.
    ''' </summary>
    Private Sub OnB2DataToSend(ByVal bytData As Byte()) Handles objB2Protocol.B2DataToSend
        If Not objTNC Is Nothing Then objTNC.DataToSend(bytData)
        If blnSuppressEcho Then Exit Sub
        Log("   " & GetString(bytData))
    End Sub
    ''' <summary>
    ''' Text raised by the protocol is fed back into its own receive path as bytes.
    ''' </summary>
    Private Sub B2TextInput(strText As String) Handles objB2Protocol.B2TextInput
        objB2Protocol.B2DataReceived(GetBytes(strText))
    End Sub
    ''' <summary>
    ''' Delays are capped at 1 second, so 5 becomes 1 while 0 stays 0 and fires on the next poll;
    ''' blnBreak and blnHardDisconnect are not used here.
    ''' </summary>
    Private Sub OnB2Disconnect(Optional intDelay As Integer = 1, Optional blnBreak As Boolean = False, Optional blnHardDisconnect As Boolean = False) Handles objB2Protocol.B2Disconnect
        If intDelay > 1 Then intDelay = 1
        dttDisconnect = Now.AddSeconds(intDelay)    ' Give it 1 second to catch up
    End Sub
    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
        dttDisconnect = Now.AddSeconds(1)    ' Give it 1 second to catch up
    End Sub
    Private Sub OnB2Log(strText As String) Handles objB2Protocol.B2Log
        Log(strText)
    End Sub
    Private Sub OnB2SendingBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnSuppressEcho = blnValue
    End Sub
    ''' <summary>
    ''' Returns the flag set by Load and cleared by FormClosed.
    ''' </summary>
    Public Function Active() As Boolean Implements Session.Active
        Return blnActive
    End Function
    ''' <summary>
    ''' Has no effect for this session type.
    ''' </summary>
    Public Sub CenterFrequency(strCenterFrequency As String) Implements Session.CenterFrequency
    End Sub
    ''' <summary>
    ''' Clears the shared script globals and the protocol's download server label, then closes the
    ''' form.
    ''' </summary>
    Public Sub CloseSession() Implements Session.CloseSession
        blnInScript = False
        strRelayOne = ""
        strRelayTwo = ""
        intConnectScriptLines = 0
        intConnectScriptPtr = -1
        lstUserScriptAbortWords = New List(Of String)

        If Not objB2Protocol Is Nothing Then objB2Protocol.SetCurrentDownloadServer("")
        Close()
    End Sub
    ''' <summary>
    ''' Reports the Stop menu's enabled state, which is the form's in-progress flag.
    ''' </summary>
    Public Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
        Return mnuStop.Enabled
    End Function
    ''' <summary>
    ''' Returns Nothing, since the function has no Return statement.
    ''' </summary>
    Public Function Radio() As Radio Implements Session.Radio
    End Function
    ''' <summary>
    ''' Has no effect for this session type; the callsign is taken from the form instead.
    ''' </summary>
    Public Sub RemoteCallsign(strRemoteCallsign As String) Implements Session.RemoteCallsign
    End Sub
    Public Sub ShowSession() Implements Session.ShowSession
        DialogForeground(Me)
    End Sub
    ''' <summary>
    ''' Starts a call by clicking Start only when Start is enabled, and tells the caller whether it
    ''' did.
    ''' </summary>
    Public Function StartAutoSend() As Boolean Implements Session.StartAutoSend
        If mnuStart.Enabled Then
            mnuStart.PerformClick()
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Has no effect for this session type.
    ''' </summary>
    Public Sub StartAutomaticConnection(strCallsign As String, intFrequency As Integer, Optional strMode As String = "", Optional strRelayOne As String = "", Optional strRelayTwo As String = "") Implements Session.StartAutomaticConnection
    End Sub
    ''' <summary>
    ''' Accepts no TNC commands and returns False.
    ''' </summary>
    Public Function TNCCommandToSend(strCommand As String) As Boolean Implements Session.TNCCommandToSend
        Return False
    End Function
    Private Sub PacketSession_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    End Sub
    ''' <summary>
    ''' Shuts down in order: close the TNC driver, kill a modem this form launched, clear script
    ''' globals, store -1 as the modem process id, save the form fields and window, then hand
    ''' control back to the main form. Timer names the current stage so an exception message shows
    ''' where it failed.
    ''' </summary>
    Private Sub PacketSession_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Dim Timer As String = "Starting"
        Try
            Timer = "Closing TNC"
            If Not objTNC Is Nothing Then
                objTNC.Close()
            End If
            If blnLaunchedKISSTNC And Not intTNCProcessId = -1 Then
                StopKISSmodem()
                intTNCProcessId = -1
            End If
            blnInScript = False
            strRelayOne = ""
            strRelayTwo = ""
            intConnectScriptLines = 0
            intConnectScriptPtr = -1
            lstUserScriptAbortWords = New List(Of String)
            blnLaunchedKISSTNC = False
            ' Storing -1 keeps a later LoadKISSmodemProgram from trying to kill a process id that
            ' is no longer this modem.
            objINIFile.WriteInteger("Packet TNC", "KISS Modem Process Id", -1)

            Timer = "Saving session info"
            blnFormClosing = True
            objINIFile.WriteString(CallsignAndQualifier(), "Packet P2P Remote Callsign", txtRemoteCallsign.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Packet P2P Relay One", txtRelayOne.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Packet P2P Relay Two", txtRelayTwo.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Packet P2P Connection Type", cmbConnectionType.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Packet P2P Frequency", txtFrequency.Text.Trim)

            Timer = "Saving Window info"
            ' Only a normal window is saved, so minimized or maximized bounds are not stored.
            If Me.WindowState = FormWindowState.Normal Then SaveSessionWindow(Me, "Packet P2P")

            blnActive = False
            ' When set, the main form's Start Session menu is clicked so another session opens;
            ' otherwise the main form is brought forward.
            If blnSwitchSessionType Then
                Timer = "Setting main controls"
                objMain.mnuStartSession.PerformClick()
            Else
                MainForeground()
            End If
        Catch ex As Exception
            Exceptions("[PacketP2PSession_FormClosed] (" & Timer & ") : " & Err.Description, True)
        End Try
    End Sub
    ''' <summary>
    ''' Disables every menu and stops the autoconnect timer so nothing starts a call during
    ''' shutdown, then runs Cleanup before FormClosed.
    ''' </summary>
    Private Sub PacketSession_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Me.Cursor = Cursors.WaitCursor

        mnuChannelSelection.Enabled = False
        mnuBaud.Enabled = mnuChannelSelection.Enabled
        mnuStart.Enabled = False
        mnuStop.Enabled = False
        tmrAutoConnect.Stop()
        txtPacketSession.Clear()

        Log("*** Closing..." & vbCr)

        Application.DoEvents()
        Cleanup()
    End Sub
    ''' <summary>
    ''' Looks for the saved id in the process list first, because GetProcessById throws when no
    ''' process has that id. It then kills the process and waits up to 151 polls of 100 ms, about 15
    ''' seconds, for it to exit.
    ''' </summary>
    Private Sub StopKISSmodem()
        Try
            Dim blnProcessIsRunning As Boolean
            Dim prList As Process() = Process.GetProcesses()
            For iLoop As Integer = 0 To prList.Length - 1
                If prList(iLoop).Id = intTNCProcessId Then
                    blnProcessIsRunning = True
                    Exit For
                End If
            Next
            If blnProcessIsRunning Then
                Try
                    Dim prModem As Process = Process.GetProcessById(intTNCProcessId)
                    If Not prModem Is Nothing Then
                        prModem.Kill()
                        For iLoop As Integer = 0 To 150
                            Threading.Thread.Sleep(100)
                            If prModem.HasExited Then
                                intTNCProcessId = -1
                                Exit For
                            End If
                        Next
                    End If
                Catch
                    Exceptions("[Packet stop modem] " & Err.Description, True)
                End Try
            End If
        Catch
            Exceptions("[Packet stop modem 2] " & Err.Description, True)
        End Try
    End Sub
    ''' <summary>
    ''' Sets up the form without touching the TNC. It marks the session active, disables the menus
    ''' until initialization succeeds, clears the script globals, loads the window and INI settings
    ''' and the script list, and may launch the soundcard modem. The TNC work waits for the first
    ''' tmrStartup tick after Load returns.
    ''' </summary>
    Private Sub PacketSession_Load(sender As Object, e As EventArgs) Handles Me.Load
        blnActive = True
        blnFormClosing = False

        Log("*** Starting peer-to-peer packet session..." & vbCr)

        mnuChannelSelection.Visible = True
        mnuChannelSelection.Enabled = False
        mnuBaud.Enabled = mnuChannelSelection.Enabled
        mnuStart.Enabled = False
        mnuStop.Enabled = False

        ' Make sure the global packet in-script variables are cleared
        blnInScript = False
        strRelayOne = ""
        strRelayTwo = ""
        intConnectScriptLines = 0
        intConnectScriptPtr = -1

        lstUserScriptAbortWords = New List(Of String)

        SetSessionWindow(Me, "Packet P2P", 680, 400)     ' Go get the window size and position
        SetTextFontAndColors(txtPacketSession, True)

        strKISSmodem = objINIFile.GetString("Packet TNC", "KISS modem", "")
        blnKISSmodemEnable = objINIFile.GetBoolean("Packet TNC", "Kiss modem enable", False)

        txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier(), "Packet P2P Remote Callsign", "")
        txtRelayOne.Text = objINIFile.GetString(CallsignAndQualifier(), "Packet P2P Relay One", "")
        txtRelayTwo.Text = objINIFile.GetString(CallsignAndQualifier(), "Packet P2P Relay Two", "")
        txtFrequency.Text = objINIFile.GetString(CallsignAndQualifier(), "Packet P2P Frequency", "")
        strConnectionType = objINIFile.GetString(CallsignAndQualifier(), "Packet P2P Connection Type", "Direct")
        ' strConnectionType is read back from the combo box so it matches what the control shows.
        cmbConnectionType.Text = strConnectionType
        strConnectionType = cmbConnectionType.Text
        If txtFrequency.Text <> "" Then intLblStatus = 0
        EnableFields()

        ' Packet TNC Options
        strPacketTNCType = objINIFile.GetString("Packet TNC", "Packet TNC", "")
        strPacketTNCModel = objINIFile.GetString("Packet TNC", "Packet TNC Model", "")
        strPacketTNCSerialPort = objINIFile.GetString("Packet TNC", "Packet Serial Port", "")
        intPacketSerialPortBaud = objINIFile.GetInteger("Packet TNC", "Serial Port Baud", 9600)

        intPacketAirDataRate = objINIFile.GetInteger("Packet TNC", "Air Data Rate", 1200)
        intPacketMaxFrames = objINIFile.GetInteger("Packet TNC", "Max Frames", 4)
        intPacketMaxFrameSize = objINIFile.GetInteger("Packet TNC", "Max Frame Size", 128)
        intPacketMaxRetries = objINIFile.GetInteger("Packet TNC", "Max Retries", 5)
        intPacketFrack = objINIFile.GetInteger("Packet TNC", "Frack", 2)
        intPacketPersistance = objINIFile.GetInteger("Packet TNC", "Persistance", 160)
        intPacketSlotTime = objINIFile.GetInteger("Packet TNC", "Slot Time", 30)
        intPacketRespTime = objINIFile.GetInteger("Packet TNC", "Resp Time", 500)
        intPacketTXDelay = objINIFile.GetInteger("Packet TNC", "TX Delay", 400)
        intPacketTXLevel = objINIFile.GetInteger("Packet TNC", "TX Level", 300)
        bPacketIPoll = objINIFile.GetBoolean("Packet TNC", "Send I(P) Frames", False)
        strPacketTCPHost = objINIFile.GetString("Packet TNC", "TCPHost", "127.0.0.1")
        intPacketTCPPort = objINIFile.GetInteger("Packet TNC", "TCPPort", 8100)

        intPacket9600MaxFrames = objINIFile.GetInteger("Packet TNC", "9600 Max Frames", 7)
        intPacket9600MaxFrameSize = objINIFile.GetInteger("Packet TNC", "9600 Max Frame Size", 255)
        intPacket9600MaxRetries = objINIFile.GetInteger("Packet TNC", "9600 Max Retries", 5)
        intPacket9600Frack = objINIFile.GetInteger("Packet TNC", "9600 Frack", 2)
        intPacket9600Persistance = objINIFile.GetInteger("Packet TNC", "9600 Persistance", 224)
        intPacket9600SlotTime = objINIFile.GetInteger("Packet TNC", "9600 Slot Time", 20)
        intPacket9600RespTime = objINIFile.GetInteger("Packet TNC", "9600 Resp Time", 500)
        intPacket9600TXDelay = objINIFile.GetInteger("Packet TNC", "9600 TX Delay", 300)
        intPacket9600TXLevel = objINIFile.GetInteger("Packet TNC", "9600 TX Level", 300)
        bPacket9600IPoll = objINIFile.GetBoolean("Packet TNC", "9600 Send I(P) Frames", False)

        blnDisableXmitAdjust = objINIFile.GetBoolean("Packet TNC", "Disable Xmit Adjust", False)
        strAutoConnectPacket = objINIFile.GetString("Packet TNC", "AutoConnect", "Disabled")
        blnCallIfPendingPacket = objINIFile.GetBoolean("Packet TNC", "Call if pending", False)

        ' Scripts live in a per-callsign folder under the program directory.
        strScriptsDirectory = strExecutionDirectory & CallsignAndQualifier() & "\Scripts_P2P\"
        LoadScriptList()

        ' The modem program is launched only for a KISS TNC type with the modem enabled and a path
        ' set.
        If strPacketTNCType.StartsWith("KISS") And blnKISSmodemEnable And strKISSmodem <> "" Then LoadKISSmodemProgram()

        Text = " Packet Peer-to-Peer Session  (" & strMyCallsign & ")"
        ' A protocol object exists from Load onward; tmrStartup replaces it once the TNC is
        ' configured.
        objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.P2P, True)
        objB2Protocol.B2PeerToPeer = True
        lblStatus.Text = ""
        strAutoConnect = ""

        ' Start things rolling.  Begin by initializing the TNC

        tmrStartup.Enabled = True
    End Sub
    ''' <summary>
    ''' One-time TNC initialization. The Static flag, kept per form instance, stops a second run if
    ''' the timer is enabled again.
    ''' </summary>
    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick
        Static blnStartupDone As Boolean
        tmrStartup.Enabled = False

        If blnStartupDone Then Exit Sub
        blnStartupDone = True

        If strPacketTNCSerialPort = "TCP" Then
            Log("*** Initializing KISS over TCP Host " & strPacketTCPHost & " Port " & intPacketTCPPort & vbCr)
        Else
            Log("*** Initializing " & strPacketTNCType & "; port " & strPacketTNCSerialPort & "; " & intPacketSerialPortBaud.ToString & " baud" & vbCr)
        End If
        txtPacketSession.Refresh()
        Application.DoEvents()      ' Allow the startup message to display before tying up in initializations

        Dim objinitializer As PacketInitializers = New PacketInitializers

        If Not objinitializer Is Nothing Then
            ' On success the call menus are enabled. On failure Start and baud stay disabled and
            ' the driver is never opened, while channel selection stays enabled.
            If objinitializer.Initialize() Then
                blnNoTNC = False
                mnuChannelSelection.Enabled = True
                mnuBaud.Enabled = mnuChannelSelection.Enabled
                mnuStart.Enabled = True
                Log("*** Initialization complete" & vbCr)
            Else
                Exceptions("[PacketSession.PacketSession_Activated] Initialization of " & strPacketTNCType & " failed - ", False)
                blnNoTNC = True
                mnuChannelSelection.Enabled = True
                mnuBaud.Enabled = False
                mnuStart.Enabled = False
                If objinitializer.strErrorDescription.Length > 0 Then
                    Log("*** Initialization failed - " & objinitializer.strErrorDescription & vbCr)
                Else
                    Log("*** Initialization failed - check packet settings and recycle TNC power" & vbCr)
                End If
                txtPacketSession.Refresh()
                Application.DoEvents()
                Exit Sub
            End If
            ' The caption shows the rate loaded from the INI file, and the initializer's status
            ' text moves to the label and is then cleared.
            mnuBaud.Text = intPacketAirDataRate.ToString & " Baud"
            lblStatus.Text = strPacketSessionStatus
            strPacketSessionStatus = ""
            ' Polling starts here, before the driver is opened, so queued notices are shown from
            ' now on.
            tmrPoll.Start()

            ' See if we're in "Setup" mode.  If so, open setup dialog
            If strPacketTNCType IsNot Nothing AndAlso (strPacketTNCType.Trim = "" Or strPacketTNCSerialPort.Trim = "") Then
                Dim objSetup As New PacketSetup("P2P")
                If objSetup.ShowDialog = DialogResult.OK Then
                    RestartSession(True)
                    Exit Sub
                Else
                    If strPacketTNCType = "" Or strPacketTNCSerialPort = "" Then
                        Close()
                        Exit Sub
                    End If
                End If
            Else
                ' A fresh protocol object and a fresh driver are made for each startup, and any
                ' earlier driver is closed with its errors ignored.
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.P2P, True)
                objB2Protocol.B2PeerToPeer = True
                If Not objTNC Is Nothing Then
                    Try
                        objTNC.Close()
                    Catch
                    End Try
                    objTNC = Nothing
                End If
                ' The driver is picked by type prefix with StartsWith, which ignores Option
                ' Compare Text and so is case-sensitive. PTC-II and PTC-7 use the SCS driver only
                ' in host mode, and every other type, KISS over TCP included, falls through to
                ' KISS.
                If strPacketTNCType.StartsWith("Kantronics") Then
                    objTNC = New PacketKantronics
                    enmInterface = InterfaceType.KantronicsHost
                ElseIf strPacketTNCType.StartsWith("AEA/Timewave") Then
                    objTNC = New PacketTimewave
                    enmInterface = InterfaceType.TimewaveHost
                ElseIf strPacketTNCType.StartsWith("SCS Tracker") Then
                    objTNC = New PacketSCSTracker
                    enmInterface = InterfaceType.SCSTrackerHost
                ElseIf (strPacketTNCType.StartsWith("PTC-II") Or strPacketTNCType.StartsWith("PTC-7")) And blnPtcHostMode Then
                    objTNC = New PacketSCSTracker
                    enmInterface = InterfaceType.SCSPTCHost
                Else
                    objTNC = New PacketKISS
                    enmInterface = InterfaceType.Kiss
                End If
                If strPacketTNCSerialPort = "TCP" Then
                    Log("*** Opening KISS over TCP Host " & strPacketTCPHost & " Port " & intPacketTCPPort & vbCr)
                Else
                    Log("*** Opening serial port " & strPacketTNCSerialPort & "; " & intPacketSerialPortBaud.ToString & " baud; " & strPacketTNCType & vbCr)
                End If

                txtPacketSession.Refresh()
                Application.DoEvents()
                ' OrElse keeps Open from being called on Nothing; if the open fails, a notice is
                ' queued for tmrPoll and autoconnect never starts.
                If objTNC Is Nothing OrElse objTNC.Open(strPacketTNCSerialPort, intPacketSerialPortBaud) = False Then
                    queTNCEvents.Enqueue("*** The packet TNC failed to open - see the Exceptions log" & vbCr)
                    Exceptions("[PacketSession.mnuStart_Click E] " & objTNC.ErrorDescription, False)
                    Log("*** Unable to open " & strPacketTNCSerialPort & vbCr)
                    Exit Sub
                End If
                '   Log the shortened call sign if we are using one
                '   Even though if we are using one, the TNC won't :-)
                If strMyShortenedCallsign <> "" Then
                    Log("*** Using shortened call sign " & strMyShortenedCallsign & vbCr)
                End If
                Log("*** Ready" & vbCr)

                Me.BringToFront()
                ' Autoconnect ticking begins only after the driver has opened.
                tmrAutoConnect.Start()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills the script combo with the .txt file names minus folder and extension, then selects the
    ''' last used script, or the first one if it is not found.
    ''' </summary>
    Private Sub LoadScriptList()

        If Not Directory.Exists(strScriptsDirectory) Then
            Directory.CreateDirectory(strScriptsDirectory)
        End If

        Dim strFiles() As String = IO.Directory.GetFiles(strScriptsDirectory)
        Dim strLastScriptSelected As String = objINIFile.GetString(CallsignAndQualifier(), "Last P2P Connection Script", "")
        Dim intLineLength As Integer = 0
        Dim intItems As Integer = 0

        cmbConnectScript.Items.Clear()

        For Each strFile As String In strFiles
            Dim intStart As Integer = strScriptsDirectory.Length
            ' IndexOf is case-sensitive here, so a file ending ".TXT" is not listed. For
            ' "...\Scripts_P2P\Node.txt" the substring runs from the folder length to ".txt" and
            ' gives "Node".
            Dim intLen As Integer = strFile.IndexOf(".txt")
            If intLen > 0 Then
                Dim strFilename As String = strFile.Substring(intStart, intLen - intStart)
                cmbConnectScript.Items.Add(strFilename)
                ' intLineLength ends as the index of the remembered script, or stays 0.
                If strFilename = strLastScriptSelected Then intLineLength = intItems
                intItems += 1
            End If
        Next
        If intItems > 0 Then cmbConnectScript.Text = cmbConnectScript.Items(intLineLength).ToString
    End Sub
    ''' <summary>
    ''' Kills a modem left running from an earlier session, then starts the configured program
    ''' minimized in its own folder and saves the new process id to the INI file.
    ''' </summary>
    Public Sub LoadKISSmodemProgram()

        '   Launch the KISS modem if it is enabled

        intTNCProcessId = objINIFile.GetInteger("Packet TNC", "KISS Modem Process Id", -1)
        If intTNCProcessId <> -1 Then
            Try
                Dim objOldModem As Process = Process.GetProcessById(intTNCProcessId)
                ' The old id is killed only if the process name matches the configured executable,
                ' with quotes trimmed, so a reused id held by another program is left alone. For
                ' example, "C:\m\modem.exe" in quotes gives "modem".
                If objOldModem.ProcessName = Path.GetFileNameWithoutExtension(strKISSmodem.Trim().Trim(""""c)) Then
                    objOldModem.Kill()
                    Threading.Thread.Sleep(500)
                End If
            Catch
            End Try
            intTNCProcessId = -1
            objINIFile.WriteInteger("Packet TNC", "KISS Modem Process Id", intTNCProcessId)
            objINIFile.Flush()

        End If

        Try
            intTNCProcessId = -1
            Dim dir As String = Path.GetDirectoryName(strKISSmodem)
            Log("*** Launching " & strKISSmodem & vbCr)
            Dim psi As New ProcessStartInfo(strKISSmodem)
            If dir <> "" Then psi.WorkingDirectory = dir
            psi.WindowStyle = ProcessWindowStyle.Minimized
            Dim p As Process = Process.Start(psi)
            If Not p Is Nothing Then intTNCProcessId = p.Id
        Catch ex As Exception
            Log("Exception launching " & strKISSmodem & "  " & Err.Description)
            Exceptions("Exception launching " & strKISSmodem & "  " & Err.Description, True)
        End Try

        ' No process id means the launch failed: the failure is logged, the user is told, and
        ' blnLaunchedKISSTNC stays False so closing will not try to stop it.
        If intTNCProcessId <= 0 Then
            EventsLog("*** Failure to start " & strKISSmodem & vbCr, True)
            MsgBox("Failure to start " & strKISSmodem, MsgBoxStyle.Critical, "Virtual TNC Failure")
            Exit Sub
        End If
        blnLaunchedKISSTNC = True

        objINIFile.WriteInteger("Packet TNC", "KISS Modem Process Id", intTNCProcessId)
        objINIFile.Flush()
        EventsLog("*** Successfully launched soundcard modem", True)
        Log("*** Soundcard modem is running." & vbCr)
        ' Gives the modem a second to start before the TNC port is opened.
        Threading.Thread.Sleep(1000)
    End Sub
    ''' <summary>
    ''' Each tick first picks up changes to the autoconnect setting. While Start is enabled it
    ''' counts down and calls when the count reaches 0 or a message is pending. The script abort and
    ''' timeout checks run on every tick, during sessions too.
    ''' </summary>
    Private Sub tmrAutoConnect_Tick(sender As Object, e As EventArgs) Handles tmrAutoConnect.Tick
        If Me Is Nothing OrElse Not blnActive OrElse blnFormClosing Then Exit Sub

        Dim strText As String = ""

        If strAutoConnectPacket <> strAutoConnect Then
            strAutoConnect = strAutoConnectPacket
            intAutoConnectInitCount = ParseInterval(strAutoConnect)
            strText = "Time to next Autoconnect = " & FormatAutoConnectTime(intAutoConnectInitCount)
            tsAutoconnect.Text = strText
            intAutoConnectCount = intAutoConnectInitCount
        End If

        '   If we are not configured yet or we are running a session, then do not do autoconnect
        '   Otherwise, check if autoconnect is active and process it if active

        If (Not mnuStart.Enabled) Then GoTo nocheck

        ' With init count 3, ticks take the count to 2, 1 and 0, and the call is made on the third
        ' tick.
        If intAutoConnectInitCount > 0 Or blnCallIfPendingPacket Then
            If intAutoConnectInitCount > 0 And intAutoConnectCount > 0 Then
                intAutoConnectCount -= 1
                tsAutoconnect.Text = "Time to next Autoconnect = " & FormatAutoConnectTime(intAutoConnectCount, True)
            End If

            Dim blnCallnow As Boolean = False
            ' The pending-message flag is cleared whether or not a call results, so each flag is
            ' checked once.
            If blnCallIfPendingPacket And blnOutgoingMessagePending Then
                If CheckPendingMessageCall() Then
                    blnCallnow = True
                    If intAutoConnectInitCount > 0 Then
                        intAutoConnectCount = intAutoConnectInitCount
                    End If
                End If
                blnOutgoingMessagePending = False
            End If

            If (intAutoConnectInitCount > 0 And intAutoConnectCount = 0) Or blnCallnow Then
                tsAutoconnect.Text = "Time to next Autoconnect = 0:00"
                ' -1 halts the countdown until Disconnected or a failed start resets it.
                intAutoConnectCount = -1
                EventsLog("", True)
                ' DoStart pumps messages with Application.DoEvents, so stopping the timer keeps
                ' another tick from running inside it.
                tmrAutoConnect.Stop()
                DoStart()
                tmrAutoConnect.Start()
                Exit Sub
            End If
        Else
            ' With interval autoconnect off and no call-if-pending, the count is held at its init
            ' value.
            If intAutoConnectCount <> intAutoConnectInitCount Then
                intAutoConnectCount = intAutoConnectInitCount
                tsAutoconnect.Text = "Time to next Autoconnect = " & FormatAutoConnectTime(intAutoConnectCount)
            End If
        End If

nocheck:
        '   Check for the current script to be aborted
        If blnInScript And blnAbortScript Then
            Log("*** Aborting connection script." & vbCr)
            Disconnected(True)      ' Terminate the script
        End If
        ' Step timeout measured from dttLastScript, which DoStart sets when the script begins.
        If blnInScript AndAlso dttLastScript.AddSeconds(intConnectScriptTimelimit) < Now Then
            Log("*** Timeout on connection step while executing connection script." & vbCr)
            Disconnected(True)      ' Terminate the script
        End If
        If blnInScript AndAlso dttStartScript.AddSeconds(intConnectScriptTotalTime) < Now Then
            Log("*** Timeout on total elapsed time while executing connection script." & vbCr)
            Disconnected(True)      ' Terminate the script
        End If
    End Sub
    ''' <summary>
    ''' Uses the callsign box text, so it is False when the box is empty.
    ''' </summary>
    Private Function CheckPendingMessageCall() As Boolean
        ' Returns True if there is a pending message to the current remote callsign, otherwise false

        Dim strRequestedCallsign = txtRemoteCallsign.Text.Trim
        If strRequestedCallsign = "" Then Return False

        If objExpressDatabase.GetPendingOutboundMessages(SessionType.P2P, strRequestedCallsign, "").Count > 0 Then
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Stops itself while it works and restarts at the end, so a slow pass does not overlap the
    ''' next tick.
    ''' </summary>
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick
        If Me Is Nothing OrElse Not blnActive OrElse blnFormClosing Then Exit Sub

        Dim bytData As Byte()
        tmrPoll.Stop()
        While queTNCEvents.Count > 0
            Dim strStatus As String
            strStatus = queTNCEvents.Dequeue.ToString
            ' A connect notice shaped "*** CONNECTED to REMOTE (...)" splits on spaces so that
            ' element 3 is REMOTE, the peer passed to the protocol.
            If strStatus.ToUpper.StartsWith("*** CONNECTED") Then
                InitProgressBar()
                ' Once connected, the session closes after 60 minutes unless a protocol event
                ' brings the deadline closer.
                dttDisconnect = Now().AddMinutes(60)    ' Default one hour inactivity disconnect
                ' For an incoming connect the log is cleared to show only the notice; an outgoing
                ' call logs it after the call lines.
                If blnCalling = False Then
                    txtPacketSession.Clear()
                    txtPacketSession.Text = strStatus & vbCrLf
                End If
                mnuChannelSelection.Enabled = False
                mnuBaud.Enabled = mnuChannelSelection.Enabled
                mnuStart.Enabled = False
                mnuStop.Enabled = True
                Dim strCalls() As String = strStatus.Split(" "c)
                ' *** CONNECTED to xxxxxxxx  (xxxxxx)
                objB2Protocol.B2OnConnected(strCalls(3).ToUpper.Trim, Not blnCalling)
                If blnCalling Then Log(strStatus & vbCr)
            ElseIf strStatus.ToUpper.StartsWith("*** DISCONNECTED") Then
                Log(strStatus)
                dttDisconnect = Now().AddYears(1)
                Disconnected(False)
            End If
        End While
        ' The whole status queue is drained each tick, so only the last status stays shown.
        While queTNCStatus.Count > 0
            lblStatus.Text = queTNCStatus.Dequeue.ToString
        End While
        '   See if we need to disconnect
        If dttDisconnect < Now() Then
            blnRefreshRequest = True
            dttDisconnect = Now.AddYears(1)
            If Not objTNC Is Nothing Then
                objTNC.Disconnect(False)
                Log("*** Disconnecting" & vbCr)
                Disconnected(False)
            End If
            intAutoConnectCount = intAutoConnectInitCount
        End If
        ' Received bytes, if any, go to the protocol; bytData stays Nothing when there is no
        ' driver.
        If Not objTNC Is Nothing Then bytData = objTNC.DataReceived()
        If Not bytData Is Nothing Then
            objB2Protocol.B2DataReceived(bytData)
        End If
        tmrPoll.Start()
    End Sub
    ''' <summary>
    ''' Returns the form to idle: menus follow blnNoTNC, relays and script state are cleared, and
    ''' the protocol is told the link ended. With blnSendDisconnect it also sends "BYE" and blocks
    ''' for a second.
    ''' </summary>
    Private Sub Disconnected(blnSendDisconnect As Boolean)
        blnCalling = False
        mnuChannelSelection.Enabled = True
        mnuBaud.Enabled = Not blnNoTNC
        mnuStart.Enabled = Not blnNoTNC
        mnuStop.Enabled = False

        strRelayOne = ""
        strRelayTwo = ""
        lstUserScriptAbortWords = New List(Of String)
        pbTransfer.Value = 0

        If blnInScript Then
            Log("*** Terminating connection script." & vbCr)
            blnInScript = False
            If Not objB2Protocol Is Nothing Then objB2Protocol.SetCurrentDownloadServer("")
            blnAbortScript = False
            intConnectScriptLines = 0
            intConnectScriptPtr = -1
        End If

        If Not objTNC Is Nothing Then
            If blnSendDisconnect Then
                Log("*** Sending BYE to drop the connection." & vbCr)
                objTNC.DataToSend(GetBytes("BYE" & vbCr))
                Threading.Thread.Sleep(1000) ' Wait for disconnect to process   
            End If
        End If
        objB2Protocol.B2OnDisconnected()
        ' With no TNC the countdown is left alone, so autoconnect does not rearm.
        If Not blnNoTNC Then intAutoConnectCount = intAutoConnectInitCount
        Log("*** Ready" & vbCr)
    End Sub
    Private Sub txtRemoteCallsign_Leave(sender As Object, e As EventArgs) Handles txtRemoteCallsign.Leave
        ' Removes a "-0" suffix, so "CALL-0" becomes "CALL".
        txtRemoteCallsign.Text = txtRemoteCallsign.Text.Trim.Replace("-0", "")
    End Sub
    Private Sub cmbConnectionType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbConnectionType.SelectedIndexChanged
        strConnectionType = cmbConnectionType.Text
        EnableFields()
    End Sub
    ''' <summary>
    ''' Any connection type other than Script or Digipeater, including empty, gets the Direct
    ''' layout, and the compares ignore case.
    ''' </summary>
    Private Sub EnableFields()
        ' Enable and disable various form options depending upon the connection type (direct, digipeater, script)
        ' Remote station callsign is enabled for direct and digipeater, but not for script
        ' Digipeater relay boxes only offered for digipeater connections
        ' Connect script arrows only offered for Script connections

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
            ' Direct connection type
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
    ''' Edits the selected script and saves it under the name returned by the editor. If the name
    ''' changed, the old file is then deleted, with delete errors ignored.
    ''' </summary>
    Private Sub btnEditScript_Click(sender As Object, e As EventArgs) Handles btnEditScript.Click
        Dim strFileName As String = cmbConnectScript.Text.Trim
        If strFileName = "" Then Exit Sub

        Dim strPath As String = strScriptsDirectory & strFileName & ".txt"
        Dim strScript As String
        Try
            strScript = System.IO.File.ReadAllText(strPath)
        Catch
            MessageBox.Show("Unable to open script: " & strPath & vbCr)
            Exit Sub
        End Try
        Dim strOldPath As String = strPath

        Dim objScriptEditor As New EditConnectScript
        objScriptEditor.txtScript.Text = strScript
        objScriptEditor.strScriptName = strFileName
        objScriptEditor.ShowDialog()
        If objScriptEditor.blnSave = False Then Exit Sub

        '   Save the updated text

        strScript = objScriptEditor.txtScript.Text.Trim
        strPath = strScriptsDirectory & objScriptEditor.strScriptName.Trim & ".txt"

        Try
            System.IO.File.WriteAllText(strPath, strScript)
            Try
                ' Under Option Compare Text this compare ignores case, so a rename that only
                ' changes letter case does not delete the file just written.
                If Not strPath = strOldPath Then System.IO.File.Delete(strOldPath)
            Catch
            End Try
            objINIFile.WriteString(CallsignAndQualifier, "Last P2P Connection Script", objScriptEditor.strScriptName.Trim)
        Catch ex As Exception
            MessageBox.Show("Error writing script to " & strPath)
        End Try

        '   Reload the combo box

        LoadScriptList()
    End Sub
    ''' <summary>
    ''' Writes a new script file from the editor and makes it the remembered selection; cancel
    ''' leaves everything unchanged.
    ''' </summary>
    Private Sub btnAddScript_Click(sender As Object, e As EventArgs) Handles btnAddScript.Click
        Dim objScriptEditor As New EditConnectScript
        objScriptEditor.txtScript.Text = ""
        objScriptEditor.strScriptName = ""
        objScriptEditor.ShowDialog()
        If objScriptEditor.blnSave = False Then Exit Sub
        Dim strScript As String = objScriptEditor.txtScript.Text.Trim
        Dim strPath As String = strScriptsDirectory & objScriptEditor.strScriptName.Trim & ".txt"
        If Not Directory.Exists(strScriptsDirectory) Then
            Directory.CreateDirectory(strScriptsDirectory)
        End If

        '   Save the updated text

        Try
            System.IO.File.WriteAllText(strPath, strScript)
            objINIFile.WriteString(CallsignAndQualifier, "Last P2P Connection Script", objScriptEditor.strScriptName.Trim)
        Catch ex As Exception
            MessageBox.Show("Error writing script to " & strPath)
        End Try

        '   Reload the combo box

        LoadScriptList()
    End Sub
    ''' <summary>
    ''' Deletes the selected script after confirmation, ignoring delete errors, and clears the
    ''' remembered selection so the list starts on the first script.
    ''' </summary>
    Private Sub btnRemoveScript_Click(sender As Object, e As EventArgs) Handles btnRemoveScript.Click
        Dim strFileName As String = cmbConnectScript.Text.Trim
        If strFileName = "" Then Exit Sub

        '   Confirm the operation
        If MessageBox.Show("Remove script " & strFileName, "Confirm removal", MessageBoxButtons.OKCancel) <> DialogResult.OK Then Exit Sub


        '   Delete the file

        Dim strPath As String = strScriptsDirectory & strFileName & ".txt"
        Try
            System.IO.File.Delete(strPath)
        Catch
        End Try

        objINIFile.WriteString(CallsignAndQualifier, "Last P2P Connection Script", "")
        LoadScriptList()
    End Sub
    Private Sub cmbConnectScript_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbConnectScript.SelectedIndexChanged
        objINIFile.WriteString(CallsignAndQualifier, "Last P2P Connection Script", cmbConnectScript.Text)
    End Sub
    ' Event processing for packet bbs key commands, General
    Private Sub PacketP2PSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub
    Private Sub txtPacketSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtPacketSession.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub
    ''' <summary>
    ''' Single-key shortcuts: C selects a channel, O stops, S starts, X closes. The first three do
    ''' nothing while their menu is disabled, and the handlers are called with Nothing since they do
    ''' not use their arguments.
    ''' </summary>
    Private Sub CheckShortcut(chrIn As Char)
        Select Case Char.ToUpper(chrIn)
            Case "C"c
                If Not mnuChannelSelection.Enabled Then Exit Sub
                mnuChannelSelection_Click(Nothing, Nothing)
            Case "O"c
                If Not mnuStop.Enabled Then Exit Sub
                mnuStop_Click(Nothing, Nothing)
            Case "S"c
                If Not mnuStart.Enabled Then Exit Sub
                mnuStart_Click(Nothing, Nothing)
            Case "X"c
                Me.Close()
            Case Else
                Exit Sub
        End Select
    End Sub
    ''' <summary>
    ''' Adds a call-when-messages note to the interval text when call-if-pending is on.
    ''' </summary>
    Private Function FormatAutoConnectTime(intInterval As Integer, Optional blnFormatZero As Boolean = False) As String
        Dim strTemp As String
        strTemp = FormatInterval(intInterval, blnFormatZero)
        If blnCallIfPendingPacket Then strTemp = strTemp & ", Call when messages to send"
        Return strTemp
    End Function

    ''' <summary>
    ''' Steps the frequency highlight once per tick from intLblStatus = 0: bold at step 1, white on
    ''' dark blue at step 3, then back to normal at step 30 and idle at -1.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If Me Is Nothing OrElse Not blnActive OrElse blnFormClosing Then Exit Sub
        Timer1.Stop()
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
    ''' Set with the driver in tmrStartup; Cleanup checks it for Kiss. Members count from Kiss = 0
    ''' up to SCSPTCHost = 4.
    ''' </summary>
    Public Enum InterfaceType
        Kiss = 0
        SCSTrackerHost
        KantronicsHost
        TimewaveHost
        SCSPTCHost
    End Enum
End Class

Option Compare Text

Imports nsoftware.IPWorks

Public Class TelnetIridiumGoSession
    Implements Session

    ''' <summary>
    ''' Login stages of the telnet link to the CMS, as advanced by the poll timer and the TCP event
    ''' handlers.
    ''' </summary>
    Private Enum ELinkStates
        Undefined = 0
        Initialized = 1
        Connecting = 2
        Callsign = 3
        Password = 4
        Accepted = 5
        Commands = 6
        Disconnecting = 7
        Disconnected = 8
        IncomingCallsign = 9
    End Enum

    ''' <summary>
    ''' Progress of this session's own request to bring the device's Internet link up;
    ''' IridiumConnect waits until this becomes Failed or the status becomes Connected.
    ''' </summary>
    Private Enum IridiumConnectingStates
        Idle
        TryingToConnect
        ConnectCommandSent
        InProgress
        Connected
        Failed
    End Enum

    ''' <summary>
    ''' Internet link states as the device reports them; MonitorStatusThread casts the reported
    ''' number to this enum by position, so "4" becomes Connected and the member order must match
    ''' the device's numbering.
    ''' </summary>
    Private Enum IridiumConnectionStates
        Disconnected
        Dialing
        Negotiating
        Authenticated
        Connected
        Terminating
        Terminated
    End Enum

    ''' <summary>
    ''' Current telnet login stage; the poll timer uses it both to pick the handling for each
    ''' received chunk and to decide whether the connection timeout counts.
    ''' </summary>
    Dim enmState As ELinkStates = ELinkStates.Undefined
    Dim enmIridiumConnecting As IridiumConnectingStates = IridiumConnectingStates.Idle
    Dim enmMsgTransferState As MsgTransferState = MsgTransferState.Idle
    ''' <summary>
    ''' Last Internet link status read by the monitor thread; IridiumConnect's wait loop and the
    ''' poll timer read it from the UI thread.
    ''' </summary>
    Dim enmConnectionStatus As IridiumConnectionStates = IridiumConnectionStates.Disconnected

    Dim blnActive As Boolean
    Dim blnFormClosing As Boolean = False
    Dim blnConnected As Boolean
    Dim blnSuppressEcho As Boolean
    Dim blnListening As Boolean = False
    Dim blnBinaryTransfer As Boolean
    ''' <summary>
    ''' Set by the monitor thread only when the device link is Disconnected and the signal is at
    ''' least intMinSignalStrength; it gates the Start menu and pending automatic reconnects.
    ''' </summary>
    Dim blnIridiumCanStart As Boolean = False
    ''' <summary>
    ''' True while the last status query succeeded; IridiumDisconnect skips the device call when
    ''' this is False.
    ''' </summary>
    Dim blnCanAccessIridium As Boolean = False
    Dim blnGPSPoweredOn As Boolean = False
    Dim blnDetailedLogging As Boolean = False
    Dim blnAutoReconnect As Boolean = True
    ''' <summary>
    ''' True from the moment a start begins until a stop or disconnect; it keeps Start disabled and
    ''' Stop enabled in the meantime.
    ''' </summary>
    Dim blnIridiumConnectionActive As Boolean = False
    ''' <summary>
    ''' Set by ConsiderReconnecting and acted on by the poll timer once the device can start again.
    ''' </summary>
    Dim blnTryReconnecting As Boolean = False
    Dim blnReportedCredentials As Boolean = False
    Dim blnLogSatSignalStrength As Boolean = False

    Dim intCheckSum As Integer
    Dim intInboundMessageCount As Integer
    Dim intInboundProposalIndex As Integer
    Dim intProposed As Integer
    ''' <summary>
    ''' Autoconnect countdown in units of ten poll ticks; -1 means nothing is pending, and 0 with a
    ''' positive initial count triggers a connection.
    ''' </summary>
    Dim intAutoConnectCount As Integer = -1
    Dim intAutoConnectInitCount As Integer = -1
    Dim intConnectTries As Integer = 0
    ''' <summary>
    ''' Poll ticks counted in a login stage that can time out; compared against
    ''' intIridiumConnectTimeout times 10.
    ''' </summary>
    Dim intTimeout As Integer = 0
    Dim intRemotePort As Integer = 8773
    Dim intMsgTransmitBytesStart As Integer
    Dim intMsgTransmitBytes As Integer
    Dim intMsgReceiveBytesStart As Integer
    Dim intMsgReceiveBytes As Integer
    Dim intStatusInterval As Integer = 2000
    ''' <summary>
    ''' Seconds IridiumConnect waits for the device link to come up; LoadParameters raises any
    ''' configured value below 120 to 120.
    ''' </summary>
    Dim intIridiumConnectTimeout As Integer = 200
    Dim intIridiumIOTimeout As Integer = 200
    Dim intMaxReconnectionTries As Integer = 5
    Dim intReconnectionTryCount As Integer = 0
    ''' <summary>
    ''' Minimum reported signal (on the device's 0 to 5 scale) that must be present before a start
    ''' is allowed.
    ''' </summary>
    Dim intMinSignalStrength As Integer = 2
    Dim intSatelliteSignal As Integer = 0
    ''' <summary>
    ''' Signal value last written to the log; -1 makes sure the first reading counts as a change.
    ''' </summary>
    Dim intPreviousSignalStrength As Integer = -1

    Dim strRemoteHostCity As String
    Dim strRemoteHost As String
    Dim strRemoteHostName As String
    Dim strAutoConnect As String = ""
    ''' <summary>
    ''' A leading "*" marks an error line; the poll timer strips the "*" and shows the text in dark
    ''' red.
    ''' </summary>
    Dim strStatusLine As String = "Initializing"
    Dim strIridiumUserName As String = "guest"
    Dim strIridiumUserPassword As String = "guest"
    Dim strIridiumPhoneNumber As String = "0088160000330"
    ''' <summary>
    ''' Handed from the monitor thread to the UI: the monitor thread sets it, and the next poll tick
    ''' logs it and clears it.
    ''' </summary>
    Dim strMessageToPost As String = ""

    ''' <summary>
    ''' Starts as Date.MinValue, so the first change in signal strength is always more than 10
    ''' seconds after it and gets logged at once.
    ''' </summary>
    Dim dttLastSignalLog As Date = Nothing

    WithEvents objB2Protocol As B2Protocol

    ''' <summary>
    ''' Taken around every SDK call so that status polls from the monitor thread never overlap
    ''' connect, disconnect or GPS commands sent from the UI thread.
    ''' </summary>
    Dim objDeviceLock As New Object
    ''' <summary>
    ''' Guards strStatusLine while the poll timer copies it into the status label.
    ''' </summary>
    Dim objStatusLock As New Object
    ''' <summary>
    ''' Synchronized because OnDataIn enqueues on the socket component's event thread while
    ''' tmrPoll_Tick dequeues on the UI thread; initial capacity 32000, growth factor 2.
    ''' </summary>
    Dim queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2))
    Dim thrMonitorStatus As System.Threading.Thread = Nothing
    ''' <summary>
    ''' Nothing until the device link first reaches Authenticated or Connected; it is the start
    ''' point for the connected-time display and the total-time message.
    ''' </summary>
    Dim dttConnectTime As Date = Nothing

    '' <summary>
    '' Raised when information on a file transfer in progress is updated
    '' </summary>
    Public Event UpdateProgress()

    '' <summary>
    '' Responds to a form-load event
    '' </summary>
    Private Sub TelnetIridiumGoSession_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Without the main window and the INI file, no initialization is done and the session
        ' stays inactive, so the poll timer does nothing.
        If Globals.objMain Is Nothing Or Globals.objINIFile Is Nothing Then
            Return
        End If

        ' This is a shared Control property, so it turns off the cross-thread check for every
        ' control in the process, not just for this form.
        Control.CheckForIllegalCrossThreadCalls = False

        blnActive = True
        blnFormClosing = False
        Text = " Telnet Tortatra Session - STANDBY - Searching for a CMS site..."
        Globals.objMain.barStatus.Refresh()
        enmConnectionStatus = IridiumConnectionStates.Disconnected
        ShowConnectionStatus()
        ' Parameters must be loaded before the monitor thread starts in Activated, because it uses
        ' the credentials and thresholds read here.
        LoadParameters()
        Globals.SetSatPhoneMode(True)
        Globals.SetSessionWindow(Me, "Telnet Iridium", 600, 400)
        Globals.SetTextFontAndColors(txtTelnetSession, True)

        enmState = ELinkStates.Undefined
    End Sub

    Private Sub LoadParameters()
        '' Load the telnet connection parameters

        Globals.strAutoConnectTelnet = Globals.objINIFile.GetString("Iridium GO", "AutoConnect", "Disabled")

        ' These values go into every SDK call through GetUserCredentials and into the dial option
        ' sent by IridiumConnect.
        strIridiumUserName = Globals.objINIFile.GetString("Iridium GO", "User Name", "guest")
        strIridiumUserPassword = Globals.objINIFile.GetString("Iridium GO", "User Password", "guest")
        strIridiumPhoneNumber = Globals.objINIFile.GetString("Iridium GO", "Phone Number", "0088160000330")

        ' The current field value is the default. A stored value such as 60 is raised to 120 and
        ' written back, so the INI file shows the value actually in use.
        intIridiumConnectTimeout = Globals.objINIFile.GetInteger("Iridium GO", "Connect Timeout", intIridiumConnectTimeout)
        If intIridiumConnectTimeout < 120 Then
            intIridiumConnectTimeout = 120
            Globals.objINIFile.WriteInteger("Iridium GO", "Connect Timeout", intIridiumConnectTimeout)
        End If

        blnDetailedLogging = Globals.objINIFile.GetBoolean("Iridium GO", "Detailed Logging", False)
        blnLogSatSignalStrength = Globals.objINIFile.GetBoolean("Iridium GO", "Log signal strength", False)
        blnAutoReconnect = Globals.objINIFile.GetBoolean("Iridium GO", "Auto Reconnect", True)
        ' Read as a string and converted, so a non-numeric entry throws here rather than falling
        ' back to 5.
        intMaxReconnectionTries = Convert.ToInt32(Globals.objINIFile.GetString("Iridium GO", "Max Reconnection Tries", "5"))
        intMinSignalStrength = Globals.objINIFile.GetInteger("Iridium GO", "Min Signal Strength", 2)
        ' Only 8773 selects the encrypted CMS port in Connect; any other value, this default of
        ' 8772 included, connects on plain 8772.
        intRemotePort = Globals.objINIFile.GetInteger("Iridium GO", "Port number", 8772)
    End Sub

    '' <summary> 
    '' Handle window activation events - start the status monitor and the B2 protocol
    '' </summary>
    Private Sub TelnetIridiumGoSession_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Static, so the thread, the protocol object and the poll timer are created only on the
        ' first activation and later activations just pump messages.
        Static blnInitialized As Boolean

        Application.DoEvents()

        If Not blnInitialized Then
            blnInitialized = True

            Text = " Iridium GO Telnet Tortatra Session"

            ' ------ Start monitor thread
            thrMonitorStatus = New System.Threading.Thread(AddressOf MonitorStatusThread)
            ' The monitor thread starts before the poll timer, so status fields begin filling in
            ' before the first tick reads them.
            thrMonitorStatus.Priority = Threading.ThreadPriority.BelowNormal
            thrMonitorStatus.Start()

            ' Created before tmrPoll starts, because every tick calls
            ' objB2Protocol.EnableConnectionTimeout.
            objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.CMS, True)
            tmrPoll.Start()
        End If
    End Sub

    ''' <summary>
    ''' Redraws the connection status text from enmConnectionStatus; called from the poll timer
    ''' every tenth tick, so the elapsed-time display is refreshed at that rate.
    ''' </summary>
    Private Sub ShowConnectionStatus()
        Dim strStatus As String = "Disconnected"
        Dim colColor As System.Drawing.Color = Color.Black

        Select Case enmConnectionStatus
            Case IridiumConnectionStates.Disconnected
                strStatus = "Disconnected"
            Case IridiumConnectionStates.Dialing
                strStatus = "Dialing"
                colColor = Color.DarkBlue
            Case IridiumConnectionStates.Negotiating
                strStatus = "Negotiating"
                colColor = Color.DarkBlue
            Case IridiumConnectionStates.Authenticated
                strStatus = "Authenticated"
                colColor = Color.DarkBlue
                ' The start time is taken at Authenticated or Connected, whichever the status
                ' reaches first, so the elapsed time includes authentication.
                If dttConnectTime = Nothing Then dttConnectTime = Date.UtcNow
            Case IridiumConnectionStates.Connected
                strStatus = "Connected"
                If dttConnectTime = Nothing Then
                    dttConnectTime = Date.UtcNow
                Else
                    ' Whole seconds since the start time; for example, 125.6 seconds rounds to 126
                    ' before FormatInterval turns it into text.
                    Dim intConnectTime As Integer = CInt((Date.UtcNow - dttConnectTime).TotalSeconds)
                    strStatus &= "  " & FormatInterval(intConnectTime, True)
                End If

                colColor = Color.DarkGreen
            Case IridiumConnectionStates.Terminating
                strStatus = "Terminating"
                colColor = Color.DarkRed
            Case IridiumConnectionStates.Terminated
                strStatus = "Terminated"
                colColor = Color.DarkRed
            Case Else
                strStatus = "(Unknown)"
                colColor = Color.DarkRed
        End Select

        txtConnectionStatus.Text = "Connection status: " & strStatus
        txtConnectionStatus.ForeColor = colColor
        barConnectionStatus.Refresh()

    End Sub

    '' <summary>
    '' Connects to a CMS over the Internet connection of the Iridium GO
    '' </summary>
    Private Function Connect() As Boolean
        ' Holds the connection result from Globals.ConnectToCMS; Nothing means no CMS could be
        ' reached.
        Dim mtheconnected As TortatraInterop.Enumerations.CMSconnection

        ' Start stays disabled here, but the next poll tick recomputes it from blnIridiumCanStart
        ' and blnIridiumConnectionActive.
        mnuStart.Enabled = False
        intTimeout = 0

        ' ------ release any previous TCP/IP client

        If objTCPPort IsNot Nothing Then
            ' Clearing Connected closes the old socket before the reference is dropped, so a
            ' second connect does not leave the first one open.
            If objTCPPort IsNot Nothing Then objTCPPort.Connected = False
            objTCPPort = Nothing
        End If

        Log("*** Connecting to a CMS through port " & intRemotePort.ToString & "...")
        txtTelnetSession.Refresh()
        Application.DoEvents()

        ' Clears the protocol state of any previous exchange before a new CMS is chosen.
        objB2Protocol.ResetSession()
        objB2Protocol.SetCurrentMessageServer(Globals.strCMSMailServer)

        ' ------ connect to a CMS via encrypted telnet port
        enmState = ELinkStates.Callsign

        ' The bool passed with the port selects encryption, and it is True only for 8773.
        If intRemotePort = 8773 Then
            mtheconnected = Globals.ConnectToCMS("", 8773, True, 200)
        Else
            mtheconnected = Globals.ConnectToCMS("", 8772, False, 200)
        End If

        ' Brings this form back to the front once ConnectToCMS returns.
        BringToFront()

        ' ---- Check for connect failure
        If mtheconnected Is Nothing Then
            ' Also tears down the device's Internet link, so a failed CMS connect does not leave
            ' the satellite link running.
            enmState = ELinkStates.Undefined
            Log("*** Unable to connect to a CMS.")
            IridiumDisconnect()
            Return False
        End If

        ' Set as soon as the socket exists, so FormClosing refuses to close from this point on.
        blnConnected = True
        intTimeout = 0 ' start counting connection time

        Log("Successfully connected to a CMS.  Waiting for prompt from CMS...")
        Globals.objUsageStats.CountConnection()
        Globals.objUsageStats.CountConnectionCMS()

        ' From here on the session owns the socket returned by ConnectToCMS; the handlers below
        ' feed its events into the queue and the disconnect paths.
        objTCPPort = mtheconnected.objIPPort
        ' Applies the configured I/O timeout to the socket.
        objTCPPort.Timeout = intIridiumIOTimeout

        '' Set the event handlers
        AddHandler objTCPPort.OnConnected, AddressOf OnConnected
        ' OnDataIn only queues the bytes; parsing happens later in tmrPoll_Tick on the UI thread.
        AddHandler objTCPPort.OnDataIn, AddressOf OnDataIn
        AddHandler objTCPPort.OnDisconnected, AddressOf OnDisconnected
        AddHandler objTCPPort.OnError, AddressOf OnError

        strRemoteHost = mtheconnected.strCMSIP
        strRemoteHostName = mtheconnected.strCMSName
        strRemoteHostCity = mtheconnected.strCMSCity

        blnConnected = True
        enmState = ELinkStates.Callsign
        ' Tells the protocol object which server the download is coming from, labelled with the
        ' CMS name.
        objB2Protocol.SetCurrentDownloadServer("Telnet:" & mtheconnected.strCMSName)

        ' Turns on delivery of incoming data so that OnDataIn starts firing; the Callsign state
        ' set above is ready to answer the first prompt.
        objTCPPort.AcceptData = True

        ' The state is Callsign unless a socket event changed it after the assignment just above;
        ' in that case the socket is closed below and False is returned.
        If enmState = ELinkStates.Callsign Then
            Log("*** Connected to " & strRemoteHostCity & " at " & TimeStampText(True))
            intTimeout = 0 ' start counting connection  time
            mnuStop.Enabled = True

            Return True
        End If

        objTCPPort.Linger = False
        If objTCPPort IsNot Nothing Then objTCPPort.Connected = False

        ' ===== No connection active for some reason.  Report what happened

        Log("*** No Connection to telnet server")

        enmState = ELinkStates.Undefined
        objTCPPort.Linger = False
        If objTCPPort IsNot Nothing Then objTCPPort.Connected = False

        Return False

    End Function

    '' <summary>
    '' Sends a block of data to the remote station
    '' </summary>
    '' <param name="bytOutput">The data block to be sent</param>
    Private Sub DataToSend(ByVal bytOutput() As Byte)

        ' Counts bytes the socket reports as already sent, so a retry sends only the rest.
        Dim intBytesSent As Integer
        Dim intErrorCount As Integer

        ' VB error handling is used so that Resume can retry the same assignment after a blocked
        ' send.
        On Error GoTo L0

        ' Assigning DataToSendB sends the whole array; a partly sent buffer raises "Operation
        ' would block".
        objTCPPort.DataToSendB = bytOutput
        Exit Sub
' Only a would-block error is retried, at most 40 times with a 1-second pause, so a send can wait
' about 40 seconds. Any other error, or one more block after that, leaves the method without the
' error reaching the caller.
L0:

        ' ------ if the data value is blocked for some reason, wait for a little while and try again for a while
        If intErrorCount < 40 And Err.Description.StartsWith("Operation would block") Then
            ' The unsent tail is cut out. For a 1000-byte block with 300 sent, the new array has
            ' upper bound 699 (700 bytes) copied from index 300.
            intBytesSent = objTCPPort.BytesSent
            If intBytesSent > 0 Then
                Dim bytRemaining(bytOutput.Length - (intBytesSent + 1)) As Byte
                Array.Copy(bytOutput, intBytesSent, bytRemaining, 0, bytRemaining.Length)
                bytOutput = bytRemaining
            End If
            ' The pause pumps the UI with DoEvents so the window stays responsive during the wait.
            Threading.Thread.Sleep(1000)
            Application.DoEvents()
            intErrorCount += 1
            ' Resume runs the DataToSendB assignment again with the trimmed array.
            Resume

        End If

    End Sub

    ''' <summary>
    ''' The protocol object asked for the session to end; closing the socket leads to
    ''' OnDisconnected, which runs the full teardown.
    ''' </summary>
    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
        '' <summary>
        '' Responds an order to abort the session

        ' ------- Close the TCP/IP port
        If blnDetailedLogging Then Log("[OnB2Abort] B2 requested CMS disconnect")
        objTCPPort.Disconnect()
    End Sub

    ''' <summary>
    ''' Every block the protocol produces goes out through DataToSend and its would-block retries.
    ''' </summary>
    Private Sub OnB2DataToSend(bytData() As Byte) Handles objB2Protocol.B2DataToSend
        '' <summary>
        '' Sends a block of data to the other station
        '' </summary>
        '' <param name="bytData">Data to be sent</param>

        DataToSend(bytData)

        ' blnSuppressEcho is True during binary transfers, which keeps binary blocks out of the
        ' session log.
        If Not blnSuppressEcho Then
            Log("   " & GetString(bytData, 0, -1))
        End If

    End Sub

    ''' <summary>
    ''' Text raised by the protocol object is turned into bytes and fed straight back into its own
    ''' receive path.
    ''' </summary>
    Private Sub B2TextInput(ByVal strText As String) Handles objB2Protocol.B2TextInput
        '' <summary>
        '' Processes incoming data
        '' </summary>
        '' <param name="strText">Incoming data to be processed</param>

        objB2Protocol.B2DataReceived(GetBytes(strText))
    End Sub

    Private Sub OnB2Disconnect() Handles objB2Protocol.B2Disconnect
        '' <summary>
        '' Logs and processes the disconnect
        '' </summary>

        If blnDetailedLogging Then Log("[OnB2Disconnect] B2 requested disconnect of CMS")
        ' Unlike OnB2Abort, this checks for a missing socket, since a disconnect can be asked for
        ' after teardown has cleared the port.
        If Not objTCPPort Is Nothing Then objTCPPort.Disconnect()

    End Sub

    ''' <summary>
    ''' Does nothing for this session type.
    ''' </summary>
    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
        '' <summary>
        '' handles a "FQ" command from the other station
        '' </summary>

    End Sub

    Private Sub OnB2Log(strText As String) Handles objB2Protocol.B2Log
        Log(strText)
    End Sub

    ''' <summary>
    ''' Handles the same protocol event as OnB2TransferBinary, so both echo suppression and
    ''' blnBinaryTransfer follow it.
    ''' </summary>
    Private Sub OnB2SendingBinary(ByVal blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        '' <summary>
        '' Indicates whether or not block transfer is in progress
        '' </summary>
        '' <param name="blnValue">True if block transfer is active, false otherwise</param>


        blnSuppressEcho = blnValue

    End Sub

    Private Sub OnConnected(ByVal s As Object, ByVal e As IpportConnectedEventArgs)
        '' <summary>
        '' Responds to an incoming connection request
        '' </summary>
        '' <param name="s">The object receiving the notification</param>
        '' <param name="e">Event arguments. (e.statusCode indicates whether the connection was successful)</param>
        '' <remarks>If (e.statusCode is 0) then the connection was successful, otherwise the OS returned an error code.</remarks>

        If blnDetailedLogging Then Log("*** Connected")

        ' A status code of 0 puts the login back at the Callsign stage, ready for the CMS prompt.
        If e.StatusCode = 0 Then
            blnConnected = True
            enmState = ELinkStates.Callsign
        Else
            blnConnected = False
        End If
    End Sub

    ''' <summary>
    ''' Runs on the socket component's event thread; the raw bytes from e.TextB are queued for the
    ''' poll timer, and e.Text is used only for the detailed log.
    ''' </summary>
    Private Sub OnDataIn(ByVal s As Object, ByVal e As IpportDataInEventArgs)
        '' <summary>
        '' Handles notification that data has been received.
        '' </summary>
        '' <param name="s">The object receiving the notification</param>
        '' <param name="e">Event arguments.  The property e.Text contains the incoming data</param>
        '' <remarks>
        '' In text mode, e.Text contains the incoming data
        '' In binary mode, e.TextB contains the incoming data
        '' </remarks>

        If blnDetailedLogging Then Log("*** CMS in: " & e.Text)
        queDataInput.Enqueue(e.TextB)

    End Sub

    Private Sub OnDisconnected(ByVal s As Object, ByVal e As IpportDisconnectedEventArgs)
        '' <summary>
        '' Notifies that the connection was disconnected
        '' </summary>

        Log("*** TCP/IP Connection to CMS was lost.  Disconnecting...")
        ' The rest of the cleanup is shared with the timeout path in tmrPoll_Tick.
        ProcessDisconnected()
    End Sub

    ''' <summary>
    ''' Marks the link as Disconnected so that connection timeouts stop counting, tells the protocol
    ''' object, then drops the device's Internet link and clears blnConnected so the form can close
    ''' again.
    ''' </summary>
    Private Sub ProcessDisconnected()
        '' <summary>
        '' code to handle a disconnected event
        '' </summary>
        enmState = ELinkStates.Disconnected
        ' Asks the main program to refresh its display after the session ends.
        blnRefreshRequest = True
        Log("*** Disconnected at " & TimeStampText(True))
        If Not objB2Protocol Is Nothing Then objB2Protocol.B2OnDisconnected()
        IridiumDisconnect()
        blnConnected = False
    End Sub

    Private Sub OnError(ByVal s As Object, ByVal e As IpportErrorEventArgs)
        '' <summary>
        '' Notifies that an error occured on the TCP/IP line
        '' </summary>
        '' <remarks>Disconnects and returns to an idle state.</remarks>

        Log("*** I/O error reported: " & e.Description & "  Disconnecting...")
        ' Each teardown step may throw on a socket that is already closed; the catch lets the
        ' device disconnect below still run.
        Try
            objTCPPort.Linger = False
            objTCPPort.Disconnect()
            If Not objB2Protocol Is Nothing Then objB2Protocol.B2OnDisconnected()
        Catch
        End Try

        '' Make sure the Iridium connection is freed
        IridiumDisconnect()
        ' Set last, so the timeout check in the poll timer treats the link as finished.
        enmState = ELinkStates.Disconnected
    End Sub

    ''' <summary>
    ''' Only sets the Disconnecting state and starts tmrDisconnect with the given interval in
    ''' milliseconds; the rest of the disconnect happens when that timer runs.
    ''' </summary>
    Private Sub Disconnect(Optional ByVal intInterval As Integer = 5000)
        '' <summary>
        '' Disconnects the telnet session
        '' </summary>
        '' <param name="intInterval">[optional; defaults to 5000] The number of milliseconds between breaks</param>

        enmState = ELinkStates.Disconnecting
        tmrDisconnect.Interval = intInterval
        tmrDisconnect.Start()

    End Sub

    '' <summary>
    '' Displays and logs a status entry to the session window
    '' </summary>
    Private Sub Log(ByVal strEntry As String)
        ' ------ Display incoming text
        If strEntry Is Nothing Or blnFormClosing Then Return

        ' Calls from the monitor thread or socket events are re-posted to the UI thread;
        ' BeginInvoke does not wait, and a failure (for example after the handle is gone) is
        ' ignored.
        If InvokeRequired Then
            Try
                BeginInvoke(New Action(Of String)(AddressOf Log), strEntry)
            Catch
            End Try
            Return
        End If

        ' Each entry is ended with a CR, and CRs are widened to CRLF so the text box starts a new
        ' line.
        If Not strEntry.EndsWith(vbCr) Then strEntry &= vbCr
        Try
            txtTelnetSession.AppendText(strEntry.Replace(vbCr, vbCrLf))
            txtTelnetSession.Refresh()
            Application.DoEvents()

            ' Every displayed line is also written to the events log with a "TLN " prefix.
            EventsLog("TLN " & strEntry, True)
        Catch
        End Try

    End Sub

    '' <summary>
    '' Informs the session whether or not binary transfer is in progress
    '' </summary>
    '' <param name="blnValue">True if a binary transfer is in progress, false otherwise</param>
    Private Sub OnB2TransferBinary(ByVal blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        ' Shares this protocol event with OnB2SendingBinary.
        blnBinaryTransfer = blnValue
    End Sub

    '' <summary>
    '' Responds to a form-closing event
    '' </summary>
    '' <param name="sender"></param>
    '' <param name="e"></param>
    Private Sub TelnetIridiumGoSession_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' ------ If user tries to close without hanging up first, insist on a disconnection
        If blnConnected Then
            ' blnConnected is cleared only by the disconnect paths, so a live CMS session must be
            ' stopped first.
            MsgBox("You can't close the session while a connection is active.")
            e.Cancel = True
            Return
        End If

        '' ------ Release the Iridium GO
        blnFormClosing = True
        ' Closes the socket without waiting for the disconnect event, because the form is going
        ' away.
        If objTCPPort IsNot Nothing Then
            If objTCPPort.Connected Then objTCPPort.Connected = False
        End If
        ' Clearing these first means a wait loop in IridiumConnect, or a pending reconnect, does
        ' not restart the link during the close.
        enmIridiumConnecting = IridiumConnectingStates.Idle
        blnIridiumConnectionActive = False
        IridiumDisconnect()

        '' ------ Reset the session name, so the next session which starts will
        '' ------ Reactivate the main window

        strCurrentSession = ""

        ' Clears this session's advice and status in the main window before the main window is
        ' brought back to the front.
        Globals.objMain.lblAdvice.Text = ""
        objMain.lblStatus.Text = "No active session."
        Globals.MainForeground()

    End Sub

    '' <summary>
    '' Respond to a form-closed event
    '' </summary>
    '' <remarks>
    '' This also stops the timers and the status thread and resets necessary variables
    '' </remarks>
    Private Sub TelnetIridiumGoSession_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed


        ' The timers stop before anything else is torn down, so no tick runs against a half-closed
        ' session.
        tmrDisconnect.Stop()
        tmrPoll.Stop()
        blnFormClosing = True

        If thrMonitorStatus IsNot Nothing Then
            ' Stops the monitor thread, which is usually asleep between status polls.
            thrMonitorStatus.Abort()
            thrMonitorStatus = Nothing
        End If

        If objTCPPort IsNot Nothing Then
            objTCPPort.Linger = False
            objTCPPort.Connected = False
        End If
        ' Satellite-phone mode is turned off only here, when the form has closed.
        Globals.SetSatPhoneMode(False)
        ' The window layout is saved only when the window is in its normal state, so minimized or
        ' maximized bounds are not stored.
        If Me.WindowState = FormWindowState.Normal Then
            Globals.SaveSessionWindow(Me, "Telnet Iridium")
        End If
        blnActive = False
    End Sub

    '' <summary>
    '' Opens the setup dialog for the Iridium GO telnet session
    '' </summary>

    Private Sub mnuSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetup.Click
        ' After OK, the parameters are reloaded from the INI file; the dialog is expected to write
        ' them there.
        Dim objForm As New TelnetIridiumGoSetup

        If objForm.ShowDialog = Windows.Forms.DialogResult.OK Then
            LoadParameters()
            txtTelnetSession.Clear()
        End If

    End Sub

    Private Sub mnuStart_Click(sender As Object, e As EventArgs) Handles mnuStart.Click
        ' Disabled only while the start runs; BeginConnecting blocks while it waits for the device
        ' link.
        mnuStart.Enabled = False
        ' Lets GetUserCredentials log the user name once more for this run.
        blnReportedCredentials = False

        ' Records when the last session started.
        objINIFile.WriteString("Iridium GO", "Last Session", FormatNetTime)
        txtTelnetSession.Clear()
        Log("***  ---  Starting Iridium GO connection  ---")

        ' Each manual start gets the full number of automatic reconnect attempts.
        intReconnectionTryCount = 0

        ' Does not return until the device link is up and the CMS connect has been tried, or until
        ' the start has failed.
        BeginConnecting()
        mnuStart.Enabled = True
    End Sub

    ''' <summary>
    ''' The two-stage start shared by the Start menu and automatic reconnects: bring up the device's
    ''' Internet link, then connect to the CMS over it.
    ''' </summary>
    Private Sub BeginConnecting()
        ' Stops any pending delayed disconnect so that it cannot cut the new connection.
        tmrDisconnect.Stop()
        blnListening = False
        ' Set before the device is asked, so the poll timer keeps Start disabled for the whole
        ' attempt.
        blnIridiumConnectionActive = True
        If IridiumConnect() Then
            Connect()
        Else
            Log("***  Iridium GO was unable to establish Internet connection.")
            ' Only a failed device link schedules a reconnect; a failed CMS connect after the link
            ' came up does not.
            ConsiderReconnecting()
        End If
    End Sub

    ''' <summary>
    ''' Clearing these flags cancels pending reconnects and stops the poll timer from re-enabling
    ''' Stop; then the device link and the socket are dropped.
    ''' </summary>
    Private Sub mnuStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStop.Click
        enmIridiumConnecting = IridiumConnectingStates.Idle
        blnIridiumConnectionActive = False
        blnTryReconnecting = False
        IridiumDisconnect()
        If objTCPPort IsNot Nothing Then objTCPPort.Connected = False
    End Sub

    '' <summary>
    '' Closes this session
    '' </summary>
    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        Close()
    End Sub

    '' <summary>
    '' Optionally center the frequency.
    '' </summary>
    '' <remarks>
    '' Ignored for this session
    '' </remarks>
    Public Sub CenterFrequency(strCenterFrequency As String) Implements Session.CenterFrequency
    End Sub

    '' <summary>
    '' Closes this session.  Disconnects it if it's connected.
    '' </summary>
    Public Sub CloseSession() Implements Session.CloseSession
        Close()
    End Sub

    '' <summary>
    '' Starts an automatic send if a connection can be started.
    '' </summary>
    Public Function StartAutoSend() As Boolean Implements Session.StartAutoSend
        ' Start is enabled only when the device can start and no link is active, so an automatic
        ' send is refused otherwise.
        If mnuStart.Enabled Then
            mnuStart.PerformClick()
            Return True
        End If
        Return False
    End Function

    '' <summary>
    '' Begins an automatic connection to a designated call sign.
    '' </summary>
    '' <param name="strCallsign">The call sign to connect to.  It has the SSID appended (e.g. W1AW-10).</param>
    '' <param name="intFrequency">The frequency to connect on, in hertz.  It is entered as an integer.</param>
    '' <param name="strMode">(optional) The connection mode to be used when connecting</param>
    '' <param name="strRelayOne">(optional) The first relay station to be used to make the connection</param>
    '' <param name="strRelayTwo">(optional) The second relay station to be used to make the connection</param>
    Public Sub StartAutomaticConnection(strCallsign As String, intFrequency As Integer, Optional strMode As String = "", Optional strRelayOne As String = "", Optional strRelayTwo As String = "") Implements Session.StartAutomaticConnection
    End Sub

    '' <summary>
    '' Sends a TNC control command over the radio link.  This has no effect on this type of session.
    '' </summary>
    Public Function TNCCommandToSend(ByVal strCommand As String) As Boolean Implements Session.TNCCommandToSend

    End Function

    '' <summary>
    '' Indicates whether or not a connection is in progress
    '' </summary>
    Public Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
        ' The poll timer keeps Stop enabled while the device link is not Disconnected or a start
        ' is active, which this method reports.
        Return mnuStop.Enabled
    End Function

    '' <summary>
    '' Returns the radio used by this session, if applicable.  (Has no effect in this session type)
    '' </summary>
    Public Function Radio() As Radio Implements Session.Radio

    End Function

    '' <summary>
    '' Sets the call sign of the other station.  (Has no effect in this session type)
    '' </summary>
    Public Sub RemoteCallsign(ByVal strCallsign As String) Implements Session.RemoteCallsign

    End Sub

    '' <summary>
    '' Shows and activates this window
    '' </summary>
    Public Sub ShowSession() Implements Session.ShowSession
        ' Brings this session window to the foreground through the shared helper.
        Globals.DialogForeground(Me)
    End Sub


    '' <summary>
    '' Checks status of this session
    '' </summary>
    '' <returns>True if the session is active, false otherwise</returns>
    Public Function Active() As Boolean Implements Session.Active
        ' True from the form's Load until FormClosed.
        Return blnActive
    End Function

    ''' <summary>
    ''' The main loop on the UI thread: posts messages from the monitor thread, updates menus and
    ''' status, runs autoconnect and reconnects, enforces the login timeout and feeds queued CMS
    ''' data to the login steps or the protocol object.
    ''' </summary>
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick
        ' Static, so it keeps its value between ticks.
        Static sbuMsg As New System.Text.StringBuilder()
        ' Counts ticks, so the status and autoconnect block runs on ticks 0, 10, 20 and so on.
        Static intStatusCounter As Integer = 0

        ' The timer is stopped for the duration of the tick and restarted at the end, so a long
        ' tick (blocking sends, DoEvents) cannot run twice at once.
        tmrPoll.Stop()

        ' Returns without restarting the timer, so polling ends for good once the session is
        ' inactive or closing.
        If Not blnActive Or blnFormClosing Then Return

        ' Logged here so the message from the monitor thread shows up in order with the UI-thread
        ' log.
        If strMessageToPost <> "" Then
            Log(strMessageToPost & vbCr)
            strMessageToPost = ""
        End If


        ' Example: with the device idle, signal 3 against a minimum of 2 and no active start,
        ' Start is enabled.
        mnuStart.Enabled = (blnIridiumCanStart And Not blnIridiumConnectionActive)
        If (enmConnectionStatus <> IridiumConnectionStates.Disconnected) Or blnIridiumConnectionActive Then
            mnuStop.Enabled = True
        Else
            mnuStop.Enabled = False
        End If

        ' GPS can be switched on only when the device answers status queries and reports GPS off.
        If blnCanAccessIridium And Not blnGPSPoweredOn Then
            mnuGPSOn.Enabled = True
        Else
            mnuGPSOn.Enabled = False
        End If

        ' A change to the autoconnect setting (from the INI file or elsewhere) restarts the
        ' countdown at its new interval.
        If strAutoConnectTelnet <> strAutoConnect Then
            strAutoConnect = Globals.strAutoConnectTelnet
            ' ParseInterval turns the setting into the countdown; judging by the check below, a
            ' value of 0 or less means autoconnect is off.
            intAutoConnectInitCount = ParseInterval(strAutoConnect)
            Dim strX As String = "Time to next Autoconnect = " & FormatInterval(intAutoConnectInitCount, False)
            intAutoConnectCount = intAutoConnectInitCount
        End If

        '' Update status and check for autoconnect every 10 times through
        If (intStatusCounter Mod 10 = 0) Then
            ' The countdown drops once every ten ticks and stops at 0.
            If intAutoConnectCount > 0 Then intAutoConnectCount -= 1

            ' A reconnect stays pending until the monitor thread reports the device idle with
            ' enough signal.
            If blnTryReconnecting Then
                If blnIridiumCanStart Then
                    blnTryReconnecting = False
                    Log("***  Automatic reconnection attempt initiated.  Try " & intReconnectionTryCount.ToString & " of " & intMaxReconnectionTries.ToString)
                    BeginConnecting()
                Else
                    lblStatus.Text = "Automatic reconnection attempt pending"
                    lblStatus.ForeColor = Color.Black
                End If

            End If

            ' Held while copying, so the monitor thread cannot swap the status line in the middle
            ' of the update.
            SyncLock objStatusLock
                ' Error lines from the monitor thread start with "*"; the "*" is removed for
                ' display and the text is shown in dark red.
                If strStatusLine.StartsWith("*") Then
                    lblStatus.Text = strStatusLine.Substring(1)
                    lblStatus.ForeColor = Color.DarkRed
                Else
                    lblStatus.Text = strStatusLine
                    lblStatus.ForeColor = Color.Black
                End If
                barStatus.Refresh()
                ShowConnectionStatus()
            End SyncLock
        End If

        intStatusCounter += 1
        ' While connected the countdown keeps being reset, so autoconnect counts only idle time
        ' after a disconnect.
        If blnConnected Then
            intAutoConnectCount = intAutoConnectInitCount
        ElseIf mnuStart.Enabled Then
            Dim intRemainingCount = intAutoConnectCount
            ' Fires once: setting the count to -1 prevents a second trigger until the setting
            ' changes or a connection resets the count.
            If intAutoConnectInitCount > 0 And intAutoConnectCount = 0 Then
                intAutoConnectCount = -1
                Log("")
                tmrDisconnect.Stop()
                txtTelnetSession.Clear()
                ' The autoconnect path calls Connect directly and does not ask the device to bring
                ' up its link first.
                Connect()
                ' The early return skips the data handling for this tick, so the timer is
                ' restarted here.
                tmrPoll.Start()
                Return
            End If
        End If


        '' ------ If we are waiting for the other station to connect
        '' ------ but nothing's happening, terminate the session
        '' ------ Also, quit if the session is idle for a long time

        If Not objB2Protocol.EnableConnectionTimeout() Then
            ' While the protocol object turns the connection timeout off, the counter stays at 0
            ' on every tick.
            intTimeout = 0
        End If

        ' Only the login and transfer stages count toward the timeout; Undefined, Commands,
        ' Disconnecting and Disconnected never time out.
        If (enmState <> ELinkStates.Undefined And enmState <> ELinkStates.Commands And
            enmState <> ELinkStates.Disconnecting And enmState <> ELinkStates.Disconnected And
            enmState <> ELinkStates.Disconnecting) Then

            intTimeout += 1
            ' With the default 200, the limit is 2000 ticks. The Accepted stage, once the protocol
            ' has taken over, gets a fixed 18000 ticks instead.
            Dim intTimeoutLimit As Integer = intIridiumConnectTimeout * 10
            If enmState = ELinkStates.Accepted Then intTimeoutLimit = 18000

            If intTimeout > intTimeoutLimit Then
                intTimeout = 0

                Log("*** Timeout.  No connection to Tortatra CMS (" & strRemoteHostName & ") at " & Format(Date.UtcNow, "yyyy\/MM\/dd HH\:mm UTC"))

                ' Disposing the port here means the disconnect event is not relied on, so
                ' ProcessDisconnected is called directly.
                If Not objTCPPort Is Nothing Then
                    objTCPPort.Connected = False
                    objTCPPort.Dispose()
                    objTCPPort = Nothing
                    ProcessDisconnected()
                End If

                ' Cleared even when no port was left, so the form can always be closed after a
                ' timeout.
                blnConnected = False
            End If

        End If

        '-------- Read data from the other station if some has arrived

L1:
        ' Drains the whole queue in one tick by jumping back to L1 after each chunk.
        If queDataInput.Count > 0 Then
            Dim bytData() As Byte
            Try
                ' If another reader emptied the queue, the exception skips straight to restarting
                ' the timer.
                bytData = queDataInput.Dequeue
            Catch
                GoTo SendDataToSession
            End Try

            ' The text form is used for the trace and the prompt checks; the raw bytes still go to
            ' the protocol object.
            Dim strText As String = ByteArrayToString(bytData)
            ' Every received chunk is traced together with the login stage that handled it.
            IoTrace("In from CMS (" & enmState.ToString & ") ", strText)

            ' ------ Give session time to shut down if it just started one
            If enmState = ELinkStates.Password AndAlso strText.ToUpper.Contains("CALLSIGN :") Then
                ' A second "CALLSIGN :" prompt while the password is awaited means the CMS
                ' restarted the login, so the callsign is sent again. The text check is
                ' case-insensitive because of ToUpper.
                enmState = ELinkStates.Callsign
            End If
            ' Each chunk is handled according to the stage it arrives in, and the Callsign and
            ' Password branches advance the stage by one.
            Select Case enmState
                ' The callsign is sent only once a chunk holds a ":" prompt; a chunk without one
                ' is skipped and waits for the next.
                Case ELinkStates.Callsign
                    ' ------ if we have the prompt, send our callsign
                    If GetString(bytData, 0, -1).IndexOf(":") = -1 Then GoTo L2
                    If blnDetailedLogging Then Log("*** Sending our callsign to CMS")
                    ' A radio-only session logs in with the base callsign and a "-T" suffix
                    ' instead of the full callsign.
                    If Globals.blnRadioOnlySession Then
                        DataToSend(GetBytes(GetBaseCallsign(strMyCallsign) & "-T" & vbCr))
                    Else
                        DataToSend(GetBytes(strMyCallsign & vbCr))
                    End If
                    ' The next chunk with a ":" will be taken as the password prompt.
                    enmState = ELinkStates.Password

                Case ELinkStates.Password
                    ' ------ if we have the prompt, send the password
                    If GetString(bytData, 0, -1).IndexOf(":") = -1 Then GoTo L2
                    ' The telnet password is a fixed string sent in place of a user password.
                    If blnDetailedLogging Then Log("*** Sending telnet password to CMS")

                    DataToSend(GetBytes("CMSTelnet" & vbCr))

                    ' From here on the connection timeout uses the longer Accepted limit, and
                    ' later data goes to the protocol object.
                    enmState = ELinkStates.Accepted

                    ' ------- Here's where the SOLRITRA Express specific protocol diverges

                    objB2Protocol.B2OnConnected("SELSALOR", blnListening)


                ' Used when the other side sends its identifier first; the whole chunk is passed
                ' on as the remote identifier.
                Case ELinkStates.IncomingCallsign
                    ' ------ We are receiving the calling identifier from an outside station
                    strText = GetString(bytData, 0, -1)

                    objB2Protocol.B2OnConnected(strText, True)

                Case Else
                    ' Received byte counts are added up for transfer statistics before the bytes
                    ' go to the protocol object.
                    intMsgReceiveBytes += bytData.Length
                    objB2Protocol.B2DataReceived(bytData)

            End Select

' Reached after each chunk, including chunks skipped for lacking a prompt.
L2:
            If queDataInput.Count > 0 Then GoTo L1

        End If

        '-------- Send data to the session
SendDataToSession:
        ' Every path that does not return early restarts the timer here.
        tmrPoll.Start()
    End Sub

    ''' <summary>
    ''' Asks the device to bring up its Internet link and then blocks on the UI thread, pumping
    ''' messages, until the monitor thread reports Connected, reports failure, or the timeout
    ''' passes. Returns True only when the link is Connected.
    ''' </summary>
    Private Function IridiumConnect() As Boolean
        '' Activate the Iridium GO so it can connect to the internet
        Dim rptConnect As SOLRITRA_Express.IridiumGo.sdk_task_perform_response_t
        Dim intTaskResponseCode As Integer

        ' The connect time is reset so that the elapsed-time display starts from this link.
        enmIridiumConnecting = IridiumConnectingStates.Idle
        dttConnectTime = Nothing

        ' Only a status of exactly Connected is refused here; a link still dialing or negotiating
        ' gets another connect request.
        If enmConnectionStatus = IridiumConnectionStates.Connected Then
            MsgBox("A connection is already active on the Iridium GO.  You cannot start another one.", MsgBoxStyle.Exclamation)
            Return False
        End If

        ' The monitor thread moves this to InProgress once the device reports any status other
        ' than Disconnected, and to Failed if the device then returns to Disconnected.
        enmIridiumConnecting = IridiumConnectingStates.TryingToConnect
        Log("***  Initializing the Iridium GO...")
        If blnDetailedLogging Then Log("*** Set connection parameters.")

        Dim objOptions() As SOLRITRA_Express.IridiumGo.sdk_generic_option_t
        Dim objTasks() As SOLRITRA_Express.IridiumGo.sdk_task_request_t

        ' Options are collected in order into one array that goes with a single connect task: turn
        ' the link on, configure the firewall and DNS, then dial.
        AddOption(objOptions, "set state", "true")
        AddOption(objOptions, "Firewall allow all traffic", "false")
        ' Lets through only the listed TCP ports, 8772 and 8773 (the two CMS ports Connect can
        ' use) among them.
        AddOption(objOptions, "Firewall exceptions", "all-8772-tcp;all-8773-tcp;all-443-tcp;all-8085-tcp;all-80-tcp")
        AddOption(objOptions, "Enable DNS forwarding", "true")
        AddOption(objOptions, "Dial number", strIridiumPhoneNumber)
        AddRequest(objTasks, SOLRITRA_Express.IridiumGo.EsdkTask.connect, objOptions)

        ' Taking the credentials here logs the user name once per start when detailed logging is
        ' on.
        Dim objCredentials As SOLRITRA_Express.IridiumGo.sdk_user_credentials_t = GetUserCredentials()
        Log("***  Requesting Iridium GO establish Internet connection.  Satellite signal = " & intSatelliteSignal.ToString & "/5")
        If blnDetailedLogging Then Log("***  Phone number = " & strIridiumPhoneNumber & ", User name = " & strIridiumUserName)
        Try
            Dim objServer As New SOLRITRA_Express.IridiumGo.sdkClient
            ' Serialized with the monitor thread's status polls through objDeviceLock.
            SyncLock objDeviceLock
                If blnDetailedLogging Then Log("*** Sending connect command")
                enmIridiumConnecting = IridiumConnectingStates.ConnectCommandSent
                ' The state is set before the call, so a status update that arrives during the
                ' call sees a pending request.
                rptConnect = objServer.performTask(objCredentials, objTasks)
            End SyncLock
            If blnDetailedLogging Then Log("*** Connect command sent.  Waiting for reports on connection progress.")
        Catch
            enmIridiumConnecting = IridiumConnectingStates.Idle
            Log("***  Exception on connect command to Iridium GO: " & Err.Description)
            Return False
        End Try

        ' The overall result is checked first; only a successful request has a task result worth
        ' reading.
        If rptConnect.error <> SOLRITRA_Express.IridiumGo.Esdk_result.success Then
            enmIridiumConnecting = IridiumConnectingStates.Idle
            Log("***  Iridium GO returned result error: " & rptConnect.error.ToString)
            Return False
        End If

        ' One task was sent, so only the first task result is read.
        intTaskResponseCode = rptConnect.taskResults(0).responseCode

        ' Only a success code goes on to the wait; the codes for inactive, already active and not
        ' active all end the start with False.
        Select Case intTaskResponseCode
            Case SOLRITRA_Express.IridiumGo.EsdkTaskResponseCode.success
                Log("***  Iridium GO reports connection is being established")
            Case SOLRITRA_Express.IridiumGo.EsdkTaskResponseCode.inactive
                Log("***  Iridium GO reports it is deactivating Internet service")
                enmIridiumConnecting = IridiumConnectingStates.Idle
                Return False
            Case SOLRITRA_Express.IridiumGo.EsdkTaskResponseCode.alreadyActive
                Log("***  Iridium GO reports a connection is alredy active.")
                enmIridiumConnecting = IridiumConnectingStates.Idle
                Return False
            Case SOLRITRA_Express.IridiumGo.EsdkTaskResponseCode.notActive
                enmIridiumConnecting = IridiumConnectingStates.Idle
                Log("***  Iridium GO reports no active connection detected.")
                Return False
            ' A raw code of 0 also goes on to the wait loop.
            Case 0
            Case Else
                enmIridiumConnecting = IridiumConnectingStates.Idle
                Log("***  Iridium GO returned error response code: " & intTaskResponseCode.ToString)
                Return False
        End Select

        Log("***  Waiting for Iridium GO to establish Internet connection...")
        Dim blnTimedOut As Boolean = False
        Dim dteStartConnectTime As Date = Date.UtcNow
        ' Example: with the minimum timeout of 120 seconds, the loop gives up 120 seconds after
        ' the request was accepted.
        Dim dteTimeoutTime As Date = Date.UtcNow.AddSeconds(intIridiumConnectTimeout)

        ' The end conditions are set by other code: MonitorStatusThread updates the status, and it
        ' or IridiumDisconnect sets Failed.
        Do Until enmConnectionStatus = IridiumConnectionStates.Connected Or
                 enmIridiumConnecting = IridiumConnectingStates.Failed

            If Date.UtcNow > dteTimeoutTime Then
                blnTimedOut = True
                Exit Do
            End If
            ' A 200 ms sleep with DoEvents keeps the form, and its poll timer, running during a
            ' wait that can last minutes.
            Threading.Thread.Sleep(200)
            Application.DoEvents()
        Loop
        Dim sngSecondsWaiting As Double = (Date.UtcNow - dteStartConnectTime).TotalSeconds
        If blnDetailedLogging Then Log("*** Time waiting for connection = " & sngSecondsWaiting.ToString)

        ' The status is checked again because the loop may have ended on timeout at the same
        ' moment the link came up.
        If enmConnectionStatus = IridiumConnectionStates.Connected Then
            If blnDetailedLogging Then Log("*** Iridium GO successfully connected to the Internet.")
            enmIridiumConnecting = IridiumConnectingStates.Connected
            If dttConnectTime = Nothing Then dttConnectTime = Date.UtcNow
            Return True
        End If

        If blnTimedOut Then
            Log("*** Iridium GO connection failed due to timeout.  Current timeout value is " & intIridiumConnectTimeout.ToString & " seconds.")
        Else
            Log("*** Iridium GO connection failed.")
        End If

        ' A failed or timed-out attempt still asks the device to drop whatever it started.
        enmIridiumConnecting = IridiumConnectingStates.Idle
        ' Also clears blnConnected and blnIridiumConnectionActive, unless the device cannot be
        ' reached or is already Disconnected.
        IridiumDisconnect()
        Return False

    End Function

    ''' <summary>
    ''' Asks the device to turn its Internet link off with the same connect task and "set state"
    ''' false. Returns True when nothing needed doing or the device accepted the request, and False
    ''' on an exception or an error result.
    ''' </summary>
    Private Function IridiumDisconnect() As Boolean
        '' Disconnect from the internet 
        Dim rptConnect As SOLRITRA_Express.IridiumGo.performTaskResponse
        Dim intTaskResponseCode As Integer

        ' Returns early when the device cannot be reached or already reports Disconnected, so it
        ' can be called from every teardown path.
        If Not blnCanAccessIridium OrElse enmConnectionStatus = IridiumConnectionStates.Disconnected Then
            blnIridiumConnectionActive = False
            Return True
        End If

        ' Setting Failed ends any IridiumConnect wait loop that is still running.
        enmIridiumConnecting = IridiumConnectingStates.Failed

        Log("***  Disconnecting Iridium GO.")
        Dim objOptions() As SOLRITRA_Express.IridiumGo.sdk_generic_option_t
        Dim objTasks() As SOLRITRA_Express.IridiumGo.sdk_task_request_t

        ' Only the state option is sent; the firewall and dial options matter only when
        ' connecting.
        AddOption(objOptions, "set state", "false")
        AddRequest(objTasks, SOLRITRA_Express.IridiumGo.EsdkTask.connect, objOptions)

        Dim objCredentials As SOLRITRA_Express.IridiumGo.sdk_user_credentials_t = GetUserCredentials()

        ' Unlike IridiumConnect, this wraps the credentials and tasks in an explicit request
        ' object.
        Dim request As New SOLRITRA_Express.IridiumGo.performTaskRequest()
        request.userCredentials = objCredentials
        request.taskList = objTasks
        If blnDetailedLogging Then Log("*** Send disconnect command")

        Try
            Dim objServer As New SOLRITRA_Express.IridiumGo.sdkClient
            ' Shares the device lock with the status polls and the other commands.
            SyncLock objDeviceLock
                rptConnect = objServer.performTask(request)
            End SyncLock

        Catch ex As Exception
            ' Even when the call throws, the session is marked as not connected and not active, so
            ' the form can close.
            Log("*** Exception doing disconnect: " & ex.Message)
            blnConnected = False
            blnIridiumConnectionActive = False
            Return False
        End Try
        ' Cleared before the result is checked, so a rejected request still leaves the session
        ' free to close and restart.
        blnConnected = False
        blnIridiumConnectionActive = False

        If rptConnect.parameters.error <> SOLRITRA_Express.IridiumGo.Esdk_result.success Then
            If blnDetailedLogging Then Log("*** Error code on disconnect. " & rptConnect.parameters.error.ToString)
            Return False
        End If

        ' Task response codes 0 and 1 both count as success; anything else returns False.
        intTaskResponseCode = rptConnect.parameters.taskResults(0).responseCode
        If intTaskResponseCode <> 0 And intTaskResponseCode <> 1 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Schedules an automatic restart of the device link; the poll timer runs it once the device
    ''' can start again.
    ''' </summary>
    Private Sub ConsiderReconnecting()
        If Not blnAutoReconnect Then Return
        ' With the default of 5, tries 1 to 5 are scheduled and a sixth failure schedules nothing;
        ' mnuStart_Click resets the count.
        If intReconnectionTryCount >= intMaxReconnectionTries Then Return

        intReconnectionTryCount += 1
        blnTryReconnecting = True
    End Sub

    ''' <summary>
    ''' Sends a single GPS activation task with no options; the monitor thread shows the result
    ''' through "Is GPS powered on".
    ''' </summary>
    Private Function IridiumActivateGPS() As Boolean
        '' Activate the Iridium GPS so it can report our position
        Dim rptGPS As SOLRITRA_Express.IridiumGo.performTaskResponse
        Dim intTaskResponseCode As Integer

        Dim objTasks() As SOLRITRA_Express.IridiumGo.sdk_task_request_t

        ' Nothing leaves the options field of the task unset.
        AddRequest(objTasks, SOLRITRA_Express.IridiumGo.EsdkTask.activateGPS, Nothing)

        Dim objCredentials As SOLRITRA_Express.IridiumGo.sdk_user_credentials_t = GetUserCredentials()

        Dim request As New SOLRITRA_Express.IridiumGo.performTaskRequest()
        request.userCredentials = objCredentials
        request.taskList = objTasks
        If blnDetailedLogging Then Log("*** Activate GPS.")

        Try
            Dim objServer As New SOLRITRA_Express.IridiumGo.sdkClient
            ' Serialized with the other device calls through objDeviceLock.
            SyncLock objDeviceLock
                rptGPS = objServer.performTask(request)
            End SyncLock
        Catch
            Return False
        End Try

        ' Codes 0 and 1 count as success, as in IridiumDisconnect.
        intTaskResponseCode = rptGPS.parameters.taskResults(0).responseCode

        If intTaskResponseCode <> 0 And intTaskResponseCode <> 1 Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Background loop that polls the device status every intStatusInterval milliseconds (2000)
    ''' until the form starts closing, and publishes the results in shared fields read by the UI
    ''' thread.
    ''' </summary>
    Private Sub MonitorStatusThread()
        Dim strStatus As String
        Dim blnLocationAvailable As Boolean = False
        ' Written without objStatusLock, as are the error line below and the status text at the
        ' end of each pass.
        strStatusLine = "Checking device status"
        ' Also ends when FormClosed aborts the thread during its sleep.
        While (Not blnFormClosing)
            Dim dicStatus As Dictionary(Of String, String) = GetStatus()
            ' Nothing means the status call threw; every start-related flag is cleared and any
            ' pending reconnect is cancelled until the device answers again.
            If IsNothing(dicStatus) Then
                strStatusLine = "*Error: Unable to access the Iridium GO.  Please connect to the Iridium Wi-Fi network."
                enmConnectionStatus = IridiumConnectionStates.Disconnected
                blnCanAccessIridium = False
                blnIridiumCanStart = False
                blnTryReconnecting = False
                enmIridiumConnecting = IridiumConnectingStates.Idle
            Else
                blnCanAccessIridium = True
                strStatus = ""


                ' The status text is built up from signal, battery, registration, GPS and
                ' position, in that order.
                Dim strStatusBuffer As String = GetItem(dicStatus, "Iridium signal strength")
                ' The raw text is converted to a number because the start and logging checks
                ' compare it with numbers.
                intSatelliteSignal = Convert.ToInt32(strStatusBuffer)
                strStatus &= "Satellite signal = " & strStatusBuffer & "/5"

                strStatus &= ", Battery = " & GetItem(dicStatus, "Battery capacity") & "%"
                ' The registration state is shown only when it is something other than
                ' "registered".
                If GetItem(dicStatus, "Iridium registration") <> "registered" Then
                    strStatus &= ", " & GetItem(dicStatus, "Iridium registration")
                End If
                ' Logged only when the signal changed and 10 seconds have passed since the last
                ' logged value; a change inside that window is logged on a later pass if it
                ' persists.
                If blnLogSatSignalStrength And intPreviousSignalStrength <> intSatelliteSignal Then
                    Dim sngInterval As TimeSpan = Date.UtcNow - dttLastSignalLog
                    If sngInterval.TotalSeconds >= 10 Then
                        Log("*** Satellite signal strength = " & intSatelliteSignal.ToString)
                        dttLastSignalLog = Date.UtcNow
                        intPreviousSignalStrength = intSatelliteSignal
                    End If
                End If

                '' Check connection status.  If we were connecting and now we are connected, report it

                Dim enmNewConnectionStatus As IridiumConnectionStates
                ' An empty or missing value counts as Disconnected.
                Dim strNewStatus As String = GetItem(dicStatus, "Internet connection status")
                If strNewStatus <> "" Then
                    enmNewConnectionStatus = CType(CInt(strNewStatus), IridiumConnectionStates)
                Else
                    enmNewConnectionStatus = IridiumConnectionStates.Disconnected
                End If
                ' The messages and state changes below run only on a transition, not on every
                ' pass.
                If enmNewConnectionStatus <> enmConnectionStatus Then
                    If blnDetailedLogging Then Log("*** New connection status: " & enmNewConnectionStatus.ToString)

                    ' A drop from Connected straight to Disconnected reports the total time; a
                    ' drop from any other state gives the shorter message. The message goes
                    ' through strMessageToPost to the poll timer.
                    If enmConnectionStatus = IridiumConnectionStates.Connected And enmNewConnectionStatus = IridiumConnectionStates.Disconnected Then

                        If dttConnectTime <> Nothing And enmConnectionStatus = IridiumConnectionStates.Connected Then
                            Dim sngInterval As TimeSpan = Date.UtcNow - dttConnectTime
                            Dim intConnectTime As Integer = CInt(sngInterval.TotalSeconds)
                            strMessageToPost = "***  Iridium GO connection ended.  Total connection time = " & FormatInterval(intConnectTime, False)
                        Else
                            strMessageToPost = "***  Iridium GO connection ended."
                        End If
                    ElseIf enmConnectionStatus <> IridiumConnectionStates.Disconnected And enmNewConnectionStatus = IridiumConnectionStates.Disconnected Then
                        ' Covers drops from Dialing, Negotiating, Authenticated, Terminating or
                        ' Terminated.
                        strMessageToPost = "***  Iridium GO disconnected."
                    End If

                    ' Written before the connecting state is updated, so IridiumConnect's loop can
                    ' see Connected as soon as it happens.
                    enmConnectionStatus = enmNewConnectionStatus
                    ' A pending request moves to InProgress on any status other than Disconnected.
                    ' A return to Disconnected while InProgress marks it Failed, which ends
                    ' IridiumConnect's wait.
                    If enmNewConnectionStatus <> IridiumConnectionStates.Disconnected And enmIridiumConnecting <> IridiumConnectingStates.Idle Then
                        enmIridiumConnecting = IridiumConnectingStates.InProgress
                    ElseIf enmNewConnectionStatus = IridiumConnectionStates.Disconnected And enmIridiumConnecting = IridiumConnectingStates.InProgress Then
                        enmIridiumConnecting = IridiumConnectingStates.Failed
                    End If
                End If

                ' Example: with the default minimum of 2, a signal of 1 keeps Start disabled even
                ' when the link is idle.
                If enmConnectionStatus = IridiumConnectionStates.Disconnected And intSatelliteSignal >= intMinSignalStrength Then
                    blnIridiumCanStart = True
                Else
                    blnIridiumCanStart = False
                End If
                ' Drives the GPS menu item through blnGPSPoweredOn.
                strStatusBuffer = GetItem(dicStatus, "Is GPS powered on")
                If strStatusBuffer = "true" Then
                    blnGPSPoweredOn = True
                Else
                    blnGPSPoweredOn = False
                    strStatus &= ", GPS powered off"
                End If

                ' Position text is built only when the device flags the location as valid; a bad
                ' number in either coordinate clears blnLocationAvailable, which blocks the grid
                ' update below.
                If GetItem(dicStatus, "Valid location data") = "true" Then
                    blnLocationAvailable = True
                    Dim strLocationSource = GetItem(dicStatus, "Location source")
                    Dim strLat As String = GetItem(dicStatus, "Latitude")
                    Dim sngLat As Double = 0

                    ' If the latitude cannot be parsed it stays 0, which is still formatted but
                    ' not used to set the position.
                    Try
                        sngLat = ConvertStringToDouble(strLat, "")
                    Catch
                        blnLocationAvailable = False
                    End Try

                    ' The sign picks the hemisphere letter and the absolute value is kept for
                    ' formatting.
                    Dim strLatDir As String = "N"
                    Dim sngLatMin As Double = sngLat
                    If sngLatMin < 0 Then
                        strLatDir = "S"
                        sngLatMin = -sngLatMin
                    End If

                    Dim strLon As String = GetItem(dicStatus, "Longitude")
                    Dim sngLon As Double = 0
                    Try
                        sngLon = ConvertStringToDouble(strLon, "")
                    Catch
                        blnLocationAvailable = False
                    End Try

                    Dim strLonDir As String = "E"
                    Dim sngLonMin As Double = sngLon
                    If sngLonMin < 0 Then
                        strLonDir = "W"
                        sngLonMin = -sngLonMin
                    End If

                    ' Degrees plus decimal minutes. Example: -33.8688 gives S, 33 degrees and
                    ' 0.8688 × 60 = 52.128 minutes, shown as "33-52.13S".
                    Dim intLatDeg As Integer = CInt(Math.Floor(sngLatMin))
                    Dim sngLatRemainder As Double = sngLatMin - intLatDeg
                    sngLatRemainder = sngLatRemainder * 60.0
                    Dim intLonDeg As Integer = CInt(Math.Floor(sngLonMin))
                    Dim sngLonRemainder As Double = sngLonMin - intLonDeg
                    sngLonRemainder = sngLonRemainder * 60.0

                    ' Latitude degrees are padded to two digits and longitude degrees to three.
                    Dim strGPSPosition As String = "Lat. = " & Format(intLatDeg, "00") & "-" &
                    ConvertDoubleToString(sngLatRemainder, "00.00") & strLatDir &
                    ", Long. = " & Format(intLonDeg, "000") & "-" &
                    ConvertDoubleToString(sngLonRemainder, "00.00") & strLonDir

                    ' Location source "1" is labelled GPS; any other source gets the device's own
                    ' label.
                    If strLocationSource = "1" Then
                        strStatus &= ", GPS " & strGPSPosition
                    Else
                        strStatus &= ", Iridium " & strGPSPosition
                    End If

                    ' Ground speed is taken in metres per second, and a value that cannot be
                    ' parsed leaves 0 knots.
                    Dim strSpeedMS As String = GetItem(dicStatus, "Ground speed")
                    Dim sngSpeedKnots As Double = 0
                    Try
                        ' The factor is the number of knots in one metre per second. Example: 10 ×
                        ' (3600 / 1852) ≈ 19.44.
                        sngSpeedKnots = ConvertStringToDouble(strSpeedMS, "") * (3600.0 / 1852.0)
                    Catch
                    End Try

                    ' The heading is rounded to whole degrees, and a value that cannot be parsed
                    ' leaves 0.
                    Dim strDir As String = GetItem(dicStatus, "Direction")
                    Dim intDirDegrees As Integer = 0
                    Try
                        intDirDegrees = CInt(ConvertStringToDouble(strDir, ""))
                    Catch
                    End Try

                    Dim strGPSFix As String = GetItem(dicStatus, "GPS fix")

                    ' The shared position is updated only from a real GPS fix with source "1" and
                    ' both coordinates parsed; it is logged only when SetGPSPosition reports a
                    ' change.
                    If blnLocationAvailable And strGPSFix = "true" And strLocationSource = "1" Then
                        If SetGPSPosition(sngLat, sngLon, sngSpeedKnots, intDirDegrees) Then
                            Log("***  Updated grid square from GPS position: " & strMyGridSquare)
                        End If
                    End If

                End If

                ' Taken so that the poll timer never copies a half-updated status line.
                SyncLock objStatusLock
                    strStatusLine = strStatus
                End SyncLock
            End If

            ' A status call that hangs delays the next poll by the same amount, since calls and
            ' sleeps run in turn.
            System.Threading.Thread.Sleep(intStatusInterval)
        End While
        ' Clears the shared reference once the loop ends normally.
        thrMonitorStatus = Nothing
    End Sub

    ''' <summary>
    ''' Returns "" for a missing item, so the callers' comparisons treat a missing item like an
    ''' empty one.
    ''' </summary>
    Private Function GetItem(ByVal dicItems As Dictionary(Of String, String), strName As String) As String
        '' Return a named status item from the status dictionary
        If dicItems.ContainsKey(strName) Then
            Return dicItems(strName)
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' Queries the status of the Iridium GO.
    ''' </summary>
    ''' <param name="strType">Specifies the type of status requested.</param>
    ''' <returns>Returns a Dictionary containing one or more status items</returns>
    ''' <remarks>
    ''' Currently, the only valid status type is "all".
    ''' </remarks>
    Private Function GetStatus(Optional strType As String = "all") As Dictionary(Of String, String)
        ' Stays Nothing if anything in the request or in reading the reply throws.
        Dim objStatusDictionary As Dictionary(Of String, String) = Nothing

        Try
            Dim objCredentials As SOLRITRA_Express.IridiumGo.sdk_user_credentials_t

            Dim objServer As New SOLRITRA_Express.IridiumGo.sdkClient()
            Dim request As New SOLRITRA_Express.IridiumGo.getStatusRequest()

            objCredentials = GetUserCredentials()
            request.userCredentials = objCredentials

            Dim response As SOLRITRA_Express.IridiumGo.getStatusResponse
            ' Taken so this poll cannot overlap a connect, disconnect or GPS command from the UI
            ' thread.
            SyncLock objDeviceLock
                response = objServer.getStatus(request)
            End SyncLock

            '  Note: an actual application would probably use the priority field to assign status entries
            '  to a multiline grid

            Dim pstatusList As SOLRITRA_Express.IridiumGo.sdk_status_t() = response.statusOutput.status
            ' Put the status entries into a dictionary
            objStatusDictionary = New Dictionary(Of String, String)
            Dim strStatus As New Text.StringBuilder

            ' When a name appears more than once, the first value is kept and later duplicates are
            ' ignored.
            For Each objStatus As SOLRITRA_Express.IridiumGo.sdk_status_t In pstatusList
                If Not objStatusDictionary.ContainsKey(objStatus.name) Then
                    objStatusDictionary.Add(objStatus.name, objStatus.value)
                End If
            Next
        Catch
            ' Any exception, including the device being unreachable, returns Nothing, which
            ' MonitorStatusThread treats as no access.
            Return Nothing
        End Try
        Return objStatusDictionary
    End Function


    ''' <summary>
    ''' Adds a request to the list of tasks to be performed
    ''' </summary>
    ''' <param name="aryRequest">Array of requests being performed by the API</param>
    ''' <param name="intTaskID">Taak ID for the task being added</param>
    ''' <param name="aryOptions">Options to be sent with the task (Nothing for no options)</param>
    Public Sub AddRequest(ByRef aryRequest() As SOLRITRA_Express.IridiumGo.sdk_task_request_t, intTaskID As Integer,
                          Optional aryOptions As SOLRITRA_Express.IridiumGo.sdk_generic_option_t() = Nothing)
        ' Grows the caller's array by one and fills the new last slot; ByRef lets the caller's
        ' variable receive the new array.
        Dim intIndex As Integer
        ' A Nothing array becomes a single slot at index 0.
        If aryRequest Is Nothing Then
            intIndex = 0
            ReDim aryRequest(0)
        Else
            ' Example: an array with upper bound 2 is resized to upper bound 3, and index 3 gets
            ' the new task.
            intIndex = aryRequest.GetUpperBound(0)
            intIndex += 1
            ReDim Preserve aryRequest(intIndex)
        End If

        aryRequest(intIndex) = New SOLRITRA_Express.IridiumGo.sdk_task_request_t
        aryRequest(intIndex) = New SOLRITRA_Express.IridiumGo.sdk_task_request_t
        aryRequest(intIndex).taskID = intTaskID
        ' With no options given, the options field of the task stays at its default.
        If Not aryOptions Is Nothing Then aryRequest(intIndex).options = aryOptions

    End Sub

    ''' <summary>
    ''' Adds a option to the list of options to be sent with a task
    ''' </summary>
    ''' <param name="aryOptions">Array of options to ne sent with the task</param>
    ''' <param name="strName">Name of the option to be added</param>
    ''' <param name="strValue">Value of the option to be added</param>
    ''' <param name="strDataType">Data type for the option</param>
    Public Sub AddOption(ByRef aryOptions() As SOLRITRA_Express.IridiumGo.sdk_generic_option_t, strName As String, strValue As String, Optional strDataType As String = "bool")
        ' Same growth pattern as AddRequest: a Nothing array starts at index 0, otherwise one slot
        ' is added at the end.
        Dim intIndex As Integer
        If aryOptions Is Nothing Then
            intIndex = 0
            ReDim aryOptions(0)
        Else
            ' ReDim Preserve keeps the options already added, so the order of the AddOption calls
            ' is the order sent.
            intIndex = aryOptions.GetUpperBound(0)
            intIndex += 1
            ReDim Preserve aryOptions(intIndex)
        End If

        aryOptions(intIndex) = New SOLRITRA_Express.IridiumGo.sdk_generic_option_t
        aryOptions(intIndex) = New SOLRITRA_Express.IridiumGo.sdk_generic_option_t
        aryOptions(intIndex).name = strName
        aryOptions(intIndex).value = strValue
        ' Every option is tagged with the data type argument, which defaults to "bool", including
        ' the string-valued firewall and dial options in IridiumConnect.
        aryOptions(intIndex).dataType = strDataType

    End Sub
    ''' <summary>
    ''' Builds a new credentials object from the user name and password that LoadParameters last
    ''' read; every SDK call gets a fresh one.
    ''' </summary>
    Public Function GetUserCredentials() As SOLRITRA_Express.IridiumGo.sdk_user_credentials_t

        Dim objCredentials As New SOLRITRA_Express.IridiumGo.sdk_user_credentials_t()

        objCredentials.userName = strIridiumUserName
        objCredentials.password = strIridiumUserPassword

        ' The user name is logged at most once per start, because mnuStart_Click resets the flag;
        ' the password is never logged.
        If blnDetailedLogging And Not blnReportedCredentials Then
            Log("*** Get user credentials from Iridium.  User name = " & objCredentials.userName)
            blnReportedCredentials = True
        End If
        Return objCredentials

    End Function

    ''' <summary>
    ''' Runs the GPS request on the UI thread and logs whether the device accepted it.
    ''' </summary>
    Private Sub mnuGPSOn_Click(sender As Object, e As EventArgs) Handles mnuGPSOn.Click
        If IridiumActivateGPS() Then
            Log("***  Successfully activated GPS in Iridium.")
        Else
            Log("***  Error activating GPS in Iridium.")
        End If
    End Sub

    ''' <summary>
    ''' The form and the session text box both route key presses to the same single-key shortcuts.
    ''' </summary>
    Private Sub TelnetIridiumGoSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    Private Sub txtTelnetSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtTelnetSession.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub
    ''' <summary>
    ''' Shortcuts: O stops and S starts, each only when its menu item is enabled; X closes the form,
    ''' which FormClosing refuses while connected.
    ''' </summary>
    Private Sub CheckShortcut(chrIn As Char)
        ' Upper-casing the key makes the shortcuts work with either case.
        Select Case Char.ToUpper(chrIn)
            Case "O"c
                If mnuStop.Enabled Then
                    mnuStop_Click(Nothing, Nothing)
                    Return
                End If
            Case "S"c
                If mnuStart.Enabled Then
                    mnuStart_Click(Nothing, Nothing)
                    Return
                End If
            Case "X"c
                Close()
                Return
        End Select
    End Sub

End Class

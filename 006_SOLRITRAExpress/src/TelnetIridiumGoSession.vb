Option Compare Text
Public Class TelnetIridiumGoSession
    Implements Session

    Private Enum ELinkStates
        ''' <summary>
        ''' Login progress of the CMS telnet link, advanced by tmrPoll_Tick as prompts arrive; every
        ''' state except Undefined, Commands, Disconnecting and Disconnected counts toward the login
        ''' timeout.
        ''' </summary>
        Undefined
        Initialized
        Connecting
        Callsign
        Password
        Accepted
        Commands
        Disconnecting
        Disconnected
        IncomingCallsign
    End Enum
    ''' <summary>
    ''' Connect sets this to Callsign, the prompt handling in tmrPoll_Tick moves it through Password
    ''' to Accepted, and from Accepted on every received chunk goes to B2Protocol.
    ''' </summary>
    Private enmState As ELinkStates = ELinkStates.Undefined             'Protocol state
    ''' <summary>
    ''' Written by the UI thread (IridiumConnect, IridiumDisconnect, menus) and by
    ''' MonitorStatusThread; the wait loop in IridiumConnect ends as soon as this becomes Failed.
    ''' </summary>
    Private enmIridiumConnecting As IridiumConnectingStates = IridiumConnectingStates.Idle
    Private enmMsgTransferState As Globals.MsgTransferState = Globals.MsgTransferState.Idle   'State of B2F transfer
    ''' <summary>
    ''' Only MonitorStatusThread writes this, from the device's reported status; the UI thread reads
    ''' it to enable menus, show status and end the connect wait.
    ''' </summary>
    Private enmConnectionStatus As IridiumConnectionStates = IridiumConnectionStates.Disconnected

    Private blnActive As Boolean                                        'Session is active
    Private blnFormClosing As Boolean = False                           'Form closing flag
    Private blnConnected As Boolean                                     'Connection to peer is established
    Private blnSuppressEcho As Boolean                                  'Don't echo transmitted data
    Private blnListening As Boolean = False                             'True if accepting incoming connection.
    Private blnBinaryTransfer As Boolean                                'Telnet Tortatra is in binary mode
    ''' <summary>
    ''' True only while the device is reachable, reports Disconnected and has at least
    ''' intMinSignalStrength signal; it gates both Start and automatic reconnection.
    ''' </summary>
    Private blnIridiumCanStart As Boolean = False
    Private blnCanAccessIridium As Boolean = False                      'True if Iridium is accessible on this computer
    Private blnGPSPoweredOn As Boolean = False                          'True if Iridium GPS is powered on.
    Private blnDetailedLogging As Boolean = False
    Private blnAutoReconnect As Boolean = True
    ''' <summary>
    ''' Set by BeginConnecting and cleared by Stop, closing and IridiumDisconnect; it keeps Stop
    ''' enabled while a satellite attempt is under way.
    ''' </summary>
    Private blnIridiumConnectionActive As Boolean = False
    ''' <summary>
    ''' Set by ConsiderReconnecting and consumed by the once-per-10-ticks pass of tmrPoll_Tick when
    ''' the device can start.
    ''' </summary>
    Private blnTryReconnecting As Boolean = False
    ''' <summary>
    ''' Makes GetUserCredentials log the user name only once per Start.
    ''' </summary>
    Private blnReportedCredentials As Boolean = False
    Private blnLogSatSignalStrength As Boolean = False

    Private intCheckSum As Integer                                      'Received FBB block checksum
    Private intInboundMessageCount As Integer                           'Count of messages received in the current exchange
    Private intInboundProposalIndex As Integer                          '1-based index showing which proposal from the other station
    'we are currently working on.
    Private intProposed As Integer                                      'Number of inbound and outbound messages proposed in current transfer 
    'session.
    Private intAutoConnectCount As Integer = -1                         'Countdown to next auto-connect
    ''' <summary>
    ''' -1 means auto-connect is off; otherwise this is filled from Globals.ParseInterval when the
    ''' setting changes, and intAutoConnectCount counts down from it once every 10 poll ticks.
    ''' </summary>
    Private intAutoConnectInitCount As Integer = -1                     'Initial count to next auto-connect
    Private intConnectTries As Integer = 0                              'Number of times connection has been attempted.
    ''' <summary>
    ''' Counted in poll ticks, not seconds; it is reset by Connect and whenever B2Protocol turns its
    ''' connection timeout off.
    ''' </summary>
    Private intTimeout As Integer = 0                                   'Number of poll intervals since any activity occurred
    ''' <summary>
    ''' Chooses which ConnectToCMS call Connect makes; LoadParameters replaces it with the INI
    ''' value, which is 8772 when the key is absent.
    ''' </summary>
    Private intRemotePort As Integer = 8773                             'Port number on remote CMS
    Private intMsgTransmitBytesStart As Integer                         'Transmit byte count as message download started
    Private intMsgTransmitBytes As Integer                              'Bytes transmitted on current message
    Private intMsgReceiveBytesStart As Integer                          'Receive byte count as message upload started
    Private intMsgReceiveBytes As Integer                               'Bytes received on current message
    ''' <summary>
    ''' Milliseconds MonitorStatusThread sleeps between device status queries.
    ''' </summary>
    Private intStatusInterval As Integer = 2000
    ''' <summary>
    ''' Seconds to wait for the satellite link; LoadParameters raises anything below 120 to 120, and
    ''' tmrPoll_Tick multiplies it by 10 to get the login limit in ticks.
    ''' </summary>
    Private intIridiumConnectTimeout As Integer = 200
    Private intIridiumIOTimeout As Integer = 200
    Private intMaxReconnectionTries As Integer = 5
    Private intReconnectionTryCount As Integer = 0
    ''' <summary>
    ''' Minimum signal reading, on the device's 0 to 5 scale, before Start is allowed.
    ''' </summary>
    Private intMinSignalStrength As Integer = 2
    Private intSatelliteSignal As Integer = 0
    ''' <summary>
    ''' Starts at -1 so the first reading always differs and can be logged.
    ''' </summary>
    Private intPreviousSignalStrength As Integer = -1

    Private strRemoteHostCity As String                                 'Name of current CMS host
    Private strRemoteHost As String                                     'IP of remote CMS host
    Private strRemoteHostName As String                                 'Friendly name of remote CMS host.
    Private strAutoConnect As String = ""
    ''' <summary>
    ''' A leading "*" marks an error line, which tmrPoll_Tick shows in dark red without the
    ''' asterisk.
    ''' </summary>
    Private strStatusLine As String = "Initializing"
    ''' <summary>
    ''' Fallback values until LoadParameters reads the "Iridium GO" INI section.
    ''' </summary>
    Private strIridiumUserName As String = "guest"
    Private strIridiumUserPassword As String = "guest"
    Private strIridiumPhoneNumber As String = "0088160000330"
    ''' <summary>
    ''' Handoff from MonitorStatusThread to the UI: the thread sets the text, and the next poll tick
    ''' logs it and clears it.
    ''' </summary>
    Private strMessageToPost As String = ""

    ''' <summary>
    ''' Nothing is DateTime.MinValue, so the first signal change passes the 10-second gap test at
    ''' once.
    ''' </summary>
    Private dttLastSignalLog As DateTime = Nothing

    ''' <summary>
    ''' Created in the Activated handler; its events drive sending, echo, logging and disconnect
    ''' requests.
    ''' </summary>
    Private WithEvents objB2Protocol As B2Protocol                      'B2F protocol handler

    'Data items used by other threads are synchronized
    ' objAX_Modem accesses must be synchronized with this lock.
    Private objDeviceLock As Object = New Object
    ' strStatusLine accesses must be synchronized with this lock.
    Private objStatusLock As Object = New Object
    'Incoming byte array queue
    Private queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2))
    'Thread receiving input from BPQ
    Private thrMonitorStatus As Threading.Thread = Nothing
    ''' <summary>
    ''' Nothing means the link is not being timed yet; IridiumConnect clears it, and the first
    ''' Authenticated or Connected display, or a successful IridiumConnect, sets it.
    ''' </summary>
    Private dttConnectTime As Date = Nothing

    Public Event UpdateProgress()

    ''' <summary>
    ''' Returning early leaves blnActive False, so Active reports False and any poll tick exits at
    ''' once.
    ''' </summary>
    Private Sub TelnetIridiumGoSession_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Don't load if the main form and INI file weren't loaded
        If Globals.objMain Is Nothing Or Globals.objINIFile Is Nothing Then
            Return
        End If
        blnActive = True
        blnFormClosing = False
        Text = " Telnet Tortatra Session - STANDBY - Searching for a CMS site..."
        Globals.objMain.UpdateMainStatusBar(Nothing, Nothing, True)

        enmConnectionStatus = IridiumConnectionStates.Disconnected
        ShowConnectionStatus()

        ' Must run before the poll timer and status thread start, because they use the
        ' auto-connect setting and credentials it loads.
        LoadParameters()

        'Tell the Main form we're in Satellite Phone connect mode.
        Globals.SetSatPhoneMode(True)

        'Restore window location from last session 
        Globals.SetSessionWindow(Me, "Telnet Iridium", 600, 400)

        Globals.SetTextFontAndColors(txtTelnetSession, True)

        enmState = ELinkStates.Undefined
    End Sub

    ''' <summary>
    ''' Copies the "Iridium GO" INI section into fields; it runs at load and again after Settings is
    ''' accepted.
    ''' </summary>
    Private Sub LoadParameters()
        Globals.strAutoConnectTelnet = Globals.objINIFile.GetString("Iridium GO", "AutoConnect", "Disabled")
        strIridiumUserName = Globals.objINIFile.GetString("Iridium GO", "User Name", "guest")
        ' The password is stored encrypted in the INI file, unlike the other values in this
        ' section.
        strIridiumUserPassword = Globals.ReadEncryptedINIString("Iridium GO", "User Password", "guest")
        strIridiumPhoneNumber = Globals.objINIFile.GetString("Iridium GO", "Phone Number", "0088160000330")

        intIridiumConnectTimeout = Globals.objINIFile.GetInteger("Iridium GO", "Connect Timeout", intIridiumConnectTimeout)
        ' Example: a stored 60 becomes 120, and 120 is written back so the file also holds the
        ' floor value.
        If intIridiumConnectTimeout < 120 Then
            intIridiumConnectTimeout = 120
            Globals.objINIFile.WriteInteger("Iridium GO", "Connect Timeout", intIridiumConnectTimeout)
        End If

        blnDetailedLogging = Globals.objINIFile.GetBoolean("Iridium GO", "Detailed Logging", False)

        blnLogSatSignalStrength = Globals.objINIFile.GetBoolean("Iridium GO", "Log signal strength", False)

        blnAutoReconnect = Globals.objINIFile.GetBoolean("Iridium GO", "Auto Reconnect", True)
        ' Read as text and converted, so a non-numeric entry raises a conversion exception here.
        intMaxReconnectionTries = Convert.ToInt32(Globals.objINIFile.GetString("Iridium GO", "Max Reconnection Tries", "5"))

        intMinSignalStrength = Globals.objINIFile.GetInteger("Iridium GO", "Min Signal Strength", 2)

        ' The INI default differs from the field initializer, so a missing key gives 8772.
        intRemotePort = Globals.objINIFile.GetInteger("Iridium GO", "Port number", 8772)
    End Sub

    ''' <summary>
    ''' Activated fires every time the window regains focus; the static flag limits the startup work
    ''' to the first activation.
    ''' </summary>
    Private Sub TelnetIridiumGoSession_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated, MyBase.Shown
        'Do initialization after form is realized
        Static blnInitialized As Boolean
        Application.DoEvents()
        If Not blnInitialized Then
            blnInitialized = True
            'Activate the Thread object.
            'The Activated event is called multiple times.
            Text = " Iridium GO Telnet Tortatra Session"
            MessageBox.Show("Important notice" &
                            vbCr & "Tortatra support for Iridium GO will end on or around July 1, 2026.  After that, it will no longer be possible to use Iridium GO with this program.",
                            "Important notice", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            ' The status thread starts before the poll timer so device readiness is known when
            ' menus are first configured; it spends most of its time blocked in web service calls
            ' or sleeping.
            thrMonitorStatus = New Threading.Thread(AddressOf MonitorStatusThread)
            thrMonitorStatus.Priority = Threading.ThreadPriority.BelowNormal
            thrMonitorStatus.Start()

            If objB2Protocol IsNot Nothing Then objB2Protocol.Close()
            ' Must exist before tmrPoll starts, because every tick reads
            ' objB2Protocol.EnableConnectionTimeout.
            objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.CMS, True)

            ' No interval is set on this timer, so it ticks at the Timer default of 100 ms; each
            ' tick stops the timer and restarts it when done, so ticks never overlap.
            tmrPoll.Start()
        End If
    End Sub


    ''' <summary>
    ''' Must run on the UI thread; calls from other threads are reposted with BeginInvoke, and
    ''' errors from a form that is going away are swallowed.
    ''' </summary>
    Private Sub ShowConnectionStatus()
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New MethodInvoker(AddressOf ShowConnectionStatus))
            Catch
            End Try
            Exit Sub
        End If
        Dim strStatus As String = "Disconnected"
        Dim colStatus As Color = Color.Black
        Select Case enmConnectionStatus
            Case IridiumConnectionStates.Disconnected
                strStatus = "Disconnected"
            Case IridiumConnectionStates.Dialing
                strStatus = "Dialing"
                colStatus = Color.DarkBlue
            Case IridiumConnectionStates.Negotiating
                strStatus = "Negotiating"
                colStatus = Color.DarkBlue
            Case IridiumConnectionStates.Authenticated
                strStatus = "Authenticated"
                colStatus = Color.DarkBlue
                ' Starts the elapsed clock at Authenticated if it is not already running, so
                ' Connected can show the full time.
                If dttConnectTime = Nothing Then dttConnectTime = Date.UtcNow
            Case IridiumConnectionStates.Connected
                strStatus = "Connected"
                If dttConnectTime = Nothing Then
                    dttConnectTime = Date.UtcNow
                Else
                    ' Example: 95.4 seconds after dttConnectTime the Integer conversion gives 95,
                    ' and the label reads "Connected" followed by the FormatInterval text for 95.
                    Dim intElapsedSeconds As Integer = (Date.UtcNow - dttConnectTime).TotalSeconds
                    strStatus = strStatus & "  " & Globals.FormatInterval(intElapsedSeconds, True)
                End If
                colStatus = Color.DarkGreen
            Case IridiumConnectionStates.Terminating
                strStatus = "Terminating"
                colStatus = Color.DarkRed
            Case IridiumConnectionStates.Terminated
                strStatus = "Terminated"
                colStatus = Color.DarkRed
            Case Else
                strStatus = "(Unknown)"
                colStatus = Color.DarkRed
        End Select

        txtConnectionStatus.Text = "Connection status: " & strStatus
        txtConnectionStatus.ForeColor = colStatus
        barConnectionStatus.Refresh()
    End Sub

    ''' <summary>
    ''' Opens the telnet link to a CMS through Globals.ConnectToCMS and attaches the socket events;
    ''' the login itself happens later in tmrPoll_Tick as prompts arrive through queDataInput.
    ''' Returns True when a CMS accepted the TCP connection.
    ''' </summary>
    Private Function Connect() As Boolean
        SetStartEnabled(False)
        intTimeout = 0


        'Clean up the TCP object
        If objTCPPort IsNot Nothing Then
            ' Releases the previous socket, including the one created with the form, so
            ' ConnectToCMS can supply a fresh one.
            If objTCPPort IsNot Nothing Then objTCPPort.Connected = False
            objTCPPort = Nothing
        End If
        Log("*** Connecting to a CMS through port " & intRemotePort.ToString & "..." & vbCr)
        txtTelnetSession.Refresh()

        Application.DoEvents()

        'Reset everything
        objB2Protocol.ResetSession()

        objB2Protocol.SetCurrentMessageServer(Globals.strCMSMailServer)

        ' Set before connecting so the first prompt is read as the callsign request.
        enmState = ELinkStates.Callsign

        'Connect to a CMS
        Dim objCMS As TortatraInterop.Enumerations.CMSconnection
        ' Any configured port other than 8773 falls through to the 8772 call.
        If intRemotePort = 8773 Then
            objCMS = Globals.ConnectToCMS("", 8773, True, 200)
        Else
            'Port 8772 uses basic encryption
            objCMS = Globals.ConnectToCMS("", 8772, False, 200)
        End If

        Me.BringToFront()
        If objCMS Is Nothing Then
            enmState = ELinkStates.Undefined
            Log("*** Unable to connect to a CMS." & vbCr)
            ' Also drops the satellite internet link so it is not left up without a CMS session.
            IridiumDisconnect()
            Return False
        End If

        blnConnected = True

        intTimeout = 0
        Log("Successfully connected to a CMS.  Waiting for prompt from CMS..." & vbCr)

        Globals.objUsageStats.CountConnection()
        Globals.objUsageStats.CountConnectionCMS()

        'Save the socket object in a local so we can reuse "objTCPPort" for an inbound connection
        'while keeping this one open.
        objTCPPort = objCMS.objIPPort
        ' The returned socket becomes this session's port; its handlers are attached with
        ' AddHandler because no Handles clauses exist for this field.
        objTCPPort.Timeout = intIridiumIOTimeout
        AddHandler objTCPPort.OnConnected, AddressOf OnConnected
        AddHandler objTCPPort.OnDataIn, AddressOf OnDataIn
        AddHandler objTCPPort.OnDisconnected, AddressOf OnDisconnected
        AddHandler objTCPPort.OnError, AddressOf OnError

        strRemoteHost = objCMS.strCMSIP
        strRemoteHostName = objCMS.strCMSName
        strRemoteHostCity = objCMS.strCMSCity

        blnConnected = True
        enmState = ELinkStates.Callsign
        objB2Protocol.SetCurrentDownloadServer("Telnet:" & objCMS.strCMSName)

        'Turn on data input monitoring
        objTCPPort.AcceptData = True
        'The OnDataIn event won't start firing until the main form returns control
        'to the message loop.

        'If waiting to accept a connection on the existing socket, we'll wait here until a connect is accepted.  
        'Othrwise, we should be at the password stage.
        If enmState = ELinkStates.Callsign Then
            Log("*** Connected to " & strRemoteHostCity & " at " & Globals.TimeStampText(True) & vbCr)
            intTimeout = 0
            ' Stop becomes usable as soon as the TCP link exists, before the login finishes.
            SetStopEnabled(True)
            Return True
        Else
            objTCPPort.Linger = False
            If objTCPPort IsNot Nothing Then objTCPPort.Connected = False
            Log("*** No Connection to telnet server" & vbCr)
            enmState = ELinkStates.Undefined
            objTCPPort.Linger = False
            If objTCPPort IsNot Nothing Then objTCPPort.Connected = False
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes one frame to the CMS socket; on a would-block error it waits, trims the bytes already
    ''' sent and retries the same assignment.
    ''' </summary>
    Private Sub DataToSend(ByVal bytOutput() As Byte)
        'Send a B2 frame

        If Me.IsDisposed OrElse blnFormClosing OrElse objTCPPort Is Nothing Then Return

        On Error GoTo L0
        objTCPPort.DataToSendB = bytOutput
        Exit Sub

L0:
        If objTCPPort Is Nothing Then Exit Sub

        ' Counts the tries of this frame; Resume keeps the count, and each call starts at 0.
        Dim intTries As Integer
        ' Any error other than would-block, or one after 40 tries, falls out of the handler and
        ' the frame is dropped without notice.
        If intTries < 40 And Err.Description.StartsWith("Operation would block") Then
            'If the app becomes active before all bytes could be written, save 
            'the number of bytes sent and try again.
            Dim intSent As Integer = objTCPPort.BytesSent
            ' Example: a 100-byte frame with 40 bytes sent gives an upper bound of 59, so a
            ' 60-byte array receives bytes 40 to 99.
            If intSent > 0 Then
                'If this is a partial frame, weHave to set DataToSend just to what's left beyond
                'what's been sent so far, otherwise we'll prepend the real length to the
                'second send.
                Dim bytOut(bytOutput.Length - (intSent + 1)) As Byte
                Array.Copy(bytOutput, intSent, bytOut, 0, bytOut.Length)
                bytOutput = bytOut
            End If
            Threading.Thread.Sleep(1000)
            Application.DoEvents()
            intTries = intTries + 1
            ' Resume re-executes the statement that failed, the DataToSendB assignment, now with
            ' the trimmed buffer.
            Resume
        End If

    End Sub

    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
        'The B2 protocol  handler object asked us to terminate the CMS connection
        If blnDetailedLogging Then
            Log("[OnB2Abort] B2 requested CMS disconnect" & vbCr)
        End If
        If objTCPPort IsNot Nothing Then objTCPPort.Disconnect()
    End Sub

    ''' <summary>
    ''' Frames from B2Protocol go out through DataToSend, and the text is echoed to the log unless
    ''' binary transfer has turned echo off.
    ''' </summary>
    Private Sub OnB2DataToSend(ByVal bytData() As Byte) Handles objB2Protocol.B2DataToSend
        DataToSend(bytData)
        'If not sending binary data, echo it to the user
        If Not blnSuppressEcho Then Log("   " & GetString(bytData, 0, -1))
    End Sub

    ''' <summary>
    ''' Treats locally typed text as though it had arrived from the CMS.
    ''' </summary>
    Private Sub B2TextInput(ByVal strText As String) Handles objB2Protocol.B2TextInput
        'Treat text typed as received data
        objB2Protocol.B2DataReceived(GetBytes(strText))
    End Sub

    Private Sub OnB2Disconnect() Handles objB2Protocol.B2Disconnect
        'The B2 protocol handler object asked us to terminate the CMS connection
        If blnDetailedLogging Then
            Log("[OnB2Disconnect] B2 requested disconnect of CMS")
        End If
        If objTCPPort IsNot Nothing Then objTCPPort.Disconnect()
    End Sub

    ''' <summary>
    ''' FQ notifications are ignored.
    ''' </summary>
    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
        'We don't monitor for FQ until requested.
        Return

    End Sub

    Private Sub OnB2Log(ByVal strText As String) Handles objB2Protocol.B2Log
        Log(strText)
    End Sub

    ''' <summary>
    ''' Shares the B2TransferBinary event with OnB2TransferBinary; this handler controls echo, and
    ''' the other records the mode.
    ''' </summary>
    Private Sub OnB2SendingBinary(ByVal blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        'Supress echoing of data sent/received
        blnSuppressEcho = blnValue
    End Sub

    ''' <summary>
    ''' Status code 0 means the connection succeeded; any other code leaves the session marked
    ''' disconnected.
    ''' </summary>
    Private Sub OnConnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportConnectedEventArgs)
        If blnDetailedLogging Then
            Log("*** Connected" & vbCr)
        End If
        'We don't get this until after the connection has been established and we receive
        'the first incoming data.
        If e.StatusCode = 0 Then
            blnConnected = True
            enmState = ELinkStates.Callsign
        Else
            blnConnected = False
        End If
    End Sub

    ''' <summary>
    ''' Only enqueues the raw bytes, so all parsing happens in tmrPoll_Tick on the UI thread; the
    ''' queue is a synchronized wrapper, so enqueue and dequeue are serialized.
    ''' </summary>
    Private Sub OnDataIn(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs)
        'Received data from the CMS.  Enqueue as a byte array for monitoring thread to pick up.
        If blnDetailedLogging Then Log("*** CMS in: " & e.Text)
        queDataInput.Enqueue(e.TextB)
    End Sub

    Private Sub OnDisconnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDisconnectedEventArgs)
        'Emit a message to the terminal if our partner initiates disconnect (or the socket is closed locally)
        Log("*** TCP/IP Connection to CMS was lost.  Disconnecting..." & vbCr)
        ProcessDisconnected()
    End Sub

    ''' <summary>
    ''' Common teardown for a lost CMS link: it sets the state, notifies B2Protocol, then drops the
    ''' satellite link. It reposts itself to the UI thread when needed and does nothing once the
    ''' form is closing.
    ''' </summary>
    Private Sub ProcessDisconnected()
        If Me.IsDisposed OrElse blnFormClosing Then Return

        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New MethodInvoker(AddressOf ProcessDisconnected))
            Catch
            End Try
            Exit Sub
        End If

        enmState = ELinkStates.Disconnected
        Globals.blnRefreshRequest = True
        Log("*** Disconnected at " & Globals.TimeStampText(True) & vbCr)

        If objB2Protocol IsNot Nothing Then objB2Protocol.B2OnDisconnected()

        IridiumDisconnect()
        blnConnected = False
    End Sub


    ''' <summary>
    ''' Tears down on any socket error; failures during teardown are ignored so that the satellite
    ''' link is still dropped.
    ''' </summary>
    Private Sub OnError(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportErrorEventArgs)
        'Emit a message to the terminal if an I/O error occurs.
        Log("*** I/O error reported: " & e.Description & "  Disconnecting..." & vbCr)
        Try
            objTCPPort.Linger = False
            objTCPPort.Disconnect()
            If objB2Protocol IsNot Nothing Then objB2Protocol.B2OnDisconnected()
        Catch : End Try
        IridiumDisconnect()
        enmState = ELinkStates.Disconnected
    End Sub

    ''' <summary>
    ''' Enters Disconnecting, which the poll tick leaves out of the login timeout, and arms
    ''' tmrDisconnect with the delay in milliseconds (default 5000).
    ''' </summary>
    Private Sub Disconnect(Optional ByVal intInterval As Integer = 5000)
        enmState = ELinkStates.Disconnecting
        tmrDisconnect.Interval = intInterval
        tmrDisconnect.Start()
    End Sub

    ''' <summary>
    ''' Can be called from any thread; it appends to the session text box and copies the line to the
    ''' program's event log with a "TLN " prefix.
    ''' </summary>
    Private Sub Log(ByVal strEntry As String)
        'Add a line of status info to the trace in the terminal window
        If strEntry Is Nothing Then Return
        If blnFormClosing OrElse txtTelnetSession Is Nothing OrElse txtTelnetSession.IsDisposed Then Return
        If txtTelnetSession.InvokeRequired Then
            Try
                txtTelnetSession.BeginInvoke(New Action(Of String)(AddressOf Log), New Object() {strEntry})
            Catch
            End Try
            Exit Sub
        End If

        Try
            ' Example: "Connected" & vbCr becomes "Connected" & vbCrLf, and text with no line end
            ' gets vbCrLf appended.
            strEntry = strEntry.Replace(vbCr, vbCrLf)
            If Not strEntry.EndsWith(vbCrLf) Then strEntry = strEntry & vbCrLf
            txtTelnetSession.AppendText(strEntry)
            Globals.EventsLog("TLN " & strEntry, True)
        Catch
        End Try
    End Sub

    Private Sub OnB2TransferBinary(ByVal blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnBinaryTransfer = blnValue
    End Sub

    ''' <summary>
    ''' Refuses to close while blnConnected is True; otherwise blnFormClosing is set first so
    ''' logging, menu updates and the status thread stop reacting.
    ''' </summary>
    Private Sub TelnetIridiumGoSession_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        'Using this event so we don't risk host form being garbage collected before
        'FormClosed event is called.
        If blnConnected Then
            MsgBox("You can't close the session while a connection is active.")
            e.Cancel = True
            Exit Sub
        End If
        blnFormClosing = True

        'Make sure we no longer respond to TCPConection events
        If objTCPPort IsNot Nothing Then
            If objTCPPort.Connected Then
                objTCPPort.Connected = False
            End If
        End If

        ' Reset before IridiumDisconnect, which asks the device to drop its internet link if it
        ' reports any active status.
        enmIridiumConnecting = IridiumConnectingStates.Idle
        blnIridiumConnectionActive = False
        IridiumDisconnect()

        Globals.strCurrentSession = ""  'Close the current session.
        Globals.objMain.UpdateMainStatusBar("No active session.", "", False)
        Globals.MainForeground() 'Restore main window focus
    End Sub

    ''' <summary>
    ''' Final cleanup after the window closes: it closes B2Protocol, stops both timers, aborts the
    ''' status thread and releases the socket.
    ''' </summary>
    Private Sub TelnetIridiumGoSession_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        If objB2Protocol IsNot Nothing Then
            objB2Protocol.Close()
        End If

        Try
            'Turn off TCP worker task and timers
            tmrDisconnect.Stop()
        Catch
        End Try
        Try
            tmrPoll.Stop()
        Catch
        End Try

        blnFormClosing = True

        If thrMonitorStatus IsNot Nothing Then
            Try
                ' Abort ends the thread even while it is blocked in a web service call or
                ' sleeping; errors from the call are ignored.
                thrMonitorStatus.Abort()
            Catch
            End Try
            thrMonitorStatus = Nothing
        End If


        If objTCPPort IsNot Nothing Then
            objTCPPort.Linger = False 'Don't clean up the socket - just get rid of it
            objTCPPort.Connected = False 'Calling this also during cleanup can cause unhandled exceptions in IPPort
        End If

        'Restore Telnet server state to non-satellite phone mode
        Globals.SetSatPhoneMode(False)

        'Save window location (if in "Normal" mode)
        If WindowState = FormWindowState.Normal Then Globals.SaveSessionWindow(Me, "Telnet Iridium")

        blnActive = False
    End Sub

    ''' <summary>
    ''' After OK, the settings are reloaded and the session log is cleared.
    ''' </summary>
    Private Sub mnuSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetup.Click
        Dim frmSetup As New TelnetIridiumGoSetup
        If frmSetup.ShowDialog = Windows.Forms.DialogResult.OK Then
            LoadParameters()
            txtTelnetSession.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Prepares a fresh run: resets the reconnection counter and credential logging, records the
    ''' start time in the INI file and clears the log.
    ''' </summary>
    Private Sub mnuStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStart.Click
        SetStartEnabled(False)
        blnReportedCredentials = False
        Globals.objINIFile.WriteString("Iridium GO", "Last Session", Globals.FormatNetTime)
        txtTelnetSession.Clear()
        Log("***  ---  Starting Iridium GO connection  ---" & vbCr)
        intReconnectionTryCount = 0
        BeginConnecting()
        SetStartEnabled(True)
    End Sub

    ''' <summary>
    ''' Brings up the satellite internet link and then the CMS telnet link; a failed satellite
    ''' attempt schedules a retry through ConsiderReconnecting. When tmrPoll_Tick calls it, the
    ''' timer is already stopped, so no ticks run during the long wait in IridiumConnect.
    ''' </summary>
    Private Sub BeginConnecting()
        'Allow the session to hold off from starting until the Internet connectivity is enabled by the Iridium GO.
        Try
            tmrDisconnect.Stop()
        Catch
        End Try
        blnListening = False
        blnIridiumConnectionActive = True
        If IridiumConnect() Then
            Connect() 'Connect directly to the CMS rather than sending an SOLRITRA object connection request       
        Else
            Log("***  Iridium GO was unable to establish Internet connection." & vbCr)
            ConsiderReconnecting()
        End If
    End Sub

    ''' <summary>
    ''' Stops at once: cancels pending reconnection, asks the device to drop internet and closes the
    ''' CMS socket without waiting.
    ''' </summary>
    Private Sub mnuStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStop.Click
        enmIridiumConnecting = IridiumConnectingStates.Idle
        blnIridiumConnectionActive = False
        blnTryReconnecting = False
        IridiumDisconnect()

        'Immediately disconnect a link with the BPQ server.
        If objTCPPort IsNot Nothing Then objTCPPort.Connected = False

    End Sub

    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        'Close the current window.
        Close()
    End Sub


    Private Sub SetStartEnabled(ByVal blnEnabled As Boolean)
        If Me.IsDisposed OrElse blnFormClosing Then Return
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New Action(Of Boolean)(AddressOf SetStartEnabled), New Object() {blnEnabled})
            Catch
            End Try
            Exit Sub
        End If
        mnuStart.Enabled = blnEnabled
    End Sub

    Private Sub SetStopEnabled(ByVal blnEnabled As Boolean)
        If Me.IsDisposed OrElse blnFormClosing Then Return
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New Action(Of Boolean)(AddressOf SetStopEnabled), New Object() {blnEnabled})
            Catch
            End Try
            Exit Sub
        End If
        mnuStop.Enabled = blnEnabled
    End Sub

    Public Sub CenterFrequency(strCenterFrequency As String) Implements Session.CenterFrequency

    End Sub


    Public Sub CloseSession() Implements Session.CloseSession
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reports whether Start was enabled and, if it was, clicks it.
    ''' </summary>
    Public Function StartAutoSend() As Boolean Implements Session.StartAutoSend
        If mnuStart.Enabled Then
            mnuStart.PerformClick()
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub StartAutomaticConnection(strCallsign As String, intFrequency As Integer,
                                        Optional strMode As String = "",
                                        Optional strRelayOne As String = "",
                                        Optional strRelayTwo As String = "") Implements Session.StartAutomaticConnection

    End Sub

    Public Function TNCCommandToSend(strCommand As String) As Boolean Implements Session.TNCCommandToSend

    End Function

    ''' <summary>
    ''' Stop's enabled state serves as the in-progress flag; the poll tick enables Stop while the
    ''' device reports any status other than Disconnected or a satellite attempt is active.
    ''' </summary>
    Public Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
        Return (mnuStop.Enabled)
    End Function

    Public Function Radio() As Radio Implements Session.Radio

    End Function

    Public Sub RemoteCallsign(strCallsign As String) Implements Session.RemoteCallsign

    End Sub

    Public Sub ShowSession() Implements Session.ShowSession
        Globals.DialogForeground(Me)
    End Sub

    Public Function Active() As Boolean Implements Session.Active
        Return blnActive
    End Function

    ''' <summary>
    ''' Central scheduler on the UI thread. It updates menus, runs auto-connect and reconnection,
    ''' enforces the login timeout and feeds received data through the login steps to B2Protocol.
    ''' The timer is stopped on entry and restarted at the end, so a slow tick never overlaps the
    ''' next one.
    ''' </summary>
    Private Sub tmrPoll_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrPoll.Tick
        'Scheduler

        Static builder As New Text.StringBuilder
        Dim bytBytes As Byte()

        Static intPollCount As Integer = 0

        'Stop the timer from occurring until we're ready again
        Try
            tmrPoll.Stop()
        Catch
        End Try

        ' Returning here without restarting the timer ends polling for good.
        If Not blnActive Or blnFormClosing Then Return

        ' Text left by MonitorStatusThread is logged here, on the UI thread.
        If strMessageToPost <> "" Then
            Log(strMessageToPost & vbCr)
            strMessageToPost = ""
        End If

        'Configure available commands
        SetStartEnabled(blnIridiumCanStart And Not blnIridiumConnectionActive)
        ' Disconnected is the first enum member, so any nonzero value means the device is dialing,
        ' connected or in another active state.
        If (enmConnectionStatus <> 0) Or blnIridiumConnectionActive Then
            SetStopEnabled(True)
        Else
            SetStopEnabled(False)
        End If
        If blnCanAccessIridium And Not blnGPSPoweredOn Then
            mnuGPSOn.Enabled = True
        Else
            mnuGPSOn.Enabled = False
        End If

        ' The auto-connect countdown is recomputed only when the global setting text changes.
        If Globals.strAutoConnectTelnet <> strAutoConnect Then
            strAutoConnect = Globals.strAutoConnectTelnet
            intAutoConnectInitCount = Globals.ParseInterval(strAutoConnect)
            Dim strMsg As String = "Time to next Autoconnect = " & Globals.FormatInterval(intAutoConnectInitCount, False)
            intAutoConnectCount = intAutoConnectInitCount
        End If

        ' Runs on every 10th tick, roughly once a second at the default interval plus processing
        ' time.
        If (intPollCount Mod 10 = 0) Then
            ' The countdown stops at 0, and -1 (disabled) is left unchanged.
            If intAutoConnectCount > 0 Then intAutoConnectCount -= 1
            ' A pending retry waits until the status thread reports the device ready, meaning
            ' disconnected with enough signal.
            If blnTryReconnecting Then
                If blnIridiumCanStart Then
                    blnTryReconnecting = False
                    Log("***  Automatic reconnection attempt initiated.  Try " & intReconnectionTryCount.ToString & " of " & intMaxReconnectionTries.ToString & vbCr)
                    BeginConnecting()
                Else
                    lblStatus.Text = "Automatic reconnection attempt pending"
                    lblStatus.ForeColor = Color.Black
                End If
            End If

            ' Uses the same lock as UpdateStatus, so the status thread cannot replace the line
            ' while it is being read.
            SyncLock objStatusLock

                'The high-order field of the status line is not monitored when not in listen mode.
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

        intPollCount += 1

        'Process auto connection logic.
        If blnConnected Then
            'Reset the autoconnect timer when connected.
            intAutoConnectCount = intAutoConnectInitCount

        ElseIf mnuStart.Enabled Then
            'If not handling an active outbound connection request from telnet...
            'Try a telnet connect if autoconnect seconds have elapsed
            Dim intRemaining As Integer = intAutoConnectCount
            ' Example: with an initial count of 3600, the connect fires after 3600 countdown
            ' passes; setting the count to -1 keeps it from firing again until a connection resets
            ' the countdown. This path calls Connect directly, without IridiumConnect.
            If intAutoConnectInitCount > 0 And intAutoConnectCount = 0 Then
                intAutoConnectCount = -1
                Log("")

                'Turn off the Disconnect timer
                Try
                    tmrDisconnect.Stop()
                Catch
                End Try

                txtTelnetSession.Clear()
                Connect()
                'Iridium is always a connection, not session.
                'Start the poll timer watching for the CMS prompt.
                tmrPoll.Start()
                ' Exits early, so the timer is restarted just above instead of at the end of the
                ' method.
                Exit Sub
            End If
        End If
        ' While B2Protocol has its connection timeout disabled, the counter is held at zero and no
        ' timeout can occur.
        If objB2Protocol.EnableConnectionTimeout = False Then intTimeout = 0
        ' Only login states count; once the state reaches Commands or a disconnect state, the
        ' counter stops growing.
        If enmState <> ELinkStates.Undefined And enmState <> ELinkStates.Commands And
            enmState <> ELinkStates.Disconnecting And enmState <> ELinkStates.Disconnected And
            enmState <> ELinkStates.Disconnecting Then

            'These states only happen preceding a complete connection
            intTimeout += 1                            'Time since some action occurred
            ' Example: the default 200-second setting gives a limit of 2000 ticks, while Accepted
            ' gets a fixed 18000.
            Dim timeLimit As Integer = intIridiumConnectTimeout * 10    'Allowed interval
            Select Case enmState
                Case ELinkStates.Accepted
                    'Lots of slow stuff to do here - including waiting an unknown length
                    '     of time for a connection attempt.
                    timeLimit = 18000
            End Select

            If intTimeout > timeLimit Then
                intTimeout = 0
                Log("*** Timeout.  No connection to Tortatra CMS (" & strRemoteHostName & ") at " &
                    Format(Date.UtcNow, "yyyy\/MM\/dd HH\:mm UTC") & vbCr)
                ' Dropping and disposing the socket and then running ProcessDisconnected also
                ' drops the satellite link.
                If objTCPPort IsNot Nothing Then
                    objTCPPort.Connected = False
                    Try
                        objTCPPort.Dispose()
                    Catch
                    End Try
                    objTCPPort = Nothing

                    ProcessDisconnected()

                End If
                blnConnected = False
            End If
        End If

        'Go handle the next frame if one has just arrived
        Do While True
            ' Dequeue on an empty queue throws, and that exception is what ends the loop.
            Try
                bytBytes = queDataInput.Dequeue
            Catch
                Exit Do
            End Try
            Dim strBuffer As String = Globals.ByteArrayToString(bytBytes)
            Globals.IoTrace("In from CMS (" & enmState.ToString & ") ", strBuffer)

            'Sometimes we get the CMS greeting line before sending the callsign prompt\
            If enmState = ELinkStates.Password AndAlso strBuffer.ToUpper.Contains("CALLSIGN :") Then
                ' If the CMS repeats its callsign prompt after the state has moved to Password, go
                ' back so the callsign is sent again; with Option Compare Text and ToUpper the
                ' match ignores case.
                enmState = ELinkStates.Callsign
            End If

            Select Case enmState

                ' Any received chunk containing a colon is taken to be the callsign prompt.
                Case ELinkStates.Callsign
                    'We're waiting for a tortatra CMS to ask for our call.
                    'Don't let XX-T cause a problem with users who are using normal rmsgw
                    '   logins with their SOLRITRA Express callsigns.
                    '   GetString with 3 params will decode a single 0x0d
                    '   byte rather than crashing on it.
                    If GetString(bytBytes, 0, -1).IndexOf(":") <> -1 Then
                        If blnDetailedLogging Then Log("*** Sending our callsign to CMS")

                        ' Radio-only sessions log in with the base callsign plus "-T"; other
                        ' sessions use the full callsign.
                        If Globals.blnRadioOnlySession Then
                            'We aren't limiting logins from incoming callsigns to "participating" callsigns.  Add a "-T" to the login string 
                            '  so incoming mail from unregistered connecting stations will stay pending.
                            DataToSend(GetBytes(GetBaseCallsign(strMyCallsign) & "-T" & vbCr))
                        Else
                            DataToSend(GetBytes(strMyCallsign & vbCr))
                        End If
                        ' From Password, the next chunk that contains a colon is answered with the
                        ' password line.
                        enmState = ELinkStates.Password
                    End If

                ' Answers the password prompt; after that the state is Accepted, so all later data
                ' goes to B2Protocol.
                Case ELinkStates.Password
                    'If we get another prompt for the callsign, we may have disconnected from the server
                    If GetString(bytBytes, 0, -1).IndexOf(":") <> -1 Then
                        If blnDetailedLogging Then Log("*** Sending telnet password to CMS")
                        DataToSend(GetBytes("CMSTelnet" & vbCr))

                        'From here on, if we see a callsign returned from the CMS, that's actually the
                        'CMS telling US who we're talking to.
                        enmState = ELinkStates.Accepted
                        'The CMS doesn't send a prompt after the password
                        objB2Protocol.B2OnConnected("SELSALOR", blnListening)
                    End If

                ' The first chunk received in this state is passed to B2Protocol as the identity
                ' of the remote station.
                Case ELinkStates.IncomingCallsign
                    'The first data we got back is the callsign of the other connecting station.
                    Dim strStarStuff As String = GetString(bytBytes, 0, -1)
                    objB2Protocol.B2OnConnected(strStarStuff, True)

                ' Counts the received bytes and hands every other chunk to B2Protocol for the
                ' message exchange.
                Case Else
                    ' Pass control to B2 Forwarding to exchange messages.
                    intMsgReceiveBytes += bytBytes.Length
                    objB2Protocol.B2DataReceived(bytBytes)
            End Select

            If queDataInput.Count <= 0 Then Exit Do
        Loop

        tmrPoll.Start()
    End Sub

    ''' <summary>
    ''' Asks the device, through its web service, to enable internet and dial. It then blocks the UI
    ''' thread, while still pumping messages, until MonitorStatusThread reports Connected, the
    ''' attempt is marked Failed, or intIridiumConnectTimeout seconds pass. Returns True only when
    ''' the device reports Connected.
    ''' </summary>
    Private Function IridiumConnect() As Boolean
        enmIridiumConnecting = IridiumConnectingStates.Idle
        dttConnectTime = Nothing

        ' Refuses a second connection while the device already reports Connected.
        If enmConnectionStatus = IridiumConnectionStates.Connected Then
            'Don't try to connect if we're already connected.
            MsgBox("A connection is already active on the Iridium GO.  You cannot start another one.", vbExclamation)
            Return False
        End If

        enmIridiumConnecting = IridiumConnectingStates.TryingToConnect

        Log("***  Initializing the Iridium GO..." & vbCr)

        Dim aryOptions() As SOLRITRA_Express.IridiumGo.sdk_generic_option_t = Nothing
        Dim aryRequest() As SOLRITRA_Express.IridiumGo.sdk_task_request_t = Nothing

        If blnDetailedLogging Then Log("*** Set connection parameters." & vbCr)
        ' These options are sent together as one SetParameters task: turn the link on, limit the
        ' firewall to the listed TCP ports, forward DNS and set the dial number.
        AddOption(aryOptions, "set state", "true", "bool")
        AddOption(aryOptions, "Firewall allow all traffic", "false", "bool")
        AddOption(aryOptions, "Firewall exceptions", "all-8772-tcp;all-8773-tcp;all-443-tcp;all-8085-tcp;all-80-tcp", "bool")
        AddOption(aryOptions, "Enable DNS forwarding", "true", "bool")
        AddOption(aryOptions, "Dial number", strIridiumPhoneNumber, "bool")
        AddRequest(aryRequest, SOLRITRA_Express.IridiumGo.EnumTask.SetParameters, aryOptions)

        Dim objCredentials As SOLRITRA_Express.IridiumGo.sdk_user_credentials_t = GetUserCredentials()

        Log("***  Requesting Iridium GO establish Internet connection.  Satellite signal = " & intSatelliteSignal.ToString & "/5" & vbCr)

        If blnDetailedLogging Then Log("***  Phone number = " & strIridiumPhoneNumber & ", User name = " & strIridiumUserName & vbCr)
        Dim objResults As SOLRITRA_Express.IridiumGo.sdk_task_perform_response_t
        Try
            Dim objWS As New SOLRITRA_Express.IridiumGo.sdkClient
            ' Serialized through objDeviceLock with the status thread's queries.
            SyncLock objDeviceLock
                If blnDetailedLogging Then Log("*** Sending connect command" & vbCr)
                enmIridiumConnecting = IridiumConnectingStates.ConnectCommandSent
                objResults = CallDevice(Function() objWS.performTask(objCredentials, aryRequest))
            End SyncLock
            If blnDetailedLogging Then Log("*** Connect command sent.  Waiting for reports on connection progress." & vbCr)
        Catch ex As Exception
            enmIridiumConnecting = IridiumConnectingStates.Idle
            Log("***  Exception on connect command to Iridium GO: " & Err.Description & vbCr)
            Return False
        End Try

        ' A nonzero top-level error ends the attempt before any task result is read.
        If objResults.error <> 0 Then
            enmIridiumConnecting = IridiumConnectingStates.Idle
            Log("***  Iridium GO returned result error: " & objResults.error.ToString & vbCr)
            Return False
        End If

        ' Only one task was sent, so its result is the first entry; codes 0 and 1 go on to the
        ' wait, while 2, 3, 4 and any other code end the attempt.
        Dim intCode As Integer = objResults.taskResults(0).responseCode
        Select Case intCode
            Case 0
            Case 1
                Log("***  Iridium GO reports connection is being established" & vbCr)
            Case 2
                Log("***  Iridium GO reports it is deactivating Internet service" & vbCr)
                enmIridiumConnecting = IridiumConnectingStates.Idle
                Return False
            Case 3
                Log("***  Iridium GO reports a connection is already active." & vbCr)
                enmIridiumConnecting = IridiumConnectingStates.Idle
                Return False
            Case 4
                enmIridiumConnecting = IridiumConnectingStates.Idle
                Log("***  Iridium GO reports no active connection detected." & vbCr)
                Return False
            Case Else
                enmIridiumConnecting = IridiumConnectingStates.Idle
                Log("***  Iridium GO returned error response code: " & intCode.ToString & vbCr)
                Return False

        End Select

        Log("***  Waiting for Iridium GO to establish Internet connection..." & vbCr)
        Dim timedOut As Boolean = False
        Dim startTime As DateTime = Date.UtcNow
        Dim stopTime As DateTime = Date.UtcNow.AddSeconds(intIridiumConnectTimeout)
        ' Each pass sleeps 200 ms and pumps messages; both exit conditions are changed by
        ' MonitorStatusThread on its own thread. Example: with a 120-second timeout this is at
        ' most about 600 passes.
        Do While enmConnectionStatus <> IridiumConnectionStates.Connected And enmIridiumConnecting <> IridiumConnectingStates.Failed
            If Date.UtcNow > stopTime Then
                timedOut = True
                Exit Do
            End If
            Threading.Thread.Sleep(200)
            Application.DoEvents()
        Loop
        Dim elapsedTime As Double = (Date.UtcNow - startTime).TotalSeconds
        If blnDetailedLogging Then Log("*** Time waiting for connection = " & elapsedTime.ToString & vbCr)

        If enmConnectionStatus = IridiumConnectionStates.Connected Then
            If blnDetailedLogging Then Log("*** Iridium GO successfully connected to the Internet." & vbCr)
            enmIridiumConnecting = IridiumConnectingStates.Connected
            If dttConnectTime = Nothing Then dttConnectTime = Date.UtcNow
            Return True
        Else
            If timedOut Then
                Log("*** Iridium GO connection failed due to timeout.  Current timeout value is " & intIridiumConnectTimeout.ToString & " seconds." & vbCr)
            Else
                Log("*** Iridium GO connection failed." & vbCr)
            End If
            enmIridiumConnecting = IridiumConnectingStates.Idle
            ' On failure, the device is told to drop whatever it has started.
            IridiumDisconnect()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends a SetState task that turns internet off. It returns True without any call when the
    ''' device is unreachable or already reports Disconnected, clearing blnIridiumConnectionActive;
    ''' once a call is attempted, blnConnected and blnIridiumConnectionActive are cleared whatever
    ''' the outcome.
    ''' </summary>
    Private Function IridiumDisconnect() As Boolean
        'Drop the internet connectivity from the Iridium GO.
        'Return True if successful

        If Not blnCanAccessIridium OrElse enmConnectionStatus = 0 Then
            blnIridiumConnectionActive = False
            Return True
        End If
        ' Marking Failed makes any running IridiumConnect wait loop exit on its next pass.
        enmIridiumConnecting = IridiumConnectingStates.Failed 'Cause an existing thread to stop.

        Log("***  Disconnecting Iridium GO." & vbCr)
        Dim aryOptions() As SOLRITRA_Express.IridiumGo.sdk_generic_option_t = Nothing
        Dim aryRequest() As SOLRITRA_Express.IridiumGo.sdk_task_request_t = Nothing

        AddOption(aryOptions, "set state", "false", "bool")
        AddRequest(aryRequest, SOLRITRA_Express.IridiumGo.EnumTask.SetState, aryOptions)

        Dim objCredentials As SOLRITRA_Express.IridiumGo.sdk_user_credentials_t = GetUserCredentials()
        ' Uses the request-object overload of performTask, so the results are read through
        ' .parameters.
        Dim objParams As New SOLRITRA_Express.IridiumGo.performTaskRequest
        objParams.userCredentials = objCredentials
        objParams.taskList = aryRequest

        If blnDetailedLogging Then Log("*** Send disconnect command" & vbCr)
        Dim objResults As SOLRITRA_Express.IridiumGo.performTaskResponse
        Try
            Dim objWS As New SOLRITRA_Express.IridiumGo.sdkClient
            SyncLock objDeviceLock
                objResults = CallDevice(Function() objWS.performTask(objParams))
            End SyncLock
        Catch ex As Exception
            Log("*** Exception doing disconnect: " & ex.Message & vbCr)
            blnConnected = False
            blnIridiumConnectionActive = False
            Return False
        End Try
        blnConnected = False
        blnIridiumConnectionActive = False

        If objResults.parameters.error <> 0 Then
            If blnDetailedLogging Then Log("*** Error code on disconnect. " & objResults.parameters.error.ToString & vbCr)
            Return False
        End If

        ' Response codes 0 and 1 count as success.
        Select Case objResults.parameters.taskResults(0).responseCode
            Case 0, 1
                'Disconnect in progress
                Return True
            Case Else
                Return False
        End Select


    End Function

    ''' <summary>
    ''' Makes a device web service call from the UI thread without the UI synchronization context:
    ''' under Mono the reply can otherwise be posted to the UI thread that is blocked waiting for
    ''' it, and the call hangs until its timeout.
    ''' </summary>
    Private Function CallDevice(Of T)(fncCall As Func(Of T)) As T
        Dim objContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        Try
            Return fncCall()
        Finally
            Threading.SynchronizationContext.SetSynchronizationContext(objContext)
        End Try
    End Function

    ''' <summary>
    ''' Schedules one more satellite attempt unless auto-reconnect is off or the limit is reached.
    ''' Example: with a limit of 5, failures 1 to 5 each schedule a retry and the sixth does not;
    ''' only Start resets the counter.
    ''' </summary>
    Private Sub ConsiderReconnecting()
        If Not blnAutoReconnect Then Return
        If intReconnectionTryCount >= intMaxReconnectionTries Then Return
        intReconnectionTryCount += 1
        blnTryReconnecting = True
    End Sub

    ''' <summary>
    ''' Sends a single PowerOnGPS task; an exception or any response code other than 0 or 1 returns
    ''' False.
    ''' </summary>
    Private Function IridiumActivateGPS() As Boolean

        'Power on the GPS of the Iridium GO.
        'Return True if successful
        Dim aryRequest() As SOLRITRA_Express.IridiumGo.sdk_task_request_t = Nothing

        AddRequest(aryRequest, SOLRITRA_Express.IridiumGo.EnumTask.PowerOnGPS)

        Dim objCredentials As SOLRITRA_Express.IridiumGo.sdk_user_credentials_t = GetUserCredentials()
        Dim objParams As New SOLRITRA_Express.IridiumGo.performTaskRequest
        objParams.userCredentials = objCredentials
        objParams.taskList = aryRequest

        If blnDetailedLogging Then Log("*** Activate GPS." & vbCr)
        Dim objResults As SOLRITRA_Express.IridiumGo.performTaskResponse
        Try
            Dim objWS As New SOLRITRA_Express.IridiumGo.sdkClient
            SyncLock objDeviceLock
                objResults = CallDevice(Function() objWS.performTask(objParams))
            End SyncLock
        Catch
            Return False
        End Try

        Select Case objResults.parameters.taskResults(0).responseCode
            Case 0, 1
                Return True
            Case Else
                Return False
        End Select


    End Function

    ''' <summary>
    ''' Background loop that queries the device every intStatusInterval ms until the form closes. It
    ''' owns enmConnectionStatus, blnCanAccessIridium, blnIridiumCanStart and blnGPSPoweredOn,
    ''' builds the status line, and advances enmIridiumConnecting so IridiumConnect can finish. It
    ''' reaches the UI only through UpdateStatus, strMessageToPost and Log.
    ''' </summary>
    Private Sub MonitorStatusThread()
        Dim strStatus As String
        Dim blnHaveValidLocation As Boolean = False

        UpdateStatus("Checking device status")
        Do While Not blnFormClosing
            Dim dicStatus As Dictionary(Of String, String) = GetStatus()
            ' Nothing from GetStatus means the web service call failed, so all readiness flags are
            ' cleared and any pending reconnection is cancelled.
            If IsNothing(dicStatus) Then
                UpdateStatus("*Error: Unable to access the Iridium GO.  Please connect to the Iridium Wi-Fi network.")
                enmConnectionStatus = IridiumConnectionStates.Disconnected
                blnCanAccessIridium = False
                blnIridiumCanStart = False
                blnTryReconnecting = False
                enmIridiumConnecting = IridiumConnectingStates.Idle
            Else
                blnCanAccessIridium = True
                strStatus = ""

                Dim strTmp As String = GetItem(dicStatus, "Iridium signal strength")
                intSatelliteSignal = Convert.ToInt32(strTmp)
                strStatus = strStatus & "Satellite signal = " & strTmp & "/5"

                strStatus = strStatus & ", Battery = " & GetItem(dicStatus, "Battery capacity") & "%"

                strTmp = GetItem(dicStatus, "Iridium registration")
                If strTmp = "registered" Then
                Else
                    strStatus = strStatus & ", " & strTmp
                End If

                ' Logs only changes, and at most once every 10 seconds; a change inside that
                ' window is logged on a later pass, because intPreviousSignalStrength is not
                ' updated until then.
                If blnLogSatSignalStrength And intPreviousSignalStrength <> intSatelliteSignal Then
                    If (Date.UtcNow - dttLastSignalLog).TotalSeconds >= 10 Then
                        Log("*** Satellite signal strength = " & intSatelliteSignal.ToString & vbCr)
                        dttLastSignalLog = Date.UtcNow
                        intPreviousSignalStrength = intSatelliteSignal
                    End If
                End If

                Dim enmTemp As IridiumConnectionStates
                Dim strIridiumConnectionStatus As String = GetItem(dicStatus, "Internet connection status")
                If strIridiumConnectionStatus <> "" Then
                    ' The status text is converted into the enum by number, so "4" becomes
                    ' Connected; empty text counts as Disconnected.
                    enmTemp = strIridiumConnectionStatus
                Else
                    enmTemp = IridiumConnectionStates.Disconnected
                End If
                If enmTemp <> enmConnectionStatus Then
                    If blnDetailedLogging Then Log("*** New connection status: " & enmTemp.ToString & vbCr)
                    ' Going from Connected straight to Disconnected reports the total connection
                    ' time; any other active state that drops to Disconnected posts a shorter
                    ' message.
                    If enmConnectionStatus = IridiumConnectionStates.Connected And
                        enmTemp = IridiumConnectionStates.Disconnected Then
                        'Disconnect
                        If dttConnectTime <> Nothing And enmConnectionStatus = IridiumConnectionStates.Connected Then
                            Dim intElapsedSeconds As Integer = (Date.UtcNow - dttConnectTime).TotalSeconds
                            strMessageToPost = "***  Iridium GO connection ended.  Total connection time = " & Globals.FormatInterval(intElapsedSeconds, False)
                        Else
                            strMessageToPost = "***  Iridium GO connection ended."
                        End If
                    ElseIf enmConnectionStatus <> IridiumConnectionStates.Disconnected And
                        enmTemp = IridiumConnectionStates.Disconnected Then
                        'Log disconnection
                        strMessageToPost = "***  Iridium GO disconnected."
                    End If
                    enmConnectionStatus = enmTemp
                    ' Any status other than Disconnected during an attempt means progress; a fall
                    ' back to Disconnected while InProgress marks the attempt Failed and ends
                    ' IridiumConnect's wait.
                    If enmConnectionStatus <> IridiumConnectionStates.Disconnected And
                        enmIridiumConnecting <> IridiumConnectingStates.Idle Then
                        enmIridiumConnecting = IridiumConnectingStates.InProgress
                    ElseIf enmConnectionStatus = IridiumConnectionStates.Disconnected And
                        enmIridiumConnecting = IridiumConnectingStates.InProgress Then
                        enmIridiumConnecting = IridiumConnectingStates.Failed
                    End If
                End If

                ' Example: a signal of 1 with the default minimum of 2 keeps Start disabled even
                ' while the device is disconnected.
                If enmConnectionStatus = IridiumConnectionStates.Disconnected And intSatelliteSignal >= intMinSignalStrength Then
                    blnIridiumCanStart = True
                Else
                    blnIridiumCanStart = False
                End If

                strTmp = GetItem(dicStatus, "Is GPS powered on")
                If strTmp = "true" Then
                    blnGPSPoweredOn = True
                Else
                    blnGPSPoweredOn = False
                    strStatus = strStatus & ", GPS powered off"
                End If

                strTmp = GetItem(dicStatus, "Valid location data")
                If strTmp = "true" Then
                    'Found a valid GPS position
                    blnHaveValidLocation = True

                    Dim strGPSSource As String = GetItem(dicStatus, "Location source")
                    Dim strLatHemi As String = "N"
                    Dim strLat As String = GetItem(dicStatus, "Latitude")
                    Dim dblLat As Double = 0
                    Try
                        dblLat = Globals.ConvertStringToDouble(strLat, "")
                    Catch
                        blnHaveValidLocation = False
                    End Try
                    Dim dblAbsLat As Double = dblLat
                    ' Example: latitude -33.5 becomes hemisphere S with 33 degrees and 30.00
                    ' minutes, shown as "Lat. = 33-30.00S".
                    If dblAbsLat < 0 Then
                        strLatHemi = "S"
                        dblAbsLat = -dblAbsLat
                    End If
                    Dim strLongHemi As String = "E"
                    Dim strLong As String = GetItem(dicStatus, "Longitude")
                    Dim dblLong As Double = 0
                    Try
                        dblLong = Globals.ConvertStringToDouble(strLong, "")
                    Catch
                        blnHaveValidLocation = False
                    End Try
                    Dim dblAbsLong As Double = dblLong
                    ' Example: longitude -151.25 becomes hemisphere W with 151 degrees and 15.00
                    ' minutes, shown as "151-15.00W".
                    If dblAbsLong < 0 Then strLongHemi = "W" : dblAbsLong = -dblAbsLong
                    Dim intDegLat As Integer = Math.Floor(dblAbsLat)
                    Dim dblMinLat As Double = (dblAbsLat - intDegLat) * 60
                    Dim intDegLong As Integer = Math.Floor(dblAbsLong)
                    Dim dblMinLong As Double = (dblAbsLong - intDegLong) * 60
                    Dim strTmpPosition As String = "Lat. = " & Format(intDegLat, "00") & "-" & Globals.ConvertDoubleToString(dblMinLat, "00.00") & strLatHemi &
                        ", Long. = " & Format(intDegLong, "000") & "-" & Globals.ConvertDoubleToString(dblMinLong, "00.00") & strLongHemi
                    ' Source "1" is labelled GPS; any other source is labelled Iridium.
                    If strGPSSource = "1" Then
                        strStatus = strStatus & ", GPS " & strTmpPosition
                    Else
                        strStatus = strStatus & ", Iridium " & strTmpPosition
                    End If

                    Dim strSogKnots As String = GetItem(dicStatus, "Ground speed")

                    Dim dblSpeed As Double = 0
                    Try
                        ' Example: a reading of 10 gives 19.44; a parse error leaves 0.
                        dblSpeed = Globals.ConvertStringToDouble(strSogKnots, "") * (3600.0 / 1852.0) 'm/s to knots

                    Catch
                    End Try
                    Dim strCOG As String = GetItem(dicStatus, "Direction")
                    Dim intCOG As Integer = 0
                    Try
                        intCOG = Math.Round(Globals.ConvertStringToDouble(strCOG, ""))
                    Catch
                    End Try

                    Dim strFix As String = GetItem(dicStatus, "GPS fix")
                    ' Only a fix from source "1" with both coordinates parsed is passed to
                    ' Globals.SetGPSPosition, and a log line appears only when that call reports
                    ' the position report was updated.
                    If blnHaveValidLocation And strFix = "true" And strGPSSource = "1" Then
                        'From external GPS.  Treat this as a live position report.
                        Dim blnReportUpdated As Boolean = False
                        If Globals.SetGPSPosition(dblLat, dblLong, dblSpeed, intCOG, blnReportUpdated) Then
                            If blnReportUpdated Then
                                Log("***  Updated grid square from GPS position: " & Globals.strMyGridSquare)
                            End If

                        End If
                    End If
                End If
                UpdateStatus(strStatus)
            End If
            Threading.Thread.Sleep(intStatusInterval)
        Loop
        ' Reached once blnFormClosing ends the loop; the reference is cleared here.
        thrMonitorStatus = Nothing
    End Sub

    ''' <summary>
    ''' Called from the status thread; tmrPoll_Tick reads the line under the same lock.
    ''' </summary>
    Private Sub UpdateStatus(ByVal strNewStatus As String)
        SyncLock objStatusLock
            strStatusLine = strNewStatus
        End SyncLock
    End Sub
    ''' <summary>
    ''' Check for and return the value of an item in the status dictionary.
    ''' </summary>
    ''' <param name="dicItems"></param>
    ''' <param name="strName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetItem(ByVal dicItems As Dictionary(Of String, String), ByVal strName As String) As String
        ' A missing name returns an empty string, so callers can compare the value without
        ' checking the key first.
        If dicItems.ContainsKey(strName) Then
            Return dicItems(strName)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Makes one getStatus call under objDeviceLock and flattens the result into name/value pairs,
    ''' keeping the first value when a name repeats. Any exception, including an unreachable device,
    ''' returns Nothing.
    ''' </summary>
    Private Function GetStatus(Optional strType As String = "all") As Dictionary(Of String, String)
        Dim aryResults As Dictionary(Of String, String) = Nothing

        Try
            Dim objWS As New SOLRITRA_Express.IridiumGo.sdkClient
            Dim req As New SOLRITRA_Express.IridiumGo.getStatusRequest
            req.userCredentials = GetUserCredentials()
            Dim objResults As SOLRITRA_Express.IridiumGo.getStatusResponse
            SyncLock objDeviceLock
                objResults = objWS.getStatus(req)
            End SyncLock
            Dim aryStatusResults() As SOLRITRA_Express.IridiumGo.sdk_status_t = objResults.statusOutput.status
            aryResults = New Dictionary(Of String, String)
            Dim b As New Text.StringBuilder
            For Each status As SOLRITRA_Express.IridiumGo.sdk_status_t In aryStatusResults
                If Not aryResults.ContainsKey(status.name) Then aryResults.Add(status.name, status.value)
            Next
        Catch
            Return Nothing
        End Try
        Return aryResults
    End Function

    ''' <summary>
    ''' Add a task request to perform with the Iridium GO
    ''' </summary>
    ''' <param name="aryRequest">Array containing tasks being addedd to</param>
    ''' <param name="intTaskID">Task ID, from SOLRITRA_Express.IridiumGo.EnumTask</param>
    ''' <param name="aryOptions">Array of optional task parameters</param>
    ''' <remarks></remarks>
    Public Sub AddRequest(ByRef aryRequest() As SOLRITRA_Express.IridiumGo.sdk_task_request_t, ByVal intTaskID As Integer, Optional ByVal aryOptions() As SOLRITRA_Express.IridiumGo.sdk_generic_option_t = Nothing)
        ' Grows the array by one on each call, and Nothing starts a one-element array. Example:
        ' after two calls the upper bound is 1.
        Dim intPtr As Integer
        If aryRequest Is Nothing Then
            intPtr = 0
            ReDim aryRequest(0)
        Else
            intPtr = aryRequest.GetUpperBound(0)
            intPtr += 1
            ReDim Preserve aryRequest(intPtr)
        End If
        aryRequest(intPtr) = New SOLRITRA_Express.IridiumGo.sdk_task_request_t
        aryRequest(intPtr) = New SOLRITRA_Express.IridiumGo.sdk_task_request_t
        aryRequest(intPtr).taskID = intTaskID
        If Not aryOptions Is Nothing Then
            ' Options are attached only when given; PowerOnGPS is sent without any.
            aryRequest(intPtr).options = aryOptions
        End If
    End Sub

    ''' <summary>
    ''' Uses the same one-at-a-time growth as AddRequest; the data type defaults to "bool".
    ''' </summary>
    Public Sub AddOption(ByRef aryOptions() As SOLRITRA_Express.IridiumGo.sdk_generic_option_t, ByVal strName As String, ByVal strValue As String, Optional ByVal strDataType As String = "bool")
        Dim intPtr As Integer
        If aryOptions Is Nothing Then
            intPtr = 0
            ReDim aryOptions(0)
        Else
            intPtr = aryOptions.GetUpperBound(0)
            intPtr += 1

            ReDim Preserve aryOptions(intPtr)
        End If
        aryOptions(intPtr) = New SOLRITRA_Express.IridiumGo.sdk_generic_option_t
        aryOptions(intPtr) = New SOLRITRA_Express.IridiumGo.sdk_generic_option_t
        aryOptions(intPtr).name = strName
        aryOptions(intPtr).value = strValue
        aryOptions(intPtr).dataType = strDataType
    End Sub

    ''' <summary>
    ''' Built fresh for every device request from the name and password loaded by LoadParameters.
    ''' </summary>
    Public Function GetUserCredentials() As SOLRITRA_Express.IridiumGo.sdk_user_credentials_t

        Dim objReturn As New SOLRITRA_Express.IridiumGo.sdk_user_credentials_t
        objReturn.userName = strIridiumUserName
        objReturn.password = strIridiumUserPassword
        If blnDetailedLogging And Not blnReportedCredentials Then
            Log("*** Get user credentials from Iridium.  User name = " & objReturn.userName & vbCr)
            blnReportedCredentials = True
        End If
        Return objReturn

    End Function

    ''' <summary>
    ''' The poll tick enables this menu only while the device is reachable and reports GPS off.
    ''' </summary>
    Private Sub mnuGPSOn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuGPSOn.Click
        If IridiumActivateGPS() Then
            Log("***  Successfully activated GPS in Iridium.")
        Else
            Log("***  Error activating GPS in Iridium.")
        End If
    End Sub

    ''' <summary>
    ''' Progress of one satellite connect attempt, shared by IridiumConnect, IridiumDisconnect and
    ''' MonitorStatusThread.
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
    ''' The order matters: Disconnected must stay 0 because the code compares the status with 0, and
    ''' the device's status text is converted to these values by number.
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

    Private Sub TelnetIridiumGoSession_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    Private Sub txtTelnetSession_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtTelnetSession.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub
    ''' <summary>
    ''' Single-key shortcuts: O stops and S starts, each only when its menu is enabled, and X closes
    ''' the window.
    ''' </summary>
    Private Sub CheckShortcut(chrIn As Char)
        Select Case Char.ToUpper(chrIn)
            Case "O"c
                If mnuStop.Enabled Then
                    mnuStop_Click(Nothing, Nothing)
                End If
            Case "S"c
                If mnuStart.Enabled Then
                    mnuStart_Click(Nothing, Nothing)
                End If
            Case "X"c
                Me.Close()
        End Select
    End Sub

End Class

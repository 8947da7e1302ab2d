Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.Threading

''' <summary>
''' Lifecycle of the form: Load reads settings, picks the interface type, builds a B2Protocol and
''' arms the startup timer that initializes the TNC. DoStart then creates and opens the TNC object
''' and places the call. tmrPoll drives the live session: it drains the shared TNC event queue,
''' feeds received bytes to the protocol and enforces the dttDisconnect deadline. Disconnected tears
''' the connection down and re-arms the menus and the autoconnect countdown.
''' </summary>
Public Class PacketSELSALORSession : Implements Session

    ''' <summary>
    ''' Set True in Load and False in FormClosed. Active() reports it, and every timer handler exits
    ''' early while it is False.
    ''' </summary>
    Private blnActive As Boolean
    ''' <summary>
    ''' Set in FormClosing, before FormClosed runs, so timer ticks and deferred invokes that arrive
    ''' during shutdown stop touching controls that are being torn down.
    ''' </summary>
    Private blnFormClosing As Boolean = False
    ''' <summary>
    ''' Records whether startup initialization failed. Disconnected reads it to decide whether Start
    ''' and Baud become clickable again and whether the autoconnect countdown restarts.
    ''' </summary>
    Private blnNoTNC As Boolean
    ''' <summary>
    ''' Read only in FormClosed. When True, closing the form clicks the main window's start-session
    ''' item instead of just bringing the main window forward.
    ''' </summary>
    Private blnSwitchSessionType As Boolean
    ''' <summary>
    ''' True only when this form started the soundcard modem itself, so FormClosed kills only a
    ''' process this session launched.
    ''' </summary>
    Private blnLaunchedKISSTNC As Boolean = False
    ''' <summary>
    ''' Seconds left before the next autoconnect; tmrAutoConnect ticks once a second. A value of -1
    ''' stops the countdown until Disconnected, Stop or the deadline handler reloads it from
    ''' intAutoConnectInitCount.
    ''' </summary>
    Private intAutoConnectCount As Integer = -1
    ''' <summary>
    ''' Full autoconnect period in seconds, parsed from the AutoConnect setting. Zero or negative
    ''' means only the call-if-pending rule can trigger a call.
    ''' </summary>
    Private intAutoConnectInitCount As Integer = -1
    ''' <summary>
    ''' Seconds a direct or digipeater call may take before the dttDisconnect deadline forces a
    ''' disconnect. Script calls replace it with the script's total time limit.
    ''' </summary>
    Private intMaxCallingTime As Integer = 30
    ''' <summary>
    ''' Process id of the soundcard modem, or -1 for none. The id is also written to the INI file so
    ''' a later launch can kill a modem left over from a previous run.
    ''' </summary>
    Private intTNCProcessId As Integer = -1
    ''' <summary>
    ''' Callsign copied out of the text box at start, so the rest of the call does not depend on the
    ''' box's contents. A script overwrites it with the script's first node.
    ''' </summary>
    Private strRemoteCallsign As String
    ''' <summary>
    ''' Last AutoConnect setting that was parsed. Because it starts empty, the first tmrAutoConnect
    ''' tick always parses the current setting and the label is filled in right away.
    ''' </summary>
    Private strAutoConnect As String = ""
    Private strConnectionType As String = "Direct"
    Private strScriptsDirectory As String
    ''' <summary>
    ''' Deadline checked on every tmrPoll tick. One year ahead means disarmed; the B2 events and
    ''' DoStart pull it closer to end the call.
    ''' </summary>
    Private dttDisconnect As DateTime = DateTime.UtcNow.AddYears(1)
    Private enmInterface As InterfaceType
    ''' <summary>
    ''' WithEvents: each time a new instance is assigned, the Handles clauses below move to it, so
    ''' replacing the protocol object rewires all of its handlers.
    ''' </summary>
    Private WithEvents objB2Protocol As B2Protocol
    Private WithEvents objTNC As IPacketTNC
    ''' <summary>
    ''' Shows which direction the current message is moving. It selects which byte counters
    ''' OnProgressUpdate shows and which TNC byte callbacks are counted at all.
    ''' </summary>
    Private enmMsgTransferState As MsgTransferState
    ''' <summary>
    ''' The Start fields hold the running byte total at the moment a message transfer began. The
    ''' progress bar shows the running total minus this start value.
    ''' </summary>
    Private intMsgTransmitBytesStart As Integer
    Private intMsgTransmitBytes As Integer
    Private intMsgReceiveBytesStart As Integer
    Private intMsgReceiveBytes As Integer
    ''' <summary>
    ''' Step counter for the status-label flash run by Timer1. 0 starts a flash and -1 means idle.
    ''' </summary>
    Private intLblStatus As Integer = -1
    ''' <summary>
    ''' Set by the protocol. Byte progress is tracked only while it is True, and outgoing data is
    ''' echoed to the log only while it is False.
    ''' </summary>
    Private blnBinaryTransfer As Boolean

    ''' <summary>
    ''' Raised from the TNC byte callbacks, which may run off the UI thread. OnProgressUpdate
    ''' marshals the work back before touching the bar.
    ''' </summary>
    Public Event UpdateProgress()

    ''' <summary>
    ''' Chosen in Load from the TNC type string. It decides which TNC class DoStart creates, how a
    ''' B2 abort is carried out, and whether Cleanup exits KISS mode.
    ''' </summary>
    Public Enum InterfaceType As Integer
        Kiss = 0
        SCSTrackerHost = 1
        KantronicsHost = 2
        TimewaveHost = 3
        SCSPTCHost = 4
    End Enum

    ''' <summary>
    ''' Mirrors the form's lifetime flag, True from Load until FormClosed.
    ''' </summary>
    Public Function Active() As Boolean Implements Session.Active
        Return blnActive
    End Function

    ''' <summary>
    ''' Intentionally empty; this session has no use for a centre frequency.
    ''' </summary>
    Public Sub CenterFrequency(strCenterFrequency As String) Implements Session.CenterFrequency
    End Sub

    ''' <summary>
    ''' Clears the shared script state and relays before closing, so no other session picks up a
    ''' half-run script or a leftover download server.
    ''' </summary>
    Public Sub CloseSession() Implements Session.CloseSession

        blnInScript = False
        strRelayOne = ""
        strRelayTwo = ""
        intConnectScriptLines = 0
        intConnectScriptPtr = -1
        lstUserScriptAbortWords = New List(Of String)
        If objB2Protocol IsNot Nothing Then objB2Protocol.SetCurrentDownloadServer("")
        Me.Close()

    End Sub

    ''' <summary>
    ''' The Stop item is enabled from the moment DoStart places a call until Disconnected runs, so
    ''' its state doubles as the connection-in-progress flag.
    ''' </summary>
    Public Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
        Return mnuStop.Enabled = True
    End Function

    ''' <summary>
    ''' Has no Return statement, so it always yields the default value of Radio.
    ''' </summary>
    Public Function Radio() As Radio Implements Session.Radio
    End Function

    ''' <summary>
    ''' Does nothing; the remote callsign comes from the text box or from a script.
    ''' </summary>
    Public Sub RemoteCallsign(strCallsign As String) Implements Session.RemoteCallsign
    End Sub

    ''' <summary>
    ''' Raises this form to the foreground through the shared dialog helper.
    ''' </summary>
    Public Sub ShowSession() Implements Session.ShowSession

        DialogForeground(Me)

    End Sub

    ''' <summary>
    ''' Goes through the Start menu item so the Last Session timestamp is written, just as for a
    ''' user click. It returns False when Start is disabled, which is the case before initialization
    ''' succeeds and while a call is active.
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
    ''' Empty; automatic starts come from tmrAutoConnect here instead.
    ''' </summary>
    Public Sub StartAutomaticConnection(strCallsign As String, intFrequency As Integer, Optional strMode As String = "", Optional strRelayOne As String = "", Optional strRelayTwo As String = "") Implements Session.StartAutomaticConnection
    End Sub

    ''' <summary>
    ''' Has no Return statement, so it always returns False.
    ''' </summary>
    Public Function TNCCommandToSend(strCommand As String) As Boolean Implements Session.TNCCommandToSend
    End Function

    ''' <summary>
    ''' Called on each new connection so the byte counters and bar start from zero. A call from a
    ''' worker thread is re-posted to the UI thread, and a failed post, for example on a disposed
    ''' form, is ignored.
    ''' </summary>
    Private Sub InitProgressBar()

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
    ''' Loads all settings, may demand an SSID, picks the interface, optionally launches the modem
    ''' and builds the protocol object. The blocking TNC initialization is left to tmrStartup so the
    ''' window can appear first.
    ''' </summary>
    Private Sub PacketSession_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        blnActive = True
        blnFormClosing = False

        ' Restores the saved window bounds, falling back to 640 by 400.
        SetSessionWindow(Me, "Packet SELSALOR", 640, 400)

        ' Radio-only is tested before post office here, so if both flags were set the title and
        ' log would say radio-only.
        If blnRadioOnlySession Then
            Log("---  Starting Packet Radio-only Session..." & vbCr)
            Me.Text = "Packet Radio-only Session"
        ElseIf blnPostOfficeSession Then
            Log("---  Starting Packet SOLRITRA Post Office session..." & vbCr)
            Me.Text = "Packet Post Office Session"
        Else
            Log("*** Starting SELSALOR packet session..." & vbCr)
            Me.Text = "Packet Tortatra Session"
        End If

        ' Only channel selection is usable until tmrStartup reports a working TNC, which is what
        ' turns Start and Baud on.
        mnuChannelSelection.Enabled = True
        mnuBaud.Enabled = False
        mnuStart.Enabled = False
        mnuStop.Enabled = False
        ' Resets the shared script state that DoStart and tmrPoll rely on, so nothing is left over
        ' from an earlier session.
        blnInScript = False
        strRelayOne = ""
        strRelayTwo = ""
        intConnectScriptLines = 0
        intConnectScriptPtr = -1
        lstUserScriptAbortWords = New List(Of String)

        SetTextFontAndColors(txtPacketSession, True)

        ' Both modem settings are read before the TNC type is known, because the launch test
        ' further down needs them.
        strKISSmodem = objINIFile.GetString("Packet TNC", "KISS modem", "")
        blnKISSmodemEnable = objINIFile.GetBoolean("Packet TNC", "Kiss modem enable", False)

        ' Remote and relay callsigns and the connection type are stored per callsign-and-qualifier
        ' section, so each identity keeps its own values.
        txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier(), "Packet SELSALOR Remote Callsign", "")
        txtRelayOne.Text = objINIFile.GetString(CallsignAndQualifier(), "Packet SELSALOR Relay One", "")
        txtRelayTwo.Text = objINIFile.GetString(CallsignAndQualifier(), "Packet SELSALOR Relay Two", "")
        strConnectionType = objINIFile.GetString(CallsignAndQualifier(), "Packet SELSALOR Connection Type", "Direct")

        strPacketSSIDPostOffice = objINIFile.GetString(CallsignAndQualifier(), "Packet SSID Post Office", "")
        strPacketSSIDRadioOnly = objINIFile.GetString(CallsignAndQualifier(), "Packet SSID Radio Only", "")

        ' A DropDownList only accepts one of its items, so the Text read back on the next line is
        ' the value that actually took effect.
        cmbConnectionType.Text = strConnectionType
        strConnectionType = cmbConnectionType.Text ' In case of invalid INI file entry.
        ' Any connection type other than Script or Digipeater, including an empty one, shows the
        ' Direct layout.
        EnableFields()

        ' These values go into shared variables that tmrStartup's initializer and the TNC classes
        ' read later. The 9600-prefixed set is kept apart from the 1200 set.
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
        ' The TX level is read through the bounded integer getter instead of a plain integer read.
        intPacketTXLevel = GetBoundedINIInteger("Packet TNC", "TX Level", 100, 30, 3000)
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
        intPacket9600TXLevel = GetBoundedINIInteger("Packet TNC", "9600 TX Level", 100, 30, 3000)
        bPacket9600IPoll = objINIFile.GetBoolean("Packet TNC", "9600 Send I(P) Frames", False)
        blnDisableXmitAdjust = objINIFile.GetBoolean("Packet TNC", "Disable Xmit Adjust", False)
        ' Parsed into a countdown by tmrAutoConnect, not here.
        strAutoConnectPacket = objINIFile.GetString("Packet TNC", "AutoConnect", "Disabled")
        blnCallIfPendingPacket = objINIFile.GetBoolean("Packet TNC", "Call if pending", False)

        ' Post office and radio-only sessions cannot run without their special SSID. The dialog is
        ' expected to fill the shared SSID variable, and if it is still empty afterwards the
        ' session ends.
        If blnPostOfficeSession And strPacketSSIDPostOffice = "" Then
            Dim objGetSSID = New GetPacketSSID(True, True, False) ' Force the SSID
            objGetSSID.ShowDialog()
            If strPacketSSIDPostOffice = "" Then
                ' Close is posted so that it runs after Load has returned rather than from inside
                ' the Load handler.
                BeginInvoke(New MethodInvoker(Sub() Me.Close()))
                Exit Sub
            End If
        ElseIf blnRadioOnlySession And strPacketSSIDRadioOnly = "" Then
            Dim objGetSSID = New GetPacketSSID(True, False, True) ' Force the SSID
            objGetSSID.ShowDialog()
            If strPacketSSIDRadioOnly = "" Then
                BeginInvoke(New MethodInvoker(Sub() Me.Close()))
                Exit Sub
            End If
        End If

        'Choose packet interface.
        If strPacketTNCType.StartsWith("Kantronics") Then
            enmInterface = InterfaceType.KantronicsHost
        ElseIf strPacketTNCType.StartsWith("AEA/Timewave") Then
            enmInterface = InterfaceType.TimewaveHost
        ElseIf strPacketTNCType.StartsWith("SCS Tracker") Then
            enmInterface = InterfaceType.SCSTrackerHost
        ElseIf (strPacketTNCType.StartsWith("PTC-II") Or strPacketTNCType.StartsWith("PTC-7")) And blnPtcHostMode Then
            enmInterface = InterfaceType.SCSPTCHost
        Else
            enmInterface = InterfaceType.Kiss
        End If

        'Launch the KISS soundcard modem program if enabled.
        If strPacketTNCType.StartsWith("KISS") And blnKISSmodemEnable And strKISSmodem <> "" Then LoadKISSmodemProgram()

        'Launch B2 Protocol.
        If objB2Protocol IsNot Nothing Then objB2Protocol.Close()
        If blnPostOfficeSession Then
            objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.PostOffice, True)
        ElseIf blnRadioOnlySession Then
            objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.RadioOnly, True)
        Else
            objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.CMS, True)
        End If
        ' This session always talks to an SOLRITRA node, never peer to peer.
        objB2Protocol.B2PeerToPeer = False

        lblStatus.Text = ""

        ' Scripts are stored per callsign under the execution directory, one .txt file per script,
        ' and LoadScriptList creates the folder if it is missing.
        strScriptsDirectory = strExecutionDirectory & CallsignAndQualifier() & "\" & "Scripts_SELSALOR\"

        LoadScriptList()

        ' The 10 ms startup tick lets the form paint before the slow TNC initialization begins.
        tmrStartup.Enabled = True
        tmrAutoConnect.Start()

        ' Drives the status-label flash.
        Timer1.Start() 'Label flash timer

    End Sub

    ''' <summary>
    ''' One-shot TNC initialization. The static flag is per form instance and is never reset, so
    ''' even a tick pumped through DoEvents runs the body only once.
    ''' </summary>
    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick
        Static blnInStartup As Boolean
        tmrStartup.Enabled = False
        If blnInStartup Then Exit Sub
        blnInStartup = True

        Try
            If strPacketTNCSerialPort = "TCP" Then
                Log("*** Initializing KISS over TCP Host " & strPacketTCPHost & " Port " & intPacketTCPPort & vbCr)
            Else
                Log("*** Initializing " & strPacketTNCType & "; port " & strPacketTNCSerialPort & "; " & intPacketSerialPortBaud.ToString & " baud" & vbCr)
            End If
            ' Refresh and DoEvents let the log line paint before Initialize blocks the UI thread.
            txtPacketSession.Refresh()
            Application.DoEvents()
            Dim objPacketInitializers As New PacketInitializers()
            If objPacketInitializers Is Nothing Then Exit Sub
            ' On success Start is enabled, which also enables autoconnect, since tmrAutoConnect
            ' acts only while Start is enabled.
            If objPacketInitializers.Initialize() Then
                blnNoTNC = False
                mnuChannelSelection.Enabled = True
                mnuBaud.Enabled = mnuChannelSelection.Enabled
                mnuStart.Enabled = True

                ' Warns when the packet callsign, for example one with a special SSID, differs
                ' from the user's own callsign.
                If PacketCallsign() <> strMyCallsign Then
                    Log("*** The connection will be made using the callsign " & PacketCallsign() & vbCr)
                End If

                Log("*** Initialization complete" & vbCr)
            Else
                ' On failure Start stays disabled, which also keeps autoconnect idle. blnNoTNC
                ' keeps Disconnected from re-enabling Start later.
                Exceptions("[PacketSession.PacketSession_Activated] Initialization of " & strPacketTNCType & " failed", False)
                blnNoTNC = True
                mnuChannelSelection.Enabled = True
                mnuBaud.Enabled = False
                mnuStart.Enabled = False
                ' Prefers the initializer's own error text and falls back to a generic hint.
                If objPacketInitializers.strErrorDescription.Length > 0 Then
                    Log("*** Initialization failed - " & objPacketInitializers.strErrorDescription & vbCr)
                Else
                    Log("*** Initialization failed - check packet settings and recycle TNC power" & vbCr)
                End If
                txtPacketSession.Refresh()
                Application.DoEvents()
                Exit Sub
            End If

            ' Shows any pending status text, such as the frequency hint from channel selection,
            ' and sets the flash counter to 0 so Timer1 highlights it.
            mnuBaud.Text = intPacketAirDataRate.ToString & " Baud"
            lblStatus.Text = strPacketSessionStatus
            intLblStatus = 0
            strPacketSessionStatus = ""
            Log("*** Ready" & vbCr)
            BringToFront()
        Catch
            Exceptions("PacketSELSALORSession.tmrStartup_Tick exception: " & Err.Description, True)
        End Try
    End Sub

    Private Sub PacketSession_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated

    End Sub

    ''' <summary>
    ''' Kills any modem recorded in the INI file, checks the configured path, starts the program
    ''' minimized and records its process id. On any failure it returns with intTNCProcessId at -1
    ''' and blnLaunchedKISSTNC unchanged.
    ''' </summary>
    Public Sub LoadKISSmodemProgram()
        ' First, kill any existing KISS modem process.
        intTNCProcessId = objINIFile.GetInteger("Packet TNC", "KISS Modem Process Id", -1)
        ' The stored id may belong to a process that has already ended, or to another program, which
        ' is left running. The resulting exception is
        ' swallowed and the id cleared either way.
        If intTNCProcessId <> -1 Then
            Try
                Dim objOldModem As Process = Process.GetProcessById(intTNCProcessId)
                If objOldModem.ProcessName = Path.GetFileNameWithoutExtension(strKISSmodem.Trim().Trim(""""c)) Then
                    objOldModem.Kill()
                    ' Gives the killed process half a second before a new modem is started.
                    Thread.Sleep(500)
                End If
            Catch
            End Try
            intTNCProcessId = -1
            objINIFile.WriteInteger("Packet TNC", "KISS Modem Process Id", intTNCProcessId)
            objINIFile.Flush()
        End If

        ' An empty or blank path stops the launch with a message.
        If String.IsNullOrWhiteSpace(strKISSmodem) Then
            MessageBox.Show("KISS program file path is empty",
                            "Missing KISS program specification",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Rejects characters that Path methods would throw on, before GetFullPath is called.
        If strKISSmodem.IndexOfAny(Path.GetInvalidPathChars()) >= 0 Then
            MessageBox.Show("KISS program path contains invalid characters: " & strKISSmodem,
                            "Invalid program path",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Exit Sub
        End If

        intTNCProcessId = -1
        Dim KISSprogramPath As String

        Try
            ' Surrounding spaces and double quotes are stripped, and GetFullPath resolves a
            ' relative path against the process's current directory.
            KISSprogramPath = Path.GetFullPath(strKISSmodem.Trim().Trim(""""c))
            If Not File.Exists(KISSprogramPath) Then
                MessageBox.Show("KISS program was not found: " & KISSprogramPath, "Missing KISS program", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            Dim KISSprogramDir As String = Path.GetDirectoryName(KISSprogramPath)

            Log("*** Launching " & KISSprogramPath & vbCr)

            Dim RMSpsi As New ProcessStartInfo(KISSprogramPath)

            ' The modem runs in its own folder, so files it refers to by relative path resolve
            ' there.
            If KISSprogramDir <> "" Then RMSpsi.WorkingDirectory = KISSprogramDir
            RMSpsi.WindowStyle = ProcessWindowStyle.Minimized

            ' Disposing the Process object only releases the handle; the modem keeps running. Its
            ' Id is copied before disposal.
            Using RMSproc = Process.Start(RMSpsi)
                If RMSproc IsNot Nothing Then
                    intTNCProcessId = RMSproc.Id
                End If
            End Using

        Catch ex As Exception
            Log("Exception launching " & KISSprogramPath & "  " & ex.Message)
            Exceptions("Exception launching " & KISSprogramPath & "  " & ex.Message, True)
            MessageBox.Show("Exception starting KISS program: " & ex.Message)
            Exit Sub
        End Try

        ' Process.Start can return Nothing without throwing, in which case the id is still -1.
        If intTNCProcessId <= 0 Then
            EventsLog("*** Failure to start " & KISSprogramPath & vbCr, True)
            MsgBox("Failure to start " & KISSprogramPath, MsgBoxStyle.Critical, "Virtual TNC Failure")
            Exit Sub
        End If

        ' The id is persisted and flushed at once, so a crash still leaves enough information for
        ' the next launch to kill the modem.
        blnLaunchedKISSTNC = True
        objINIFile.WriteInteger("Packet TNC", "KISS Modem Process Id", intTNCProcessId)
        objINIFile.Flush()
        EventsLog("*** Successfully launched soundcard modem", True)
        Log("*** Soundcard modem is running." & vbCr)
        ' Gives the new modem a second to start before the startup timer initializes the TNC.
        Thread.Sleep(1000)
    End Sub

    ''' <summary>
    ''' Closes the protocol and the TNC, stops a modem this session launched, saves the callsign
    ''' fields and window bounds, and then hands control back to the main window. strErrorSource
    ''' names the step that was running when an exception is logged.
    ''' </summary>
    Private Sub PacketSession_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed

        Dim strErrorSource As String = "Closing TNC"

        ' The protocol is closed before the TNC so it stops issuing sends to a port that is going
        ' away.
        If objB2Protocol IsNot Nothing Then objB2Protocol.Close()

        Try
            If objTNC IsNot Nothing Then ' The timer might not have instantiated the TNC object if the form was closed too quickly.
                Try
                    objTNC.Close()
                Catch
                End Try
                objTNC = Nothing
            End If

            ' A modem that was already running, and not launched here, is left alone.
            If blnLaunchedKISSTNC And intTNCProcessId <> -1 Then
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
            ' Clears the persisted modem id so the next launch does not try to kill a process that
            ' is already gone.
            objINIFile.WriteInteger("Packet TNC", "KISS Modem Process Id", -1)

            ' Text fields are trimmed before saving; an empty box is stored as an empty string.
            strErrorSource = "Saving callsign info"
            blnFormClosing = True
            objINIFile.WriteString(CallsignAndQualifier(), "Packet SELSALOR Remote Callsign", txtRemoteCallsign.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Packet SELSALOR Relay One", txtRelayOne.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Packet SELSALOR Relay Two", txtRelayTwo.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Packet SELSALOR Connection Type", cmbConnectionType.Text.Trim)

            strErrorSource = "Saving window info"
            ' Only the Normal state is saved, so minimized or maximized bounds never become the
            ' default size.
            If Me.WindowState = FormWindowState.Normal Then SaveSessionWindow(Me, "Packet SELSALOR")

            blnActive = False
            ' Clears the shared packet type set in DoStart.
            strPacketType = ""
            If blnSwitchSessionType Then
                strErrorSource = "Setting main controls"
                objMain.mnuStartSession.PerformClick()
            Else
                MainForeground()
            End If
        Catch
            Exceptions("[PacketSELSALORSession_FormClosed] (" & strErrorSource & ") : " & Err.Description, True)
            strPacketType = ""
        End Try
    End Sub

    ''' <summary>
    ''' Looks for the id among the running processes first, so a modem that already exited does not
    ''' reach GetProcessById. After Kill it polls HasExited every 100 ms for up to 151 polls, about
    ''' 15 seconds, before giving up.
    ''' </summary>
    Private Sub StopKISSmodem()
        Try
            Dim blnFound As Boolean
            Dim aryProcesses = Process.GetProcesses()
            For c = 0 To aryProcesses.Length - 1
                If aryProcesses(c).Id = intTNCProcessId Then
                    blnFound = True
                    Exit For
                End If
            Next c

            If blnFound Then
                Try
                    Dim objTNCProcess = Process.GetProcessById(intTNCProcessId)
                    If objTNCProcess IsNot Nothing Then
                        objTNCProcess.Kill()

                        Dim n As Integer
                        Do
                            Thread.Sleep(100)
                            If objTNCProcess.HasExited Then
                                intTNCProcessId = -1
                                Exit Do
                            End If
                            n += 1
                        Loop While n <= 150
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
    ''' Runs before FormClosed: disables every menu, stops autoconnect, resets script state and
    ''' exits KISS mode through Cleanup. The TNC object itself is closed later, in FormClosed.
    ''' </summary>
    Private Sub PacketSession_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

        blnFormClosing = True
        Cursor = Cursors.WaitCursor
        mnuChannelSelection.Enabled = False
        mnuBaud.Enabled = mnuChannelSelection.Enabled
        blnInScript = False
        strRelayOne = ""
        strRelayTwo = ""
        intConnectScriptLines = 0
        intConnectScriptPtr = -1
        lstUserScriptAbortWords = New List(Of String)
        mnuStart.Enabled = False
        mnuStop.Enabled = False
        Try
            tmrAutoConnect.Stop()
        Catch
        End Try

        ' Tells the main window that no session is active.
        objMain.UpdateMainStatusBar("No active session.", "", False)

        txtPacketSession.Clear()
        Log("*** Closing..." & vbCr)
        ' Exits KISS mode while the form and its interface setting are still available.
        Cleanup()

    End Sub

    ''' <summary>
    ''' Rebuilds the script combo from the .txt files in the scripts folder and reselects the last
    ''' used script. The name is the text between the folder prefix and the first ".txt": a file
    ''' named Node1.txt in the folder lists as Node1, and files without ".txt" are skipped.
    ''' </summary>
    Private Sub LoadScriptList()

        ' LoadScriptList is also called after script edits, so it exits once closing has started.
        If Me Is Nothing OrElse blnFormClosing Then Exit Sub

        Try
            If Not Directory.Exists(strScriptsDirectory) Then
                Try
                    Directory.CreateDirectory(strScriptsDirectory)
                Catch
                    Exceptions("Unable to create folder for scripts (" & strScriptsDirectory & "): " & Err.Description, True)
                    MessageBox.Show("Unable to create folder for scripts (" & strScriptsDirectory & "): " & Err.Description, "Error creating folder", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
            End If
            ' A failed folder listing leaves this empty, so the combo is just cleared.
            Dim strScripts() As String = {}
            Try
                strScripts = Directory.GetFiles(strScriptsDirectory)
            Catch
            End Try

            ' The comparison with this value uses Option Compare Text, so a saved name matches
            ' regardless of case.
            Dim strLastScript As String = objINIFile.GetString(CallsignAndQualifier(), "Last SELSALOR Connection Script", "")
            Dim i As Integer
            Dim intLastIndex As Integer
            cmbConnectScript.Items.Clear()
            For Each s As String In strScripts
                ' GetFiles returns paths that start with the folder string exactly as passed, so
                ' this length cuts off the folder part.
                Dim intStart As Integer = strScriptsDirectory.Length
                Dim intEnd As Integer = s.IndexOf(".txt")
                If intEnd > intStart Then
                    Dim strScript As String = s.Substring(intStart, intEnd - intStart)
                    cmbConnectScript.Items.Add(strScript)
                    If strScript = strLastScript Then
                        intLastIndex = i
                    End If
                    i += 1
                End If
            Next s

            ' intLastIndex stays 0 when the saved name is not found, so the first script is
            ' selected.
            If i > 0 Then
                ' Selecting an item raises SelectedIndexChanged, which writes the selection back
                ' to the INI file as the last used script.
                cmbConnectScript.Text = cmbConnectScript.Items(intLastIndex).ToString
            End If
        Catch
            ' Getting an exception when the form is closing. Let's see if we can avoid it here.
            If Me Is Nothing OrElse blnFormClosing Then Exit Sub
            Exceptions("PacketSELSALORSession.LoadScriptList exception: " & Err.Description, True)
            MessageBox.Show("Error loading the list of packet scripts. Please close And restart the session.", "Error loading scripts", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after marshaling and sets the bar from whichever counter the transfer
    ''' direction selects. Example: receive start 1000, current 1500, Maximum 2000 gives Value 500;
    ''' any overshoot is clamped to Maximum, and a count at or below the start gives 0.
    ''' </summary>
    Private Sub OnProgressUpdate() Handles Me.UpdateProgress
        ' This sub is called with UpdateProgress below when a file transfer is in progress.
        If Me.IsDisposed Then Exit Sub
        If blnFormClosing Then Exit Sub

        If Me.InvokeRequired Then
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
    ''' Raised by the protocol when a message transfer begins. It resets the bar, takes the message
    ''' size as the new Maximum, and records the current running byte count as the new start.
    ''' Incoming transfers fill the bar from right to left.
    ''' </summary>
    Private Sub OnB2MsgTransfer(ByVal intSize As Integer, enmXfer As Globals.MsgTransferState) Handles objB2Protocol.B2MsgTransfer

        If Me.InvokeRequired Then
            Try
                BeginInvoke(New MethodInvoker(Sub() OnB2MsgTransfer(intSize, enmXfer)))
            Catch
            End Try
            Exit Sub
        End If

        pbTransfer.Value = 0
        ' A size of 0 or less keeps the previous Maximum.
        If intSize > 0 Then pbTransfer.Maximum = intSize

        enmMsgTransferState = enmXfer
        If enmMsgTransferState = MsgTransferState.Receiving Then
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
    ''' Gates both the byte-progress callbacks and the echo of outgoing data to the log.
    ''' </summary>
    Private Sub OnB2TransferBinary(ByVal blnValue As Boolean) Handles objB2Protocol.B2TransferBinary

        blnBinaryTransfer = blnValue

    End Sub

    ''' <summary>
    ''' Takes intBytes as a running total; OnProgressUpdate subtracts the value captured when the
    ''' transfer started. Callbacks outside a binary send leave the counter unchanged.
    ''' </summary>
    Private Sub OnTNCBytesSent(ByVal intBytes As Integer) Handles objTNC.TNCBytesSent
        ' This sub is called by the objTNC when a file transfer is in progress
        If enmMsgTransferState = MsgTransferState.Sending And blnBinaryTransfer Then
            intMsgTransmitBytes = intBytes
            RaiseEvent UpdateProgress()
        End If
    End Sub
    ''' <summary>
    ''' Mirrors OnTNCBytesSent for the receive direction.
    ''' </summary>
    Private Sub OnTNCBytesReceived(ByVal intBytes As Integer) Handles objTNC.TNCBytesReceived
        ' This sub is called by the objTNC when a file transfer is in progress
        If enmMsgTransferState = MsgTransferState.Receiving And blnBinaryTransfer Then
            intMsgReceiveBytes = intBytes
            RaiseEvent UpdateProgress()
        End If
    End Sub

    ''' <summary>
    ''' Can be called from any thread, since worker-thread calls are posted to the text box's
    ''' thread. Bare CRs become CRLF so the multiline TextBox breaks lines, and each entry is also
    ''' written to the events log with a PAC prefix.
    ''' </summary>
    Private Sub Log(strEntry As String)

        If txtPacketSession.InvokeRequired Then
            Try
                txtPacketSession.BeginInvoke(New MethodInvoker(Sub() Log(strEntry)))
            Catch
            End Try
            Exit Sub
        End If

        Try
            If txtPacketSession IsNot Nothing And strEntry IsNot Nothing Then
                txtPacketSession.AppendText(strEntry.Replace(vbCr, vbCrLf))
                EventsLog("PAC " & strEntry, True)
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Only a KISS interface needs an explicit exit; host-mode interfaces are left as they are.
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
    ''' Toggles between 1200 and 9600. Any label that does not start with 1200, including the
    ''' initial "---- Baud", switches to 1200. The new rate is saved before the restart so the
    ''' restarted session reads it.
    ''' </summary>
    Private Sub mnuBaud_Click(sender As Object, e As EventArgs) Handles mnuBaud.Click
        If mnuBaud.Text.StartsWith("1200") Then
            intPacketAirDataRate = 9600
            objINIFile.WriteInteger("Packet TNC", "Air Data Rate", intPacketAirDataRate)
            mnuBaud.Text = "9600 Baud"
        Else
            intPacketAirDataRate = 1200
            objINIFile.WriteInteger("Packet TNC", "Air Data Rate", intPacketAirDataRate)
            mnuBaud.Text = "1200 Baud"
        End If
        RestartSession(True)
    End Sub

    ''' <summary>
    ''' Sets the remote callsign from the chosen channel and switches to Direct, clearing the
    ''' relays. It restarts the session when the channel's baud differs from the one shown on the
    ''' menu.
    ''' </summary>
    Private Sub mnuChannelSelection_Click(sender As Object, e As EventArgs) Handles mnuChannelSelection.Click

        Dim objChannelSelector As New PacketSELSALORChannelSelector
        Dim objChannel As VHFChannel = objChannelSelector.ShowSelector(False)

        ' An empty callsign means the selector was cancelled, and nothing changes.
        If objChannel.Callsign <> "" Then

            ' The frequency divided by 1000 prints with three to six decimals, so 145.09 shows as
            ' 145.090.
            strPacketSessionStatus = "Set the packet radio frequency to " & Format((ConvertIntToDouble(objChannel.Frequency) / 1000), "0.000###") & " MHz"

            txtRemoteCallsign.Text = objChannel.Callsign
            txtRelayOne.Text = ""
            txtRelayTwo.Text = ""
            cmbConnectionType.Text = "Direct"
            strConnectionType = cmbConnectionType.Text
            EnableFields()

            If mnuBaud.Text.StartsWith("1200") And objChannel.Baud <> "1200" Then
                intPacketAirDataRate = CInt(objChannel.Baud)
                objINIFile.WriteInteger("Packet TNC", "Air Data Rate", intPacketAirDataRate)
                mnuBaud.Text = intPacketAirDataRate.ToString & " Baud"
                RestartSession(True)
            ElseIf mnuBaud.Text.StartsWith("9600") And objChannel.Baud <> "9600" Then
                intPacketAirDataRate = CInt(objChannel.Baud)
                objINIFile.WriteInteger("Packet TNC", "Air Data Rate", intPacketAirDataRate)
                mnuBaud.Text = intPacketAirDataRate.ToString & " Baud"
                RestartSession(True)
            End If
            ' Puts the hint on the status label and starts the flash.
            lblStatus.Text = strPacketSessionStatus
            intLblStatus = 0
            strPacketSessionStatus = ""
        End If
    End Sub

    ''' <summary>
    ''' Clears the shared script state before closing, just as CloseSession does.
    ''' </summary>
    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        blnInScript = False
        strRelayOne = ""
        strRelayTwo = ""
        intConnectScriptLines = 0
        intConnectScriptPtr = -1
        lstUserScriptAbortWords = New List(Of String)
        Me.Close()
    End Sub

    Private Sub mnuSetup_Click(sender As Object, e As EventArgs) Handles mnuSetup.Click
    End Sub

    ''' <summary>
    ''' The timestamp is written only here. Autoconnect calls DoStart directly and so never updates
    ''' it.
    ''' </summary>
    Private Sub mnuStart_Click(sender As Object, e As EventArgs) Handles mnuStart.Click

        objINIFile.WriteString("Packet TNC", "Last Session", FormatNetTime())
        DoStart()

    End Sub

    ''' <summary>
    ''' Validates the target, parses a script if one is used, recreates the protocol and TNC
    ''' objects, opens the port and places the call. It ends by arming the call deadline:
    ''' intMaxCallingTime (30 s) for direct or digipeater calls, 300 s for a script. Any exception
    ''' that escapes is swallowed, leaving the menus as they were.
    ''' </summary>
    Private Sub DoStart()

        If Me Is Nothing OrElse blnFormClosing Then Exit Sub
        Dim intInterval As Integer = intMaxCallingTime

        Try

            txtPacketSession.Clear()
            ' Disarms any deadline left from the previous call before the new one is set up.
            dttDisconnect = DateTime.UtcNow.AddYears(1)
            strConnectionType = cmbConnectionType.Text.Trim
            txtRemoteCallsign.Text = txtRemoteCallsign.Text.Trim
            strRemoteCallsign = txtRemoteCallsign.Text.Trim.ToUpper ' Save for after disconnection since txtRemoteCallsign does not retain value after disconnection.
            strRelayOne = txtRelayOne.Text.Trim.ToUpper
            strRelayTwo = txtRelayTwo.Text.Trim.ToUpper

            ' Script calls take their target from the script, so the text box is checked only for
            ' Direct and Digipeater.
            If strConnectionType <> "Script" Then
                If strRemoteCallsign <> "" AndAlso IsValidCallsign(strRemoteCallsign) Then
                    EventsLog("", True) : Log("*** Starting to call " & strRemoteCallsign & vbCr)
                Else
                    If strRemoteCallsign = "" Then
                        MsgBox("You must specify the callsign of the station you want to connect to.", MsgBoxStyle.Information)
                    Else
                        MsgBox("Callsign of the station being called Is Not valid.", MsgBoxStyle.Information)
                    End If
                    txtRemoteCallsign.Focus()
                    Exit Sub
                End If
            End If

            ' Relays apply only to Digipeater calls; a script may still set them through
            ' GetConnectTarget below.
            If strConnectionType <> "Digipeater" Then
                strRelayOne = ""
                strRelayTwo = ""
                If objB2Protocol IsNot Nothing Then objB2Protocol.SetCurrentDownloadServer("")
            End If

            blnInScript = False
            intConnectScriptLines = 0
            intConnectScriptPtr = -1
            ' Clears per-connection protocol state before the new call.
            If objB2Protocol IsNot Nothing Then objB2Protocol.ResetSession()

            ' The script is read as uppercase text lines, alternating connect and
            ' expected-response lines, with command lines allowed between them. It must yield an
            ' even number of connect/response lines, at least two.
            If strConnectionType = "Script" Then
                Dim strName As String = cmbConnectScript.Text.Trim
                If strName = "" Then
                    Log("*** Error.  No packet script was selected." & vbCr)
                    Exit Sub
                End If
                Log("*** Starting to call with connection script " & strName & vbCr)
                Dim strPath As String = strScriptsDirectory & strName & ".txt"
                Log("*** Attempting to open packet script: " & strPath & vbCr)
                Dim strScript As String
                Try
                    strScript = File.ReadAllText(strPath)
                Catch
                    Log("*** Error.  Unable to open packet script: " & strPath & vbCr)
                    Exit Sub
                End Try

                ' Drop LF's to make things easier for line count and parsing.
                strScript = strScript.Replace(vbLf, "").Trim.Replace(vbCr & vbCr, vbCr).ToUpper()
                ' After LFs are removed and doubled CRs collapsed once, the text is split on CR.
                ' "A CR LF CR LF B" becomes the lines A and B, but three CRs in a row collapse
                ' only to two and leave one empty line.
                strConnectScript = strScript.Split(CType(vbCr, Char))
                intConnectScriptLines = strConnectScript.Count
                intConnectScriptPtr = 0
                ' 60 s is allowed per script step and 300 s overall, and the overall limit also
                ' becomes the call deadline.
                intConnectScriptTimelimit = 60
                intConnectScriptTotalTime = 5 * 60
                intInterval = intConnectScriptTotalTime
                lstUserScriptAbortWords = New List(Of String)
                Dim intLines As Integer, intCommands As Integer
                ' Returns the connect/response count and the command count through its ByRef
                ' arguments.
                CountScriptLines(intLines, intCommands)
                Log("*** Starting connection script with " & intLines.ToString() & " connect/response lines And " & intCommands.ToString & " command lines." & vbCr)
                ' Example: three connect/response lines fail the even-count test, and one line
                ' fails the minimum.
                If intLines < 2 Then
                    Log("*** Error: Connection script is less than 2 lines long." & vbCr)
                    Exit Sub
                ElseIf intLines Mod 2 <> 0 Then
                    Log("*** Error: There is an odd number of lines in the script.  Scripts must have matching Connect/Response lines." & vbCr)
                    Exit Sub
                End If
                Do While CheckScriptCommand()
                    ' Command lines are executed by CheckScriptCommand and skipped by this loop.
                    Log("*** Script command " & (intConnectScriptPtr + 1).ToString & ": " & strConnectScript(intConnectScriptPtr) & vbCr)
                    intConnectScriptPtr += 1
                Loop

                ' Both timers start now. tmrPoll compares dttLastScript with the step limit and
                ' dttStartScript with the total limit.
                dttLastScript = DateTime.UtcNow
                dttStartScript = DateTime.UtcNow
                blnAbortScript = False
                blnInScript = True

                ' Parse out the initial node callsign, set it as the remote callsign to call, and remove it from the remaining script.
                Dim strFirstCallsign As String = GetConnectTarget(strConnectScript(intConnectScriptPtr), strRelayOne, strRelayTwo)
                ' Moves past the connect line, so the pointer now rests on the first response
                ' slot.
                intConnectScriptPtr += 1
                If strFirstCallsign <> "" Then
                    strRemoteCallsign = strFirstCallsign
                    If strRelayOne <> "" Then
                        If strRelayTwo <> "" Then
                            Log("*** Initial connection node for packet script is " & strFirstCallsign & " via " & strRelayOne & ", " & strRelayTwo & vbCr)
                        Else
                            Log("*** Initial connection node for packet script is " & strFirstCallsign & " via " & strRelayOne & vbCr)
                        End If
                    Else
                        Log("*** Initial connection node for packet script is " & strFirstCallsign & vbCr)
                    End If
                    ' Check for program script commands.
                    Do While CheckScriptCommand()
                        ' Command lines are executed by CheckScriptCommand and skipped by this loop.
                        Log("*** Script command " & (intConnectScriptPtr + 1).ToString & ": " & strConnectScript(intConnectScriptPtr) & vbCr)
                        intConnectScriptPtr += 1
                    Loop
                    strConnectScript(intConnectScriptPtr) = "CONNECTED" ' Dummy line to prevent errors if the user puts a CONNECTED before the first node.
                Else
                    ' Clears the script state and ends the start, as the other script errors do.
                    Log("*** Error: Unable to find initial node callsign in connection script: " & strConnectScript(0) & vbCr)
                    blnInScript = False
                    strRelayOne = ""
                    strRelayTwo = ""
                    intConnectScriptLines = 0
                    intConnectScriptPtr = -1
                    lstUserScriptAbortWords = New List(Of String)
                    If objB2Protocol IsNot Nothing Then objB2Protocol.SetCurrentDownloadServer("")
                    intConnectScriptLines = 0
                    intConnectScriptPtr = -1
                    Exit Sub
                End If
            End If

            ' Started before the TNC is opened, so queued TNC events and the deadline are
            ' processed even if opening fails.
            tmrPoll.Start()

            ' Configure the packet TNC if necessary
            If strPacketTNCType = "" Or strPacketTNCSerialPort = "" Then
                Dim objSetup As New PacketSetup("Tortatra")
                If objSetup.ShowDialog = Windows.Forms.DialogResult.OK Then
                    RestartSession(True)
                Else
                    If strPacketTNCType = "" Or strPacketTNCSerialPort = "" Then Me.Close()
                End If
                Exit Sub
            End If

            ' Launch B2 Protocol.
            If objB2Protocol IsNot Nothing Then objB2Protocol.Close()
            If blnPostOfficeSession Then
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.PostOffice, True)
            ElseIf blnRadioOnlySession Then
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.RadioOnly, True)
            Else
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.CMS, True)
            End If
            objB2Protocol.B2PeerToPeer = False

            ' Any TNC object left over from an earlier call is closed, with errors ignored, before
            ' a new one is created.
            If objTNC IsNot Nothing Then
                Try
                    objTNC.Close()
                Catch
                End Try
                objTNC = Nothing
            End If

            ' SCS PTC host mode reuses the Tracker class; only the shared packet type label
            ' differs.
            If enmInterface = InterfaceType.KantronicsHost Then
                objTNC = New PacketKantronics()
                strPacketType = "Kantronics"
            ElseIf enmInterface = InterfaceType.TimewaveHost Then
                objTNC = New PacketTimewave()
                strPacketType = "Timewave"
            ElseIf enmInterface = InterfaceType.SCSTrackerHost Then
                objTNC = New PacketSCSTracker()
                strPacketType = "Tracker"
            ElseIf enmInterface = InterfaceType.SCSPTCHost Then
                objTNC = New PacketSCSTracker()
                strPacketType = "Pactor"
            Else
                objTNC = New PacketKISS()
                strPacketType = "KISS"
            End If

            If strPacketTNCSerialPort = "TCP" Then
                Log("*** Opening KISS over TCP Host " & strPacketTCPHost & " Port " & intPacketTCPPort & vbCr)
            Else
                Log("*** Opening serial port " & strPacketTNCSerialPort & "; " & intPacketSerialPortBaud.ToString & " baud; " & strPacketTNCType & vbCr)
            End If

            Dim blnOpened As Boolean = False
            Try
                ' An exception during Open is logged and shown, and blnOpened stays False, so the
                ' failure path below runs.
                blnOpened = objTNC.Open(strPacketTNCSerialPort, intPacketSerialPortBaud)
            Catch
                Exceptions("Error opening packet serial port to " & strPacketTNCSerialPort & " -- " & Err.Description, True)
                MessageBox.Show("Error opening packet serial port to " & strPacketTNCSerialPort & " -- " & Err.Description, "Error opening serial port", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            ' On failure the object is closed and dropped. Start stays enabled and Stop disabled,
            ' so the user can retry.
            If Not blnOpened Then
                queTNCEvents.Enqueue("*** The packet TNC failed to open - see the Exceptions log" & vbCr)
                Exceptions("[PacketSession.mnuStart_Click A] " & objTNC.ErrorDescription, False)
                Try
                    objTNC.Close()
                Catch
                End Try
                objTNC = Nothing
                Log("*** Unable to open " & strPacketTNCSerialPort & vbCr)
                Exit Sub
            End If

            If strRelayOne <> "" And strRelayTwo <> "" Then
                Log("*** Connecting to " & strRemoteCallsign & " via " & strRelayOne & " and " & strRelayTwo & vbCr)
            ElseIf strRelayOne <> "" Then
                Log("*** Connecting to " & strRemoteCallsign & " via " & strRelayOne & vbCr)
            Else
                Log("*** Connecting to " & strRemoteCallsign & vbCr)
            End If

            ' Tells the protocol which SOLRITRA node this call goes to, as "SOLRITRA:" followed by the
            ' callsign.
            objB2Protocol.SetCurrentDownloadServer("SOLRITRA:" & strRemoteCallsign)

            objUsageStats.CountConnection()
            objUsageStats.CountConnectionCMS()
            ' Initiate the connection
            Try
                ' The connection type text goes to the TNC along with up to two relays; an empty
                ' relay means none.
                objTNC.Connect(strRemoteCallsign, strRelayOne, strRelayTwo, cmbConnectionType.Text.Trim)
            Catch
                Exceptions("[PacketSession.mnuStart_Click b] " & Err.Description, True)
            End Try

            ' Switches the menus to the in-call state. ConnectionInProgress and the settings
            ' handlers test Stop's enabled state.
            mnuChannelSelection.Enabled = False
            mnuBaud.Enabled = mnuChannelSelection.Enabled
            mnuStart.Enabled = False
            mnuStop.Enabled = True

            ' If no connect event arrives within intInterval seconds, tmrPoll drops the attempt. A
            ' successful connect pushes the deadline to 60 minutes.
            dttDisconnect = DateTime.UtcNow.AddSeconds(intInterval)

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Asks the TNC to disconnect and tears the session down at once without sending BYE. The
    ''' autoconnect countdown restarts from its full period.
    ''' </summary>
    Private Sub mnuStop_Click(sender As Object, e As EventArgs) Handles mnuStop.Click

        Try
            If objTNC IsNot Nothing Then
                objTNC.Disconnect(False)
            End If
        Catch
            Exceptions("[PacketSession.mnuStopClick] " & Err.Description, True)
        End Try

        intAutoConnectCount = intAutoConnectInitCount
        Log("*** Forced disconnect" & vbCr)
        Disconnected(False)

    End Sub

    ''' <summary>
    ''' For KISS, the receive buffer is drained by reading until nothing is returned, then two
    ''' disconnects are issued. Other interfaces set the deadline 3 s ahead and leave the disconnect
    ''' to tmrPoll.
    ''' </summary>
    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
        If enmInterface = InterfaceType.Kiss Then
            Try
                ' Clear the RX buffer and disconnect
                Do While objTNC.DataReceived() IsNot Nothing : Loop
                objTNC.Disconnect(False)
                objTNC.Disconnect(False)
            Catch
            End Try
        Else
            dttDisconnect = DateTime.UtcNow.AddSeconds(3)
        End If
    End Sub

    ''' <summary>
    ''' Sends protocol output to the TNC when one exists. Text exchanges are echoed to the log,
    ''' indented, while binary message data is not.
    ''' </summary>
    Private Sub OnB2DataToSend(ByVal bytData() As Byte) Handles objB2Protocol.B2DataToSend
        If objTNC IsNot Nothing Then
            Try
                objTNC.DataToSend(bytData)
            Catch
                Exceptions("PacketSELSALORSession.OnB2DataToSend exception: " & Err.Description, True)
            End Try
        End If

        If Not blnBinaryTransfer Then Log("   " & GetString(bytData, 0, -1))

    End Sub

    ''' <summary>
    ''' Loops text from the protocol back into its own receive path as if it had arrived over the
    ''' air.
    ''' </summary>
    Private Sub B2TextInput(strText As String) Handles objB2Protocol.B2TextInput
        objB2Protocol.B2DataReceived(GetBytes(strText))
    End Sub

    ''' <summary>
    ''' Any delay above one second is cut to one, so the default 12 still disconnects about 1 s
    ''' later, on the first tmrPoll tick after that.
    ''' </summary>
    Private Sub OnB2Disconnect(Optional Delay As Integer = 12, Optional ByVal Break As Boolean = False, Optional ByVal blnHardDisconnect As Boolean = False) Handles objB2Protocol.B2Disconnect
        If Delay > 1 Then Delay = 1
        dttDisconnect = DateTime.UtcNow.AddSeconds(Delay)
    End Sub

    ''' <summary>
    ''' Ends the call about a second after the protocol signals FQ.
    ''' </summary>
    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
        dttDisconnect = DateTime.UtcNow.AddSeconds(1)
    End Sub

    Private Sub OnB2Log(ByVal strText As String) Handles objB2Protocol.B2Log
        Log(strText)
    End Sub

    ''' <summary>
    ''' Runs every second. It re-parses the AutoConnect setting when it changes, counts down while
    ''' Start is enabled, and calls DoStart when the countdown reaches zero or, if that option is
    ''' set, when outgoing mail is pending.
    ''' </summary>
    Private Sub tmrAutoConnect_Tick(sender As Object, e As EventArgs) Handles tmrAutoConnect.Tick

        ' On startup, pre-existing timer tick events can still be fired for this.  Check to make sure the PacketSELSALORSession still exists before running the code.
        If (Me Is Nothing OrElse Not blnActive) Or (blnFormClosing) Then Exit Sub

        ' Catches changes made through the settings dialog, restarting the countdown from the new
        ' full period.
        If strAutoConnectPacket <> strAutoConnect Then
            strAutoConnect = strAutoConnectPacket
            intAutoConnectInitCount = ParseInterval(strAutoConnect)
            tsAutoconnect.Text = "Time to next Autoconnect = " & FormatAutoConnectTime(intAutoConnectInitCount)
            intAutoConnectCount = intAutoConnectInitCount
        End If

        ' Nothing happens unless Start is enabled, meaning the TNC is initialized and no call is
        ' active, and at least one autoconnect rule is on.
        If mnuStart.Enabled AndAlso (intAutoConnectInitCount > 0 Or blnCallIfPendingPacket) Then     'AutoConnect
            If intAutoConnectInitCount > 0 And intAutoConnectCount > 0 Then
                intAutoConnectCount -= 1
                tsAutoconnect.Text = "Time to next Autoconnect = " & FormatAutoConnectTime(intAutoConnectCount)
            End If

            Dim blnCall As Boolean = False
            ' The pending flag is cleared whether or not a call results, so each pending-message
            ' signal is checked only once.
            If blnCallIfPendingPacket And blnOutgoingMessagePending Then
                If CheckPendingMessageCall() Then
                    blnCall = True
                    ' A call triggered by pending mail also restarts the periodic countdown, so
                    ' two calls do not fire close together.
                    If intAutoConnectInitCount > 0 Then
                        intAutoConnectCount = intAutoConnectInitCount
                    End If
                End If
                blnOutgoingMessagePending = False
            End If

            ' At zero or on a pending-mail call the count becomes -1, which halts the countdown
            ' until Disconnected, Stop or the deadline handler reloads it.
            If (intAutoConnectInitCount > 0 And intAutoConnectCount = 0) Or blnCall Then
                tsAutoconnect.Text = "Time to next Autoconnect = 0:00"
                intAutoConnectCount = -1
                EventsLog("", True)
                Try
                    ' The timer is stopped while DoStart runs, so message boxes shown inside
                    ' DoStart cannot let another tick start a second call.
                    tmrAutoConnect.Stop()
                Catch
                End Try
                DoStart()
                tmrAutoConnect.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Check for pending outgoing messages if the AutoConnect is configured for IfPending.
    ''' </summary>
    ''' <returns>True if there are outgoing messages</returns>
    Private Function CheckPendingMessageCall() As Boolean
        ' Pending mail is counted only for the callsign currently in the text box; an empty box
        ' never triggers a call.
        Dim strCallsign As String = txtRemoteCallsign.Text.Trim
        If strCallsign = "" Then
            CheckPendingMessageCall = False
            Exit Function
        End If

        ' Maps the session flags to the database session type; radio-only wins if both flags are
        ' set.
        Dim enmSessionType As SessionType = SessionType.CMS
        If blnRadioOnlySession Then
            enmSessionType = SessionType.RadioOnly
        ElseIf blnPostOfficeSession Then
            enmSessionType = SessionType.PostOffice
        End If
        Dim outgoingMsgList = objExpressDatabase.GetPendingOutboundMessages(enmSessionType, strCallsign, "")
        If outgoingMsgList.Count > 0 Then
            CheckPendingMessageCall = True
        Else
            CheckPendingMessageCall = False
        End If
    End Function

    ''' <summary>
    ''' Heartbeat of the live session. The timer is stopped while a tick runs and restarted only at
    ''' the end, so ticks never overlap. An early exit while closing leaves it stopped.
    ''' </summary>
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick

        If (Me Is Nothing OrElse Not blnActive) Or (blnFormClosing) Then Exit Sub

        Try
            tmrPoll.Stop()
        Catch
        End Try

        If Not blnActive Or blnFormClosing Then Exit Sub

        Do While queTNCEvents.Count > 0
            Dim strEvent As String = queTNCEvents.Dequeue.ToString

            ' Example: "*** CONNECTED TO N0CALL" splits on spaces into four words, so word 3 is
            ' the connected station passed to the protocol.
            If strEvent.ToUpper.StartsWith("*** CONNECTED TO") Then
                ' Once connected, the short call deadline is replaced with a 60-minute session
                ' limit.
                dttDisconnect = DateTime.UtcNow.AddMinutes(60) 'Increase disconnect timeout
                Log(strEvent & vbCr)
                InitProgressBar()
                mnuStart.Enabled = False
                mnuStop.Enabled = True
                mnuChannelSelection.Enabled = False
                mnuBaud.Enabled = False
                Dim words() = strEvent.Split(" "c)
                objB2Protocol.B2OnConnected(words(3).ToUpper.Trim, False)
            ElseIf strEvent.ToUpper.StartsWith("*** DISCONNECTED") Then
                Log(strEvent & vbCr)
                Log("*** Disconnect reported." & vbCr)
                Disconnected(False)
            End If
        Loop

        ' Only the last queued status text stays on the label.
        Do While queTNCStatus.Count > 0
            lblStatus.Text = queTNCStatus.Dequeue.ToString
        Loop

        ' All three script checks end with Disconnected(True), which sends BYE. The first one to
        ' fire clears blnInScript, so the later checks in the same tick are skipped.
        If blnInScript And blnAbortScript Then
            Log("*** Aborting connection script." & vbCr)
            Disconnected(True)
        End If

        If blnInScript AndAlso dttLastScript.AddSeconds(intConnectScriptTimelimit) < DateTime.UtcNow Then
            Log("*** Timeout on connection step while executing connection script." & vbCr)
            Disconnected(True)
        End If

        If blnInScript AndAlso dttStartScript.AddSeconds(intConnectScriptTotalTime) < DateTime.UtcNow Then
            Log("*** Timeout on total elapsed time while executing connection script." & vbCr)
            Disconnected(True)
        End If

        ' The deadline is disarmed first so it fires only once. The autoconnect count is reset
        ' even when there is no TNC object.
        If dttDisconnect < DateTime.UtcNow Then
            blnRefreshRequest = True
            dttDisconnect = DateTime.UtcNow.AddYears(1)
            If objTNC IsNot Nothing Then
                Try
                    objTNC.Disconnect(False)
                Catch
                End Try
                Log("*** Disconnecting" & vbCr)
                Disconnected(False)
            End If
            intAutoConnectCount = intAutoConnectInitCount
        End If

        ' Process TNC output
        If objTNC IsNot Nothing Then
            Try
                Dim bytReceived() As Byte = objTNC.DataReceived()
                If bytReceived IsNot Nothing Then
                    objB2Protocol.B2DataReceived(bytReceived)
                End If
            Catch
                Exceptions("PacketSELSALORSession.tmrPoll_Tick receiving data exception: " & Err.Description, True)
            End Try
        End If

        tmrPoll.Start()

    End Sub

    ''' <summary>
    ''' Restores the idle menus, clears the deadline and progress bar, ends any running script,
    ''' closes and drops the TNC, tells the protocol, and reloads the autoconnect countdown unless
    ''' there is no TNC.
    ''' </summary>
    Private Sub Disconnected(blnSendDisconnect As Boolean)
        mnuChannelSelection.Enabled = True
        ' Without a working TNC, Start and Baud stay disabled after the call.
        mnuBaud.Enabled = Not blnNoTNC
        mnuStart.Enabled = Not blnNoTNC
        mnuStop.Enabled = False
        dttDisconnect = DateTime.UtcNow.AddYears(1)
        pbTransfer.Value = 0

        If blnInScript Then
            Log("*** Terminating connection script." & vbCr)
            blnInScript = False
            strRelayOne = ""
            strRelayTwo = ""
            intConnectScriptLines = 0
            intConnectScriptPtr = -1
            lstUserScriptAbortWords = New List(Of String)
            If objB2Protocol IsNot Nothing Then objB2Protocol.SetCurrentDownloadServer("")
            blnAbortScript = False
            intConnectScriptLines = 0
            intConnectScriptPtr = -1
        End If

        If objTNC IsNot Nothing Then
            Try
                ' BYE asks the remote end to close, and the one-second pause lets it go out before
                ' the port is closed.
                If blnSendDisconnect Then
                    Log("*** Sending Bye to drop the connection." & vbCr)
                    objTNC.DataToSend(GetBytes("BYE" & vbCr))
                    Thread.Sleep(1000)
                End If
                objTNC.Close()
            Catch
            End Try
            objTNC = Nothing
        End If

        blnInScript = False
        strRelayOne = ""
        strRelayTwo = ""
        intConnectScriptLines = 0
        intConnectScriptPtr = -1
        lstUserScriptAbortWords = New List(Of String)

        ' The protocol is told about the end of the call whether or not a TNC object was still
        ' open.
        objB2Protocol.B2OnDisconnected()

        ' Gives a full autoconnect period after every call.
        If Not blnNoTNC Then intAutoConnectCount = intAutoConnectInitCount

    End Sub

    Private Sub txtRemoteCallsign_Leave(sender As Object, e As EventArgs) Handles txtRemoteCallsign.Leave
        ' Removes "-0", for example N0CALL-0 becomes N0CALL, along with surrounding spaces.
        txtRemoteCallsign.Text = txtRemoteCallsign.Text.Trim.Replace("-0", "")
    End Sub

    ''' <summary>
    ''' Keeps strConnectionType in step with the combo and updates which fields can be edited.
    ''' </summary>
    Private Sub cmbConnectionType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbConnectionType.SelectedIndexChanged

        strConnectionType = cmbConnectionType.Text
        EnableFields()

    End Sub

    ''' <summary>
    ''' Script enables only the script controls, Digipeater enables the callsign and both relays,
    ''' and everything else shows Direct with only the callsign. Because of Option Compare Text,
    ''' these comparisons ignore case.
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
    ''' Opens the selected script in the editor. On save it deletes the old file and writes the new
    ''' text under the possibly new name, so a rename leaves a single file, and the saved name
    ''' becomes the last used script.
    ''' </summary>
    Private Sub btnEditScript_Click(sender As Object, e As EventArgs) Handles btnEditScript.Click

        Dim strName As String = cmbConnectScript.Text.Trim
        If strName = "" Then Exit Sub

        Dim strPath As String = strScriptsDirectory & strName & ".txt"
        Dim strScript As String
        Try
            strScript = File.ReadAllText(strPath)
        Catch
            MessageBox.Show("Unable to open script: " & strPath & vbCr)
            Exit Sub
        End Try

        Dim strOriginalPath As String = strPath ' Save the original in case the file name is changed.

        Dim objEditConnectScript As New EditConnectScript
        objEditConnectScript.txtScript.Text = strScript
        objEditConnectScript.strScriptName = strName
        objEditConnectScript.ShowDialog()

        If objEditConnectScript.blnSave Then
            strScript = objEditConnectScript.txtScript.Text.Trim
            Dim strNewName As String = objEditConnectScript.strScriptName.Trim
            ' Strips one leading slash or backslash so the name does not add an extra separator to
            ' the folder path.
            If strNewName.StartsWith("/") Or strNewName.StartsWith("\") Then strNewName = strNewName.Substring(1)
            strPath = strScriptsDirectory & strNewName & ".txt"
            ' Write the new or updated file, then remove the original one if the name changed.
            Try
                File.WriteAllText(strPath, strScript)
                Try
                    If Not strPath = strOriginalPath Then File.Delete(strOriginalPath)
                Catch
                End Try
                objINIFile.WriteString(CallsignAndQualifier(), "Last SELSALOR Connection Script", strNewName)
            Catch
                MessageBox.Show("Error writing script to " & strPath & " -- " & Err.Description, "Error writing script", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            LoadScriptList()
        End If

    End Sub

    ''' <summary>
    ''' Creates a new script from an empty editor, making the folder first if needed, and selects it
    ''' as the last used script.
    ''' </summary>
    Private Sub btnAddScript_Click(sender As Object, e As EventArgs) Handles btnAddScript.Click

        Dim objEditConnectScript As New EditConnectScript
        objEditConnectScript.txtScript.Text = ""
        objEditConnectScript.strScriptName = ""
        objEditConnectScript.ShowDialog()

        If objEditConnectScript.blnSave Then
            Dim strScript As String = objEditConnectScript.txtScript.Text.Trim
            Dim strName As String = objEditConnectScript.strScriptName.Trim
            If strName.StartsWith("/") Or strName.StartsWith("\") Then strName = strName.Substring(1)
            Dim strPath As String = strScriptsDirectory & strName & ".txt"
            If Not Directory.Exists(strScriptsDirectory) Then
                Try
                    Directory.CreateDirectory(strScriptsDirectory)
                Catch
                    Exceptions("Unable to create folder for scripts (" & strScriptsDirectory & "): " & Err.Description, True)
                    MessageBox.Show("Unable to create folder for scripts (" & strScriptsDirectory & "): " & Err.Description, "Error creating folder", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
            End If
            Try
                File.WriteAllText(strPath, strScript)
                objINIFile.WriteString(CallsignAndQualifier(), "Last SELSALOR Connection Script", strName)
            Catch
                MessageBox.Show("Error writing script to " & strPath & " -- " & Err.Description, "Error writing script", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            LoadScriptList()
        End If

    End Sub

    ''' <summary>
    ''' After confirmation, deletes the file, ignoring errors, and clears the last-used name so
    ''' LoadScriptList falls back to the first remaining script.
    ''' </summary>
    Private Sub btnRemoveScript_Click(sender As Object, e As EventArgs) Handles btnRemoveScript.Click

        Dim strSelection As String = cmbConnectScript.Text.Trim
        If strSelection = "" Then Exit Sub

        If MessageBox.Show("Remove script " & strSelection, "Confirm removal", MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.OK Then
            Try
                Dim strFileName As String = strScriptsDirectory & strSelection & ".txt"
                File.Delete(strFileName)
            Catch
            End Try
            objINIFile.WriteString(CallsignAndQualifier(), "Last SELSALOR Connection Script", "")
            LoadScriptList()
        End If

    End Sub

    ''' <summary>
    ''' Also fires when LoadScriptList sets the selection, so the last-used entry always matches
    ''' what is shown.
    ''' </summary>
    Private Sub cmbConnectScript_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbConnectScript.SelectedIndexChanged

        objINIFile.WriteString(CallsignAndQualifier(), "Last SELSALOR Connection Script", cmbConnectScript.Text)

    End Sub

    Private Sub PacketSELSALORSession_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Me.KeyPress

        CheckShortcut(e.KeyChar)

    End Sub

    ''' <summary>
    ''' The session text box is read-only, so typing in it only triggers the letter shortcuts.
    ''' </summary>
    Private Sub txtPacketSession_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles txtPacketSession.KeyPress

        CheckShortcut(e.KeyChar)

    End Sub

    ''' <summary>
    ''' Single-letter shortcuts, case-insensitive: C selects a channel, O stops, S starts, X closes.
    ''' Each one except X acts only when its menu item is enabled, and S goes through the Start
    ''' handler so the timestamp is written.
    ''' </summary>
    Private Sub CheckShortcut(ByVal chrIn As Char)

        Select Case Char.ToUpper(chrIn)
            Case "C"c
                If mnuChannelSelection.Enabled Then
                    mnuChannelSelection_Click(Nothing, Nothing)
                End If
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

    ''' <summary>
    ''' Appends the pending-mail note whenever call-if-pending is on, including when the timed
    ''' countdown is off.
    ''' </summary>
    Private Function FormatAutoConnectTime(intInterval As Integer) As String
        FormatAutoConnectTime = FormatInterval(intInterval, False)
        If blnCallIfPendingPacket Then FormatAutoConnectTime &= ", Call when messages to send"
    End Function

    ''' <summary>
    ''' Flashes a new status message. At the timer's default 100 ms interval, tick 1 makes it bold,
    ''' tick 3 shows it white on dark blue, and tick 30 (about three seconds) restores the normal
    ''' look and sets the counter to -1 to stop.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        If (Me Is Nothing OrElse Not blnActive) Or (blnFormClosing) Then Exit Sub

        Try
            Timer1.[Stop]()
        Catch
        End Try

        If lblStatus.Text <> "" And intLblStatus >= 0 Then
            intLblStatus += 1
            If intLblStatus = 1 Then
                lblStatus.Font = New Font("Segoe UI", 9, FontStyle.Bold)
            ElseIf intLblStatus = 3 Then
                lblStatus.Font = New Font("Segoe UI", 9, FontStyle.Bold)
                lblStatus.ForeColor = Color.White
                lblStatus.BackColor = Color.DarkBlue
            ElseIf intLblStatus = 30 Then
                lblStatus.Font = New Font("Segoe UI", 9, FontStyle.Regular)
                lblStatus.ForeColor = Color.Black
                lblStatus.BackColor = Color.FromArgb(255, 240, 240, 240)
                intLblStatus = -1
            End If
        End If
        Timer1.Start()
    End Sub

    ''' <summary>
    ''' Settings cannot change during a call, and accepted changes restart the session so the TNC is
    ''' initialized again with them.
    ''' </summary>
    Private Sub mnuSettingsTNC_Click(sender As Object, e As EventArgs) Handles mnuSettingsTNC.Click

        If mnuStop.Enabled Then
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Information)
            Exit Sub
        End If

        Dim objPacketSetup As New PacketSetup("Tortatra")
        If objPacketSetup.ShowDialog = Windows.Forms.DialogResult.OK Then
            RestartSession(True)
        End If

    End Sub

    ''' <summary>
    ''' Same guard as the TNC settings. The dialog is opened for the current session kind, and OK
    ''' restarts the session so the new SSID is used.
    ''' </summary>
    Private Sub mnuSettingsSSID_Click(sender As Object, e As EventArgs) Handles mnuSettingsSSID.Click

        If mnuStop.Enabled Then
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Information)
            Exit Sub
        End If

        Dim objGetPacketSSID As New GetPacketSSID(False, blnPostOfficeSession, blnRadioOnlySession)
        If (objGetPacketSSID.ShowDialog = Windows.Forms.DialogResult.OK) Then
            RestartSession(True)
        End If

    End Sub

End Class

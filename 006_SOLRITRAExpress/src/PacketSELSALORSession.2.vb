' Runs one packet-radio call at a time through a TNC. On load, the packet settings are read from
' the INI file into Globals and an interface type is chosen from the configured TNC type; when
' configured, a KISS soundcard modem process is also launched. A one-shot startup timer then runs
' PacketInitializers, and Start is enabled only if that succeeds. DoStart, reached from the Start
' menu, a keyboard shortcut or the auto-connect timer, checks the callsign or connection script,
' creates a new B2Protocol and TNC object, and places the call. From then on, tmrPoll reads the
' TNC event queue and forwards received bytes to B2Protocol; B2 events send bytes out and move the
' single dttDisconnect deadline that tmrPoll enforces. Disconnected and the close handlers reset
' the shared script state in Globals. Because Option Compare Text is on, string comparisons
' written with = in this file ignore case, while StartsWith and IndexOf calls do not.
Option Compare Text
Option Explicit On
''' <summary>
''' Packet-radio Tortatra session form. It owns the TNC object and the B2 protocol object for one
''' call at a time. It shares the connection-script state in Globals with other code, so each exit
''' path resets that state.
''' </summary>
Public Class PacketSELSALORSession
    Implements Session
    ''' <summary>
    ''' Runs only the designer setup. Settings, the protocol object and the timers are prepared in
    ''' the Load handler, and the TNC is initialized later by tmrStartup.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Load picks the value from the prefix of the configured TNC type, and DoStart maps each value
    ''' to a TNC class. Kiss is the fallback for any type string not matched, including an empty
    ''' one. Cleanup and OnB2Abort handle Kiss differently from the host-mode values.
    ''' </summary>
    Enum InterfaceType
        Kiss
        SCSTrackerHost
        KantronicsHost
        TimewaveHost
        SCSPTCHost
    End Enum

    ''' <summary>
    ''' Set to True in Load and to False in FormClosed. Active reports it, and the timer handlers do
    ''' nothing while it is False.
    ''' </summary>
    Dim blnActive As Boolean
    ''' <summary>
    ''' Set as soon as FormClosing starts. The timers, DoStart and LoadScriptList test it so that
    ''' none of them does any work on a form being torn down.
    ''' </summary>
    Dim blnFormClosing As Boolean = False
    ''' <summary>
    ''' Set by tmrStartup from the initializer result. Disconnected reads it to keep Start and the
    ''' baud menu disabled, and to stop resetting the auto-connect countdown, when no TNC answered.
    ''' </summary>
    Dim blnNoTNC As Boolean

    ''' <summary>
    ''' Read when the form has closed. If True, the main form's start-session menu is clicked to
    ''' open the next session; otherwise the main form is brought forward.
    ''' </summary>
    Private blnSwitchSessionType As Boolean

    ''' <summary>
    ''' True only after LoadKISSmodemProgram started the modem itself. FormClosed kills the process
    ''' only when this is set and a process id is known.
    ''' </summary>
    Dim blnLaunchedKISSTNC As Boolean = False

    ''' <summary>
    ''' Ticks left before the next automatic call. It is -1 when no countdown is running. It is set
    ''' back to intAutoConnectInitCount by a forced stop, by a disconnect deadline and by
    ''' Disconnected when a TNC is present.
    ''' </summary>
    Dim intAutoConnectCount As Integer = -1
    ''' <summary>
    ''' Interval parsed from the auto-connect setting by Globals.ParseInterval. A value above zero
    ''' turns on periodic calling. It stays -1 until the first auto-connect tick has parsed the
    ''' setting.
    ''' </summary>
    Dim intAutoConnectInitCount As Integer = -1
    ''' <summary>
    ''' Seconds allowed for a direct or digipeater call before tmrPoll forces a disconnect. DoStart
    ''' uses a local copy so that a script's longer total time never overwrites this field.
    ''' </summary>
    Dim intMaxCallingTime As Integer = 30
    ''' <summary>
    ''' Id of the soundcard modem process, or -1 when none is known. It is saved in the INI file so
    ''' that a later session can find and kill a leftover copy.
    ''' </summary>
    Dim intTNCProcessId As Integer = -1

    Dim strRemoteCallsign As String
    ''' <summary>
    ''' Last auto-connect setting seen. Each tick compares it with Globals.strAutoConnectPacket, so
    ''' changing the setting elsewhere re-parses the interval and restarts the countdown.
    ''' </summary>
    Dim strAutoConnect As String = ""
    ''' <summary>
    ''' Holds the combo box text. DoStart and EnableFields test it for "Script" and "Digipeater";
    ''' any other value gets the direct-call layout, and its relays are cleared when the call
    ''' starts.
    ''' </summary>
    Dim strConnectionType As String = "Direct"

    ''' <summary>
    ''' Full path ending in a backslash. LoadScriptList relies on its exact length to cut script
    ''' names out of file paths.
    ''' </summary>
    Dim strScriptsDirectory As String
    ''' <summary>
    ''' The one deadline for every timed disconnect; a value a year ahead means none is pending.
    ''' DoStart sets it to the calling time, a connected event to 60 minutes, and B2 abort,
    ''' disconnect and FQ events to a few seconds. tmrPoll disconnects once Now passes it.
    ''' </summary>
    Dim dttDisconnect As DateTime = Now.AddYears(1)

    Dim enmInterface As InterfaceType

    ''' <summary>
    ''' WithEvents rebinds the B2 handlers below each time DoStart assigns a new protocol object.
    ''' </summary>
    Private WithEvents objB2Protocol As B2Protocol
    ''' <summary>
    ''' Nothing while idle. DoStart creates a new instance for every call, and Disconnected closes
    ''' it and clears the field, so the Nothing checks in the handlers matter.
    ''' </summary>
    Private WithEvents objTNC As IPacketTNC

    ' Progress bar members
    Private enmMsgTransferState As Globals.MsgTransferState
    ''' <summary>
    ''' Cumulative sent-byte count captured when a message starts, so the bar shows only this
    ''' message. Example: start 5000 and current 7000 put the bar at 2000.
    ''' </summary>
    Private intMsgTransmitBytesStart As Integer
    Private intMsgTransmitBytes As Integer

    ''' <summary>
    ''' Same scheme as the transmit pair, applied to the receive direction.
    ''' </summary>
    Private intMsgReceiveBytesStart As Integer
    Private intMsgReceiveBytes As Integer
    ''' <summary>
    ''' Tick counter for the status-label highlight run by Timer1. Zero starts a highlight cycle; -1
    ''' means no cycle is running.
    ''' </summary>
    Private intLblStatus As Integer = -1
    Private blnBinaryTransfer As Boolean

    ''' <summary>
    ''' Raised by the TNC byte-count handlers and handled in this form by OnProgressUpdate.
    ''' </summary>
    Public Event UpdateProgress()

    Public Function Active() As Boolean Implements Session.Active
        Return blnActive
    End Function

    Public Sub CenterFrequency(strCenterFrequency As String) Implements Session.CenterFrequency

    End Sub

    ''' <summary>
    ''' Clears the shared script state and the protocol's download server label before Close, so no
    ''' other session sees a stale script. Closing then runs FormClosing and FormClosed, which reset
    ''' the same globals again.
    ''' </summary>
    Public Sub CloseSession() Implements Session.CloseSession
        Globals.blnInScript = False
        Globals.strRelayOne = ""
        Globals.strRelayTwo = ""
        Globals.intConnectScriptLines = 0
        Globals.intConnectScriptPtr = -1
        Globals.lstUserScriptAbortWords = New Collections.Generic.List(Of String)
        If Not objB2Protocol Is Nothing Then objB2Protocol.SetCurrentDownloadServer("")
        Me.Close()
    End Sub

    ''' <summary>
    ''' The Stop menu is enabled from the moment a call is placed or reported connected until
    ''' Disconnected or FormClosing disables it, so its state stands for "call in progress".
    ''' </summary>
    Public Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
        Return mnuStop.Enabled
    End Function


    ''' <summary>
    ''' No value is assigned, so the caller gets Nothing.
    ''' </summary>
    Public Function Radio() As Radio Implements Session.Radio

    End Function

    Public Sub RemoteCallsign(strCallsign As String) Implements Session.RemoteCallsign

    End Sub
    Public Sub ShowSession() Implements Session.ShowSession
        Globals.DialogForeground(Me)
    End Sub

    ''' <summary>
    ''' Goes through the Start menu's click handler, so it follows the same path as a user click. It
    ''' returns False when Start is disabled: no working TNC, a call already running, or the form
    ''' closing.
    ''' </summary>
    Public Function StartAutoSend() As Boolean Implements Session.StartAutoSend
        If mnuStart.Enabled Then
            mnuStart.PerformClick()
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub StartAutomaticConnection(strCallsign As String, intFrequency As Integer, Optional strMode As String = "", Optional strRelayOne As String = "", Optional strRelayTwo As String = "") Implements Session.StartAutomaticConnection

    End Sub

    ''' <summary>
    ''' No value is assigned, so the caller gets False.
    ''' </summary>
    Public Function TNCCommandToSend(strCommand As String) As Boolean Implements Session.TNCCommandToSend

    End Function
    ''' <summary>
    ''' Called when a connection is reported. It zeroes both start and current counts, so a
    ''' message's progress is measured from the TNC's counts in the new connection.
    ''' </summary>
    Private Sub InitProgressBar()

        ' Initialize Data Transfer progress bar members and disable the bar

        intMsgTransmitBytes = 0
        intMsgTransmitBytesStart = 0
        intMsgReceiveBytes = 0
        intMsgReceiveBytesStart = 0
        pbTransfer.Value = 0
        blnBinaryTransfer = False
        enmMsgTransferState = Globals.MsgTransferState.Idle
    End Sub
    ''' <summary>
    ''' The order matters. Shared script state is reset first. Then the TNC settings are loaded into
    ''' Globals, because both the interface choice and the modem launch read them. B2Protocol is
    ''' created, the script list is filled, and the timers are started. Talking to the TNC is left
    ''' to tmrStartup so the window can appear before a possibly slow initialization.
    ''' </summary>
    Private Sub PacketSession_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        blnActive = True
        blnFormClosing = False
        Log("*** Starting SELSALOR packet session..." & vbCr)
        mnuChannelSelection.Enabled = True
        mnuBaud.Enabled = False     ' Breaks on some terminals, so just disable it.
        mnuStart.Enabled = False
        mnuStop.Enabled = False

        ' Another session may have left a script running in the shared globals, so they are
        ' cleared before this session uses them.
        Globals.blnInScript = False
        Globals.strRelayOne = ""
        Globals.strRelayTwo = ""
        Globals.intConnectScriptLines = 0
        Globals.intConnectScriptPtr = -1
        Globals.lstUserScriptAbortWords = New Collections.Generic.List(Of String)

        Globals.SetSessionWindow(Me, "Packet SELSALOR", 640, 400)
        Globals.SetTextFontAndColors(txtPacketSession, True)

        Globals.strKISSmodem = Globals.objINIFile.GetString("Packet TNC", "KISS modem", "")
        Globals.blnKISSmodemEnable = Globals.objINIFile.GetBoolean("Packet TNC", "Kiss modem enable", False)

        txtRemoteCallsign.Text = Globals.objINIFile.GetString(Globals.CallsignAndQualifier, "Packet SELSALOR Remote Callsign", "")
        txtRelayOne.Text = Globals.objINIFile.GetString(Globals.CallsignAndQualifier, "Packet SELSALOR Relay One", "")
        txtRelayTwo.Text = Globals.objINIFile.GetString(Globals.CallsignAndQualifier, "Packet SELSALOR Relay Two", "")
        ' The saved type is written to the combo box and read back, so EnableFields works from
        ' whatever text the control actually holds.
        strConnectionType = Globals.objINIFile.GetString(Globals.CallsignAndQualifier, "Packet SELSALOR Connection Type", "Direct")
        cmbConnectionType.Text = strConnectionType
        strConnectionType = cmbConnectionType.Text
        EnableFields()


        ' Each setting falls back to the default shown when its key is missing. They are stored in
        ' Globals, where PacketInitializers and the TNC classes can read them.
        Globals.strPacketTNCType = Globals.objINIFile.GetString("Packet TNC", "Packet TNC", "")
        Globals.strPacketTNCModel = Globals.objINIFile.GetString("Packet TNC", "Packet TNC Model", "")
        Globals.strPacketTNCSerialPort = Globals.objINIFile.GetString("Packet TNC", "Packet Serial Port", "")
        Globals.intPacketSerialPortBaud = Globals.objINIFile.GetInteger("Packet TNC", "Serial Port Baud", 9600)
        Globals.intPacketAirDataRate = Globals.objINIFile.GetInteger("Packet TNC", "Air Data Rate", 1200)
        Globals.intPacketMaxFrames = Globals.objINIFile.GetInteger("Packet TNC", "Max Frames", 4)
        Globals.intPacketMaxFrameSize = Globals.objINIFile.GetInteger("Packet TNC", "Max Frame Size", 128)
        Globals.intPacketMaxRetries = Globals.objINIFile.GetInteger("Packet TNC", "Max Retries", 5)
        Globals.intPacketFrack = Globals.objINIFile.GetInteger("Packet TNC", "Frack", 2)
        Globals.intPacketPersistance = Globals.objINIFile.GetInteger("Packet TNC", "Persistance", 160)
        Globals.intPacketSlotTime = Globals.objINIFile.GetInteger("Packet TNC", "Slot Time", 30)
        Globals.intPacketRespTime = Globals.objINIFile.GetInteger("Packet TNC", "Resp Time", 500)
        Globals.intPacketTXDelay = Globals.objINIFile.GetInteger("Packet TNC", "TX Delay", 400)
        Globals.intPacketTXLevel = Globals.objINIFile.GetInteger("Packet TNC", "TX Level", 100)
        Globals.bPacketIPoll = Globals.objINIFile.GetBoolean("Packet TNC", "Send I(P) Frames", False)

        Globals.strPacketTCPHost = Globals.objINIFile.GetString("Packet TNC", "TCPHost", "127.0.0.1")
        Globals.intPacketTCPPort = Globals.objINIFile.GetInteger("Packet TNC", "TCPPort", 8100)

        ' A second parameter set with its own defaults for the 9600 air rate, read alongside the
        ' 1200 set.
        Globals.intPacket9600MaxFrames = Globals.objINIFile.GetInteger("Packet TNC", "9600 Max Frames", 7)
        Globals.intPacket9600MaxFrameSize = Globals.objINIFile.GetInteger("Packet TNC", "9600 Max Frame Size", 255)
        Globals.intPacket9600MaxRetries = Globals.objINIFile.GetInteger("Packet TNC", "9600 Max Retries", 5)
        Globals.intPacket9600Frack = Globals.objINIFile.GetInteger("Packet TNC", "9600 Frack", 2)
        Globals.intPacket9600Persistance = Globals.objINIFile.GetInteger("Packet TNC", "9600 Persistance", 224)
        Globals.intPacket9600SlotTime = Globals.objINIFile.GetInteger("Packet TNC", "9600 Slot Time", 20)
        Globals.intPacket9600RespTime = Globals.objINIFile.GetInteger("Packet TNC", "9600 Resp Time", 500)
        Globals.intPacket9600TXDelay = Globals.objINIFile.GetInteger("Packet TNC", "9600 TX Delay", 300)
        Globals.intPacket9600TXLevel = Globals.objINIFile.GetInteger("Packet TNC", "9600 TX Level", 100)
        Globals.bPacket9600IPoll = Globals.objINIFile.GetBoolean("Packet TNC", "9600 Send I(P) Frames", False)
        Globals.blnDisableXmitAdjust = Globals.objINIFile.GetBoolean("Packet TNC", "Disable Xmit Adjust", False)

        Globals.strAutoConnectPacket = Globals.objINIFile.GetString("Packet TNC", "AutoConnect", "Disabled")
        Globals.blnCallIfPendingPacket = Globals.objINIFile.GetBoolean("Packet TNC", "Call if pending", False)

        ' StartsWith here is case-sensitive despite Option Compare Text. Host mode for the PTC
        ' types is chosen only when Globals.blnPtcHostMode is set. Otherwise, as with any
        ' unmatched string such as "KISS", the Kiss interface is used.
        If Globals.strPacketTNCType.StartsWith("Kantronics") Then
            enmInterface = PacketSELSALORSession.InterfaceType.KantronicsHost
        ElseIf Globals.strPacketTNCType.StartsWith("AEA/Timewave") Then
            enmInterface = PacketSELSALORSession.InterfaceType.TimewaveHost
        ElseIf Globals.strPacketTNCType.StartsWith("SCS Tracker") Then
            enmInterface = PacketSELSALORSession.InterfaceType.SCSTrackerHost
        ElseIf (Globals.strPacketTNCType.StartsWith("PTC-II") Or Globals.strPacketTNCType.StartsWith("PTC-7")) And Globals.blnPtcHostMode Then
            enmInterface = PacketSELSALORSession.InterfaceType.SCSPTCHost
        Else
            enmInterface = PacketSELSALORSession.InterfaceType.Kiss
        End If

        ' The modem is launched only for a type starting with "KISS", with the option enabled and
        ' a non-empty path. It starts before tmrStartup initializes the TNC, and
        ' LoadKISSmodemProgram pauses a second after a successful launch.
        If Globals.strPacketTNCType.StartsWith("KISS") And Globals.blnKISSmodemEnable And Globals.strKISSmodem <> "" Then
            LoadKISSmodemProgram()
        End If

        Me.Text = "Packet Tortatra Session"
        ' Created here so that protocol calls such as SetCurrentDownloadServer work before the
        ' first call. DoStart replaces it with a new object for every call.
        objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.CMS, True)

        ' Set up B2 settings
        objB2Protocol.B2PeerToPeer = False

        lblStatus.Text = ""

        ' Scripts are kept per callsign, in a subfolder under the execution directory.
        strScriptsDirectory = Globals.strExecutionDirectory & Globals.CallsignAndQualifier & "\Scripts_SELSALOR\"
        LoadScriptList()

        ' tmrStartup performs the TNC initialization once. tmrAutoConnect and Timer1 run for the
        ' life of the form.
        tmrStartup.Enabled = True

        tmrAutoConnect.Start()
        Timer1.Start()

    End Sub

    ''' <summary>
    ''' The timer disables itself on its first tick. The Static flag is per form instance and is
    ''' never cleared, so the initializer runs at most once per session window even if the handler
    ''' is entered again while DoEvents is pumping messages.
    ''' </summary>
    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick
        tmrStartup.Enabled = False
        Static blnInInitializeDevice As Boolean
        If blnInInitializeDevice Then Exit Sub
        blnInInitializeDevice = True
        Try
            If Globals.strPacketTNCSerialPort = "TCP" Then
                Log("*** Initializing KISS over TCP Host " & Globals.strPacketTCPHost & " Port " & Globals.intPacketTCPPort & vbCr)
            Else
                Log("*** Initializing " & Globals.strPacketTNCType & "; port " & Globals.strPacketTNCSerialPort & "; " & Globals.intPacketSerialPortBaud.ToString & " baud" & vbCr)
            End If
            txtPacketSession.Refresh()
            ' Lets the log text paint before the initializer, which may take a while, blocks the
            ' UI thread.
            Application.DoEvents()
            Dim inits As New PacketInitializers
            If inits Is Nothing Then
                Exit Sub
            End If
            ' On success, Start and the baud menu become usable. On failure, blnNoTNC is set and
            ' Start stays disabled, while channel selection remains available in both cases.
            If inits.Initialize Then
                blnNoTNC = False
                mnuChannelSelection.Enabled = True
                mnuBaud.Enabled = mnuChannelSelection.Enabled
                mnuStart.Enabled = True
                Log("*** Initialization complete" & vbCr)
            Else
                Globals.Exceptions("[PacketSession.PacketSession_Activated] Initialization of " & Globals.strPacketTNCType & " failed", False)
                blnNoTNC = True
                mnuChannelSelection.Enabled = True
                mnuBaud.Enabled = False
                mnuStart.Enabled = False
                If inits.strErrorDescription.Length > 0 Then
                    Log("*** Initialization failed - " & inits.strErrorDescription & vbCr)
                Else
                    Log("*** Initialization failed - check packet settings and recycle TNC power" & vbCr)
                End If

                txtPacketSession.Refresh()
                Application.DoEvents()
                Exit Sub
            End If

            ' The menu text has the form "1200 Baud" or "9600 Baud". The baud toggle and channel
            ' selection decide the current rate from this text's prefix.
            mnuBaud.Text = Globals.intPacketAirDataRate.ToString & " Baud"

            ' Shows a status message left in Globals before a restart (for example, by channel
            ' selection). Setting intLblStatus to 0 starts Timer1's highlight, and clearing the
            ' global shows the message only once.
            lblStatus.Text = Globals.strPacketSessionStatus
            intLblStatus = 0
            Globals.strPacketSessionStatus = ""
            Log("*** Ready" & vbCr)

            ' Bring the form to the front (separate session form).
            Me.BringToFront()

        Catch ex As Exception
            Globals.Exceptions("PacketSELSALORSession.tmrStartup_Tick exception: " & Err.Description, True)
        End Try

    End Sub
    Private Sub PacketSession_Activated(sender As Object, e As System.EventArgs) Handles MyBase.Activated

    End Sub

    ''' <summary>
    ''' Its results are intTNCProcessId and blnLaunchedKISSTNC. On success, the new process id is
    ''' written and flushed to the INI file straight away, so a crash still leaves an id for the
    ''' next session to clean up.
    ''' </summary>
    Public Sub LoadKISSmodemProgram()
        ' A process id left in the INI file from an earlier session is killed first if it still runs
        ' the modem program, and the half-second pause gives it time to exit before a new modem starts.
        intTNCProcessId = Globals.objINIFile.GetInteger("Packet TNC", "KISS Modem Process Id", -1)
        If intTNCProcessId <> -1 Then
            Try
                Dim objProc As Process = Process.GetProcessById(intTNCProcessId)
                ' The running process must also match the modem file name before it is killed, so
                ' an id reused by an unrelated program is left alone. Example: a path of
                ' "C:\Tools\modem.exe" in quotes is trimmed to a path and compared as "modem".
                If objProc.ProcessName = System.IO.Path.GetFileNameWithoutExtension(Globals.strKISSmodem.Trim().Trim(""""c)) Then
                    objProc.Kill()
                    System.Threading.Thread.Sleep(500)
                End If
            Catch ex As Exception
                ' It's likely that the user has closed the app. Just go through the motions.
            End Try
            ' The stored id is cleared whether or not a process was found and killed, so the same
            ' stale id is not tried again.
            intTNCProcessId = -1
            Globals.objINIFile.WriteInteger("Packet TNC", "KISS Modem Process Id", intTNCProcessId)
            Globals.objINIFile.Flush()
        End If
        Try
            intTNCProcessId = -1
            ' The modem starts in its own folder, so files it opens by relative path are found.
            ' When the path has no folder, the default working directory is kept.
            Dim strWorking As String = System.IO.Path.GetDirectoryName(Globals.strKISSmodem)
            Log("*** Launching " & Globals.strKISSmodem & vbCr)
            Dim objInfo As New System.Diagnostics.ProcessStartInfo(Globals.strKISSmodem)
            If strWorking <> "" Then
                objInfo.WorkingDirectory = strWorking
            End If
            objInfo.WindowStyle = ProcessWindowStyle.Minimized
            ' Process.Start can return Nothing. The id then stays -1, and the failure branch below
            ' reports it.
            Dim objProc As Process = System.Diagnostics.Process.Start(objInfo)
            If objProc IsNot Nothing Then
                intTNCProcessId = objProc.Id
            End If
        Catch ex As Exception
            Log("Exception launching " & Globals.strKISSmodem & "  " & Err.Description)
            Globals.Exceptions("Exception launching " & Globals.strKISSmodem & "  " & Err.Description, True)
        End Try
        ' A result of -1, whether from an exception or a Nothing process, counts as failure here.
        If intTNCProcessId <= 0 Then
            Globals.EventsLog("*** Failure to start " & Globals.strKISSmodem & vbCr, True)
            MsgBox("Failure to start " & Globals.strKISSmodem, MsgBoxStyle.Critical, "Virtual TNC Failure")
        Else
            blnLaunchedKISSTNC = True       ' Flag that we launched it
            Globals.objINIFile.WriteInteger("Packet TNC", "KISS Modem Process Id", intTNCProcessId)
            Globals.objINIFile.Flush()
            Globals.EventsLog("*** Successfully launched soundcard modem", True)
            Log("*** Soundcard modem is running." & vbCr)
            ' Gives the modem a second to start before tmrStartup tries to initialize it.
            System.Threading.Thread.Sleep(1000)
        End If
    End Sub


    ''' <summary>
    ''' The TNC is closed first, then the modem is stopped if this session launched it, then the
    ''' shared script state and the INI process id are reset. Fields and window placement are saved
    ''' after that, and control finally returns to the main form. strClosingClass names the current
    ''' step, so an exception message shows where closing failed.
    ''' </summary>
    Private Sub PacketSession_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Dim strClosingClass As String = "Closing TNC"
        Try
            ' terminate device and close ports
            If Not objTNC Is Nothing Then objTNC.Close()

            If blnLaunchedKISSTNC And Not intTNCProcessId = -1 Then
                StopKISSmodem()
                intTNCProcessId = -1
            End If

            Globals.blnInScript = False
            Globals.strRelayOne = ""
            Globals.strRelayTwo = ""
            Globals.intConnectScriptLines = 0
            Globals.intConnectScriptPtr = -1
            Globals.lstUserScriptAbortWords = New Collections.Generic.List(Of String)

            blnLaunchedKISSTNC = False
            ' The INI id is reset even when StopKISSmodem could not confirm that the process
            ' exited.
            Globals.objINIFile.WriteInteger("Packet TNC", "KISS Modem Process Id", -1)

            strClosingClass = "Saving callsign info"
            blnFormClosing = True
            ' Save callsign information
            Globals.objINIFile.WriteString(Globals.CallsignAndQualifier, "Packet SELSALOR Remote Callsign", txtRemoteCallsign.Text.Trim)
            Globals.objINIFile.WriteString(Globals.CallsignAndQualifier, "Packet SELSALOR Remote Callsign", txtRemoteCallsign.Text.Trim)
            Globals.objINIFile.WriteString(Globals.CallsignAndQualifier, "Packet SELSALOR Relay One", txtRelayOne.Text.Trim)
            Globals.objINIFile.WriteString(Globals.CallsignAndQualifier, "Packet SELSALOR Relay Two", txtRelayTwo.Text.Trim)
            Globals.objINIFile.WriteString(Globals.CallsignAndQualifier, "Packet SELSALOR Connection Type", cmbConnectionType.Text.Trim)

            strClosingClass = "Saving window info"
            ' Placement is saved only in the normal state, so minimized or maximized bounds are
            ' not stored.
            If WindowState = FormWindowState.Normal Then
                Globals.SaveSessionWindow(Me, "Packet SELSALOR")
            End If
            blnActive = False
            If blnSwitchSessionType Then
                strClosingClass = "Setting main controls"
                Globals.objMain.mnuStartSession.PerformClick()
            Else
                Globals.MainForeground()
            End If
        Catch ex As Exception
            Globals.Exceptions("[PacketSELSALORSession_FormClosed] (" & strClosingClass & ") : " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Scans the running processes for the id before GetProcessById, which throws for an id that is
    ''' no longer running. After Kill, it polls HasExited every 100 ms for up to 151 tries, about 15
    ''' seconds. The id is cleared only when the process is seen to exit.
    ''' </summary>
    Private Sub StopKISSmodem()
        Try
            Dim blnFound As Boolean
            Dim objProcesses As Process()
            Dim objTNCProcess As Process
            objProcesses = Process.GetProcesses()
            Dim intI As Integer
            For intI = 0 To objProcesses.Length - 1
                If objProcesses(intI).Id = intTNCProcessId Then
                    blnFound = True
                    Exit For
                End If
            Next intI
            If blnFound Then
                Try
                    objTNCProcess = Process.GetProcessById(intTNCProcessId)
                    If Not objTNCProcess Is Nothing Then
                        objTNCProcess.Kill()
                        For intI = 0 To 150
                            System.Threading.Thread.Sleep(100)
                            If objTNCProcess.HasExited Then
                                intTNCProcessId = -1
                                Exit For
                            End If
                        Next
                    End If
                Catch ex As Exception
                    Globals.Exceptions("[Packet stop modem] " & Err.Description, True)
                End Try
            End If
        Catch ex As Exception
            Globals.Exceptions("[Packet stop modem 2] " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs before FormClosed. Setting blnFormClosing first makes the poll, status and auto-connect
    ''' handlers return early. For a KISS interface, Cleanup then calls the initializer's exit
    ''' routine.
    ''' </summary>
    Private Sub PacketSession_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Stop everything!
        blnFormClosing = True
        Me.Cursor = Cursors.WaitCursor
        mnuChannelSelection.Enabled = False
        mnuBaud.Enabled = mnuChannelSelection.Enabled

        Globals.blnInScript = False
        Globals.strRelayOne = ""
        Globals.strRelayTwo = ""
        Globals.intConnectScriptLines = 0
        Globals.intConnectScriptPtr = -1
        Globals.lstUserScriptAbortWords = New Collections.Generic.List(Of String)

        mnuStart.Enabled = False
        mnuStop.Enabled = False
        ' Only the auto-connect timer is stopped here; tmrPoll and Timer1 stop acting because of
        ' blnFormClosing.
        tmrAutoConnect.Stop()
        Globals.objMain.lblAdvice.Text = ""
        Globals.objMain.lblStatus.Text = "No active session."
        txtPacketSession.Clear()
        Log("*** Closing..." & vbCr)
        Application.DoEvents()
        Cleanup()
    End Sub

    ''' <summary>
    ''' Fills the script combo box from the scripts folder, creating the folder if needed, and
    ''' selects the last-used script named in the INI file. If no name matches, the first script
    ''' found is selected. With Option Compare Text, "relay" in the INI file matches a file named
    ''' Relay.txt.
    ''' </summary>
    Private Sub LoadScriptList()
        If Me Is Nothing Then Exit Sub
        If blnFormClosing Then Exit Sub
        Try
            If Not System.IO.Directory.Exists(strScriptsDirectory) Then
                System.IO.Directory.CreateDirectory(strScriptsDirectory)
            End If

            Dim strPathNames As String() = System.IO.Directory.GetFiles(strScriptsDirectory)
            Dim strLastScript As String = Globals.objINIFile.GetString(Globals.CallsignAndQualifier, "Last SELSALOR Connection Script", "")
            Dim intLastScriptX As Integer = 0
            Dim intIdx As Integer = 0
            cmbConnectScript.Items.Clear()
            For Each strScript As String In strPathNames
                ' The name is the part between the directory prefix and ".txt". Example:
                ' "...\Scripts_SELSALOR\Relay.txt" gives "Relay". Files without ".txt" after the
                ' prefix are skipped.
                Dim intStart As Integer = strScriptsDirectory.Length
                ' IndexOf is case-sensitive and finds the first ".txt" in the full path. A file
                ' named Relay.TXT is therefore skipped, and Relay.txt.bak yields "Relay".
                Dim iEnd As Integer = strScript.IndexOf(".txt")
                If iEnd > intStart Then
                    Dim strScriptName As String = strScript.Substring(intStart, iEnd - intStart)
                    cmbConnectScript.Items.Add(strScriptName)
                    If strScriptName = strLastScript Then
                        intLastScriptX = intIdx
                    End If
                    intIdx += 1
                End If
            Next
            If intIdx > 0 Then
                cmbConnectScript.Text = cmbConnectScript.Items(intLastScriptX).ToString
            End If
        Catch ex As Exception
            If Me Is Nothing OrElse blnFormClosing Then
                ' whatever, we're closing
            Else
                Globals.Exceptions("PacketSELSALORSession.LoadScriptList exception: " & Err.Description, True)
                MessageBox.Show("Error loading the list of packet scripts. Please close and restart the session.", "Error loading scripts", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Shows the bytes moved since the current message began, limited to the bar maximum. Example:
    ''' maximum 3000, start 1000 and current 4500 give 3500, so the bar is set to 3000. When the
    ''' current count is not above the start, the bar goes to 0.
    ''' </summary>
    Private Sub OnProgressUpdate() Handles Me.UpdateProgress
        ' Call this to update the data xfer progress bar during transfers

        If enmMsgTransferState = Globals.MsgTransferState.Receiving Then
            ' Updating the receiving message progress bar
            ' set new value, taking into account any prior value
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

            ' Updating the sending message progress bar
            ' set new value, taking into account any prior value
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
    ''' A size of zero or less keeps the previous maximum. Recording the current cumulative count as
    ''' the start lets OnProgressUpdate measure only this message.
    ''' </summary>
    Private Sub OnB2MsgTransfer(intSize As Integer, enmXfer As Globals.MsgTransferState) Handles objB2Protocol.B2MsgTransfer
        ' Init values for new message transfer

        pbTransfer.Value = 0

        If intSize > 0 Then pbTransfer.Maximum = intSize

        ' remember the current transfer direction
        enmMsgTransferState = enmXfer

        If enmXfer = Globals.MsgTransferState.Receiving Then
            ' Receiving a message from a CMS
            intMsgReceiveBytesStart = intMsgReceiveBytes
            ' RightToLeft together with RightToLeftLayout makes the bar grow from the right edge,
            ' which marks incoming messages visually.
            pbTransfer.RightToLeft = RightToLeft.Yes
            pbTransfer.RightToLeftLayout = True

        Else   ' sending a msg to a CMS
            intMsgTransmitBytesStart = intMsgTransmitBytes
            pbTransfer.RightToLeft = RightToLeft.Inherit
            pbTransfer.RightToLeftLayout = False
        End If
    End Sub

    Private Sub OnB2TransferBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        ' Remember whether this is a binary transfer
        blnBinaryTransfer = blnValue
    End Sub

    ''' <summary>
    ''' Only binary outgoing transfers move the bar; text exchanges are echoed to the log instead.
    ''' </summary>
    Private Sub OnTNCBytesSent(ByVal intBytes As Integer) Handles objTNC.TNCBytesSent
        If enmMsgTransferState = Globals.MsgTransferState.Sending And blnBinaryTransfer Then
            intMsgTransmitBytes = intBytes
            RaiseEvent UpdateProgress()
        End If
    End Sub

    ''' <summary>
    ''' Same rule as for sent bytes, applied to the receive direction.
    ''' </summary>
    Private Sub OnTNCBytesReceived(ByVal intBytes As Integer) Handles objTNC.TNCBytesReceived
        If enmMsgTransferState = Globals.MsgTransferState.Receiving And blnBinaryTransfer Then
            intMsgReceiveBytes = intBytes
            RaiseEvent UpdateProgress()
        End If
    End Sub

    ''' <summary>
    ''' Converts bare CRs to CRLF so the text box breaks lines, and copies each entry to the events
    ''' log with a "PAC " prefix. Exceptions are swallowed, so logging failures never break the call
    ''' flow.
    ''' </summary>
    Private Sub Log(strEntry As String)
        Try
            If txtPacketSession IsNot Nothing And strEntry IsNot Nothing Then
                txtPacketSession.AppendText(strEntry.Replace(vbCr, vbCrLf))
                Globals.EventsLog("PAC " & strEntry, True)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only the KISS interface needs explicit teardown here. Errors from the exit routine are
    ''' ignored, so closing continues.
    ''' </summary>
    Private Sub Cleanup()
        ' Close port and reset for another session
        If enmInterface = InterfaceType.Kiss Then
            Try
                PacketInitializers.ExitKiss()

            Catch

            End Try
        End If

    End Sub


    ''' <summary>
    ''' The current rate is read from the menu text, and the other rate is written to Globals and
    ''' the INI file. RestartSession(True) then reopens the session with the new rate.
    ''' </summary>
    Private Sub mnuBaud_Click(sender As System.Object, e As System.EventArgs) Handles mnuBaud.Click
        ' Switch between 1200 and 9600 baud
        If mnuBaud.Text.StartsWith("1200") Then
            Globals.intPacketAirDataRate = 9600
            Globals.objINIFile.WriteInteger("Packet TNC", "Air Data Rate", Globals.intPacketAirDataRate)
            mnuBaud.Text = "9600 Baud"
            Globals.RestartSession(True)
        Else
            Globals.intPacketAirDataRate = 1200
            Globals.objINIFile.WriteInteger("Packet TNC", "Air Data Rate", Globals.intPacketAirDataRate)
            mnuBaud.Text = "1200 Baud"
            Globals.RestartSession(True)
        End If
    End Sub

    ''' <summary>
    ''' An empty callsign from the selector means no channel was chosen. The status text is put in
    ''' Globals before any restart, because the restarted session's tmrStartup shows it. Example: a
    ''' converted frequency of 145050 is shown as "145.050 MHz".
    ''' </summary>
    Private Sub mnuChannelSelection_Click(sender As Object, e As EventArgs) Handles mnuChannelSelection.Click
        Dim objDialog As New PacketSELSALORChannelSelector
        Dim objChannel As Globals.VHFChannel = objDialog.ShowSelector(False)

        If Not objChannel.Callsign = "" Then
            Globals.strPacketSessionStatus = "Set the packet radio frequency to " & Format(Globals.ConvertIntToDouble(objChannel.Frequency) / 1000.0#, "0.000###") & " MHz"
            txtRemoteCallsign.Text = objChannel.Callsign
            txtRelayOne.Text = ""
            txtRelayTwo.Text = ""
            cmbConnectionType.Text = "Direct"
            strConnectionType = cmbConnectionType.Text
            EnableFields()
            ' The session restarts only when the channel's rate differs from the menu's current
            ' rate. Example: the menu reads "1200 Baud" and the channel says "9600", so the rate
            ' becomes 9600 and the session restarts.
            If mnuBaud.Text.StartsWith("1200") And Not objChannel.Baud = "1200" Then
                Globals.intPacketAirDataRate = CInt(objChannel.Baud)
                Globals.objINIFile.WriteInteger("Packet TNC", "Air Data Rate", Globals.intPacketAirDataRate)
                mnuBaud.Text = Globals.intPacketAirDataRate.ToString & " Baud"
                Globals.RestartSession(True)
            ElseIf mnuBaud.Text.StartsWith("9600") And Not objChannel.Baud = "9600" Then
                Globals.intPacketAirDataRate = CInt(objChannel.Baud)
                Globals.objINIFile.WriteInteger("Packet TNC", "Air Data Rate", Globals.intPacketAirDataRate)
                mnuBaud.Text = Globals.intPacketAirDataRate.ToString & " Baud"
                Globals.RestartSession(True)
            End If
            ' Without a restart, the message is shown at once and highlighted by Timer1.
            lblStatus.Text = Globals.strPacketSessionStatus
            intLblStatus = 0
            Globals.strPacketSessionStatus = ""
        End If
    End Sub

    ''' <summary>
    ''' Resets the shared script state before closing, as every other exit path in this form does.
    ''' </summary>
    Private Sub mnuExit_Click(sender As System.Object, e As System.EventArgs) Handles mnuExit.Click

        Globals.blnInScript = False
        Globals.strRelayOne = ""
        Globals.strRelayTwo = ""
        Globals.intConnectScriptLines = 0
        Globals.intConnectScriptPtr = -1
        Globals.lstUserScriptAbortWords = New Collections.Generic.List(Of String)

        Me.Close()
    End Sub

    ''' <summary>
    ''' Setup is refused while the Stop menu is enabled, so TNC settings cannot change during a
    ''' call. An OK result restarts the session so the new settings take effect.
    ''' </summary>
    Private Sub mnuSetup_Click(sender As System.Object, e As System.EventArgs) Handles mnuSetup.Click
        If mnuStop.Enabled Then
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Information)
            Exit Sub
        End If
        Dim objDialog As New PacketSetup("Tortatra")
        Dim dlgResult As DialogResult = objDialog.ShowDialog()
        If dlgResult = Windows.Forms.DialogResult.OK Then
            Globals.RestartSession(True)
        End If
    End Sub

    ''' <summary>
    ''' Writes the start time to the INI file before placing the call; auto-connect calls DoStart
    ''' directly and skips this write.
    ''' </summary>
    Private Sub mnuStart_Click(sender As System.Object, e As System.EventArgs) Handles mnuStart.Click
        Globals.objINIFile.WriteString("Packet TNC", "Last Session", Globals.FormatNetTime)
        DoStart()
    End Sub

    ''' <summary>
    ''' Checks the target, or loads and runs the opening commands of a connection script. It then
    ''' opens a new TNC object, sets the download server label, counts the attempt and connects. The
    ''' call ends with the menus in the in-call state and dttDisconnect set to the calling limit. A
    ''' validation error exits early with Start still enabled.
    ''' </summary>
    Private Sub DoStart()
        Dim intMaxCallingTime1 As Integer = intMaxCallingTime

        If Me Is Nothing Then Exit Sub
        If blnFormClosing Then Exit Sub

        Try
            txtPacketSession.Clear()

            ' Pushes any old deadline a year ahead, so a stale one cannot fire while this call is
            ' set up.
            dttDisconnect = Now.AddYears(1)

            strConnectionType = cmbConnectionType.Text.Trim

            txtRemoteCallsign.Text = txtRemoteCallsign.Text.Trim
            strRemoteCallsign = txtRemoteCallsign.Text.Trim.ToUpper
            Globals.strRelayOne = txtRelayOne.Text.Trim.ToUpper
            Globals.strRelayTwo = txtRelayTwo.Text.Trim.ToUpper

            ' A script supplies its own target, so the callsign is checked only for direct and
            ' digipeater calls.
            If Not strConnectionType = "Script" Then
                If Not strRemoteCallsign = "" AndAlso Globals.IsValidCallsign(strRemoteCallsign) Then
                    Globals.EventsLog("", True)
                    Log("*** Starting to call " & strRemoteCallsign & vbCr)
                Else
                    If strRemoteCallsign = "" Then
                        MsgBox("You must specify the callsign of the station you want to connect to.", MsgBoxStyle.Information)
                    Else
                        MsgBox("Callsign of the station being called is not valid.", MsgBoxStyle.Information)
                    End If
                    txtRemoteCallsign.Focus()
                    Exit Sub
                End If
            End If

            ' Relays are kept only for digipeater calls, so a direct or script call never inherits
            ' relays typed earlier.
            If strConnectionType <> "Digipeater" Then
                Globals.strRelayOne = ""
                Globals.strRelayTwo = ""
                If Not objB2Protocol Is Nothing Then objB2Protocol.SetCurrentDownloadServer("")
            End If

            Globals.blnInScript = False
            Globals.intConnectScriptLines = 0
            Globals.intConnectScriptPtr = -1
            If Not objB2Protocol Is Nothing Then objB2Protocol.ResetSession()

            If strConnectionType = "Script" Then
                '
                ' Get and validate the script file
                '
                Dim strTarget As String = cmbConnectScript.Text.Trim
                If strTarget = "" Then
                    Log("*** Error.  No packet script was selected." & vbCr)
                    Exit Sub
                End If
                Log("*** Starting to call with connection script " & strTarget & vbCr)

                strTarget = strScriptsDirectory & strTarget & ".txt"
                Dim strScript As String
                Log("*** Attempting to open packet script: " & strTarget & vbCr)
                Try
                    strScript = System.IO.File.ReadAllText(strTarget)
                Catch
                    Log("*** Error.  Unable to open packet script: " & strTarget & vbCr)
                    Exit Sub
                End Try
                ' Line feeds are removed, the text is trimmed, one pass collapses doubled CRs, and
                ' everything is uppercased before splitting on CR. Example: "a" CR LF CR LF "b"
                ' becomes "A" CR "B" and gives two entries. A run of three CRs still leaves two,
                ' which yields one empty entry.
                strScript = strScript.Replace(Chr(10), "").Trim().Replace(Chr(13) & Chr(13), Chr(13)).ToUpper()
                Globals.strConnectScript = strScript.Split(Chr(13))
                Globals.intConnectScriptLines = Globals.strConnectScript.Count
                Globals.intConnectScriptPtr = 0
                ' tmrPoll enforces these limits: 60 seconds for each step since dttLastScript and
                ' 300 seconds in total since dttStartScript. The total also becomes this call's
                ' calling limit.
                Globals.intConnectScriptTimelimit = 60
                Globals.intConnectScriptTotalTime = 300
                intMaxCallingTime1 = Globals.intConnectScriptTotalTime
                Globals.lstUserScriptAbortWords = New Collections.Generic.List(Of String)

                Dim intConnectLines As Integer
                Dim intCommandLines As Integer
                ' A script needs connect and response lines in pairs, so fewer than two, or an odd
                ' count, stops the start before anything is sent.
                Globals.CountScriptLines(intConnectLines, intCommandLines)
                Log("*** Starting connection script with " & intConnectLines.ToString & " connect/response lines and " & intCommandLines.ToString & " command lines." & vbCr)

                ' Setting up a simple connect-response script, look for initial CONNECT line and extract callsign
                If intConnectLines < 2 Then
                    Log("*** Error: Connection script is less than 2 lines long." & vbCr)
                    Exit Sub
                End If

                If Not intConnectLines Mod 2 = 0 Then
                    Log("*** Error: There are an odd number of lines in script.  Scripts must have matching Connect/Response lines." & vbCr)
                    Exit Sub
                End If
                ' The pointer moves past each line for which Globals.CheckScriptCommand returns
                ' True. Each one is logged with a 1-based number, so the pointer ends on the first
                ' connect line.
                Do While Globals.CheckScriptCommand()
                    ' execute all the initial command lines.
                    Log("*** Script command " & (Globals.intConnectScriptPtr + 1).ToString & ": " & Globals.strConnectScript(Globals.intConnectScriptPtr) & vbCr)
                    Globals.intConnectScriptPtr += 1
                Loop
                Globals.dttLastScript = Now
                Globals.dttStartScript = Now
                Globals.blnAbortScript = False
                Globals.blnInScript = True
                ' The entry at the pointer gives the first node. The pointer then moves on, and an
                ' empty result aborts the start with the shared script state fully reset.
                Dim strConnect As String = Globals.GetConnectTarget(Globals.strConnectScript(Globals.intConnectScriptPtr), Globals.strRelayOne, Globals.strRelayTwo)
                Globals.intConnectScriptPtr += 1
                If Not strConnect = "" Then
                    strRemoteCallsign = strConnect
                    If Not Globals.strRelayOne = "" Then
                        If Not Globals.strRelayTwo = "" Then
                            Log("*** Initial connection node for packet script is " & strConnect & " via " & Globals.strRelayOne & ", " & Globals.strRelayTwo & vbCr)
                        Else
                            Log("*** Initial connection node for packet script is " & strConnect & " via " & Globals.strRelayOne & vbCr)
                        End If
                    Else
                        Log("*** Initial connection node for packet script is " & strConnect & vbCr)
                    End If
                    Do While Globals.CheckScriptCommand()
                        ' execute intervening command lines before connecting, abort, appreq, user, etc.
                        Log("*** Script command " & (Globals.intConnectScriptPtr + 1).ToString & ": " & Globals.strConnectScript(Globals.intConnectScriptPtr) & vbCr)
                        Globals.intConnectScriptPtr += 1
                    Loop

                    ' After any commands between the connect line and its response, the entry at
                    ' the pointer is replaced with CONNECTED before the TNC is opened.
                    Globals.strConnectScript(Globals.intConnectScriptPtr) = "CONNECTED"
                Else
                    Log("*** Error: Unable to find initial node callsign in connection script: " & Globals.strConnectScript(0) & vbCr)
                    Globals.blnInScript = False
                    Globals.strRelayOne = ""
                    Globals.strRelayTwo = ""
                    Globals.intConnectScriptLines = 0
                    Globals.intConnectScriptPtr = -1
                    Globals.lstUserScriptAbortWords = New Collections.Generic.List(Of String)
                    If Not objB2Protocol Is Nothing Then objB2Protocol.SetCurrentDownloadServer("")
                    Globals.intConnectScriptLines = 0
                    Globals.intConnectScriptPtr = -1
                    Exit Sub
                End If
            End If

            ' start the Rx polling timer
            tmrPoll.Start()

            ' With no TNC type or port set, the setup dialog opens. OK restarts the session; a
            ' cancel that leaves them still missing closes the form. No call is placed in either
            ' case, although tmrPoll has already been started.
            If Globals.strPacketTNCType = "" Or Globals.strPacketTNCSerialPort = "" Then
                Dim objDialog As New PacketSetup("Tortatra")
                Dim dlgResult As DialogResult = objDialog.ShowDialog()
                If dlgResult = Windows.Forms.DialogResult.OK Then
                    Globals.RestartSession(True)
                Else
                    If Globals.strPacketTNCType = "" Or Globals.strPacketTNCSerialPort = "" Then
                        Me.Close()
                    End If
                End If
                Exit Sub
            End If

            ' A new protocol object for each call; WithEvents moves the B2 handlers to it.
            objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.CMS, True)
            ' Set up B2 settings
            objB2Protocol.B2PeerToPeer = False

            ' Open TNC and port
            If Not objTNC Is Nothing Then
                objTNC.Close()
                objTNC = Nothing
            End If

            ' SCSTrackerHost and SCSPTCHost both create PacketSCSTracker, and Kiss, like any other
            ' value, creates PacketKISS.
            If enmInterface = InterfaceType.KantronicsHost Then
                objTNC = New PacketKantronics
            ElseIf enmInterface = InterfaceType.TimewaveHost Then
                objTNC = New PacketTimewave
            ElseIf enmInterface = InterfaceType.SCSTrackerHost Then
                objTNC = New PacketSCSTracker
            ElseIf enmInterface = InterfaceType.SCSPTCHost Then
                objTNC = New PacketSCSTracker
            Else
                objTNC = New PacketKISS
            End If

            If Globals.strPacketTNCSerialPort = "TCP" Then
                Log("*** Opening KISS over TCP Host " & Globals.strPacketTCPHost & " Port " & Globals.intPacketTCPPort & vbCr)
            Else
                Log("*** Opening serial port " & Globals.strPacketTNCSerialPort & "; " & Globals.intPacketSerialPortBaud.ToString & " baud; " & Globals.strPacketTNCType & vbCr)
            End If

            ' If the port or TCP host cannot be opened, the call stops here with Start still
            ' enabled and the deadline still a year ahead.
            If Not objTNC.Open(Globals.strPacketTNCSerialPort, Globals.intPacketSerialPortBaud) Then
                Globals.queTNCEvents.Enqueue("*** The packet TNC failed to open - see the Exceptions log" & vbCr)
                Globals.Exceptions("[PacketSession.mnuStart_Click A] " + objTNC.ErrorDescription, False)
                objTNC.Close()
                Log("*** Unable to open " & Globals.strPacketTNCSerialPort & vbCr)
                Exit Sub
            End If

            If Not Globals.strMyShortenedCallsign = "" Then
                Log("*** Starting packet connection using shortened call sign " & Globals.strMyShortenedCallsign & vbCr)
            End If

            If Not Globals.strRelayOne = "" And Not Globals.strRelayTwo = "" Then
                Log("*** Connecting to " & strRemoteCallsign & " via " & Globals.strRelayOne & " and " & Globals.strRelayTwo & vbCr)
            ElseIf Not Globals.strRelayOne = "" Then
                Log("*** Connecting to " & strRemoteCallsign & " via " & Globals.strRelayOne & vbCr)
            Else
                Log("*** Connecting to " & strRemoteCallsign & vbCr)
            End If


            ' The label names the remote callsign the protocol is connecting to.
            objB2Protocol.SetCurrentDownloadServer("SOLRITRA:" + strRemoteCallsign)

            ' count connection attempts
            Globals.objUsageStats.CountConnection()
            Globals.objUsageStats.CountConnectionCMS()

            ' Connect to remote station
            Try
                ' An exception from Connect is only logged. The menus still switch to the in-call
                ' state and the deadline is set, so tmrPoll ends the attempt when the calling time
                ' runs out.
                objTNC.Connect(strRemoteCallsign, Globals.strRelayOne, Globals.strRelayTwo, cmbConnectionType.Text.Trim)
            Catch
                Globals.Exceptions("[PacketSession.mnuStart_Click b] " & Err.Description, True)
            End Try

            mnuChannelSelection.Enabled = False
            mnuBaud.Enabled = mnuChannelSelection.Enabled
            mnuStart.Enabled = False
            mnuStop.Enabled = True

            ' Example: a direct call gets 30 seconds to connect, and a script call gets 300.
            dttDisconnect = Now.AddSeconds(intMaxCallingTime1)
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Asks the TNC to disconnect, restarts the auto-connect countdown, and then runs Disconnected,
    ''' which closes the TNC object and resets the menus and script state.
    ''' </summary>
    Private Sub mnuStop_Click(sender As Object, e As EventArgs) Handles mnuStop.Click
        Try
            If Not objTNC Is Nothing Then
                objTNC.Disconnect(False)
            End If
        Catch ex As Exception
            Globals.Exceptions("[PacketSession.mnuStopClick] " + Err.Description, True)
        End Try
        intAutoConnectCount = intAutoConnectInitCount

        Log("*** Forced disconnect" & vbCr)

        Disconnected(False)
    End Sub

    ''' <summary>
    ''' For KISS, the pending received data is read and discarded until DataReceived returns
    ''' Nothing, and then two disconnects are sent. Other interfaces get a deadline three seconds
    ''' ahead, so tmrPoll's deadline check performs the disconnect.
    ''' </summary>
    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
        ' Disconnect
        If enmInterface = InterfaceType.Kiss Then

            ' Empty the TNC's input queue
            While Not objTNC.DataReceived Is Nothing
                objTNC.DataReceived()
            End While

            ' Disconnect
            objTNC.Disconnect(False)
            ' Double disconnect to insure TNC doesn't get stuck
            objTNC.Disconnect(False)
        Else
            ' For Kantronics (independent and host modes) and SCS DSP TNCs, it takes 2 to 3 seconds for the TNC 
            ' to run through the disconnection protocol and restore to a command state. Before this is completed
            ' the TNC refuses commands and does not process incoming data. So wait 3 seconds - see secondary 
            ' handling of dttDisconnect. This is not an elegant solution, but it works.
            dttDisconnect = Now.AddSeconds(3)
        End If
    End Sub

    ''' <summary>
    ''' Outgoing protocol bytes go straight to the TNC when one is open. Text traffic is also echoed
    ''' to the log, indented, while binary transfers are not.
    ''' </summary>
    Private Sub OnB2DataToSend(bytData() As Byte) Handles objB2Protocol.B2DataToSend
        If Not objTNC Is Nothing Then
            objTNC.DataToSend(bytData)
        End If

        If Not blnBinaryTransfer Then Log("   " & Globals.GetString(bytData, 0, -1))
    End Sub

    ''' <summary>
    ''' Text the protocol produces as input is fed back to it as bytes, as if it had been received.
    ''' </summary>
    Private Sub B2TextInput(strText As String) Handles objB2Protocol.B2TextInput
        objB2Protocol.B2DataReceived(Globals.GetBytes(strText))
    End Sub


    ''' <summary>
    ''' The requested delay is capped at one second: the default 12 becomes 1, and 0 stays 0. The
    ''' disconnect is then done by tmrPoll when the deadline passes.
    ''' </summary>
    Private Sub OnB2Disconnect(Optional Delay As Integer = 12, Optional [Break] As Boolean = False, Optional blnHardDisconnect As Boolean = False) Handles objB2Protocol.B2Disconnect
        ' Because we use the com port buffer for polling and timing purposes, 
        ' we now need to wait only 1 second before disconnecting to allow for
        ' TNC processing and data connection honoring of the SID or * string.
        If Delay > 1 Then Delay = 1
        dttDisconnect = Now.AddSeconds(Delay)
    End Sub

    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
        ' Disconnect after what is hopefully enough time to send the requisite 4 CRs.
        dttDisconnect = Now.AddSeconds(1)
    End Sub

    Private Sub OnB2Log(strText As String) Handles objB2Protocol.B2Log
        Log(strText)
    End Sub

    ''' <summary>
    ''' Each tick while Start is enabled may count down. A call is placed when the count reaches
    ''' zero or when messages are pending for the callsign shown. Example: an interval of 5 counts
    ''' 4, 3, 2, 1, 0 and calls on the fifth tick. The count then stays -1 until a disconnect resets
    ''' it. The timer is stopped around DoStart so that its message boxes or setup dialog cannot let
    ''' another tick start a second call.
    ''' </summary>
    Private Sub tmrAutoConnect_Tick(sender As Object, e As EventArgs) Handles tmrAutoConnect.Tick
        Dim blnCall As Boolean
        If Me Is Nothing Then Exit Sub
        If Not blnActive Then Exit Sub
        If blnFormClosing Then Exit Sub

        If Not Globals.strAutoConnectPacket = strAutoConnect Then
            strAutoConnect = Globals.strAutoConnectPacket
            intAutoConnectInitCount = Globals.ParseInterval(strAutoConnect)
            tsAutoconnect.Text = "Time to next Autoconnect = " & FormatAutoConnectTime(intAutoConnectInitCount)
            intAutoConnectCount = intAutoConnectInitCount
        End If

        If mnuStart.Enabled Then
            If intAutoConnectInitCount > 0 Or Globals.blnCallIfPendingPacket Then
                If intAutoConnectInitCount > 0 And intAutoConnectCount > 0 Then
                    intAutoConnectCount -= 1
                    tsAutoconnect.Text = "Time to next Autoconnect = " & FormatAutoConnectTime(intAutoConnectCount)
                End If
                blnCall = False
                If Globals.blnCallIfPendingPacket And Globals.blnOutgoingMessagePending Then
                    ' There are messages in the queue for our When to use dialog. See if there are messages to the callsign in the dialog.
                    If CheckPendingMessageCall() Then
                        ' There are! Go for it.
                        blnCall = True
                        If intAutoConnectInitCount > 0 Then
                            intAutoConnectCount = intAutoConnectInitCount
                        End If
                    End If
                    ' Clear the pending flag
                    Globals.blnOutgoingMessagePending = False
                End If
                If intAutoConnectInitCount > 0 And intAutoConnectCount = 0 Or blnCall Then
                    tsAutoconnect.Text = "Time to next Autoconnect = 0:00"
                    intAutoConnectCount = -1
                    Globals.EventsLog("", True)
                    tmrAutoConnect.Stop()
                    DoStart()
                    tmrAutoConnect.Start()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Asks the message database for pending outbound messages to the callsign in the text box, for
    ''' a CMS or radio-only session as the global flag says. The box is read even in script mode.
    ''' </summary>
    Private Function CheckPendingMessageCall() As Boolean
        ' See if there are pending messages to the peer station
        Dim strPeer As String = txtRemoteCallsign.Text.Trim
        If strPeer = "" Then
            Return False
        End If
        Dim enmSessionType As Globals.SessionType = Globals.SessionType.CMS
        If Globals.blnRadioOnlySession Then
            enmSessionType = Globals.SessionType.RadioOnly
        End If
        Dim intMsgs As Integer = Globals.objExpressDatabase.GetPendingOutboundMessages(enmSessionType, strPeer, "").Count
        If intMsgs > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The timer stops at the start of each tick and restarts at the end, so ticks never overlap
    ''' while Disconnected sleeps or the protocol works. An early exit while inactive or closing
    ''' leaves the timer stopped. Each tick runs in this order: TNC events, status text, script
    ''' abort and time limits, the disconnect deadline, then one read of received data.
    ''' </summary>
    Private Sub tmrPoll_Tick(sender As Object, e As System.EventArgs) Handles tmrPoll.Tick
        Dim strMessage As String
        Dim strWords() As String
        Dim bytData() As Byte

        If Me Is Nothing Then Exit Sub
        If Not blnActive Then Exit Sub
        If blnFormClosing Then Exit Sub

        tmrPoll.Stop()
        If blnActive = False Or blnFormClosing Then Exit Sub

        ' Check for events from TNC
        Do While Globals.queTNCEvents.Count > 0
            strMessage = Globals.queTNCEvents.Dequeue.ToString
            ' The connected callsign is the fourth space-separated word. Example: "*** CONNECTED
            ' TO X1ABC" splits into "***", "CONNECTED", "TO" and "X1ABC", and index 3 is "X1ABC".
            ' The 60-minute deadline caps the connected session.
            If strMessage.ToUpper.StartsWith("*** CONNECTED TO") Then
                dttDisconnect = Now.AddMinutes(60)
                Log(strMessage & vbCr)

                InitProgressBar()

                mnuStart.Enabled = False
                mnuStop.Enabled = True

                mnuChannelSelection.Enabled = False
                mnuBaud.Enabled = False

                strWords = strMessage.Split(Chr(32))
                objB2Protocol.B2OnConnected(strWords(3).ToUpper.Trim, False)

            ElseIf strMessage.ToUpper.StartsWith("*** DISCONNECTED") Then
                Log(strMessage & vbCr)
                Log("*** Disconnect reported." & vbCr)
                Disconnected(False)
            End If
        Loop

        ' All queued status texts are applied in turn, so only the newest stays visible.
        While Globals.queTNCStatus.Count > 0
            lblStatus.Text = Globals.queTNCStatus.Dequeue.ToString
        End While

        ' check abort connection script
        If Globals.blnInScript And Globals.blnAbortScript Then
            Log("*** Aborting connection script." & vbCr)
            Disconnected(True)
        End If

        If Globals.blnInScript AndAlso Globals.dttLastScript.AddSeconds(Globals.intConnectScriptTimelimit) < Now Then
            Log("*** Timeout on connection step while executing connection script." & vbCr)
            Disconnected(True)
        End If
        If Globals.blnInScript AndAlso Globals.dttStartScript.AddSeconds(Globals.intConnectScriptTotalTime) < Now Then
            Log("*** Timeout on total elapsed time while executing connection script." & vbCr)
            Disconnected(True)
        End If

        ' Check disconnect time
        If dttDisconnect < Now Then
            Globals.blnRefreshRequest = True
            dttDisconnect = Now.AddYears(1)
            If Not objTNC Is Nothing Then
                objTNC.Disconnect(False)
                Log("*** Disconnecting" & vbCr)
                Disconnected(False)
            End If
            intAutoConnectCount = intAutoConnectInitCount
        End If

        ' Check for data if TNC was opened.
        If Not objTNC Is Nothing Then
            bytData = objTNC.DataReceived
            If Not bytData Is Nothing Then
                objB2Protocol.B2DataReceived(bytData)
            End If
        End If

        tmrPoll.Start()
    End Sub

    ''' <summary>
    ''' Returns the form to the idle state: menus follow blnNoTNC, the deadline is cleared and the
    ''' bar is zeroed. With blnSendDisconnect, BYE is sent and the UI thread sleeps a second so it
    ''' can go out before the TNC is closed. The protocol is told last, after the TNC object has
    ''' been released.
    ''' </summary>
    Private Sub Disconnected(blnSendDisconnect As Boolean)
        'Switch button states
        mnuChannelSelection.Enabled = True
        mnuBaud.Enabled = Not blnNoTNC
        mnuStart.Enabled = Not blnNoTNC
        mnuStop.Enabled = False
        dttDisconnect = Now.AddYears(1)
        pbTransfer.Value = 0

        If Globals.blnInScript Then
            Log("*** Terminating connection script." & vbCr)
            Globals.blnInScript = False
            Globals.strRelayOne = ""
            Globals.strRelayTwo = ""
            Globals.intConnectScriptLines = 0
            Globals.intConnectScriptPtr = -1
            Globals.lstUserScriptAbortWords = New Collections.Generic.List(Of String)
            If Not objB2Protocol Is Nothing Then objB2Protocol.SetCurrentDownloadServer("")
            Globals.blnAbortScript = False
            Globals.intConnectScriptLines = 0
            Globals.intConnectScriptPtr = -1
        End If

        If Not objTNC Is Nothing Then
            If blnSendDisconnect Then
                Log("*** Sending Bye to drop the connection." & vbCr)
                objTNC.DataToSend(Globals.GetBytes("BYE" & Chr(13)))
                System.Threading.Thread.Sleep(1000)
            End If
            objTNC.Close()
            objTNC = Nothing
        End If

        Globals.blnInScript = False
        Globals.strRelayOne = ""
        Globals.strRelayTwo = ""
        Globals.intConnectScriptLines = 0
        Globals.intConnectScriptPtr = -1
        Globals.lstUserScriptAbortWords = New Collections.Generic.List(Of String)
        'Tell B2 that we've disconnected
        objB2Protocol.B2OnDisconnected()

        ' Without a working TNC the countdown is not restarted, so auto-connect stays idle.
        If Not blnNoTNC Then intAutoConnectCount = intAutoConnectInitCount

    End Sub

    ''' <summary>
    ''' Trims the text and removes every "-0", so "X1ABC-0" becomes "X1ABC".
    ''' </summary>
    Private Sub txtRemoteCallsign_Leave(sender As Object, e As System.EventArgs) Handles txtRemoteCallsign.Leave

        txtRemoteCallsign.Text = txtRemoteCallsign.Text.Trim.Replace("-0", "")

    End Sub

    Private Sub cmbConnectionType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbConnectionType.SelectedIndexChanged
        strConnectionType = cmbConnectionType.Text
        EnableFields()
    End Sub

    ''' <summary>
    ''' Three layouts: a script disables the callsign and relay fields and enables the script
    ''' controls, a digipeater enables the callsign and both relays, and any other value enables
    ''' only the callsign. With Option Compare Text, "script" in any case matches.
    ''' </summary>
    Private Sub EnableFields()
        If strConnectionType = "Script" Then
            ' Require the case by case use of a connection script.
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
    ''' A renamed script is written under the new name first, and the old file is deleted only after
    ''' that write succeeds. The path comparison ignores case, so a rename that changes only letter
    ''' case keeps the newly written file. A write error skips the INI update, and the list is
    ''' reloaded either way.
    ''' </summary>
    Private Sub btnEditScript_Click(sender As Object, e As EventArgs) Handles btnEditScript.Click
        Dim strTarget As String = cmbConnectScript.Text.Trim
        If Not strTarget = "" Then
            Dim strPath As String = strScriptsDirectory & strTarget & ".txt"
            Dim strScript As String
            Try
                strScript = System.IO.File.ReadAllText(strPath)
            Catch
                MessageBox.Show("Unable to open script: " & strPath & vbCr)
                Exit Sub
            End Try
            Dim strPathOriginal As String = strPath
            Dim objDlg As New EditConnectScript
            objDlg.txtScript.Text = strScript
            objDlg.strScriptName = strTarget
            objDlg.ShowDialog()
            If objDlg.blnSave Then
                strScript = objDlg.txtScript.Text.Trim()
                strTarget = strScriptsDirectory & objDlg.strScriptName.Trim() & ".txt"
                Try
                    System.IO.File.WriteAllText(strTarget, strScript)
                    Try
                        If Not strTarget = strPathOriginal Then System.IO.File.Delete(strPathOriginal)
                    Catch

                    End Try
                    Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "Last SELSALOR Connection Script", objDlg.strScriptName.Trim())

                Catch ex As Exception
                    MessageBox.Show("Error writing script to " & strTarget)
                End Try
                LoadScriptList()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Writes the new script and records it as last used, so the reload selects it; the folder is
    ''' created first if it is missing.
    ''' </summary>
    Private Sub btnAddScript_Click(sender As Object, e As EventArgs) Handles btnAddScript.Click
        Dim objDlg As New EditConnectScript
        objDlg.txtScript.Text = ""
        objDlg.strScriptName = ""
        objDlg.ShowDialog()
        If objDlg.blnSave Then
            Dim strScript As String = objDlg.txtScript.Text.Trim()
            Dim strScriptFullPath As String = strScriptsDirectory & objDlg.strScriptName.Trim() & ".txt"
            If Not System.IO.Directory.Exists(strScriptsDirectory) Then
                System.IO.Directory.CreateDirectory(strScriptsDirectory)
            End If

            Try
                System.IO.File.WriteAllText(strScriptFullPath, strScript)
                Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "Last SELSALOR Connection Script", objDlg.strScriptName.Trim())

            Catch ex As Exception
                MessageBox.Show("Error writing script to " & strScriptFullPath)
            End Try
            LoadScriptList()
        End If

    End Sub

    ''' <summary>
    ''' Delete errors are ignored. The last-used entry is cleared, so the reload falls back to the
    ''' first remaining script.
    ''' </summary>
    Private Sub btnRemoveScript_Click(sender As Object, e As EventArgs) Handles btnRemoveScript.Click
        Dim strTarget As String = cmbConnectScript.Text.Trim
        If strTarget = "" Then Exit Sub
        If System.Windows.Forms.MessageBox.Show("Remove script " & strTarget, "Confirm removal", MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.OK Then
            Try
                System.IO.File.Delete(strScriptsDirectory & strTarget & ".txt")
            Catch
            End Try
            Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "Last SELSALOR Connection Script", "")
            LoadScriptList()
        End If

    End Sub

    ''' <summary>
    ''' Saves the choice as soon as it changes, so it is selected again next time LoadScriptList
    ''' runs.
    ''' </summary>
    Private Sub cmbConnectScript_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbConnectScript.SelectedIndexChanged
        Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "Last SELSALOR Connection Script", cmbConnectScript.Text)

    End Sub

    Private Sub PacketSELSALORSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    Private Sub txtPacketSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtPacketSession.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub
    ''' <summary>
    ''' Shortcut keys work in either case. C, O and S act only when their menu item is enabled,
    ''' while X closes the form at any time.
    ''' </summary>
    Private Sub CheckShortcut(chrIn As Char)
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
    ''' Adds a note to the interval text when calling for pending messages is turned on.
    ''' </summary>
    Private Function FormatAutoConnectTime(intInterval As Integer) As String
        Dim strTime = Globals.FormatInterval(intInterval, False)
        If Globals.blnCallIfPendingPacket Then
            strTime = strTime & ", Call when messages to send"
        End If
        Return strTime
    End Function

    ''' <summary>
    ''' Runs a highlight for a new status message, counted in ticks: bold on the first tick, white
    ''' on dark blue from the third, and back to the normal look on the thirtieth, which also ends
    ''' the cycle with -1. An empty label leaves the counter unchanged.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If Me Is Nothing Then Exit Sub
        If Not blnActive Then Exit Sub
        If blnFormClosing Then Exit Sub
        Timer1.Stop()
        If Not lblStatus.Text = "" And intLblStatus >= 0 Then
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

End Class

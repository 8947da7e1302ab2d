Option Compare Text

Imports System.Threading

''' <summary>
''' Runs one ARDOP session window: Load reads settings, then tmrStartup launches the TNC program,
''' opens its TCP command port and the data port one above it, and sends initialization commands.
''' TNCCommandToSend waits for the acknowledgement flag that OnTNCCommandResponse sets, and
''' responses that affect the display are queued in queTNCStatus as strings tagged by a leading
''' letter. Outbound B2Protocol data gets a two-byte length header; inbound packets are reassembled
''' in OnDataIn and queued in queTNCData. tmrPoll_Tick drains these queues on the form's thread and
''' runs scheduled disconnects and the auto-connect channel states. Closing saves settings, drops
''' the sockets and kills the TNC process.
''' </summary>
Public Class ArdopSession
    Implements Session

#Region "Variable Declarations"

    ''' <summary>
    ''' States of the form's own best-channel scan, advanced in tmrPoll_Tick: Waiting lasts the
    ''' settle time after a retune, Checking lasts until the channel has stayed free for the
    ''' required seconds, and Idle means no scan. Auto-connect keeps a separate state of the Globals
    ''' type inside objAutoConnect.
    ''' </summary>
    Public Enum ChannelSkipState
        Idle
        Waiting
        Checking
    End Enum

    'Private Variables
    Private blnStartArdop As Boolean = True                                 'Start the ARDOP_3_1.exe program...always true
    ''' <summary>
    ''' True from Load until FormClosed finishes; Active reports it, and tmrPoll_Tick does nothing
    ''' while it is False.
    ''' </summary>
    Private blnActive As Boolean
    ''' <summary>
    ''' Set by FormClosing and FormClosed; most handlers return early once it is True, so late
    ''' socket or B2Protocol events do not touch controls that are going away.
    ''' </summary>
    Private blnFormClosing As Boolean = False
    ''' <summary>
    ''' Last value of a BUSY response from the TNC; tmrPoll_Tick copies it into objAutoConnect, and
    ''' the Checking scan state moves to another channel while it is True.
    ''' </summary>
    Private blnBusy As Boolean
    ''' <summary>
    ''' Acknowledgement flag: TNCCommandToSend clears it before sending and polls it, and
    ''' OnTNCCommandResponse sets it when a reply counts as an ack.
    ''' </summary>
    Private blnCmd As Boolean
    ''' <summary>
    ''' True from mnuStart_Click until OnNewConnection, or until a DISC state arrives without a
    ''' link, which is then logged as a failed call.
    ''' </summary>
    Private blnConnecting As Boolean
    ''' <summary>
    ''' True between OnNewConnection and the DISC state; decides whether a disconnect logs session
    ''' statistics, and enables the P2P inactivity check.
    ''' </summary>
    Private blnConnected As Boolean
    ''' <summary>
    ''' True while listening for calls; mnuStart_Click clears it before ARQCALL and every disconnect
    ''' sets it back. OnNewConnection uses it to choose the B2 role.
    ''' </summary>
    Private blnInbound As Boolean = True
    ''' <summary>
    ''' Set only from the acknowledgement of CODEC TRUE during startup; when False the window shows
    ''' the initialization failure and Start stays disabled.
    ''' </summary>
    Private blnIsOpen As Boolean
    Private blnRequestBusy As Boolean
    Private blnRequestDisconnect As Boolean
    Private blnPeerToPeer As Boolean                                        'Peer to peer session flags
    ''' <summary>
    ''' While True, OnB2DataToSend does not echo outgoing bytes into the session text;
    ''' B2TransferBinary sets it, and a disconnect or new connection clears it.
    ''' </summary>
    Private blnSuppressEcho As Boolean
    ''' <summary>
    ''' Kept False while SetupFavoriteChannelList fills the combo box, so selection change events
    ''' raised by the filling do not retune the radio.
    ''' </summary>
    Private blnFavoritesInitialized As Boolean = False
    ''' <summary>
    ''' Set around the assignment of a favorite's center frequency so txtCenterFrequency_TextChanged
    ''' skips its own retune; SelectFavoriteChannel tunes once afterwards.
    ''' </summary>
    Private blnSelectingFavoriteChannel As Boolean = False
    ''' <summary>
    ''' Set while UpdateBandwidthControls rewrites cmbBandwidth so the commit handler does not send
    ''' a bandwidth command for that change.
    ''' </summary>
    Private blnUpdatingBandwidthControls As Boolean = False
    ''' <summary>
    ''' When False, TNCCommandToSend waits for an ack with no time limit; while True the wait ends
    ''' after 10 seconds and RestartSession is called.
    ''' </summary>
    Private blnEnableCmdTimeout As Boolean = True

    Private blnCallPending As Boolean = False                               'Call pending

    ''' <summary>
    ''' Date.MaxValue means no disconnect is scheduled; OnB2Disconnect sets a deadline and
    ''' tmrPoll_Tick sends DISCONNECT at the deadline, or earlier once no output bytes remain in the
    ''' TNC.
    ''' </summary>
    Private dttDisconnect As Date = Date.MaxValue                           'Time to disconnect from Ardop
    ''' <summary>
    ''' Start and end of the current link, used in OnNewLinkStatus to get the session minutes for
    ''' the throughput report; the end is stamped on Disconnecting or DISCONNECTED.
    ''' </summary>
    Private dttStartSession As Date
    Private dttEndSession As Date
    ''' <summary>
    ''' Time the current best-channel scan state began; tmrPoll_Tick compares the elapsed
    ''' milliseconds against the settle and free-channel times.
    ''' </summary>
    Private dttChannelSkip As Date                                          'Best channel skip parameters
    Private blnInitializingTNC As Boolean = True                            'After opening things up, hold off on scanning to give TNC time to stablize
    ''' <summary>
    ''' Starts a year ahead so Start stays disabled; a successful startup moves it eight seconds
    ''' ahead, and tmrPoll_Tick enables Start once it passes, then parks it at Date.MaxValue.
    ''' </summary>
    Private dttEnableStart As Date = Now.AddYears(1)                        'so the user can initiate a session with the ARDOP TNC
    ''' <summary>
    ''' UTC start of the current message transfer, reset by OnB2MsgTransfer; the bytes-per-minute
    ''' figures divide by the minutes elapsed since this time.
    ''' </summary>
    Private dttTransferStart As Date = DateTime.UtcNow

    ''' <summary>
    ''' Stamped on every byte count change and on each new connection; tmrPoll_Tick disconnects a
    ''' peer-to-peer link after 300 seconds without an update.
    ''' </summary>
    Private dttP2PActivity As Date = DateTime.UtcNow                        'Time when last P2P activity was detected to prevent endless P2P connects

    ''' <summary>
    ''' Tuning offset from the last OFFSET response, cleared on DISCONNECTED; tmrPoll_Tick shows it
    ''' as signed Tune text only when it changes.
    ''' </summary>
    Private intOffset As Integer

    ''' <summary>
    ''' The session byte total counts transmitted deltas and received packet payloads;
    ''' OnNewLinkStatus divides it by the session minutes for average and peak throughput.
    ''' </summary>
    Private intPeakBPM As Integer
    Private intTotalSessionBytes As Integer

    ''' <summary>
    ''' Process id of the launched TNC, also written to the INI file so the next startup can kill a
    ''' TNC left running; -1 means none is known.
    ''' </summary>
    Private intTNCProcessId As Integer = -1         'Temporary place holder for PID of TNC

    Private WithEvents objB2Protocol As B2Protocol                          'B2Protocol object

    Private WithEvents objIPPortData As nsoftware.IPWorks.Ipport            'ARDOP data socket
    Private WithEvents objIPPortCommands As nsoftware.IPWorks.Ipport        'ARDOP command socket
    Private WithEvents objIPPortTelnet As nsoftware.IPWorks.Ipport          'Telnet post office socket

    ''' <summary>
    ''' Reassembly state for a data-port packet: the declared length (tag plus payload, without the
    ''' two length bytes) and how many of those bytes bytInputData already holds. Both zero means
    ''' the next chunk starts a new packet; OnDataIn changes them under objInputPacketLock.
    ''' </summary>
    Private intInputPacketSize As Integer = 0
    Private intInputDataLen As Integer = 0


    Private WithEvents objRadio As Radio                                    'Transceiver object

    ''' <summary>
    ''' Best-channel list with its connect statistics; loaded by LoadBestChannels and saved after
    ''' each auto-connect outcome and on close.
    ''' </summary>
    Private objBestChannel As BestChannel
    ''' <summary>
    ''' Non-Nothing only while an auto-connect run is active; it holds the channel being tried, its
    ''' own skip state and timer, the busy flag and whether a link was made.
    ''' </summary>
    Private objAutoConnect As Globals.AutoConnectEntry = Nothing
    Private enmChannelSkipState As ChannelSkipState = ChannelSkipState.Idle  'State of scanning for best channel time

    Private ReadOnly objInputPacketLock As New Object
    ''' <summary>
    ''' Synchronized queues hand work from socket event handlers to tmrPoll_Tick: received ARQ
    ''' payloads, status strings whose first letter selects the action (A busy text, B bandwidth, C
    ''' new state, D connected, F fault), and progress-text bytes of which only the newest is shown.
    ''' </summary>
    Private queTNCData As Queue = Queue.Synchronized(New Queue)             'Input data queue
    Private queTNCStatus As Queue = Queue.Synchronized(New Queue)           'ARDOP status queue
    Private queBufferStatus As Queue = Queue.Synchronized(New Queue)        'Captured ARDOP buffer data

    ''' <summary>
    ''' Callsign from the CONNECTED response with any -0 removed; used for log lines, the validity
    ''' check and the P2P session report.
    ''' </summary>
    Private strRemoteCallsign As String

    ''' <summary>
    ''' Total of payload bytes written to the data port since the current link or outgoing message
    ''' began; a BUFFER response subtracts the TNC's pending count from it to get the bytes actually
    ''' sent.
    ''' </summary>
    Private intBytesQueued As Integer = 0               'bytes queued to be send to the TNC
    ''' <summary>
    ''' Sizes of the message currently being sent or received, from B2MsgTransfer; the other
    ''' direction is set to zero, so the progress text shows n/0 for it.
    ''' </summary>
    Private intFullSendSize As Integer = 0
    Private intFullReceiveSize As Integer = 0
    ''' <summary>
    ''' Bytes the TNC still holds for sending, set from BUFFER responses and from each write; zero
    ''' lets a scheduled disconnect go out before its deadline.
    ''' </summary>
    Private intPendingOutputBytes As Integer = 0        'How many unsent output bytes still in the TNC?
    ''' <summary>
    ''' Channel bandwidth in Hz chosen by the user, a favorite or a channel selector;
    ''' GetEffectiveArdopBandwidth may cap it before it is sent to the TNC.
    ''' </summary>
    Private intChannelBandwidth As Integer = 0          'Last bandwidth modifier selected by user
    ''' <summary>
    ''' Counts tmrPoll ticks up to ten, then becomes -1 so the propagation update check runs once
    ''' per window.
    ''' </summary>
    Private intCheckedPropagation As Integer = 0        'Has propagation been checked?

    ''' <summary>
    ''' Sized to the declared packet length; holds the bytes of the packet being reassembled in
    ''' OnDataIn.
    ''' </summary>
    Private bytInputData() As Byte

    Private strSelectedSOLRITRASites() As String

    Private strLastCommand As String = ""               'String of last command

    'Data structures for file transfer
    Private enmMsgTransferState As Globals.MsgTransferState
    ''' <summary>
    ''' Per-message transfer counters that drive pbTransfer; reset by InitProgressBar,
    ''' OnB2MsgTransfer and OnNewConnection.
    ''' </summary>
    Private intMsgTransmitBytes As Integer
    Private intMsgReceiveBytes As Integer
    ''' <summary>
    ''' Byte counts only move the bar while B2Protocol reports a binary transfer, so text exchanges
    ''' leave the progress bar alone.
    ''' </summary>
    Private blnBinaryTransfer As Boolean

#End Region

    ''' <summary>
    ''' Runs before the window shows: it sets up menus for the session type in strCurrentSession,
    ''' loads the remote station and frequency remembered for that type, reads the TNC settings from
    ''' the INI file and picks the starting bandwidth. The slow work of launching and connecting to
    ''' the TNC is left to tmrStartup, which this method enables last.
    ''' </summary>
    Private Sub Ardop_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' SelectionChangeCommitted is raised only for changes the user makes in the list, so
        ' programmatic updates of the combo text do not reach the handler.
        AddHandler cmbBandwidth.ComboBox.SelectionChangeCommitted, AddressOf cmbBandwidth_SelectionChangeCommitted
        Cursor = Cursors.WaitCursor

        blnActive = True
        blnFormClosing = False

        ' The whole main menu stays disabled until tmrStartup_Tick finishes, so no command can be
        ' sent before the ports are open.
        mnuArdop.Enabled = False

        ArdopLog("----  Starting ARDOP session  ----", True)

        'Disable further connections until the TNC is initialized
        mnuChannelSelection.Enabled = False
        mnuMap.Enabled = False
        lblFavoriteChannels.Enabled = False
        cmbFavoriteChannels.Enabled = False
        ' EnableStart(False) also enables Stop and Abort, but they cannot be reached while
        ' mnuArdop is disabled.
        EnableStart(False)

        Call SetTextFontAndColors(txtArdopSession, True)

        ' Option Compare Text makes these session name comparisons case-insensitive. An unknown
        ' session type closes the window through BeginInvoke, so Close runs after Load returns
        ' rather than inside it.
        If (strCurrentSession = "Ardop Tortatra") Or (strCurrentSession = "Ardop Radio-only") Then
            'Configure for Tortatra CMS session
            blnPeerToPeer = False
            mnuAutomaticConnection.Enabled = True
            mnuNextChan.Enabled = False
            mnuForecast.Enabled = True
            mnuChannelSelection.Enabled = True
            mnuMap.Enabled = True
        ElseIf strCurrentSession = "Ardop SOLRITRA Post Office" Then
            'Configure for SOLRITRA Post Office session
            blnPeerToPeer = False
            mnuAutomaticConnection.Enabled = False
            mnuNextChan.Enabled = False
            mnuForecast.Enabled = True
            mnuChannelSelection.Enabled = True
            mnuMap.Enabled = True
        ElseIf strCurrentSession = "Ardop P2P" Then
            blnPeerToPeer = True
            mnuAutomaticConnection.Enabled = False
            mnuNextChan.Enabled = False
            mnuForecast.Enabled = False
            mnuChannelSelection.Enabled = False
            mnuMap.Enabled = False
        Else
            ArdopLog("Unexpected session type.  Closing.  " & strCurrentSession, True)
            Me.BeginInvoke(New MethodInvoker(AddressOf Me.Close))
            Exit Sub
        End If
        lblStatus.Text = "Initializing the Ardop TNC..."

        'Size window and set font
        Call SetSessionWindow(Me, "Ardop", 730, 400)
        Call SetupFavoriteChannelList()

        ' Tortatra and peer-to-peer sessions keep their last callsign, center frequency and bearing
        ' under separate INI keys, matching what Ardop_FormClosed writes.
        If blnPeerToPeer = False Then
            'Tortatra session, so set the frequency, callsign and channels for Tortatra
            txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop SELSALOR Remote Callsign", "")
            txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop SELSALOR Center Frequency", "0.000")
            txtBearing.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop SELSALOR Bearing", "")
            mnuAutomaticConnection.Enabled = Not blnPostOfficeSession
            mnuNextChan.Enabled = False
        Else
            'Peer-to-peer session set the frequency and callsign
            txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop P2P Remote Callsign", "")
            txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop P2P Center Frequency", "0.000")
            txtBearing.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop P2P Bearing", "")
            mnuAutomaticConnection.Enabled = False
            mnuNextChan.Enabled = False
        End If
        ' A blank saved bearing is filled from the channel data for the remote callsign.
        If txtBearing.Text = "" Then txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)

        SetPathQuality(LookupChannelPathQuality(txtRemoteCallsign.Text, txtCenterFrequency.Text))

        'Look up Morse identification setting
        blnArdopMorseIdEnabled = objINIFile.GetBoolean(CallsignAndQualifier, "Morse ID", True)  'Always ID for hamms

        'Read in latest Ardop initialization settings from INI file
        If blnArdop2 Then
            strArdopBandwidth = objINIFile.GetString("Ardop TNC", "Bandwidth Mode", "2500")
        Else
            strArdopBandwidth = objINIFile.GetString("Ardop TNC", "Bandwidth Mode", "2000")
        End If
        blnLaunchARDOPShowTNC = objINIFile.GetBoolean("Ardop TNC", "Launch ARDOP Show TNC", False)
        intArdopDriveLevel = GetBoundedINIInteger("Ardop TNC", "Drive Level", 90, 0, 100)
        intArdopNumCallTries = GetBoundedINIInteger("Ardop TNC", "Num call tries", 10, 1, 15)
        ' GetBoundedINIInteger keeps the command port within 2000 to 32000, and the data port is
        ' always one above it, e.g. 8200 and 8201.
        intArdopCommandPort = GetBoundedINIInteger("Ardop TNC", "TCP Port", 8200, 2000, 32000)
        intArdopDataport = intArdopCommandPort + 1
        strArdopTNCAddress = objINIFile.GetString("Ardop TNC", "TNC Address", "127.0.0.1")

        'Hams should always have Morse code ID enabled.  This overrides any setting made in the file
        If blnHamUser Then blnArdopMorseIdEnabled = True

        'If TNC bandwidth setting doesn't match OS setting, note the new value and strip SUMMIT if necessary
        If (strArdopBandwidth = "2000") And blnArdop2 Then
            ' The stored maximum bandwidth must be one the selected ARDOP version supports: 2000
            ' becomes 2500 for ARDOP 2 and 2500 becomes 2000 otherwise, and the corrected value is
            ' written back at once.
            strArdopBandwidth = "2500"
            objINIFile.WriteString("Ardop TNC", "Bandwidth Mode", strArdopBandwidth)
            objINIFile.Flush()
        ElseIf (strArdopBandwidth = "2500") And (blnArdop2 = False) Then
            strArdopBandwidth = "2000"
            objINIFile.WriteString("Ardop TNC", "Bandwidth Mode", strArdopBandwidth)
            objINIFile.Flush()
        End If

        'Initially set up for inbound calls
        If blnPeerToPeer Then
            ' The remembered channel bandwidth is accepted only if valid for the ARDOP version;
            ' otherwise the configured maximum, or the version default, is used.
            intChannelBandwidth = LoadRememberedArdopBandwidth("Ardop P2P Channel Bandwidth", strArdopBandwidth)
        Else
            intChannelBandwidth = LoadRememberedArdopBandwidth("Ardop SELSALOR Channel Bandwidth", strArdopBandwidth)
        End If
        UpdateBandwidthControls()
        blnInbound = True

        ' tmrStartup has a 10 ms interval, so the launch runs just after Load returns, from the
        ' form's message loop.
        tmrStartup.Enabled = True
    End Sub

    ''' <summary>
    ''' Launches and initializes the TNC in order: check the program file, load best-channel
    ''' settings, create the radio and B2Protocol objects, kill any TNC left from an earlier run,
    ''' start a new one, open the command and then the data port, send setup commands, and tune to
    ''' the center frequency. blnContinue carries a failure forward so later steps are skipped;
    ''' strStep names the current step for the exception log.
    ''' </summary>
    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick
        ' The timer is stopped first so another tick cannot re-enter the long blocking work below.
        tmrStartup.Enabled = False

        Dim strStep As String = "Starting"
        ' Static, so the guard keeps its value between calls and a second entry does nothing.
        Static blnDoneCheckExe As Boolean
        Try
            'Only do this once.  In a VB bug, this sub gets entered twice sometimes.
            If Not blnDoneCheckExe Then
                'First entry.  Guard against another entry
                blnDoneCheckExe = True

                'Check to see if the Ardop TNC.exe file is present.
                strStep = "Check exe"
                ' The TNC program is expected in the executable's own directory under
                ' strArdopProgramName.
                Dim strPath As String = strExecutionDirectory & strArdopProgramName
                If My.Computer.FileSystem.FileExists(strPath) = False Then
                    Log("*** The Ardop TNC.exe is not found in the program directory. " & strPath & vbCr)
                    MsgBox("The Ardop TNC.exe is not found in the program directory. " & strPath, MsgBoxStyle.Information)
                    Close()
                    Exit Sub
                End If

                strStep = "Best channels"
                Call LoadBestChannelParameters()

                'Open the engine
                blnIsOpen = False

                strStep = "Menu set 1"
                If strCurrentSession = "Ardop Tortatra" Then
                    Text = " Ardop Tortatra Session - " & strMyCallsign
                    blnPeerToPeer = False
                    mnuAutomaticConnection.Enabled = True
                    mnuNextChan.Enabled = False
                    mnuForecast.Enabled = True
                ElseIf strCurrentSession = "Ardop Radio-only" Then
                    Text = " Ardop Tortatra Radio-only Session - " & strMyCallsign
                    blnPeerToPeer = False
                    mnuAutomaticConnection.Enabled = True
                    mnuNextChan.Enabled = False
                    mnuForecast.Enabled = True
                ElseIf strCurrentSession = "Ardop SOLRITRA Post Office" Then
                    Text = " Ardop SOLRITRA Post Office Session - " & strMyCallsign
                    blnPeerToPeer = False
                    mnuAutomaticConnection.Enabled = False
                    mnuNextChan.Enabled = False
                    mnuForecast.Enabled = True
                Else            'Tortatra peer-to-peer only
                    Text = " Ardop Peer-to-Peer Session - " & strMyCallsign
                    blnPeerToPeer = True
                    mnuAutomaticConnection.Enabled = False
                    mnuNextChan.Enabled = False
                    mnuForecast.Enabled = False
                End If

                strStep = "Create Radio"
                ' The Radio and B2Protocol objects are created fresh, closing any earlier
                ' B2Protocol first. The B2 session type is chosen in priority order: P2P, then
                ' radio-only, then post office, otherwise CMS.
                objRadio = New Radio("", 1500)
                If objB2Protocol IsNot Nothing Then
                    objB2Protocol.Close()
                End If
                If blnPeerToPeer Then
                    objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.P2P, True)
                ElseIf blnRadioOnlySession Then
                    objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.RadioOnly, True)
                ElseIf blnPostOfficeSession Then
                    objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.PostOffice, True)
                Else
                    objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.CMS, True)
                End If
                objB2Protocol.B2PeerToPeer = blnPeerToPeer

                strStep = "Shell"

                Dim blnContinue As Boolean = True           'False when a start up step fails
                If blnStartArdop Then
                    'Start up the TNC
                    'See if the Ardop TNC is running and kill it
                    intTNCProcessId = objINIFile.GetInteger("Ardop TNC", "Process Id", -1)
                    ' A stored id means a TNC from an earlier window may still hold the TCP ports;
                    ' it is killed if that process still runs the TNC program, errors such as an
                    ' id that no longer exists are ignored, and the INI entry is reset to -1.
                    If intTNCProcessId <> -1 Then
                        'ARDOP had been running, so kill it
                        Try
                            Dim objOldTNC As Process = Process.GetProcessById(intTNCProcessId)
                            If objOldTNC.ProcessName = System.IO.Path.GetFileNameWithoutExtension(strArdopProgramName) Then
                                objOldTNC.Kill()
                                ' Half a second lets the killed process release its ports before the
                                ' new one starts.
                                Thread.Sleep(500)
                            End If
                        Catch
                        End Try

                        'Mark the ARDOP ID as unassigned
                        intTNCProcessId = -1
                        objINIFile.WriteInteger("Ardop TNC", "Process Id", intTNCProcessId)
                        objINIFile.Flush()
                    End If

                    'Now start ARDOP
                    Try
                        Dim strCommand As String
                        ' Both branches build the same command line: the quoted program path,
                        ' TCPIP, the command port and the TNC address.
                        If blnArdop2 Then         'New form of call to Ardop 2
                            strCommand = Chr(34) & strExecutionDirectory & strArdopProgramName & Chr(34) & " TCPIP " & intArdopCommandPort.ToString & " " & strArdopTNCAddress
                        Else
                            strCommand = Chr(34) & strExecutionDirectory & strArdopProgramName & Chr(34) & " TCPIP " & intArdopCommandPort.ToString & " " & strArdopTNCAddress
                        End If
                        ArdopLog("Launching ARDOP TNC: " & strCommand, True)
                        ' Shell returns the new process id, kept for the kill on close; the
                        ' setting chooses between a visible window without focus and a minimized
                        ' one.
                        If blnLaunchARDOPShowTNC Then
                            intTNCProcessId = Shell(strCommand, AppWinStyle.NormalNoFocus)
                        Else
                            intTNCProcessId = Shell(strCommand, AppWinStyle.MinimizedNoFocus)
                        End If

                    Catch ex As Exception
                        Exceptions("ArdopSession.Activated] " & ex.ToString, True)
                        blnContinue = False
                    End Try

                    If blnContinue Then
                        If intTNCProcessId <= 0 Then
                            'Shell failed
                            Call Log("*** Failure to start Ardop TNC.exe virtual TNC!" & vbCr)
                            MsgBox("Failure to start Ardop TNC.exe virtual TNC!", MsgBoxStyle.Critical, "Virtual  TNC Failure")
                            blnContinue = False
                        Else        'Shell succeeded.  Store the PID in case we crash so it can be shut down
                            ' The id is stored as soon as the program starts, so an abnormal exit
                            ' still leaves it for the next startup to kill.
                            objINIFile.WriteInteger("Ardop TNC", "Process Id", intTNCProcessId)
                            objINIFile.Flush()

                            'Delay in order to let the TNC stabilize
                            Thread.Sleep(2000)                      '2 sec delay
                        End If
                    End If
                End If

                If blnContinue Then
                    'Open command channel
                    Dim blnPortOpen As Boolean = False
                    ' Retries the command connection every 200 ms for up to 5 seconds while the
                    ' TNC may still be starting; each attempt builds a new Ipport in
                    ' OpenCommandPort.
                    Dim dttTimeOut As Date = Date.Now.AddSeconds(5)
                    Do While blnPortOpen = False And Date.Now < dttTimeOut
                        blnPortOpen = OpenCommandPort()
                        If blnPortOpen = False Then
                            'Port didn't open                                
                            ArdopLog("Could not open command port.  Retrying", True)
                            Thread.Sleep(200)
                        End If
                    Loop

                    If blnPortOpen Then
                        'Command port was opened successfully
                        Call ArdopLog("Successfully opened command port to Ardop TNC.", True)
                    Else
                        'Failed to open command port after retry
                        Call ArdopLog("*** Failure to open Command Port " & intArdopCommandPort.ToString & " to Ardop TNC at " & strArdopTNCAddress & vbCr & "Check and make sure port is unused." & vbCr, True)
                        Call Log("*** Failure to open Command Port " & intArdopCommandPort.ToString & " to Ardop TNC at " & strArdopTNCAddress & vbCr & "Check and make sure port is unused." & vbCr)
                        blnContinue = False
                    End If
                End If

                If blnContinue Then
                    ' The data port is only tried once the command port is open, and it gets a
                    ' single attempt.
                    strStep = "Open Data"

                    'Open Data channel
                    If OpenDataPort() Then
                        'Data port was opened Successfully
                        Call ArdopLog("Successfully opened the data port.", True)
                    Else
                        'Failure to open data port
                        Call ArdopLog("*** Failure to open Data Port " & intArdopDataport.ToString & " to Ardop TNC. Check and make sure port is unused." & vbCr, True)
                        Call Log("*** Failure to open Data Port " & intArdopDataport.ToString & " to Ardop TNC. Check and make sure port is unused." & vbCr)
                        blnContinue = False
                    End If
                End If

                If blnContinue Then
                    strStep = "Send cmd 1"

                    'TNC was successfully started.
                    ' Initialize the TNC
                    TNCCommandToSend("INITIALIZE")
                    ' Setup order: INITIALIZE, then ARQ protocol mode, bandwidth, call timeout and
                    ' drive level, whose results are not checked; from MYCALL on, each command
                    ' must be acknowledged or the rest are skipped.
                    Thread.Sleep(200)
                    TNCCommandToSend("PROTOCOLMODE ARQ")

                    SendArdopBandwidthCommand(intChannelBandwidth)
                    ' The ARQ timeout grows with the number of call tries: 10 tries give 10 * 4 +
                    ' 20 = 60, and the bounded maximum of 15 gives 80.
                    TNCCommandToSend("ARQTIMEOUT " & (intArdopNumCallTries * 4 + 20).ToString)
                    TNCCommandToSend("DRIVELEVEL " & intArdopDriveLevel.ToString)

                    If (blnRadioOnlySession = True) And (Not blnPeerToPeer) Then
                        ' Radio-only and post office sessions call with the base callsign plus an
                        ' SSID of -T or -L; P2P and CMS sessions use the full callsign.
                        blnContinue = TNCCommandToSend("MYCALL " & GetBaseCallsign(strMyCallsign) & "-T")     'Radio-only mycall SSID = -T
                    ElseIf (blnPostOfficeSession = True) And (Not blnPeerToPeer) Then
                        blnContinue = TNCCommandToSend("MYCALL " & GetBaseCallsign(strMyCallsign) & "-L")     'SOLRITRA Post Office mycall SSID = -L
                    Else
                        blnContinue = TNCCommandToSend("MYCALL " & strMyCallsign)
                    End If
                    If blnContinue Then blnContinue = TNCCommandToSend("GRIDSQUARE " & strMyGridSquare.ToUpper)
                    If blnContinue Then
                        If blnArdopMorseIdEnabled Then
                            blnContinue = TNCCommandToSend("CWID TRUE")
                        Else
                            blnContinue = TNCCommandToSend("CWID FALSE")
                        End If
                    End If

                    ' AndAlso stops at the first failed command, so LISTEN is only sent after
                    ' AUTOBREAK is acknowledged, and CODEC TRUE only after both.
                    If blnContinue AndAlso TNCCommandToSend("AUTOBREAK TRUE") AndAlso TNCCommandToSend("LISTEN TRUE") Then     'Start listening
                        Dim strPTT As String = objINIFile.GetString("Ardop TNC", "PTT Port", "External")

                        ' blnIsOpen reflects only whether CODEC TRUE was acknowledged; it decides
                        ' the ready or failed status shown below.
                        blnIsOpen = TNCCommandToSend("CODEC TRUE")                  'Start the TNC
                        Thread.Sleep(200)
                    End If
                End If

                ' The radio is tuned to the saved center frequency even if the TNC failed;
                ' exceptions here are swallowed so the menus still get enabled.
                strStep = "Center Freq"
                Try
                    Dim strCenterFreq As String = txtCenterFrequency.Text
                    ' Below 1.8 MHz the dial box is cleared, and a P2P session still sets the
                    ' radio to frequency 0 in USB. From 1.8 up to 450 MHz the dial is the center
                    ' minus 1.5 kHz, e.g. center 7101.500 kHz shows dial 7100.000.
                    If strCenterFreq Is Nothing OrElse KHzToHz(strCenterFreq) < 1800000 Then
                        txtDialFrequency.Clear()
                        If blnPeerToPeer AndAlso objRadio IsNot Nothing Then
                            objRadio.SetFrequency(0, "", True, 0)
                            objRadio.USBMod = True
                        End If
                    ElseIf KHzToHz(strCenterFreq) >= 1800000 And KHzToHz(strCenterFreq) < 450000000 Then      'looks like a valid entry
                        txtDialFrequency.Text = Format((KHzToHz(strCenterFreq) / 1000 - 1.5), "0.000")            'convert center frequency to dial frequency
                        If objB2Protocol IsNot Nothing Then
                            objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                        End If
                        If objRadio IsNot Nothing Then
                            objRadio.SetFrequency(KHzToHz(strCenterFreq), "", True, 0)
                            objRadio.USBMod = True
                        End If
                    End If
                Catch
                End Try

                strStep = "Menu set 2"
                ' The menu bar is re-enabled even on failure so Exit and Settings work; Start
                ' itself waits for dttEnableStart.
                mnuArdop.Enabled = True
                Cursor = Cursors.Default
                If blnIsOpen Then
                    'ARDOP TNC found and exe Initialized.  Ready for connects
                    If Not blnPeerToPeer Then
                        lblStatus.Text = "Disconnected"
                        Log("*** ARDOP Tortatra session" & vbCr)

                        'Allow channel scanning to take place as it will soon be over
                        mnuChannelSelection.Enabled = True
                        mnuMap.Enabled = True
                    Else
                        lblStatus.Text = "Disconnected/Listening"
                        Log("*** ARDOP peer-to-peer session" & vbCr)

                        mnuChannelSelection.Enabled = False
                        mnuMap.Enabled = False
                    End If
                    blnInbound = True                           'Listen for incoming connections
                    ' Start and the favorites stay disabled for eight seconds; tmrPoll_Tick then
                    ' enables them and logs that calling may begin.
                    dttEnableStart = Now.AddSeconds(8)          'Set timer to enable the Start button later
                    EnableStart(False)                          'Hold off on enabling Start

                    Dim strRadio As String = GetRadioDescription()
                    If strRadio <> "" Then
                        Log("*** Using " & strRadio & vbCr)
                    Else
                        Log("*** No radio has been selected." & vbCr)
                    End If

                    If blnRadioOnlySession Then
                        Log("*** Radio-only session.  Only radio-only messages will be sent." & vbCr)
                    ElseIf blnPostOfficeSession Then
                        Log("*** Post Office session.  Only post office messages will be sent." & vbCr)
                    End If

                    If blnArdop2 Then
                        Log("*** ARDOP 2 enabled" & vbCr)
                    End If

                    Log("*** Waiting for TNC to initialize..." & vbCr)
                Else
                    'ARDOP failed to initialize
                    lblStatus.ForeColor = Color.Red
                    lblStatus.Text = "TNC initialization failed"
                    mnuStart.Enabled = False
                End If
                Me.BringToFront()
            End If  'blnDoneCheckExe
        Catch ex As Exception
            ' Err.Description reads the same exception as ex here; strStep tells which startup
            ' step threw.
            Exceptions("Exception in Ardop_Activated (" & strStep & ") " & Err.Description, True)
            MsgBox("Exception: " & Err.Description)
        End Try
    End Sub

#Region "Interface Definition"
    'Methods that make up the interface for sessions

    Function Active() As Boolean Implements Session.Active
        Return blnActive
    End Function

    Sub CenterFrequency(strCenterFrequency As String) Implements Session.CenterFrequency
        txtCenterFrequency.Text = strCenterFrequency
    End Sub

    Sub CloseSession() Implements Session.CloseSession
        ArdopLog("CloseSession called", True)
        Close()
    End Sub

    Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
        ' Stop is enabled by EnableStart(False) and during auto-connect channel trials, so its
        ' state doubles as the in-progress answer.
        Return mnuStop.Enabled          'The stop is only enabled during a connection
    End Function

    Function Radio() As Radio Implements Session.Radio
        Return objRadio
    End Function

    Sub RemoteCallsign(strRemoteCallsign As String) Implements Session.RemoteCallsign
        ' A new remote station blanks the path quality display, since the shown quality belonged
        ' to the previous channel.
        txtRemoteCallsign.Text = strRemoteCallsign
        txtBearing.Text = LookupChannelBearing(strRemoteCallsign)
        SetPathQuality(-1)
    End Sub

    Sub ShowSession() Implements Session.ShowSession
        DialogForeground(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Switches the window between idle, where Start, favorites and channel pickers are usable, and
    ''' busy, where only Stop and Abort are. P2P sessions never enable channel selection or the map,
    ''' and auto-connect is only offered outside P2P and post office sessions. The transfer bar is
    ''' reset either way.
    ''' </summary>
    Private Sub EnableStart(blnEnable As Boolean)
        'For Ardop P2p sessions, the channel selection menu must be disabled until the B2F forms are enabled
        If blnPeerToPeer Then
            mnuChannelSelection.Enabled = False
            mnuMap.Enabled = False
        Else
            mnuChannelSelection.Enabled = blnEnable
            mnuMap.Enabled = blnEnable
        End If

        lblFavoriteChannels.Enabled = blnEnable
        cmbFavoriteChannels.Enabled = blnEnable
        btnSelectFavorite.Enabled = blnEnable
        btnAddToFavorites.Enabled = blnEnable
        btnRemoveFromFavorites.Enabled = blnEnable

        mnuStart.Enabled = blnEnable
        mnuAutomaticConnection.Enabled = blnEnable And Not blnPeerToPeer And Not blnPostOfficeSession

        mnuStop.Enabled = Not blnEnable
        mnuAbort.Enabled = Not blnEnable

        pbTransfer.Value = 0
    End Sub


    ''' <summary>
    ''' Clicking Start through PerformClick runs the full validation in mnuStart_Click; False tells
    ''' the caller that Start was not available.
    ''' </summary>
    Function StartAutoSend() As Boolean Implements Session.StartAutoSend
        If mnuStart.Enabled Then
            mnuStart.PerformClick()
            Return True
        Else
            Return False
        End If
    End Function

    'Starts an automatic connection
    Sub StartAutomaticConnection(strCallsign As String, intFrequency As Integer, Optional strMode As String = "", Optional strRelayOne As String = "", Optional strRelayTwo As String = "") Implements Session.StartAutomaticConnection

    End Sub

    ''' <summary>
    ''' Sends one command line ending in CR and blocks until it is acknowledged. With no command
    ''' socket it reports success without sending; a closed socket, send exception or timeout calls
    ''' RestartSession(True). Disconnect, Robust True/False and CLOSE return at once because they
    ''' may not be acknowledged. The wait polls blnCmd, set by OnTNCCommandResponse, every 10 ms for
    ''' up to 10 seconds.
    ''' </summary>
    Function TNCCommandToSend(strCommand As String) As Boolean Implements Session.TNCCommandToSend
        'If an outgoing command is required by the TNC, send it here
        If objIPPortCommands Is Nothing Then Return True  'Do nothing

        ' Cleared before sending so that only a reply arriving after this command counts as its
        ' ack.
        blnCmd = False

        If objIPPortCommands.Connected = False Then
            'The command port closed somehow  
            ArdopLog("TNCCommandToSend command port closed.  Restart session.", True)
            RestartSession(True)
            Return True
        End If

        ArdopLog("Out: " & strCommand, True)

        Try
            objIPPortCommands.Send(GetBytes(strCommand & vbCr))
        Catch ex As Exception
            ArdopLog("TNCCommandToSend exception: " & Err.Description, True)
            RestartSession(True)
            Return False
        End Try
        Thread.Sleep(10)

        strLastCommand = strCommand
        ' Option Compare Text makes this match case-insensitive, so DISCONNECT from other callers
        ' also skips the wait.
        If strCommand = "Disconnect" Or strCommand = "Robust True" Or strCommand = "Robust False" Or strCommand = "CLOSE" Then
            blnCmd = True           'Some of these do not ack with CMD
            Return True
        End If

        'Wait for ack
        Dim dttTimeOut As Date = Now.AddSeconds(10)
        Do
            Thread.Sleep(10)
            If blnCmd Then Return True
        Loop While Not blnEnableCmdTimeout OrElse Date.Compare(dttTimeOut, Now) >= 0

        ArdopLog("TNCCommandToSend command timeout.  Restart session.", True)
        RestartSession(True)
        Return False
    End Function


    'Handles responses received on the TNC command port.
    Private Sub OnTNCCommandResponse(s As Object, e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPortCommands.OnDataIn
        ' Parses a reply from the command port. Its first word decides: anything except BUFFER,
        ' BUSY, NEWSTATE, PTT, PENDING and STATUS counts as a command ack. Replies with arguments
        ' update state or queue a tagged status string for tmrPoll_Tick; single-word replies
        ' handle CMD, PENDING, CANCELPENDING and DISCONNECTED. The text is upper-cased before
        ' splitting, so values such as callsigns arrive in upper case.
        Dim strIn As String
        Dim arrIn() As String
        Dim strReply As String

        strIn = e.Text.Trim
        If strIn = "" Then Exit Sub 'Ignore null entries


        ' Splitting on single spaces puts the first argument at index 1 and the second at index 2.
        arrIn = strIn.ToUpper.Split(" "c)

        'An Ack for a command 
        strReply = arrIn(0)
        If (strReply <> "BUFFER") And (strReply <> "BUSY") And (strReply <> "NEWSTATE") Then
            If (strReply = "PTT") Or (strReply = "PENDING") Or (strReply = "STATUS") Then
            Else        'It was a command ack
                blnCmd = True
            End If
        End If

        If (strReply <> "BUFFER") And (strReply <> "BUSY") And (strReply <> "PTT") Then ArdopLog("In:  " & strIn, True)  'Don't log keyups or down or buffer/busy responses

        If arrIn.Length > 1 Then
            'Lines with 2 or more entries
            Select Case arrIn(0)
                Case "PTT"
                    ' PTT keys the transceiver directly at the TNC's request; with no radio object
                    ' the case simply ends.
                    If objRadio IsNot Nothing Then
                        objRadio.PTT(CBool(arrIn(1)))
                        Exit Sub
                    End If

                    'Changing states
                Case "NEWSTATE"
                    ' The new state name is queued with a C prefix for OnNewLinkStatus. DISC or
                    ' OFFLINE also drops PTT at once, without waiting for the timer.
                    queTNCStatus.Enqueue("C" & arrIn(1))

                    'Disable transmitter when disconnected
                    If ((arrIn(1).Trim.ToUpper = "DISC") Or (arrIn(1).Trim.ToUpper = "OFFLINE")) AndAlso (Not IsNothing(objRadio)) Then
                        objRadio.PTT(False)
                    End If

                    'Connected to remote station
                Case "CONNECTED"
                    'Reset the input buffer

                    SyncLock objInputPacketLock
                        ' A new link starts with an empty reassembly buffer so a partial packet
                        ' from an earlier link cannot prefix the new data.
                        intInputPacketSize = 0
                        intInputDataLen = 0
                    End SyncLock

                    ' E.g. CONNECTED CALL-0 500 stores CALL, queues D for OnNewConnection and B500
                    ' for the bandwidth display; a bandwidth of 0 is not shown.
                    strRemoteCallsign = arrIn(1).Replace("-0", "")
                    queTNCStatus.Enqueue("D")

                    'Pass along the bandwidth setting
                    If (arrIn.Length > 2) Then
                        If arrIn(2) <> "0" Then
                            queTNCStatus.Enqueue("B" & arrIn(2))
                        End If
                    End If

                    '   Command response
                Case "BW"
                    If arrIn(1) <> "0" Then     'Set the bandwidth
                        queTNCStatus.Enqueue("B" & arrIn(1))        'Display the bandwidth
                    End If

                    'Receive a fault report
                Case "FAULT"
                    ' The whole line, including the FAULT word, is queued for OnLinkFault.
                    queTNCStatus.Enqueue("F" & strIn)

                ' The speed test result is shown in a modal box from inside the event handler, and
                ' the line is not processed further.
                Case "SPEEDTEST"
                    MsgBox("Computer speed test result: " & arrIn(1), MsgBoxStyle.Information)
                    Exit Sub

                    'busy state
                Case "BUSY"
                    ' Busy state is kept for auto-connect and scanning, and queued as A-prefixed
                    ' text that tmrPoll_Tick shows in red when busy.
                    If (arrIn(1) = "TRUE") Then
                        blnBusy = True
                    Else
                        blnBusy = False
                    End If
                    Dim strBusy As String
                    If blnBusy Then
                        strBusy = "AChannel Busy"
                        queTNCStatus.Enqueue(strBusy)            'Display the busy status
                    Else
                        strBusy = "AChannel Free"
                        queTNCStatus.Enqueue("AChannel Free")    'Display the busy status
                    End If

                    'Bytes sitting in the output buffer
                Case "BUFFER"
                    Try
                        ' Counts are clamped at zero: with 4,000 bytes queued in total, BUFFER
                        ' 1500 means 2,500 sent, and a BUFFER above the queued total gives 0.
                        Dim pendingBytes = Math.Max(0, CInt(arrIn(1)))
                        intPendingOutputBytes = pendingBytes
                        Dim bytesSent = Math.Max(0, intBytesQueued - pendingBytes)
                        OnTNCBytesSent(bytesSent)
                    Catch ex As Exception
                        Exceptions("[ArdopSession.OnWmCommandResponse] BUFFERS response: " & strIn, True)
                    End Try

                    'Tuning status
                Case "OFFSET"
                    ' Stored for tmrPoll_Tick, which updates lblTune only when the value changes.
                    intOffset = CInt(arrIn(1))

                Case "MONCALL"
                    ' MONCALL lines report a station heard; the whole line is handed to the log
                    ' writer.
                    OnArdopCallsignHeard(strIn)
            End Select

        Else            'Single response entries

            Select Case strReply
                Case "CANCELPENDING"            'Freq is now free
                    blnCallPending = False          'No more call pending

                Case "CMD"  'Command executed
                    blnCmd = True
                ' A single-word DISCONNECTED ends the link: tuning, echo suppression and any
                ' scheduled disconnect are reset, the end time is stamped for statistics, the
                ' channel shows free and any partial packet is dropped.
                Case "DISCONNECTED"
                    intOffset = 0                   'Reset tuning offset
                    blnSuppressEcho = False
                    dttDisconnect = Date.MaxValue
                    dttEndSession = Now
                    queTNCStatus.Enqueue("AChannel Free")
                    blnRequestBusy = True
                    SetTransferValue(0)
                    'Reset the input buffer
                    SyncLock objInputPacketLock
                        intInputPacketSize = 0
                        intInputDataLen = 0
                    End SyncLock
                Case "PENDING"
                    blnCallPending = True
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Resets the per-message counters and the bar. From another thread it posts itself to the UI
    ''' thread with BeginInvoke; a failing post, such as on a disposed form, is ignored.
    ''' </summary>
    Private Sub InitProgressBar()
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New MethodInvoker(AddressOf InitProgressBar))
            Catch
            End Try
        Else
            intMsgTransmitBytes = 0
            intMsgReceiveBytes = 0
            pbTransfer.Value = 0
            blnBinaryTransfer = False
            enmMsgTransferState = Globals.MsgTransferState.Idle
        End If
    End Sub

    ''' <summary>
    ''' Sets the bar value on the UI thread; a value outside the bar's range throws and is ignored.
    ''' </summary>
    Private Sub SetTransferValue(intValue As Integer)
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New MethodInvoker(Sub() Call SetTransferValue(intValue)))
            Catch
            End Try
        Else
            Try
                pbTransfer.Value = intValue
            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Raised from the byte-count handlers; OnProgressUpdate handles it on the UI thread.
    ''' </summary>
    Public Event UpdateProgress()

    ''' <summary>
    ''' Shows received bytes while receiving and transmitted bytes otherwise, clamped to the bar
    ''' maximum, e.g. 12,000 bytes against a 10,000 maximum shows a full bar.
    ''' </summary>
    Private Sub OnProgressUpdate() Handles Me.UpdateProgress
        If Me.IsDisposed Then Return
        If blnFormClosing Then Exit Sub

        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New MethodInvoker(AddressOf OnProgressUpdate))
            Catch
            End Try
            Exit Sub
        End If

        Dim intBytes As Integer

        If enmMsgTransferState = Globals.MsgTransferState.Receiving Then
            'Inbound
            intBytes = intMsgReceiveBytes
            If pbTransfer.Maximum >= intBytes Then
                pbTransfer.Value = intBytes
            Else
                pbTransfer.Value = pbTransfer.Maximum
            End If
        Else
            'Outbound
            intBytes = intMsgTransmitBytes
            If pbTransfer.Maximum >= intBytes Then
                pbTransfer.Value = intBytes
            Else
                pbTransfer.Value = pbTransfer.Maximum
            End If
        End If

    End Sub

    'Sent every time a line is sent by ARDOP.  Starts or ends a transfer
    Private Sub OnB2MsgTransfer(intSize As Integer, enmXfer As Globals.MsgTransferState) Handles objB2Protocol.B2MsgTransfer
        ' Called by B2Protocol at the start or end of a transfer. A positive size becomes the bar
        ' maximum, and receiving draws the bar right to left so the direction is visible. The
        ' other direction's full size is zeroed and the transfer clock restarts.
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New MethodInvoker(Sub() Call OnB2MsgTransfer(intSize, enmXfer)))
            Catch
            End Try
            Exit Sub
        End If

        pbTransfer.Value = 0
        If intSize > 0 Then pbTransfer.Maximum = intSize

        enmMsgTransferState = enmXfer

        If enmXfer = Globals.MsgTransferState.Receiving Then
            intFullReceiveSize = intSize
            intFullSendSize = 0
            intMsgReceiveBytes = 0
            pbTransfer.RightToLeft = RightToLeft.Yes
            pbTransfer.RightToLeftLayout = True
        Else
            intFullReceiveSize = 0
            intFullSendSize = intSize
            intMsgTransmitBytes = 0
            intBytesQueued = 0
            pbTransfer.RightToLeft = RightToLeft.Inherit
            pbTransfer.RightToLeftLayout = False
        End If
        dttTransferStart = DateTime.UtcNow

    End Sub

    ''' <summary>
    ''' The end of a binary transfer clears the progress counters; the same event also drives
    ''' OnB2SendingBinary.
    ''' </summary>
    Private Sub OnB2TransferBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnBinaryTransfer = blnValue
        If Not blnValue Then InitProgressBar()
    End Sub

    ''' <summary>
    ''' intBytes is the sent count computed from a BUFFER reply. Only during a binary send does it
    ''' move the bar: the change since the last report is added to the session total, and the rate
    ''' is computed once at least 0.03 minutes, about 1.8 seconds, have passed; e.g. 6,000 bytes
    ''' after 1.5 minutes gives 4,000 bytes/min. The text is queued for tmrPoll_Tick.
    ''' </summary>
    Private Sub OnTNCBytesSent(intBytes As Integer)
        dttP2PActivity = Now
        If enmMsgTransferState = Globals.MsgTransferState.Sending And blnBinaryTransfer Then

            ' An unchanged count adds nothing, so the method returns without raising a progress
            ' event.
            If intBytes = intMsgTransmitBytes Then Exit Sub         'Happens at start of transfer

            intTotalSessionBytes += (intBytes - intMsgTransmitBytes)

            intMsgTransmitBytes = intBytes
            RaiseEvent UpdateProgress()

            Dim intBytesPerMin As Integer = 0
            Dim mins As Double = (DateTime.UtcNow - dttTransferStart).TotalMinutes
            If mins >= 0.03 Then        '2 or seconds elapsed before average is set.
                intBytesPerMin = System.Convert.ToInt32(intMsgTransmitBytes / mins)
            End If
            Dim intBytesOut As Integer = Math.Min(intMsgReceiveBytes, intFullReceiveSize)
            Dim intBytesIn As Integer = Math.Min(intBytes, intFullSendSize)

            queBufferStatus.Enqueue(GetBytes("In: " & intBytesOut.ToString & "/" & intFullReceiveSize.ToString & "  Out: " & intBytesIn.ToString & "/" & intFullSendSize.ToString & "  BPM: " & intBytesPerMin.ToString))
        End If
    End Sub

    ''' <summary>
    ''' intBytes is the payload of one ARQ packet. During a binary receive the running count is
    ''' capped at the announced message size, so the bar never passes full even if more bytes arrive
    ''' than announced; the rate uses the same 0.03 minute minimum.
    ''' </summary>
    Private Sub OnTNCBytesReceived(intBytes As Integer)
        dttP2PActivity = Now
        If enmMsgTransferState = Globals.MsgTransferState.Receiving And blnBinaryTransfer Then

            intTotalSessionBytes += intBytes

            'Use a proxy size for data received, since display isn't as critical
            intMsgReceiveBytes = Math.Min(intMsgReceiveBytes + intBytes, intFullReceiveSize)
            RaiseEvent UpdateProgress()

            Dim intBytesPerMin As Integer = 0
            Dim mins As Double = (DateTime.UtcNow - dttTransferStart).TotalMinutes
            If mins >= 0.03 Then        '2 or seconds elapsed before average is set.
                intBytesPerMin = System.Convert.ToInt32(intMsgReceiveBytes / mins)
            End If
            Dim intBytesIn As Integer = intMsgTransmitBytes
            queBufferStatus.Enqueue(GetBytes("In: " & intMsgReceiveBytes.ToString & "/" & intFullReceiveSize.ToString & "  Out: " & intBytesIn.ToString & "/" & intFullSendSize.ToString & "  BPM: " & intBytesPerMin.ToString))
        End If
    End Sub


    ''' <summary>
    ''' Appends CALL|frequency lines to Ardop Peer Stations.dat in the data directory. It runs only
    ''' for P2P sessions with a valid callsign and a numeric center frequency of at least 1800 kHz;
    ''' frequency 7101.5 is written as 7101.500.
    ''' </summary>
    Private Sub AddStationToP2PFile()
        'Store Ardop peer-to-peer stations for convenience
        If blnFormClosing Then Exit Sub
        If Not blnPeerToPeer Then Exit Sub

        Try
            Dim strCall As String = txtRemoteCallsign.Text.Trim.ToUpper

            If objSELSALORInterop.IsValidCallsign(strCall) = False Then Exit Sub

            If IsNumeric(txtCenterFrequency.Text) Then      'avoid runtime errors for peer-to-peer mode and invalid frequency
                Dim dblRmtFreq = ConvertStringToDouble(txtCenterFrequency.Text, "ARDOP frequency 1")
                If dblRmtFreq >= 1800 Then
                    'Add the station to the file if it is not already there                    

                    Dim strPeerFile As String
                    If My.Computer.FileSystem.FileExists(strDataDirectory & "Ardop Peer Stations.dat") Then
                        strPeerFile = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Ardop Peer Stations.dat")
                    Else
                        strPeerFile = ""
                    End If

                    Dim strAdd As String = strCall & "|" & ConvertDoubleToString(dblRmtFreq, "0.000") & vbCrLf

                    ' The search includes the CRLF before and after, so only an exact whole entry counts
                    ' as a duplicate; the same callsign on another frequency gets its own line.
                    If (vbCrLf & strPeerFile).IndexOf(vbCrLf & strAdd) <> -1 Then Exit Sub              'Nothing to add

                    strPeerFile &= strAdd

                    My.Computer.FileSystem.WriteAllText(strDataDirectory & "Ardop Peer Stations.dat", strPeerFile, False)
                End If
            End If

        Catch
            Exceptions("[ArdopSession.AddStationToP2PFile] " & Err.Description, True)
        End Try
    End Sub


    ''' <summary>
    ''' Writes to the session text box, turning CR into CRLF, and to the events log with a prefix
    ''' naming the session type. Calls from other threads are re-posted to the text box's thread;
    ''' nothing is logged once the form is closing.
    ''' </summary>
    Private Sub Log(strEntry As String)
        If strEntry Is Nothing Or blnFormClosing Then Exit Sub

        If txtArdopSession.InvokeRequired Then
            Try
                txtArdopSession.BeginInvoke(New MethodInvoker(Sub() Call Log(strEntry)))
            Catch
            End Try
        Else
            Try
                Call AppendBoundedP2PSessionText(txtArdopSession, strEntry.Replace(vbCr, vbCrLf), objB2Protocol IsNot Nothing AndAlso objB2Protocol.B2PeerToPeer)
                If blnPeerToPeer Then
                    Call EventsLog("*** Ardop P2P " & strEntry, True)
                ElseIf blnRadioOnlySession Then
                    Call EventsLog("*** Ardop Radio-only " & strEntry, True)
                ElseIf blnPostOfficeSession Then
                    Call EventsLog("*** Ardop Post Office " & strEntry, True)
                Else
                    Call EventsLog("*** Ardop SELSALOR " & strEntry, True)
                End If
            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' ABORT is sent before auto-connect is stopped, and blnInbound is set so a following
    ''' connection is treated as inbound until Start is clicked again.
    ''' </summary>
    Private Sub mnuAbort_Click(sender As Object, e As EventArgs) Handles mnuAbort.Click
        If blnFormClosing Then Exit Sub

        mnuAbort.Enabled = False
        TNCCommandToSend("ABORT")
        blnInbound = True
        StopAutoConnect()
    End Sub

    Private Sub mnuCenterFrequency_Click(sender As Object, e As EventArgs) Handles mnuCenterFrequency.Click
        If blnFormClosing Then Exit Sub

        txtCenterFrequency.Focus()
    End Sub

    'Handles a change channel request
    Private Sub mnuChannelSelection_Click(sender As Object, e As EventArgs) Handles mnuChannelSelection.Click
        If blnFormClosing Then Exit Sub

        ' CMS sessions get an HF channel chooser whose result SetChannel applies; P2P sessions get
        ' their own chooser, whose choice is not read back here. Either way, favorites' path
        ' qualities are recomputed when the global flag asks for it.
        If blnPeerToPeer = False Then
            Dim objSelector As New HFChannelSelector()

            'Display the channel selection box and lets us change the channel
            Dim stcChannel As Globals.HFChannel = objSelector.ShowSelector(40, 43, objRadio)

            SetChannel(stcChannel)
        Else        'This is a peer-to-peer channel
            Dim objSelector As New P2PChannelSelector()
            objSelector.ShowDialog()                'Select the channel for ARDOP p2p
            objSelector.Dispose()
        End If

        If Globals.blnRecomputeFavoritePaths Then RecomputeFavoritesPaths()
    End Sub
    ''' <summary>
    ''' Applies a chosen channel: Mode holds the bandwidth in Hz as text and is sent to the TNC
    ''' first. Only frequencies above 1.8 MHz replace the callsign, center, dial, bearing and
    ''' quality fields; then the radio and B2Protocol are tuned to whatever center frequency is
    ''' shown. A missing or empty Mode leaves everything unchanged.
    ''' </summary>
    Private Sub SetChannel(stcChannel As Globals.HFChannel)
        If blnFormClosing Then Exit Sub

        'Set the channel here
        Try
            If (stcChannel Is Nothing) OrElse (stcChannel.Mode Is Nothing) OrElse (stcChannel.Mode = "") Then Exit Sub  'No channel selected or conditions reversed since exiting channel selector

            ' Convert.ToInt32 throws on a non-numeric mode; the catch below logs it and the
            ' channel is not applied.
            intChannelBandwidth = Convert.ToInt32(stcChannel.Mode)
            SendArdopBandwidthCommand(intChannelBandwidth)
            UpdateBandwidthControls()

            If stcChannel.Frequency > 1800000 Then      'change to a valid HF channel
                txtRemoteCallsign.Text = stcChannel.Callsign
                ' Frequency is in Hz: 7,101,500 becomes a center of 7101.500 kHz and a dial of
                ' 7100.000 kHz.
                txtCenterFrequency.Text = Format(ConvertIntToDouble(stcChannel.Frequency) / 1000, "0.000")
                txtDialFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "ARDOP frequency 2") - 1.5, "0.000")
                ' The bearing is padded to three digits, e.g. 45 becomes 045.
                txtBearing.Text = Format(stcChannel.Bearing, "000")
                SetPathQuality(stcChannel.PathQuality)
            End If

            If KHzToHz(txtCenterFrequency.Text) > 0 And Not objRadio Is Nothing Then
                objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True, 0)
                objRadio.USBMod = True
                If Not IsNothing(objB2Protocol) Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)     'Set the FQ for the B2Protocol object
            End If
        Catch                   'Unable to set the channel
            If blnFormClosing Then Exit Sub
            Call Exceptions("ArdopSession.SetChannel exception: " & Err.Description, True)
        End Try
    End Sub

    Private Sub mnuDial_Click(sender As Object, e As EventArgs) Handles mnuDial.Click
        If blnFormClosing Then Exit Sub

        txtCenterFrequency.Focus()
    End Sub

    Private Sub mnuDSPSpeedTest_Click(sender As Object, e As EventArgs) Handles mnuDSPSpeedTest.Click
        If blnFormClosing Then Exit Sub

        ' The DSP speed test goes through objSession and runs only while Start is enabled, meaning
        ' no connection is in progress; the result comes back as a SPEEDTEST reply.
        If mnuStart.Enabled Then
            'Only check speed when listening and available.
            If objSession IsNot Nothing Then
                objSession.TNCCommandToSend("Speedtest")
            End If
        Else
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Exclamation)
        End If
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        ArdopLog("Exit clicked", True)
        Close()
    End Sub

    Private Sub mnuRadioSetup_Click(sender As Object, e As EventArgs) Handles mnuRadioSetup.Click
        If blnFormClosing Then Exit Sub

        Try
            If objRadio Is Nothing Then objRadio = New Radio("", 1500)

            ' Edit returning True means settings the session depends on changed, and the session
            ' is restarted; otherwise the radio is retuned to the current center frequency with
            ' the same 1.8 to 450 MHz checks as at startup.
            If objRadio.Edit("") Then
                'Session boxes changed.  Need to shut down connection
                ArdopLog("Radio setup exited.  Restart session.", True)
                RestartSession(True)
            Else
                Dim strCenterFreq As String = txtCenterFrequency.Text
                If KHzToHz(strCenterFreq) < 1800000 Then
                    txtDialFrequency.Clear()
                ElseIf KHzToHz(strCenterFreq) >= 1800000 And KHzToHz(strCenterFreq) < 450000000 Then      'looks like a valid entry
                    txtDialFrequency.Text = Format((KHzToHz(strCenterFreq) / 1000 - 1.5), "0.000")        'convert center frequency to dial frequency
                    If Not objRadio Is Nothing Then
                        objRadio.SetFrequency(KHzToHz(strCenterFreq), "", True, 0)
                        objRadio.USBMod = True
                    End If
                    If objB2Protocol IsNot Nothing Then
                        objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                    End If
                End If
            End If

        Catch
            Call Exceptions("ArdopSession.mnuRadioSetup_Click exception: " & Err.Description, True)
        End Try
    End Sub

    'Starts the new session
    Private Sub mnuStart_Click(sender As Object, e As EventArgs) Handles mnuStart.Click
        ' Places an outgoing call: validates callsign and frequency, warns US amateurs about band
        ' limits for the effective bandwidth, asks about a busy channel unless auto-connect is
        ' running, clears queues and reassembly state, retunes, resets B2Protocol for the new
        ' server, counts the attempt and sends ARQCALL. AutoConnectTimer calls this directly once
        ' a channel has stayed free.
        If blnFormClosing Then Exit Sub

        objINIFile.WriteString("Ardop TNC", "Last Session", FormatNetTime())
        ' Starting a call ends any best-channel scan in progress.
        enmChannelSkipState = ChannelSkipState.Idle     'Disable best channel skipping
        lblChannelScan.Text = ""

        If objSELSALORInterop.IsValidCallsign(txtRemoteCallsign.Text) = False Then
            MsgBox("A valid amateur callsign is required.", MsgBoxStyle.Information)
            txtRemoteCallsign.Focus()
            Exit Sub
        End If

        ' The check reads the dial box, which is cleared for center frequencies below 1.8 MHz, so
        ' such a frequency is refused here.
        If IsNumeric(txtDialFrequency.Text) = False Then
            MsgBox("Invalid frequency.  Enter center frequency in KHz", MsgBoxStyle.Information, "Invalid frequency")
            Exit Sub
        End If

        If IsUSham(strMyCallsign) Then
            ' The legal-frequency check receives the center frequency from txtCenterFrequency
            ' together with the capped bandwidth.
            Dim dblDialFreq = ConvertStringToDouble(txtCenterFrequency.Text.Trim, "ARDOP frequency 3")
            Dim effectiveBandwidth As Integer = GetEffectiveArdopBandwidth(intChannelBandwidth)
            Dim strWarningMessage = CheckLegalUSFrequency(dblDialFreq, effectiveBandwidth, blnPeerToPeer)
            If strWarningMessage <> "" Then
                If MessageBox.Show(strWarningMessage, "Invalid frequency", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                    Log("*** Connection cancelled" & vbCr)
                    Exit Sub
                End If
            End If
        End If


        ' The busy confirmation is only asked for manual calls; during auto-connect the channel
        ' was already checked free.
        If (lblBusy.Text.IndexOf("Busy") > -1) And (objAutoConnect Is Nothing) Then
            Dim objBusy As New BusyChannel
            If objBusy.ShowDialog(Me) = DialogResult.Cancel Then
                Log("*** Connection cancelled." & vbCrLf)
                Exit Sub
            End If
        End If

        EnableStart(False)           'Disable File|Start until the connection is either established or fails

        ' Data and status from before the call are discarded so the new link starts clean.
        queTNCData.Clear()
        queTNCStatus.Clear()
        queBufferStatus.Clear()

        intInputDataLen = 0
        intInputPacketSize = 0

        If Not IsNothing(objRadio) Then
            If Not txtCenterFrequency.Text = "" Then
                ' Center kHz times 1000 gives Hz, e.g. 7101.5 becomes 7,101,500.
                objRadio.SetFrequency(CInt(ConvertStringToDouble(txtCenterFrequency.Text, "ARDOP frequency 4") * 1000.0), "", True, 0)
                objRadio.USBMod = True
            End If
        End If

        'Set the protocol state for connect
        objB2Protocol.ResetSession()

        objB2Protocol.SetFrequency(txtCenterFrequency.Text)
        objB2Protocol.SetAutoConnectSession(Not objAutoConnect Is Nothing)

        'Count the connection attempt used in usage statistics
        objUsageStats.CountConnection()

        'Mark the session as originated from this node
        If blnPeerToPeer Then
            ' The download server name is prefixed Peer-to-peer: or SOLRITRA: by session kind, and
            ' usage statistics count the attempt by kind.
            objB2Protocol.SetCurrentDownloadServer("Peer-to-peer:" & txtRemoteCallsign.Text.Trim)
            objUsageStats.CountConnectionP2P()
        Else
            objB2Protocol.SetCurrentDownloadServer("SOLRITRA:" & txtRemoteCallsign.Text.Trim)
            If blnRadioOnlySession Or blnPostOfficeSession Then
                objUsageStats.CountConnectionRadio()
            Else
                objUsageStats.CountConnectionCMS()
            End If
        End If

        Call Log("*** Calling " & txtRemoteCallsign.Text.Trim & vbCr)
        blnConnecting = True

        ' Clearing blnInbound before ARQCALL makes OnNewConnection treat the link as outgoing.
        blnInbound = False                      'Make the TNC call
        dttDisconnect = Date.MaxValue
        If objAutoConnect IsNot Nothing Then
            objAutoConnect.blnConnected = False
        End If

        ' ARQCALL takes the remote callsign and the number of tries, e.g. ARQCALL CALL 10.
        TNCCommandToSend("ARQCALL " & txtRemoteCallsign.Text.Trim & " " & intArdopNumCallTries.ToString)
        AddStationToP2PFile()                                   'Add this ardop peer station to the list
    End Sub

    'Stops the current session in progress without shutting down the TNC that is the connection.
    Private Sub mnuStop_Click(sender As Object, e As EventArgs) Handles mnuStop.Click
        If blnFormClosing Then Exit Sub

        ' Stop either cancels a channel scan, returning Start, or ends a call or link with BREAK,
        ' a one second pause, then DISCONNECT. Auto-connect is stopped first in both cases.
        mnuStop.Enabled = False         'Disable the Stop button
        StopAutoConnect()               'Stop auto connection
        If enmChannelSkipState <> ChannelSkipState.Idle Then
            enmChannelSkipState = ChannelSkipState.Idle
            EnableStart(True)
            lblChannelScan.Text = ""
        Else
            TNCCommandToSend("BREAK")       'Stop connect retries
            Thread.Sleep(1000)              '1 second delay between break and disconnect commands
            TNCCommandToSend("DISCONNECT")  'Disconnect from the SOLRITRA
        End If
    End Sub

    Private Sub mnuTNCSetup_Click(sender As Object, e As EventArgs) Handles mnuTNCSetup.Click
        If blnFormClosing Then Exit Sub

        Dim Frm As New ArdopSetup

        ' When the setup dialog returns OK the session is restarted with RestartSession(True).
        If Frm.ShowDialog() = DialogResult.OK Then
            'Process changes to begin working with really new configuration values
            ArdopLog("TNC setup closed.  Restart session.", True)
            RestartSession(True)
        End If

    End Sub

    Private Sub mnuTransmitLevelTest_Click(sender As Object, e As EventArgs) Handles mnuTransmitLevelTest.Click
        If blnFormClosing Then Exit Sub

        ' The two-tone test sends the current drive level first, and runs only when a radio object
        ' exists and no connection is in progress.
        If mnuStart.Enabled Then
            'Only tune when the Start/Call button is enabled
            If Not (objSession Is Nothing) AndAlso Not objRadio Is Nothing Then
                objSession.TNCCommandToSend("DRIVELEVEL " & intArdopDriveLevel.ToString)
                objSession.TNCCommandToSend("TwoToneTest")
            End If
        Else
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' B2Protocol asks for an abort; ABORT is sent immediately without touching auto-connect or the
    ''' inbound flag.
    ''' </summary>
    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
        'Abort the connection
        TNCCommandToSend("ABORT")

    End Sub

    'Data to be sent from the B2Protocol to ARDOP.
    Private Sub OnB2DataToSend(bytData() As Byte) Handles objB2Protocol.B2DataToSend
        ' Frames one block for the data port: a two-byte big-endian length, then the bytes; e.g.
        ' 300 bytes gives the header 0x01 0x2C. The header carries bits 0 to 15 of the length, so
        ' it can describe up to 65,535 bytes. Nothing is sent while the form is closing or the
        ' socket is not connected.
        Dim i2Bytes() As Byte
        Dim intDataLen As Integer

        If blnFormClosing OrElse IsNothing(objIPPortData) OrElse Not (objIPPortData.Connected) Then Exit Sub

        intDataLen = bytData.Count
        intPendingOutputBytes = intDataLen
        'Need to create a length header for data being sent to the Virtual TNC
        ReDim i2Bytes(intDataLen + 1)          '2 byte length puts at end of
        i2Bytes(0) = CType((intDataLen And &HFF00) >> 8, Byte)           'Strip off the high lower byte
        i2Bytes(1) = CType(intDataLen And &HFF, Byte)

        Buffer.BlockCopy(bytData, 0, i2Bytes, 2, intDataLen)        'Quicker way to copy the data portion

        Try
            objIPPortData.DataToSendB = i2Bytes
        Catch
            Call Exceptions("ArdopSession.OnB2DataToSend exception: " & Err.Description, True)
        End Try
        ' The queued total feeds the BUFFER arithmetic in OnTNCCommandResponse.
        intBytesQueued += intDataLen

        ' GetString decodes the whole block for the echo; the echo is off during binary transfers.
        If blnSuppressEcho = False Then Log("   " & GetString(bytData, 0, -1))
    End Sub

    ''' <summary>
    ''' Reassembles packets from the data port under objInputPacketLock. A packet is two length
    ''' bytes, then that many bytes starting with a three-letter tag; ARQ payloads go to queTNCData.
    ''' A first chunk must hold at least 5 bytes and may not extend past its packet; a later chunk
    ''' may not exceed the missing bytes. Any length violation sends DISCONNECT and drops the
    ''' packet.
    ''' </summary>
    Private Sub OnDataIn(s As Object, e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPortData.OnDataIn
        If blnFormClosing Then Exit Sub
        If blnConnected = False Then ArdopLog("Data received while not connected.", True)

        Dim intLen As Integer = e.TextB.Length
        SyncLock objInputPacketLock
            If intInputDataLen = 0 Then
                ' Get the next input packet
                Dim strData As String = e.Text
                If intLen < 5 Then
                    ArdopLog("Received packet length is too short: " & intLen.ToString, True)
                    Exit Sub
                End If

                ' Big-endian length: bytes 0x00 0x08 mean 8 bytes follow, e.g. ARQ plus five data
                ' bytes. A 6-byte first chunk stores 4 of them and waits for 4 more.
                intInputPacketSize = (CType(e.TextB(0), Integer) << 8) + CType(e.TextB(1), Integer)
                ' Lengths under 3 cannot hold a tag, and a first chunk holding more than one
                ' packet's bytes is refused rather than split.
                If intInputPacketSize < 3 OrElse intLen - 2 > intInputPacketSize Then
                    ArdopLog("Rejected invalid ARDOP input packet length.", True)
                    TNCCommandToSend("DISCONNECT")
                    intInputDataLen = 0
                    intInputPacketSize = 0
                    Exit Sub
                End If

                ReDim bytInputData(intInputPacketSize - 1)
                intInputDataLen = intLen - 2
                Buffer.BlockCopy(e.TextB, 2, bytInputData, 0, intInputDataLen)
            Else
                ' We previously had a partial record, so save some more data
                If intLen > intInputPacketSize - intInputDataLen Then
                    ArdopLog("Rejected ARDOP input beyond its declared packet length.", True)
                    TNCCommandToSend("DISCONNECT")
                    intInputDataLen = 0
                    intInputPacketSize = 0
                    Exit Sub
                End If
                ' The check above keeps this copy inside bytInputData.
                Buffer.BlockCopy(e.TextB, 0, bytInputData, intInputDataLen, intLen)
                intInputDataLen += intLen
            End If

            ' See if we have the entire input packet
            If intInputDataLen = intInputPacketSize Then
                ' We have a complete input record.
                Dim bytRecordType(2) As Byte
                Dim strRecordtype As String

                ' The first three bytes are the record type; for ARQ the rest, packet size minus 3
                ' bytes, is the payload. With the 8-byte example, 5 payload bytes are copied and
                ' counted.
                Buffer.BlockCopy(bytInputData, 0, bytRecordType, 0, 3)          'get the record type
                strRecordtype = ByteArrayToString(bytRecordType)

                If strRecordtype = "ARQ" Then
                    Dim bytCopy(intInputPacketSize - 4) As Byte         'Save some steps in the data processing
                    Buffer.BlockCopy(bytInputData, 3, bytCopy, 0, intInputPacketSize - 3)
                    OnTNCBytesReceived(intInputPacketSize - 3)

                    ' The bounded enqueue limits how much unprocessed input can pile up; when it
                    ' refuses, the link is disconnected and the packet dropped.
                    If Not TryEnqueueBoundedP2PInput(queTNCData, bytCopy) Then
                        Log("*** TNC input queue limit exceeded.  Disconnecting." & vbCr)
                        TNCCommandToSend("DISCONNECT")
                        intInputDataLen = 0
                        intInputPacketSize = 0
                        Exit Sub
                    End If
                ElseIf strRecordtype = "IDF" Then
                    'Input data packet size response for "Properties: DataToSendL property"
                Else
                    ArdopLog("Unexpected data tag: " & strRecordtype, True)
                End If
                ' The counters are cleared after any complete packet so the next chunk starts a
                ' new one.
                intInputDataLen = 0
                intInputPacketSize = 0
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Text from B2Protocol is fed straight back into it as received bytes, without going through
    ''' the TNC.
    ''' </summary>
    Private Sub B2TextInput(strText As String) Handles objB2Protocol.B2TextInput
        objB2Protocol.B2DataReceived(GetBytes(strText))
    End Sub

    'Message from the b2 object to disconnect from the remote station.
    'NOTE: Usually there is a delay on this event so the computer can transfer text back to the node that originated the disconnect
    Private Sub OnB2Disconnect(Optional Delay As Integer = 5, Optional Break As Boolean = False, Optional blnHardDisconnect As Boolean = False) Handles objB2Protocol.B2Disconnect
        ' Schedules rather than sends the disconnect: BREAK goes out at once if asked, the delay
        ' is raised to at least 2 seconds, and tmrPoll_Tick sends DISCONNECT when the TNC output
        ' is empty or the deadline passes. E.g. a delay of 0 becomes a 2 second deadline.
        If blnFormClosing Then Exit Sub

        ArdopLog("Schedule disconnect in " & Delay.ToString & " seconds.", True)
        If Break Then TNCCommandToSend("BREAK")                                 'Break the connection
        If Delay < 2 Then Delay = 2                                           'Hold the disconnect for at least 2 seconds
        dttDisconnect = Now.AddSeconds(Delay)                                  'Set the lastest time that we could disconnect
        pbTransfer.Value = 0                                                    'Reset the progress bar for possible further transfers
        blnRefreshRequest = True
    End Sub

    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
        'A normal end to the session.  Perhaps move this to dispose to ensure a normal exit.
    End Sub

    Private Sub OnB2Log(strText As String) Handles objB2Protocol.B2Log
        Log(strText)
    End Sub

    'Set a flag to turn off echo of binary data.
    Private Sub OnB2SendingBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        ' Shares the B2TransferBinary event with OnB2TransferBinary; both handlers run for each
        ' notice.
        blnSuppressEcho = blnValue
    End Sub

    Private Sub OnLinkFault(strFault As String)
        Log("*** " & strFault & vbCr)
        Exceptions("[ArdopSession.OnLinkFault] LINK FAULT REPORT: " & strFault, True)
    End Sub

    ''' <summary>
    ''' Handles the D status from CONNECTED on the UI thread: resets counters, clears the session
    ''' text, logs the connection with the dial frequency and, for outgoing calls, bearing and
    ''' range. A remote callsign that fails validation is disconnected before B2Protocol hears of
    ''' the link. B2Protocol is told the link is peer-to-peer if it was inbound or the session is
    ''' P2P.
    ''' </summary>
    Private Sub OnNewConnection()
        If blnFormClosing Then Exit Sub

        InitProgressBar()
        blnConnecting = False
        blnConnected = True
        dttP2PActivity = Now
        blnSuppressEcho = False
        blnRequestDisconnect = False
        intPeakBPM = 0


        lblProgress.Text = "In: 0/0  Out: 0/0  BPM: 0/0"
        intTotalSessionBytes = 0
        dttStartSession = Now
        dttEndSession = dttStartSession

        EnableStart(False)
        intMsgTransmitBytes = 0
        intMsgReceiveBytes = 0
        intBytesQueued = 0
        dttDisconnect = Date.MaxValue

        EventsLog(vbCr, True)
        ' The events log gets a blank line, then the window text is cleared so each link starts on
        ' an empty window.
        txtArdopSession.Clear()

        If blnInbound Or blnPeerToPeer Then
            Log("*** Connected to Peer: " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
        Else
            If blnRadioOnlySession Then
                Log("*** Radio-Only ARDOP Connection to " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
            ElseIf blnPostOfficeSession Then
                Log("*** SOLRITRA Post Office ARDOP Connection to " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
            Else
                Log("*** Connected to Tortatra SOLRITRA: " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
            End If
            Dim strBearing As String = LookupChannelBearing(strRemoteCallsign)           'Show the heading and distance to the SOLRITRA station
            Dim intRange As Integer = LookupChannelRange(strRemoteCallsign)
            ' Bearing and range are shown only when both are known; the range is re-read in miles
            ' when the user prefers miles.
            If strBearing <> "" And intRange > 0 Then
                If blnDistanceMiles Then
                    intRange = LookupChannelRangeMiles(strRemoteCallsign)
                    Log("*** Station Bearing: " & strBearing & ",  Range: " & intRange.ToString & " miles" & vbCr)
                Else
                    Log("*** Station Bearing: " & strBearing & ",  Range: " & intRange.ToString & " km" & vbCr)
                End If
            End If
        End If

        If objSELSALORInterop.IsValidCallsign(strRemoteCallsign) = False Then
            Log("*** Invalid callsign received from remote station. (" & strRemoteCallsign & ").  Disconnecting.")
            TNCCommandToSend("Disconnect")
            Exit Sub
        End If

        'Send's the B2F protocol a connection message.  
        If blnInbound Then
            If mnuStart.Enabled Then
                EnableStart(False)
            End If

            objB2Protocol.B2PeerToPeer = True
        Else
            blnInbound = False

        End If

        If objAutoConnect IsNot Nothing Then
            objAutoConnect.blnConnected = True
        End If
        ' This assignment overrides the one in the inbound branch, so the final role is inbound or
        ' P2P.
        objB2Protocol.B2PeerToPeer = blnInbound Or blnPeerToPeer
        objB2Protocol.B2OnConnected(strRemoteCallsign, blnInbound)

    End Sub


    'Log a messages from nearby stations for ARDOP 1 2000.1500 and ARDOP 2 500-2500
    Public Sub OnArdopCallsignHeard(strResponse As String)
        ' Rewrites ArdopCallsigns Heard.log with the newest report first. The MONCALL word is
        ' replaced by a timestamp; older lines stay only if field 2, the station, differs from the
        ' new report's and the date in fields 0 and 1 is within the last 48 hours. Field 3 of the
        ' report is passed with the station to AddGridSquare.
        strResponse = strResponse.Replace("MONCALL", Timestamp())

        Dim strCallFile As String
        If My.Computer.FileSystem.FileExists(strLogsDirectory & "ArdopCallsigns Heard.log") Then
            strCallFile = My.Computer.FileSystem.ReadAllText(strLogsDirectory & "ArdopCallsigns Heard.log")
        Else
            strCallFile = ""
        End If

        Dim arrParams() As String = strResponse.Split(" "c)  'Get individual settings
        AddGridSquare(arrParams(2), arrParams(3))       'Note the grid square in the database

        Dim strNewCallFile As New System.Text.StringBuilder
        Using reader As New System.IO.StringReader(strCallFile)
            strNewCallFile.Append(strResponse & vbCrLf)

            While True
                Dim strLine As String = reader.ReadLine()
                If strLine Is Nothing Then Exit While
                ' Reading stops at the first blank line, so anything after one is dropped on
                ' rewrite.
                If strLine = "" Then Exit While

                Dim arrLine() As String = strLine.Split(" "c)
                If arrLine.Count < 3 Then Continue While

                If arrLine(2) <> arrParams(2) Then              'Don't keep multiple entries for the same callsign
                    'Callsign is different 
                    Try
                        ' Lines whose date fails to parse throw inside the Try and are dropped.
                        If CDate(arrLine(0) & " " & arrLine(1)) > DateTime.UtcNow.AddHours(-48) Then         'Only keep 2 days of callsigns
                            strNewCallFile.Append(strLine & vbCrLf)
                        End If
                    Catch
                    End Try

                End If
            End While
        End Using


        Try
            My.Computer.FileSystem.WriteAllText(strLogsDirectory & "ArdopCallsigns Heard.log", strNewCallFile.ToString, False)
        Catch
            Exceptions("[OnArdopCallsignHeard] " & Err.Description, True)
        End Try

        Thread.Sleep(100)       'pause to let the file write out.  Avoids some possible infinite file recursion
    End Sub


    ''' <summary>
    ''' Builds a fresh Ipport for the command channel with CR as end of line. Setting Connected to
    ''' False and then True makes the connection, and blnCmd is cleared between them so a leftover
    ''' ack cannot count. Returns the socket's Connected state after a 100 ms pause, or False on an
    ''' exception.
    ''' </summary>
    Private Function OpenCommandPort() As Boolean
        Dim dttStartTimeout As Date = Now

        If objIPPortCommands IsNot Nothing Then
            Try
                objIPPortCommands.Disconnect()
            Catch
            End Try
            Try
                objIPPortCommands.Dispose()
            Catch
            End Try
        End If

        objIPPortCommands = New nsoftware.IPWorks.Ipport

        Try
            With objIPPortCommands
                .Linger = True
                .KeepAlive = True
                .AcceptData = True
                .EOL = vbCr
                .RemoteHost = strArdopTNCAddress
                .RemotePort = intArdopCommandPort
                .Connected = False
                Thread.Sleep(10)
                blnCmd = False
                .Connected = True
                Thread.Sleep(100)
            End With
        Catch
            ArdopLog("Exception opening command port: " & Err.Description, True)
            Return False
        End Try
        Return objIPPortCommands.Connected
    End Function

    ''' <summary>
    ''' Connects a fresh Ipport to the data port, one above the command port. An exception is logged
    ''' and gives False; otherwise Connected is returned.
    ''' </summary>
    Private Function OpenDataPort() As Boolean
        objIPPortData = New nsoftware.IPWorks.Ipport                                    'Create a new connection

        Try
            With objIPPortData
                .Linger = True
                .KeepAlive = True
                .AcceptData = True
                .Connect(strArdopTNCAddress, intArdopDataport)
            End With
        Catch
            Exceptions("[ArdopSession.OpenDataPort] " & Err.Description, True)
            Exceptions("[ArdopSession.OpenDataPort] Unable to open TCP/IP port - " & strArdopTNCAddress & ": " & intArdopDataport.ToString & " - restarting session", True)
            ArdopLog("Exception opening data port: " & Err.Description, True)
            ArdopLog("Exception opening data port: " & Err.Description, True)
            Return False
        End Try
        Return objIPPortData.Connected
    End Function

    'Report a new connection status
    Private Sub OnNewLinkStatus(strStatus As String)
        ' Turns a state name queued with prefix C into status text. DISC or Disconnected also does
        ' the end-of-link work: Start returns unless the TNC is still initializing or auto-connect
        ' is running, statistics are logged when a link existed, a failed call is logged
        ' otherwise, and auto-connect chooses its next step before the flags go back to listening.
        Dim strNewStatus As String = ""
        Select Case strStatus
            Case "ConnectPending"
                strNewStatus = "Connection pending - Connection frame not yet accepted" & Chr(34)
            Case "OFFLINE"
                strNewStatus = "Off line"
            Case "Disconnected", "DISC"
                If intInputDataLen > 0 Then
                    ArdopLog("Disconnected.  Input data buffer = " & intInputDataLen.ToString, True)
                End If

                Try
                    If Not (blnInitializingTNC) Then
                        If objAutoConnect Is Nothing Then EnableStart(True)
                    End If
                Catch
                    Log("*** Exception enabling menu bar items" & vbCr)
                End Try
                If Not blnPeerToPeer Then       'Report the disconnect status
                    strNewStatus = "Disconnected"
                Else
                    strNewStatus = "Disconnected/Listening"
                End If

                ' Session minutes come from the stamped end time; if none was stamped since the
                ' start, the time up to now is used. E.g. 12,000 bytes over 4 minutes logs an
                ' average of 3,000 bytes/min.
                Dim dblMinutes As Double = (dttEndSession.Subtract(dttStartSession)).TotalMinutes
                If dblMinutes = 0 Then dblMinutes = (Now.Subtract(dttStartSession)).TotalMinutes
                If blnConnected Then        'reconnect to Tortatra
                    If blnPeerToPeer Then       'P2P mode
                        Log("*** Disconnected from Peer: " & strRemoteCallsign & " @ " & TimestampEx() & vbCr)
                    Else
                        Log("*** Disconnected from Tortatra SOLRITRA: " & strRemoteCallsign & " @ " & TimestampEx() & vbCr)
                    End If

                    ' The peak is the larger of the stored peak and this session's average.
                    intPeakBPM = CInt(Math.Max(intPeakBPM, (intTotalSessionBytes / dblMinutes)))      'Calculate peak throughput for connection
                    Log("*** Session: " & ConvertDoubleToString(dblMinutes, "##0.0") & " min;  Avg Throughput: " & CInt(intTotalSessionBytes / dblMinutes).ToString & " Bytes/min;   1 Min Peak Throughput: " & intPeakBPM.ToString & " Bytes/min" & vbCr)
                    If Not (objB2Protocol Is Nothing) Then objB2Protocol.B2OnDisconnected()     'Force a disconnect
                    ' Only inbound links are reported as P2P sessions.
                    If blnInbound Then ReportArdopP2PSession()                                  'Report P2P session statistics

                ElseIf blnConnecting Then
                    Log("*** Failure connecting to " & txtRemoteCallsign.Text.Trim & vbCr)
                    blnConnecting = False
                End If
                ' Runs before blnConnected is cleared; the auto-connect outcome is read from
                ' objAutoConnect.blnConnected and from B2Protocol.
                DisconnectAutoConnection()
                blnConnected = False                                    'Not connected to SOLRITRA
                blnInbound = True                       'Reset for possible inbound connections
                pbTransfer.Value = 0            'Reset the progress bar after the transfer
            Case "Connecting"
                strNewStatus = "Connecting - Sending repeated connect requests"
            Case "ISS"
                strNewStatus = "Connected - In sending state"
            Case "ISSModeShift"
                strNewStatus = "Connected - Shifting to receive state"
            Case "IRS"
                strNewStatus = "Connected - In receiving state"
            Case "IRSModeShift"
                strNewStatus = "Connected - Shifting to transmit state"
            Case "IRStoISS"
                strNewStatus = "Connected - In state transition"
            Case "IDLE"
                strNewStatus = "Idle"
            Case "Disconnecting"            'Remote station has disconnected us
                strNewStatus = "Disconnecting from the remote station"
                ' Stamping the end here keeps the disconnect wait out of the throughput figures.
                dttEndSession = Now             'The session is over
            Case Else
                strNewStatus = strStatus
        End Select

        lblStatus.Text = strNewStatus
    End Sub


    ''' <summary>
    ''' Reports the finished peer link to the P2P message log with bandwidth text such as ARDOP 500,
    ''' the frequency and the B2Protocol counters; errors are logged.
    ''' </summary>
    Private Sub ReportArdopP2PSession()
        If objB2Protocol Is Nothing Then Exit Sub

        Try
            Dim strBandwidth As String = "ARDOP " & intChannelBandwidth.ToString
            ' Multiplying the kHz text by 1000 gives Hz, e.g. 7101.500 becomes 7,101,500.
            Dim intMHz As Integer = CInt(ConvertStringToDouble(txtCenterFrequency.Text.Trim, "") * 1000)

            objLogP2PMessages.ReportP2PSession(strRemoteCallsign, objB2Protocol.RemoteSID, strBandwidth, intMHz, objB2Protocol.LastCommand(),
                                          objB2Protocol.TotalMessagesReceived(), objB2Protocol.TotalMessagesSent(),
                                          objB2Protocol.B2BytesSent, objB2Protocol.B2BytesReceived,
                                          objB2Protocol.SessionTime(), objB2Protocol.RemoteGridSquare, "")
        Catch
            Exceptions("Exception in ReportArdopP2PSession: " & Err.Description, True)
        End Try

    End Sub

    Private Sub Ardop_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated

    End Sub

    ''' <summary>
    ''' Final shutdown, guarded by a static flag so it runs once: saves the window and channel
    ''' settings for the session type, sends CLOSE while the command socket is up, waits two
    ''' seconds, disconnects and disposes both sockets, saves channel statistics, kills the TNC by
    ''' its stored id and waits for it to exit, clears the stored id, closes the radio and returns
    ''' the main window to no session.
    ''' </summary>
    Private Sub Ardop_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        blnFormClosing = True

        ' B2Protocol is closed on every call, before the guard.
        If objB2Protocol IsNot Nothing Then objB2Protocol.Close()

        ArdopLog("ARDOP session form closing", True)

        Static blnDoneClose As Boolean
        If Not blnDoneClose Then   'Don't let this happen twice as it messes up COM port operations and causes an Unhandled exception error
            blnDoneClose = True

            ' Only a normal-state window records its size, so a maximized or minimized layout is
            ' not remembered.
            If Me.WindowState = FormWindowState.Normal Then
                'If maximized or minimized, don't save window size
                SaveSessionWindow(Me, "Ardop")
            End If

            If blnPeerToPeer = False Then       'Tortatra station
                'Save the Tortatra session frequency and callsign
                objINIFile.WriteString(CallsignAndQualifier, "Ardop SELSALOR Remote Callsign", txtRemoteCallsign.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier, "Ardop SELSALOR Center Frequency", txtCenterFrequency.Text.Trim)
                objINIFile.WriteInteger(CallsignAndQualifier, "Ardop SELSALOR Channel Bandwidth", intChannelBandwidth)
                objINIFile.WriteString(CallsignAndQualifier, "Ardop SELSALOR Bearing", txtBearing.Text.Trim)
            Else                                'Peer-to-peer station
                'Save the P2P session frequency and callsign
                objINIFile.WriteString(CallsignAndQualifier, "Ardop P2P Remote Callsign", txtRemoteCallsign.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier, "Ardop P2P Center Frequency", txtCenterFrequency.Text.Trim)
                objINIFile.WriteInteger(CallsignAndQualifier, "Ardop P2P Channel Bandwidth", intChannelBandwidth)
                objINIFile.WriteString(CallsignAndQualifier, "Ardop P2P Bearing", txtBearing.Text.Trim)
            End If

            ' The station is added to the peer list before CLOSE, and only while the command
            ' socket is still connected.
            If Not objIPPortCommands Is Nothing AndAlso objIPPortCommands.Connected Then
                'Always add the station to the peer-to-peer file for easy connection later.
                'Stations that fail to respond and connect are easily deleted later
                AddStationToP2PFile()

                ' CLOSE is one of the commands TNCCommandToSend does not wait for.
                TNCCommandToSend("CLOSE")
            End If
            Thread.Sleep(1000)

            ' Delay to let final disconnect process finish
            Thread.Sleep(1000)


            'Shut down the TNC

            If Not (objIPPortData Is Nothing) Then
                'Shut down the data socket
                Try
                    objIPPortData.Disconnect()

                    Try
                        objIPPortData.Dispose()
                    Catch
                    End Try
                Catch
                End Try
                objIPPortData = Nothing
            End If

            If Not (objIPPortCommands Is Nothing) Then
                'Shut down the command socket
                Try
                    objIPPortCommands.Disconnect()

                    Try
                        objIPPortCommands.Dispose()
                    Catch
                    End Try
                Catch
                End Try
                objIPPortCommands = Nothing
            End If

            If objBestChannel IsNot Nothing Then
                objBestChannel.SaveChannelStats()
            End If

            Dim blnFound As Boolean         'True if running process is found
            Try
                ' The stored id is looked up among the running processes first; the kill is only
                ' tried if it is present.
                Dim prs As Process() = Process.GetProcesses()            ' Here we're going to get a list of   all running processes on the computer
                For Each ps In prs
                    If ps.Id = intTNCProcessId Then
                        blnFound = True
                        Exit For
                    End If
                Next
                If blnFound Then        ''Ardop 1 locks its own file and the root LMC engine locks the frontcap file and probably can't be closed so we will also close it.
                    Try
                        Dim p = Process.GetProcessById(intTNCProcessId)

                        'Try killing it
                        p.Kill()
                        Dim intQuitCount As Integer = 0
                        ' After Kill the loop checks HasExited every 100 ms and clears the id once
                        ' the process has gone.
                        Do

                            'Wait until it exits
                            Thread.Sleep(100)
                            If p.HasExited Then
                                intTNCProcessId = -1                                                                 'this means we are good and safe
                                Exit Do
                            End If
                            intQuitCount += 1
                        Loop Until intQuitCount > 100000
                    Catch ex As Exception
                        Exceptions("[ArdopSession.FormClosed A] " & Err.Description, True)
                    End Try
                End If
            Catch ex As Exception
                Exceptions("[ArdopSession.FormClosed B] " & Err.Description, True)
            End Try

            'Mark the Ardop ID as inactive since we are shut down
            objINIFile.WriteInteger("Ardop TNC", "Process Id", -1)

            If Not objRadio Is Nothing Then
                objRadio.CloseRadio()           'Finished with radio control
            End If

            ' Clearing strCurrentSession marks that no session is active for the rest of the
            ' program.
            strCurrentSession = ""                                      'No session is active
            objMain.UpdateMainStatusBar("No active session.", Nothing, False)
            MainForeground()
        End If

        blnActive = False
    End Sub

    ''' <summary>
    ''' Timer handler on the UI thread that does the deferred work in order: the one-time
    ''' propagation check, enabling Start after startup, scheduled disconnects, the status queue,
    ''' the tuning display, auto-connect timing, best-channel scanning, passing received data to
    ''' B2Protocol, progress text and the P2P inactivity timeout.
    ''' </summary>
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick
        If Not blnActive Or blnFormClosing Then Exit Sub

        If intCheckedPropagation >= 0 Then      'Don't check more than once in app session
            intCheckedPropagation += 1
            ' The check runs on the tenth tick and never again in this window, and only asks the
            ' user in non-P2P sessions.
            If intCheckedPropagation >= 10 Then                     'Check for propagation updates in the background after 10 seconds of operation
                intCheckedPropagation = -1                          'Only check once during a program session

                Dim objPropagation As New UpdatePropagation         'See if a new propagation file is available

                If (Not blnPeerToPeer) AndAlso objPropagation.NeedPropagationUpdate Then       'Propagation update available?
                    Dim objNeedPropUpdateDialog As New DialogNeedPropUpdate
                    objNeedPropUpdateDialog.ShowDialog()
                End If
            End If
        End If

        ' dttEnableStart is set eight seconds after startup; once passed it is parked at
        ' Date.MaxValue so this block runs only once.
        If Now >= dttEnableStart Then
            'The timer expired to allow start
            dttEnableStart = Date.MaxValue
            blnInitializingTNC = False
            EnableStart(True)

            Log("*** Ready to start calling." & vbCr)
        End If

        If dttDisconnect <> Date.MaxValue Then
            'Disconnect time has been scheduled.
            If (intPendingOutputBytes = 0) Or (dttDisconnect < Now) Then
                dttDisconnect = Date.MaxValue
                TNCCommandToSend("DISCONNECT")
            End If
        End If


        ' Each status string's first letter picks the action and the rest is the payload, e.g.
        ' CDISC calls OnNewLinkStatus with DISC.
        While queTNCStatus.Count > 0                    'Handle printing status information
            Dim strStatus As String = queTNCStatus.Dequeue.ToString
            If strStatus.Length <> 0 Then
                Select Case strStatus.Chars(0)
                    Case "A"c        'Channel busy status
                        Try
                            If strStatus = "AChannel Busy" Then
                                lblBusy.ForeColor = Color.Red
                            Else
                                lblBusy.ForeColor = lblStatus.ForeColor
                            End If
                            lblBusy.Text = strStatus.Substring(1)
                        Catch
                        End Try
                    ' Bandwidth text replaces the busy label text, e.g. B500 shows 500.
                    Case "B"c
                        lblBusy.Text = strStatus.Substring(1)
                    Case "C"c        'New state
                        OnNewLinkStatus(strStatus.Substring(1))
                    Case "D"c
                        OnNewConnection()
                    Case "F"c
                        OnLinkFault(strStatus.Substring(1))
                End Select
            End If
        End While

        'Display Off Frequency 
        Static intPrevOffset As Integer

        ' The static keeps the last shown offset: -12 shows Tune: -12, 15 shows Tune: +15 and 0
        ' clears the label.
        If intPrevOffset <> intOffset Then      'Only update tuning when a change occurs
            intPrevOffset = intOffset
            If intOffset < 0 Then
                lblTune.Text = "Tune: " & intOffset.ToString
            ElseIf intOffset > 0 Then
                lblTune.Text = "Tune: +" & intOffset.ToString
            Else
                lblTune.Text = ""
            End If
        End If

        ' Auto-connect reads the busy state through objAutoConnect, then AutoConnectTimer advances
        ' its own skip states.
        If Not objAutoConnect Is Nothing Then
            objAutoConnect.blnChannelBusy = blnBusy
            AutoConnectTimer()
        End If

        ' Form-level scan: Waiting lasts intBestChanChannelSettleTime seconds, Checking succeeds
        ' after intBestChanFreeSeconds without busy and enables Start, and busy during Checking
        ' tunes the next best channel.
        If enmChannelSkipState <> ChannelSkipState.Idle Then
            'Launch channel scan.  Set the timer for settle time using elapsed interval
            Dim dblElapsed As Double = Now.Subtract(dttChannelSkip).TotalMilliseconds   'Get milliseconds elapsed

            'Time available for searching
            Select Case enmChannelSkipState
                Case ChannelSkipState.Waiting
                    If dblElapsed > (intBestChanChannelSettleTime * 1000) Then
                        enmChannelSkipState = ChannelSkipState.Checking
                        dttChannelSkip = Now
                        lblChannelScan.Text = "Checking free channel"
                    End If
                Case ChannelSkipState.Checking
                    If dblElapsed > (intBestChanFreeSeconds * 1000) Then                'Available for the required free time
                        'Mark the channel as free on the list and set dwell timer
                        enmChannelSkipState = ChannelSkipState.Idle
                        EnableStart(True)                            'Enable calling occurs after scanning, not at startup
                        lblChannelScan.Text = "Found free channel. Scanning completed.  Listen before transmitting."
                    ElseIf blnBusy Then                        'Cycle through channels when busy is detected
                        SelectNextBestChannel()
                    End If
            End Select
        End If

        'Remove data from the buffer
        While queTNCData.Count > 0 And (Not objB2Protocol Is Nothing)
            ' All queued payloads are delivered in arrival order; nothing is delivered while
            ' B2Protocol is missing.
            objB2Protocol.B2DataReceived(CType(queTNCData.Dequeue, Byte()))
        End While

        'Show the TNC buffer status
        While queBufferStatus.Count > 0
            ' Each dequeue overwrites the label, so only the newest progress text remains visible.
            lblProgress.Text = GetString(CType(queBufferStatus.Dequeue(), Byte()), 0, -1)     'Only show last buffer info to avoid any backup
        End While

        'Disconnect inactive P2P sessions
        If blnConnected AndAlso Not objB2Protocol Is Nothing AndAlso objB2Protocol.B2PeerToPeer AndAlso Date.Compare(dttP2PActivity.AddSeconds(300), Now) < 0 Then
            ' A P2P link with no byte activity for 300 seconds is dropped; the activity time is
            ' restamped so the disconnect is not resent on every tick.
            Log("*** P2P session inactivity timeout.  Disconnecting." & vbCr)
            TNCCommandToSend("DISCONNECT")
            dttP2PActivity = Now
        End If

    End Sub

    'Reformats the center frequency when cursor leaves the text box in the toolstrip
    Private Sub txtCenterFrequency_Leave(sender As Object, e As EventArgs) Handles txtCenterFrequency.Leave
        ' Leaving the box normalizes the value to three decimals; non-numeric text becomes 0.000.
        If Not IsNumeric(txtCenterFrequency.Text) Then txtCenterFrequency.Text = "0"
        txtCenterFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "ARDOP frequency 5"), "0.000")
    End Sub

    'Process frequency commands from the center frequency text box
    Private Sub txtCenterFrequency_TextChanged(sender As Object, e As EventArgs) Handles txtCenterFrequency.TextChanged
        'Set the center and dial frequency for ARDOP
        If blnSelectingFavoriteChannel Then Exit Sub

        ' Each text change retunes: below 1.8 MHz only the dial box is cleared; from 1.8 up to 450
        ' MHz the dial shows the center minus 1.5 kHz and B2Protocol and the radio get the new
        ' center. Skipped while a favorite is being applied.
        Dim strCenterFreq As String = txtCenterFrequency.Text.Trim
        If strCenterFreq = "" Then txtDialFrequency.Clear()
        If KHzToHz(strCenterFreq) < 1800000 Then
            'Clear the offset frequency until a valid dial frequency is entered
            txtDialFrequency.Clear()
        ElseIf KHzToHz(strCenterFreq) >= 1800000 And KHzToHz(strCenterFreq) < 450000000 Then      'looks like a valid entry
            txtDialFrequency.Text = Format((KHzToHz(strCenterFreq) / 1000 - 1.5), "0.000")          'convert center frequency to dial frequency

            If objB2Protocol IsNot Nothing Then
                objB2Protocol.SetFrequency(txtCenterFrequency.Text)
            End If

            If Not objRadio Is Nothing Then
                objRadio.SetFrequency(KHzToHz(strCenterFreq), "", True, 0)
                objRadio.USBMod = True
            End If
        End If
    End Sub

    'Put the cursor in the right place when the dial frequency is clicked
    Private Sub txtDialFrequency_Click(sender As Object, e As EventArgs) Handles txtDialFrequency.Click
        If blnFormClosing Then Exit Sub

        txtCenterFrequency.Focus()
    End Sub

    Private Sub txtCenterFrequency_Click(sender As Object, e As EventArgs) Handles txtCenterFrequency.Click
    End Sub

#Region "Favorites_File_Processing"

    'Set up the favorite channel list
    Private Sub SetupFavoriteChannelList()
        ' Loads the favorites file for the session type, the SELSALOR file with a True flag, fills the
        ' combo box and shows the first entry, ignoring selection events until it is done.
        blnFavoritesInitialized = False

        'Read in the values into a combo box list of favorite channels
        Dim strFavoriteChannels() As String
        If blnPeerToPeer Then
            strFavoriteChannels = GetFavoriteChannels("Ardop P2P Favorites.dat", False)
        Else
            strFavoriteChannels = GetFavoriteChannels("Ardop SELSALOR Favorites.dat", True)
        End If

        'Move the files into the list
        cmbFavoriteChannels.Items.Clear()
        For i = 0 To strFavoriteChannels.Count - 1                        'Transfer the favorite files to the list
            cmbFavoriteChannels.Items.Add(strFavoriteChannels(i))
        Next

        If strFavoriteChannels.Count > 0 Then
            cmbFavoriteChannels.Text = strFavoriteChannels(0)
        Else
            cmbFavoriteChannels.Text = ""
        End If

        blnFavoritesInitialized = True
    End Sub

    Private Sub cmbFavoriteChannels_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFavoriteChannels.SelectedIndexChanged
        ' After setup, every selection change applies that favorite at once.
        If blnFavoritesInitialized Then SelectFavoriteChannel()
    End Sub

    Private Sub btnSelectFavorite_Click(sender As Object, e As EventArgs) Handles btnSelectFavorite.Click
        If blnFormClosing Then Exit Sub

        SelectFavoriteChannel()
    End Sub

    Private Sub btnAddToFavorites_Click(sender As Object, e As EventArgs) Handles btnAddToFavorites.Click
        If blnFormClosing Then Exit Sub

        'Add a favorite channel to the list
        Dim strCallsign As String = txtRemoteCallsign.Text
        Dim strFrequency As String = txtCenterFrequency.Text

        ' Needs both a callsign and a frequency; the entry stores the current bandwidth and a
        ' freshly looked-up path quality. An entry CheckFavoriteEntry finds already present is
        ' refused with a message.
        If strCallsign <> "" And strFrequency <> "" Then
            'Add the current callsign and frequency to the favorites
            Dim intPathQuality As Integer = LookupChannelPathQuality(strCallsign, strFrequency)

            Dim strChannel As String = FormatFavoriteChannel(strCallsign, strFrequency, intChannelBandwidth, intPathQuality, "", "")  'New bandwidth inserted
            If CheckFavoriteEntry(cmbFavoriteChannels, strChannel) = False Then
                'Not in list.  Add to list
                'Confirm that this is OK
                If MessageBox.Show("Add " & StripPathQuality(strChannel) & " to favorites?", "Confirm adding favorite", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                    'Add this to the list
                    cmbFavoriteChannels.Items.Insert(0, strChannel)
                    cmbFavoriteChannels.Text = strChannel
                    'Move the list to the FavoriteChannels file
                    StoreFavoriteChannelList()
                End If
            Else
                MessageBox.Show("You already have an entry for this channel in your favorites list")
            End If
        End If
    End Sub

    Private Sub btnRemoveFromFavorites_Click(sender As Object, e As EventArgs) Handles btnRemoveFromFavorites.Click
        If blnFormClosing Then Exit Sub

        'Remove the highlighted channel from the list
        If cmbFavoriteChannels.Items.Count = 0 Then Exit Sub            'Nothing to remove

        ' After removal the first remaining favorite is shown and applied, and the file is
        ' rewritten.
        Dim strChannel = cmbFavoriteChannels.Text
        If strChannel = "" Then Exit Sub

        'Confirm that this is OK
        If MessageBox.Show("Remove " & StripPathQuality(strChannel) & " from favorites?", "Confirm removing favorite", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
            'Remove the item from the list if it is there
            cmbFavoriteChannels.Items.Remove(cmbFavoriteChannels.SelectedItem)
            If cmbFavoriteChannels.Items.Count > 0 Then
                cmbFavoriteChannels.Text = cmbFavoriteChannels.Items(0).ToString
                SelectFavoriteChannel()
            Else
                cmbFavoriteChannels.Text = ""
            End If

            'Re-write the favorites file with the changes
            StoreFavoriteChannelList()
        End If
    End Sub

    'Store the current favorite file into a file
    Private Sub StoreFavoriteChannelList()
        If blnPeerToPeer Then
            Call StoreFavorites(cmbFavoriteChannels, "Ardop P2P Favorites.dat")
        Else
            Call StoreFavorites(cmbFavoriteChannels, "Ardop SELSALOR Favorites.dat")
        End If
    End Sub

    'Handles the selection of another favorite channel
    Private Sub SelectFavoriteChannel()
        ' Applies the favorite in the combo box text: its bandwidth is sent only if valid for the
        ' ARDOP version, then callsign, center, dial, bearing and quality are set and the radio
        ' and B2Protocol are retuned once.
        Dim strCallsign As String
        Dim intFavoriteBandwidth As Integer
        Dim strRadioOne As String, strRadioTwo As String, strCenterFrequency As String
        Dim intPathQuality As Integer

        If cmbFavoriteChannels.Items.Count() = 0 Then Exit Sub          'No favorites to handle
        Dim strSelectedChannel As String = cmbFavoriteChannels.Text

        If strSelectedChannel = "" Then Exit Sub

        ParseFavoriteChannel(strSelectedChannel, strCallsign, strCenterFrequency, intFavoriteBandwidth, intPathQuality, strRadioOne, strRadioTwo)  'Picks out the curent channel settings
        If IsSupportedArdopBandwidth(intFavoriteBandwidth) Then
            intChannelBandwidth = intFavoriteBandwidth
            SendArdopBandwidthCommand(intChannelBandwidth)
        End If
        UpdateBandwidthControls()
        txtRemoteCallsign.Text = strCallsign
        ' The flag suppresses txtCenterFrequency_TextChanged while the text is set; Finally clears
        ' it even if setting the text throws.
        blnSelectingFavoriteChannel = True
        Try
            txtCenterFrequency.Text = strCenterFrequency
        Finally
            blnSelectingFavoriteChannel = False
        End Try
        ' Here the dial uses the radio's own offset, GetOffset divided by 1000; an offset of 1500
        ' turns 7101.500 into 7100.000.
        txtDialFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "ARDOP frequency 6") - (objRadio.GetOffset / 1000), "0.000")      'Convert center frequency to dial frequency
        txtBearing.Text = LookupChannelBearing(strCallsign)
        SetPathQuality(intPathQuality)

        If KHzToHz(txtCenterFrequency.Text) > 0 Then
            If Not objB2Protocol Is Nothing Then
                objB2Protocol.SetFrequency(txtCenterFrequency.Text)               'Set the new center frequency
            End If

            If Not objRadio Is Nothing Then
                objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True, 0)              'Set the radio frequency
                objRadio.USBMod = True
            End If


        End If
    End Sub

    ''' <summary>
    ''' A negative quality means unknown: the box is emptied and shown black on white; otherwise
    ''' text and colors come from the quality helpers.
    ''' </summary>
    Private Sub SetPathQuality(intQuality As Integer)
        If intQuality >= 0 Then
            txtQuality.Text = FormatPathQuality(intQuality)
            txtQuality.ForeColor = SelectQualityForegroundColor(intQuality)
            txtQuality.BackColor = SelectQualityBackgroundColor(intQuality)
        Else
            txtQuality.Text = ""
            txtQuality.ForeColor = Color.Black
            txtQuality.BackColor = Color.White
        End If
    End Sub

    'Recomputes the path for the favorites path.  
    Private Sub RecomputeFavoritesPaths()
        ' Re-reads each favorite, looks up its current path quality and rewrites only entries
        ' whose quality changed; a missing bandwidth is stored as 2500. A parse failure is logged
        ' and shown, and the loop goes on with the next entry. The global recompute flag is
        ' cleared at the end.
        If blnFormClosing Then Exit Sub

        Dim strChannel As String = ""
        Dim strRmtCallsign As String, strCenterFrequency As String
        Dim strRadioOne As String = "", strRadioTwo As String = ""
        Dim intPathQuality As Integer, intCurrPathQuality As Integer
        Dim intFavoriteBandwidth As Integer

        For intChan = 0 To cmbFavoriteChannels.Items.Count - 1
            Try
                strChannel = cmbFavoriteChannels.Items(intChan).ToString
                ParseFavoriteChannel(strChannel, strRmtCallsign, strCenterFrequency, intFavoriteBandwidth, intCurrPathQuality, strRadioOne, strRadioTwo)
                If intFavoriteBandwidth = 0 Then intFavoriteBandwidth = 2500
                intPathQuality = LookupChannelPathQuality(strRmtCallsign, strCenterFrequency)
                If intPathQuality <> intCurrPathQuality Then                    'Path quality has changed
                    cmbFavoriteChannels.Items(intChan) = FormatFavoriteChannel(strRmtCallsign, strCenterFrequency, intFavoriteBandwidth, intPathQuality, strRadioOne, strRadioTwo)  'Re-do path entry
                End If
            Catch
                If blnFormClosing Then Exit Sub
                Exceptions("ArdopSession.RecomputeFavoritesPaths.ParseFavoriteChannel (" & strChannel & ") Exception: " & Err.Description, True)
                MessageBox.Show("Error recomputing path for favorite channel: " & strChannel, "Error computing paths", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Next
        blnRecomputeFavoritePaths = False           'No need to recompute again


    End Sub

#End Region

    Private Sub txtRemoteCallsign_Leave(sender As Object, e As EventArgs) Handles txtRemoteCallsign.Leave
        ' Leaving the callsign box refreshes the bearing and blanks the quality, which may belong
        ' to the previous station.
        txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)              'Get the channel bearing
        SetPathQuality(-1)
    End Sub

    Private Sub mnuBestChannelSetup_Click(sender As Object, e As EventArgs) Handles mnuBestChannelSetup.Click
        If blnFormClosing Then Exit Sub

        Dim objSetup As New BestChannelSetup("ARDOP")
        ' An accepted setup reloads the best-channel list so the next auto-connect uses the new
        ' filters.
        If objSetup.ShowDialog() = DialogResult.OK Then
            LoadBestChannels()
        End If
    End Sub

    'Automatic channel connection
    Private Sub mnuAutomaticConnection_Click(sender As Object, e As EventArgs) Handles mnuAutomaticConnection.Click
        StartAutoConnect()
    End Sub


    Private Sub mnuNextChan_Click(sender As Object, e As EventArgs) Handles mnuNextChan.Click
        NextChannel()
    End Sub


#Region "BestChannels"

    ''' <summary>
    ''' Begins an auto-connect run unless one is active: clears the logs, reloads channels when none
    ''' are loaded or statistics changed, then tunes the best channel and starts its Waiting state.
    ''' AutoConnectTimer later checks that it is free and calls. With no usable channel the run
    ''' stops and Start returns; an exception is logged and the window restored.
    ''' </summary>
    Private Sub StartAutoConnect()
        Dim strStep As String = "Starting"
        If blnFormClosing Then Exit Sub

        If objAutoConnect IsNot Nothing Then Exit Sub       'Already in an auto-connect session

        Try
            'Clear the log
            EventsLog(vbCr, True)
            txtArdopSession.Clear()
            AutoConnectLog("Starting automatic connection")
            EnableStart(False)
            strStep = "Load channels"

            If objBestChannel Is Nothing OrElse objBestChannel.NewStats = True Then
                'Load the best channel data if empty or needs to be refreshed
                If Not LoadBestChannels() Then
                    EnableStart(True)
                    Exit Sub
                End If
            End If

            If objBestChannel Is Nothing Then           'This should never happen
                EnableStart(True)
                Exit Sub
            End If

            strStep = "Select first channel"

            'Get the first best channel and disable the start
            objAutoConnect = New Globals.AutoConnectEntry
            objAutoConnect.blnRadioOnly = blnRadioOnlySession

            ' Index 0 asks for the first best channel; later channels pass the current
            ' ChannelIndex plus one.
            Dim objChan = objBestChannel.BestAutoConnectChannel(blnRadioOnlySession, 0)            'Get the best Tortatra channels
            If objChan IsNot Nothing AndAlso objChan.Callsign <> "" Then
                objAutoConnect.objChan = objChan                                'Get the best channel entry
                SetChannel(objChan)                                                'Select the channel
                AutoConnectLog("First channel to try is " & FormatHFChannel(objChan, True, True))
                mnuNextChan.Enabled = True              'Allow this to be skipped one at a time
                objAutoConnect.enmChannelSkipState = Globals.ChannelSkipState.Waiting      'Advance to next channel immediately
                objAutoConnect.dttChannelSkip = Now                                'Start skip timer on openning
                lblChannelScan.Text = "Waiting for channel to settle"
                mnuStart.Enabled = False
                mnuStop.Enabled = True
            Else
                'We have no valid channels to start an automatic connection with
                AutoConnectLog("There are no channels that meet your selection parameters.  Please click Settings/Auto-connect setup and review your settings.")
                StopAutoConnect()
            End If

        Catch
            Exceptions("ArdopSession.StartAutoConnect (" & strStep & ") exception: " & Err.Description, True)
            If objAutoConnect IsNot Nothing Then
                StopAutoConnect()
            Else
                EnableStart(True)
            End If
        End Try
    End Sub

    Private Sub NextChannel()
        'Selects the next channel as long as connection is invalid.
        'If connection is still being attempted, this closes the connection and goes to the next channel
        If blnFormClosing Then Exit Sub

        If objAutoConnect Is Nothing Then Exit Sub      'There are no auto connect channels lined up

        lblBusy.Text = ""

        AutoConnectLog("Skipping to next best channel")
        ' During a call or link, ABORT is sent and the resulting disconnect moves on through
        ' DisconnectAutoConnection; with no link the next channel is chosen right away.
        If blnConnected Or blnConnecting Then
            'The connection attempt or link needs to be aborted
            TNCCommandToSend("ABORT")                   'Abort the current connection
        Else
            SelectNextAutoConnectChannel()              'If no connection active, switch now to next channel
        End If
    End Sub

    'Shuts down the automatic connection process
    'This is used when it is not trying to make a connection
    Private Sub StopAutoConnect()
        ' Only acts during an auto-connect run: saves statistics, forgets the run, disables Next
        ' and restores Start.
        If objAutoConnect IsNot Nothing Then
            AutoConnectLog("Stopping automatic connection")
            AutoConnectFinished()           'Shut down the automatic connection process
            mnuNextChan.Enabled = False
            EnableStart(True)                            'Enable calling occurs after scanning, not at startup
            lblChannelScan.Text = ""
        End If
    End Sub

    'Disconnect from a connect and return to the auto-connect state
    Private Sub AutoConnectFinished()
        ' Channel statistics are saved before the run is forgotten, so results gathered so far
        ' persist.
        Try
            If Not objBestChannel Is Nothing Then objBestChannel.SaveChannelStats()        'Update the INI file with changes
            objAutoConnect = Nothing                            'No longer monitoring this connection
        Catch
            Exceptions("ArdopSession.AutoConnectFinished exception: " & Err.Description, True)
        End Try
    End Sub

    'Disconnects a connection and determines what to do next
    'The value in blnConnected shows whether a connection was made or not
    Private Sub DisconnectAutoConnection()
        If blnClosing Then Exit Sub
        If objAutoConnect Is Nothing Then Exit Sub  'Do nothing.  There are no channels selected.

        ' An attempt counts as good only if a link was made and B2Protocol reached FQ; speed is
        ' recorded only when messages moved, else 0. A good attempt ends the run; a failed one is
        ' noted with the current path quality and the next channel is tried. B2Protocol is reset
        ' after its counters are read.
        Dim blnFQ As Boolean            'flag denoting good connect and disconnect
        Dim dblSpeed As Double = 0
        Dim intTXMsgs As Integer = 0
        Dim intRXMsgs As Integer = 0

        Try
            If objB2Protocol IsNot Nothing Then
                blnFQ = objB2Protocol.ReachedFQ      'Was a B2F FQ completed in at least one area of the session
                dblSpeed = objB2Protocol.SessionSpeed           'Get speed of successful transfer only
                intTXMsgs = objB2Protocol.TotalMessagesSent
                intRXMsgs = objB2Protocol.TotalMessagesReceived
                objB2Protocol.ResetSession()
            End If
            If Not blnFQ Or (intRXMsgs + intTXMsgs = 0) Then dblSpeed = 0

            If objAutoConnect.blnConnected And blnFQ Then   'Did we make at least one complete connection with FQ?
                If Not objBestChannel Is Nothing Then objBestChannel.NoteGoodConnect(objAutoConnect.objChan.Callsign,
                                                                 objAutoConnect.objChan.Frequency,
                                                                 dblSpeed, 0, 0.0)     'Record a good frequency
                AutoConnectLog("Completed automatic connection.")
                AutoConnectFinished()                                   'Disconnect from this channel
                mnuNextChan.Enabled = False
                EnableStart(True)                            'Enable calling occurs after scanning, not at startup
            Else                                                                        'No connection.  Bad connect attempt
                If Not objBestChannel Is Nothing Then objBestChannel.NoteFailedConnect(objAutoConnect.objChan.Callsign, objAutoConnect.objChan.Frequency, GetPathQuality, 0, 0.0)
                SelectNextAutoConnectChannel()                              'Select the next best channel
            End If

            If Not objBestChannel Is Nothing Then objBestChannel.SaveChannelStats()        'Update the INI file with changes
        Catch
            Exceptions("ArdopSession.DisconnectAutoConnection exception: " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the quality back from the display box; an empty or non-numeric box gives -1.
    ''' </summary>
    Private Function GetPathQuality() As Integer
        'Fetches the current path quality
        Dim intCurrQuality As Integer = -1

        Try
            intCurrQuality = Convert.ToInt32(txtQuality.Text.Trim)
        Catch
        End Try

        Return intCurrQuality
    End Function

    'Set up the next auto connect channel
    Private Function SelectNextAutoConnectChannel() As Boolean
        ' Tries the channel after the current one by ChannelIndex; if none is left the run ends
        ' and Start returns. Otherwise it tunes that channel and restarts the Waiting state.
        ' Returns whether a channel was set.
        If blnFormClosing Then Return False

        If objBestChannel Is Nothing Or objAutoConnect Is Nothing Then Return False       'Do nothing.  There are no channels selected.            
        Cursor = Cursors.WaitCursor

        Dim strStep As String = "Find next channel"
        Try
            Dim objChan = objBestChannel.BestAutoConnectChannel(objAutoConnect.blnRadioOnly, objAutoConnect.objChan.ChannelIndex + 1)  'Get the next best channel
            If objChan Is Nothing OrElse objChan.Callsign = "" Then
                lblChannelScan.Text = "There are no more available channels"
                AutoConnectLog("No more channels available.  Stopping automatic connection.")
                AutoConnectFinished()               'Terminate the audio connection
                mnuNextChan.Enabled = False
                EnableStart(True)
                Cursor = Cursors.Default
                Return False
            End If

            strStep = "Select next channel"
            objAutoConnect.objChan = objChan                            'Get the next best channel entry
            AutoConnectLog("Next channel to try is " & FormatHFChannel(objChan, True, True))
            SetChannel(objChan)                                         'Select the channel
            objAutoConnect.enmChannelSkipState = Globals.ChannelSkipState.Waiting   'Advance to next channel immediately
            objAutoConnect.dttChannelSkip = Now                             'Start skip timer on opening
            lblChannelScan.Text = "Waiting for channel to settle"    'Start timer and show channel scan when completed.  Set EnableStart then
            AutoConnectLog("Checking if channel is busy")
            mnuStart.Enabled = False
            mnuStop.Enabled = True
            Cursor = Cursors.Default            'Reset cursor symbol
            Return True
        Catch
            Exceptions("ArdopSession.SelectNextAutoConnectChannel (" & strStep & ") exception: " & Err.Description, True)
            Cursor = Cursors.Default
            Return False
        End Try
    End Function

    'Handles the 1/sec timer for auto connect operations
    Private Sub AutoConnectTimer()
        ' Runs on each poll tick during auto-connect: Waiting turns into Checking after the settle
        ' time; Checking calls mnuStart_Click once the free time passes, or on busy records the
        ' busy frequency and moves on. Elapsed time counts from dttChannelSkip, restamped at each
        ' change; a settle time of 3 and free time of 10 call about 13 seconds after tuning if no
        ' busy is seen.
        If objAutoConnect Is Nothing Then Exit Sub
        If objAutoConnect.enmChannelSkipState = Globals.ChannelSkipState.Idle Then Exit Sub          'If there is no timing to do, exit.

        Dim dblElapsed As Double = Now.Subtract(objAutoConnect.dttChannelSkip).TotalMilliseconds   'Get number of milleconds elapsed since last timer event

        Select Case objAutoConnect.enmChannelSkipState
            Case Globals.ChannelSkipState.Waiting
                If dblElapsed > (intBestChanChannelSettleTime * 1000) Then
                    objAutoConnect.enmChannelSkipState = Globals.ChannelSkipState.Checking    'Advance to next channel immediately
                    objAutoConnect.dttChannelSkip = Now             'Start skip timer on opening
                    lblChannelScan.Text = "Checking free channel"    'Start timer and show channel scan when completed.  Set EnableStart then
                End If
            Case Globals.ChannelSkipState.Checking
                If dblElapsed > (intBestChanFreeSeconds * 1000) Then            'We think the channel is free
                    objAutoConnect.enmChannelSkipState = Globals.ChannelSkipState.Idle  'Mark the channel as free on the list and set dwell timer
                    lblChannelScan.Text = "Trying to connect to " & objAutoConnect.objChan.Callsign
                    EventsLog("", True)             'Blank lines after the channel skip
                    ' The state is set to Idle before the call so the start is triggered only
                    ' once.
                    mnuStart_Click(Nothing, Nothing)                              'Start the connection
                ElseIf objAutoConnect.blnChannelBusy Then                        'Cycle through channels when busy is detected
                    AutoConnectLog("Detected busy channel")
                    objAutoConnect.enmChannelSkipState = Globals.ChannelSkipState.Idle
                    If Not objBestChannel Is Nothing Then objBestChannel.NoteBusyFrequency(objAutoConnect.objChan.Frequency)
                    SelectNextAutoConnectChannel()
                End If
        End Select

    End Sub

    'Various log entries for auto connect
    Private Sub AutoConnectLog(strMessage As String)
        Log("*** Auto-Connect " & strMessage & vbCr)
    End Sub

    'Selects the best channel available and tunes to it
    Private Sub SelectNextBestChannel()
        ' Tunes the next best channel from objBestChannel. With none left, scanning stops and
        ' Start returns. With auto-skip on, the Waiting scan restarts and Start stays off until
        ' the channel is found free; otherwise the user is told to listen first.
        If blnFormClosing Then Exit Sub

        Dim objChan As HFChannel

        If objBestChannel Is Nothing Then Exit Sub
        Cursor = Cursors.WaitCursor

        'Search for the next best available frequency
        objChan = objBestChannel.NextBestChannel(blnRadioOnlySession, -1)
        If objChan.Callsign = "" Then
            lblChannelScan.Text = "There are no more available channels"            'Will not scan or skip
            enmChannelSkipState = ChannelSkipState.Idle
            EnableStart(True)
        Else
            SetChannel(objChan)
            If blnBestChanAutoSkip Then
                'Skip to next channel immediately
                enmChannelSkipState = ChannelSkipState.Waiting    'Advance to next channel immediately
                dttChannelSkip = Now                    'Start skip timer on opening
                lblChannelScan.Text = "Waiting for channel to settle"     'Start timer and show channel scan when completed.  Set EnableStart then
                EnableStart(False)                    'Disable calling first
            Else
                lblChannelScan.Text = "Listen before transmitting."  'No scanning for busy signals.  QSY immediately.

            End If
            mnuNextChan.Enabled = True

        End If
        Cursor = Cursors.Default            'Reset cursor symbol
    End Sub

    'Loads the best channel data and sets up the controls
    Private Function LoadBestChannels() As Boolean
        ' Saves the current statistics, builds a new channel list from stored statistics and the
        ' minimum ARDOP bandwidth filter, and on a load error shows it, leaves no list and returns
        ' False.
        If blnFormClosing Then Return False

        Cursor = Cursors.WaitCursor            'Hour glass
        If Not objBestChannel Is Nothing Then objBestChannel.SaveChannelStats()        'Update the INI file with changes

        objBestChannel = New BestChannel
        LoadBestChannelParameters()
        objBestChannel.LoadChannelStats()
        Dim strLoadError As String = objBestChannel.LoadChannels(MinArdopModes(strBestChanMinArdopBW), blnRadioOnlySession, Nothing)        'Load the channels that match for ARDOP Tortatra or p2p and the filter

        Cursor = Cursors.Default            'Reset cursor
        If strLoadError <> "" Then
            MessageBox.Show(strLoadError)
            objBestChannel = Nothing           'No valid channels

            mnuNextChan.Enabled = False

            Return False
        End If
        Return True
    End Function

#End Region

    Private Sub ArdopSession_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        blnFormClosing = True       'Set the closing flag to true to reject new data from ongoing sessions which may confuse the GUI
    End Sub

    ''' <summary>
    ''' Needs a remote callsign; a chosen QSY is applied only while Start is enabled, keeping the
    ''' current bearing if numeric and the current bandwidth as both BandWidth and Mode.
    ''' </summary>
    Private Sub mnuForecast_Click(sender As Object, e As EventArgs) Handles mnuForecast.Click
        If txtRemoteCallsign.Text.Trim = "" Then Exit Sub
        Using objForecast As New PropagationForecast(txtRemoteCallsign.Text.Trim, 40, 43)

            If objForecast.ShowDialog = DialogResult.OK And mnuStart.Enabled Then
                'QSY was selected.  Set to the new channel.
                Dim objChan = objForecast.GetHFchannel
                If Not objChan Is Nothing Then
                    If IsNumeric(txtBearing.Text.Trim) Then objChan.Bearing = CInt(txtBearing.Text.Trim)
                    objChan.BandWidth = intChannelBandwidth
                    objChan.Mode = intChannelBandwidth.ToString
                    SetChannel(objChan)
                End If
            End If
        End Using
    End Sub

    Private Sub ArdopSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    Private Sub txtArdopSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtArdopSession.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    ''' <summary>
    ''' Single-key shortcuts from the form or the session text, case-insensitive: A abort, B
    ''' auto-connect, C channel selection, F forecast, M map, N next channel, O stop, S start, X
    ''' exit. Each one except X runs only if its menu item is enabled.
    ''' </summary>
    Private Sub CheckShortcut(chrIn As Char)
        'Allows a single key press to jump to menu selection actions

        Select Case Char.ToUpper(chrIn)
            Case "A"c
                If mnuAbort.Enabled Then mnuAbort_Click(Nothing, Nothing)
            Case "B"c
                If mnuAutomaticConnection.Enabled Then mnuAutomaticConnection_Click(Nothing, Nothing)
            Case "C"c
                If mnuChannelSelection.Enabled Then mnuChannelSelection_Click(Nothing, Nothing)
            Case "F"c
                If mnuForecast.Enabled Then mnuForecast_Click(Nothing, Nothing)
            Case "M"c
                If mnuMap.Enabled Then mnuMap_Click(Nothing, Nothing)
            Case "N"c
                If mnuNextChan.Enabled Then mnuNextChan_Click(Nothing, Nothing)
            Case "O"c
                If mnuStop.Enabled Then mnuStop_Click(Nothing, Nothing)
            Case "S"c
                If mnuStart.Enabled Then mnuStart_Click(Nothing, Nothing)
            Case "X"c
                Me.Close()
        End Select
    End Sub

    Private Sub mnuMap_Click(sender As Object, e As EventArgs) Handles mnuMap.Click
        Dim strMapMode As String
        If blnRadioOnlySession Then
            strMapMode = "Hybrid ARDOP SOLRITRA Map"
        ElseIf blnPostOfficeSession Then
            strMapMode = "ARDOP SOLRITRA Post Office Map"
        Else
            strMapMode = "ARDOP SOLRITRA Map"
        End If

        ' The map mode text and filter flag depend on the session type; a chosen channel is
        ' applied only while Start is enabled.
        Dim objChan = ShowSOLRITRAMap(strMapMode, blnRadioOnlySession Or blnPostOfficeSession, "40;43", txtRemoteCallsign.Text.Trim)
        'Channel selected
        If objChan IsNot Nothing AndAlso mnuStart.Enabled Then SetChannel(objChan)
    End Sub

    ''' <summary>
    ''' Answers the radio's request with the effective bandwidth; a non-positive result falls back
    ''' to the configured maximum text, and stays 0 if that is not a number.
    ''' </summary>
    Private Sub OnChannelBandwidthRequest(ByRef intBandwidth As Integer) Handles objRadio.ChannelBandwidthRequest
        intBandwidth = GetEffectiveArdopBandwidth(intChannelBandwidth)
        If intBandwidth <= 0 Then Integer.TryParse(strArdopBandwidth, intBandwidth)
    End Sub

    Private Sub cmbBandwidth_SelectionChangeCommitted(sender As Object, e As EventArgs)
        ' Only P2P sessions show the combo box; programmatic updates and closing are ignored. A
        ' valid choice is sent to the TNC and the radio, and logged.
        If blnFormClosing OrElse blnUpdatingBandwidthControls OrElse Not blnPeerToPeer Then Exit Sub

        Dim intSelectedBandwidth As Integer
        If Integer.TryParse(cmbBandwidth.Text.Trim, intSelectedBandwidth) Then
            If IsSupportedArdopBandwidth(intSelectedBandwidth) Then
                intChannelBandwidth = intSelectedBandwidth
                SendArdopBandwidthCommand(intChannelBandwidth)
                If objRadio IsNot Nothing Then objRadio.SetChannelBandwidth(intChannelBandwidth, False)
                Log("*** Channel bandwidth set to " & intChannelBandwidth.ToString & " Hz" & vbCr)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refills the choices for the ARDOP version, forces an unsupported channel width to the
    ''' version default, and shows the capped width in the read-only box for non-P2P sessions and
    ''' the chosen width in the combo for P2P. The flag keeps the commit handler quiet meanwhile.
    ''' </summary>
    Private Sub UpdateBandwidthControls()
        blnUpdatingBandwidthControls = True
        Try
            cmbBandwidth.Items.Clear()
            If blnArdop2 Then
                cmbBandwidth.Items.AddRange({"2500", "500"})
            Else
                cmbBandwidth.Items.AddRange({"2000", "1000", "500", "200"})
            End If

            If Not IsSupportedArdopBandwidth(intChannelBandwidth) Then intChannelBandwidth = If(blnArdop2, 2500, 2000)
            Dim effectiveBandwidth As Integer = GetEffectiveArdopBandwidth(intChannelBandwidth)
            txtBandwidth.Text = effectiveBandwidth.ToString
            cmbBandwidth.Text = intChannelBandwidth.ToString
            txtBandwidth.Visible = Not blnPeerToPeer
            cmbBandwidth.Visible = blnPeerToPeer
        Finally
            blnUpdatingBandwidthControls = False
        End Try
    End Sub

    ''' <summary>
    ''' Caps the width first, then sends nothing if the result is not supported. ARDOP 2 gets e.g.
    ''' ARQBW 500; otherwise MAX is appended, e.g. ARQBW 2000MAX.
    ''' </summary>
    Private Sub SendArdopBandwidthCommand(intBandwidth As Integer)
        intBandwidth = GetEffectiveArdopBandwidth(intBandwidth)
        If Not IsSupportedArdopBandwidth(intBandwidth) Then Exit Sub

        If blnArdop2 Then
            TNCCommandToSend("ARQBW " & intBandwidth.ToString)
        Else
            TNCCommandToSend("ARQBW " & intBandwidth.ToString & "MAX")
        End If
    End Sub

    ''' <summary>
    ''' P2P widths and unsupported widths pass through unchanged. Otherwise a width above a valid
    ''' configured maximum is lowered to it: ARDOP 1 with maximum 1000 turns 2000 into 1000 but
    ''' leaves 500.
    ''' </summary>
    Private Function GetEffectiveArdopBandwidth(intChannelWidth As Integer) As Integer
        Dim intEffectiveBandwidth As Integer

        If blnPeerToPeer OrElse Not IsSupportedArdopBandwidth(intChannelWidth) Then
            intEffectiveBandwidth = intChannelWidth
        Else
            Dim intConfiguredMaxBandwidth As Integer
            If Integer.TryParse(strArdopBandwidth, intConfiguredMaxBandwidth) AndAlso
               IsSupportedArdopBandwidth(intConfiguredMaxBandwidth) AndAlso
               intChannelWidth > intConfiguredMaxBandwidth Then
                intEffectiveBandwidth = intConfiguredMaxBandwidth
            Else
                intEffectiveBandwidth = intChannelWidth
            End If
        End If

        Return intEffectiveBandwidth
    End Function

    ''' <summary>
    ''' Starts from the version default, 2500 or 2000, replaced by the configured maximum if valid;
    ''' a remembered INI value wins only if supported. E.g. ARDOP 2 with a remembered 1000 returns
    ''' 2500.
    ''' </summary>
    Private Function LoadRememberedArdopBandwidth(strSettingName As String, strConfiguredBandwidth As String) As Integer
        Dim intDefaultBandwidth As Integer = If(blnArdop2, 2500, 2000)
        Dim intConfiguredBandwidth As Integer

        If Integer.TryParse(strConfiguredBandwidth, intConfiguredBandwidth) AndAlso
           IsSupportedArdopBandwidth(intConfiguredBandwidth) Then
            intDefaultBandwidth = intConfiguredBandwidth
        End If

        Dim intRememberedBandwidth As Integer = objINIFile.GetInteger(CallsignAndQualifier, strSettingName, intDefaultBandwidth)
        If IsSupportedArdopBandwidth(intRememberedBandwidth) Then
            Return intRememberedBandwidth
        Else
            Return intDefaultBandwidth
        End If
    End Function

    ''' <summary>
    ''' ARDOP 2 accepts 500 and 2500 Hz; otherwise 200, 500, 1000 and 2000 are accepted.
    ''' </summary>
    Private Function IsSupportedArdopBandwidth(intBandwidth As Integer) As Boolean
        If blnArdop2 Then
            Return intBandwidth = 500 OrElse intBandwidth = 2500
        Else
            Return intBandwidth = 200 OrElse intBandwidth = 500 OrElse intBandwidth = 1000 OrElse intBandwidth = 2000
        End If
    End Function

End Class

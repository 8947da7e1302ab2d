Option Compare Text
Imports System.Text
Imports System.IO
Imports SOLRITRA_Express.Globals

''' <summary>
''' Session window for an Ardop TNC. It launches the TNC process, sends text commands on the command
''' port and framed data on the data port (command port + 1), and passes data between the TNC and
''' B2Protocol.
''' </summary>
Public Class ArdopSession
    Implements Session

    ' Session states
    Public Enum ChannelSkipState
        Idle                    ' not doing channel skip logic at the moment
        Waiting                 ' sending a request to the TNC and waiting for response
        Checking                ' waiting to see how long the channel says not busy
    End Enum

    Private blnStartArdop As Boolean = True
    Private blnActive As Boolean
    Private blnFormClosing As Boolean = False

    Private blnBusy As Boolean
    Private blnCmd As Boolean
    Private blnConnecting As Boolean
    Private blnConnected As Boolean
    ''' <summary>
    ''' False only between Start and the resulting connection. OnNewConnection uses it to choose
    ''' between the peer exchange and the SOLRITRA client role. Disconnect and Abort set it back to True.
    ''' </summary>
    Private blnInbound As Boolean = True
    Private blnIsOpen As Boolean
    Private blnRequestBusy As Boolean
    Private blnRequestDisconnect As Boolean
    Private blnPeerToPeer As Boolean
    Private blnSuppressEcho As Boolean

    Private blnFavoritesInitialized As Boolean = False

    Private blnEnableCmdTimeout As Boolean = True           ' most of the time use a command timeout
    Private blnCallPending As Boolean = False

    ''' <summary>
    ''' While True, a DISC link state does not re-enable Start. tmrPoll clears it when
    ''' dttEnableStart passes.
    ''' </summary>
    Private blnInitializingTNC As Boolean = True            ' start by disabling call start

    ''' <summary>
    ''' Date.MaxValue means no disconnect is scheduled.
    ''' </summary>
    Private dttDisconnect As Date = Date.MaxValue
    Private dttStartSession As Date
    Private dttEndSession As Date
    Private dttChannelSkip As Date
    ''' <summary>
    ''' Far-future value so tmrPoll does not enable Start until tmrStartup sets the real time after
    ''' a successful TNC start-up.
    ''' </summary>
    Private dttEnableStart As Date = Now.AddYears(1)

    Private dttTransferStart As Date = Date.UtcNow

    Private intOffset As Integer
    Private intPeakBPM As Integer
    Private intTotalSessionBytes As Integer
    ''' <summary>
    ''' -1 means no TNC process is known. The same value is written to the INI "Process Id" entry.
    ''' </summary>
    Private intTNCProcessId As Integer = -1
    Private intInputPacketSize As Integer = 0
    Private intInputDataLen As Integer = 0
    Private intBytesQueued As Integer = 0
    Private intFullSendSize As Integer = 0
    Private intFullReceiveSize As Integer = 0
    ''' <summary>
    ''' Last pending count reported by BUFFER, which also gates a scheduled disconnect.
    ''' </summary>
    Private intPendingOutputBytes As Integer = 0
    Private intChannelBandwidth As Integer = 2500           ' current channel bandwith for best channel use.  Assume max of what we have selected for initialization
    ''' <summary>
    ''' Counts poll ticks from 0 to 10, then stays at -1 so the propagation check runs only once per
    ''' session.
    ''' </summary>
    Private intCheckedPropagation As Integer = 0            ' checked for propagation and counts down for propagation check

    Private enmChannelSkipState As ChannelSkipState = ChannelSkipState.Idle     ' state of channel skip logic

    Private WithEvents objB2Protocol As B2Protocol
    Private WithEvents objIPPortData As nsoftware.IPWorks.Ipport
    Private WithEvents objIPPortCommands As nsoftware.IPWorks.Ipport
    Private WithEvents objIPPortTelnet As nsoftware.IPWorks.Ipport
    Private objRadio As Radio
    Private objBestChannel As BestChannel

    ''' <summary>
    ''' These synchronized queues are filled from socket event handlers and emptied only in tmrPoll,
    ''' so UI updates happen on the form's thread.
    ''' </summary>
    Private queTNCData As Queue = Queue.Synchronized(New Queue)
    Private queTNCStatus As Queue = Queue.Synchronized(New Queue)
    Private queBufferStatus As Queue = Queue.Synchronized(New Queue)

    Private strRemoteCallsign As String
    Private strSelectedSOLRITRASites() As String

    Private strLastCommand As String = ""

    Private bytInputData() As Byte

    Private enmMsgTransferState As MsgTransferState
    Private intMsgTransmitBytes As Integer
    Private intMsgReceiveBytes As Integer
    Private blnBinaryTransfer As Boolean

    ' Progress Bar updates
    Public Event UpdateProgress()

    ''' <summary>
    ''' Reads settings and sets up menus only. The TNC launch is deferred to tmrStartup so the form
    ''' can appear first.
    ''' </summary>
    Private Sub Ardop_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Cursor = Cursors.WaitCursor
        blnActive = True
        blnFormClosing = False
        mnuArdop.Enabled = False
        ArdopLog("----  Starting ARDOP session  ----", True)
        mnuChannelSelection.Enabled = False
        mnuMap.Enabled = False
        lblFavoriteChannels.Enabled = False
        cmbFavoriteChannels.Enabled = False
        EnableStart(False)

        ' Some things should always be set by session type
        SetTextFontAndColors(txtArdopSession, True)

        ' Only these three session names are accepted; any other closes the form.
        If strCurrentSession = "Ardop Tortatra" Or strCurrentSession = "Ardop Radio-only" Then
            blnPeerToPeer = False
            mnuBestChan.Enabled = True
            mnuNextChan.Enabled = True
            mnuForecast.Enabled = True
            mnuChannelSelection.Enabled = True
            mnuMap.Enabled = True
        ElseIf strCurrentSession = "Ardop P2P" Then
            blnPeerToPeer = True
            mnuBestChan.Enabled = False
            mnuNextChan.Enabled = False
            mnuForecast.Enabled = False
            mnuChannelSelection.Enabled = False
            mnuMap.Enabled = False
        Else
            ArdopLog("Unexpected session type.  Closing.  " & strCurrentSession, True)
            Me.Close()
            Exit Sub
        End If

        lblStatus.Text = "Initializing the Ardop TNC..."

        SetSessionWindow(Me, "Ardop", 730, 400)         ' Use a reasonable minimum Width.  The control bar doesn't support any less.

        SetupFavoriteChannelList()

        ' These should have been saved.  Start with same settings that we ended with.  Frequency up to the user.
        If Not blnPeerToPeer Then
            txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier(), "Ardop SELSALOR Remote Callsign", "")
            txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier(), "Ardop SELSALOR Center Frequency", "0.000")
            txtBearing.Text = objINIFile.GetString(CallsignAndQualifier(), "Ardop SELSALOR Bearing", "")

            mnuBestChan.Enabled = True
            mnuNextChan.Enabled = True
        Else
            txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier(), "Ardop P2P Remote Callsign", "")
            txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier(), "Ardop P2P Center Frequency", "0.000")
            txtBearing.Text = objINIFile.GetString(CallsignAndQualifier(), "Ardop P2P Bearing", "")

            mnuBestChan.Enabled = False
            mnuNextChan.Enabled = False
        End If

        ' update bearing from the channel file if not available
        If txtBearing.Text = "" Then
            txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
        End If

        ' update path quality from path quality file if possible
        SetPathQuality(Globals.LookupChannelPathQuality(txtRemoteCallsign.Text, txtCenterFrequency.Text))

        ' Morse enabled by default unless unset
        blnArdopMorseIdEnabled = objINIFile.GetBoolean(Globals.CallsignAndQualifier(), "Morse ID", True)

        ' This is more a property of the host computer than the account
        If blnArdop2 Then
            strArdopBandwidth = objINIFile.GetString("Ardop TNC", "Bandwidth Mode", "2500")
        Else
            strArdopBandwidth = objINIFile.GetString("Ardop TNC", "Bandwidth Mode", "2000")
        End If

        blnLaunchARDOPShowTNC = objINIFile.GetBoolean("Ardop TNC", "Launch ARDOP Show TNC", False)
        intArdopDriveLevel = objINIFile.GetInteger("Ardop TNC", "Drive Level", 90)
        intArdopNumCallTries = objINIFile.GetInteger("Ardop TNC", "Num call tries", 10)
        intArdopCommandPort = objINIFile.GetInteger("Ardop TNC", "TCP Port", 8200)
        ' The data port is always the command port plus one, for example 8200 and 8201.
        intArdopDataport = intArdopCommandPort + 1
        strArdopTNCAddress = objINIFile.GetString("Ardop TNC", "TNC Address", "127.0.0.1")

        ' Ham users always send a Morse ID, whatever the INI setting says.
        If blnHamUser Then
            blnArdopMorseIdEnabled = True
        End If

        ' The stored bandwidth is swapped between 2000 and 2500 to match the selected TNC version
        ' and written back. Any other value is kept as is.
        If strArdopBandwidth = "2000" And blnArdop2 Then
            strArdopBandwidth = "2500"
            objINIFile.WriteString("Ardop TNC", "Bandwidth Mode", strArdopBandwidth)
            objINIFile.Flush()
        ElseIf strArdopBandwidth = "2500" And Not blnArdop2 Then
            strArdopBandwidth = "2000"
            objINIFile.WriteString("Ardop TNC", "Bandwidth Mode", strArdopBandwidth)
            objINIFile.Flush()
        End If

        blnInbound = True

        tmrStartup.Enabled = True
    End Sub

    ''' <summary>
    ''' One-shot start-up. The timer is disabled first and the static flag stops a second run.
    ''' step_name records the last step reached so an exception log shows where start-up stopped.
    ''' </summary>
    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick
        Static blnStarted As Boolean

        tmrStartup.Enabled = False
        Dim step_name As String = "Starting"
        Try
            If blnStarted Then Return
            blnStarted = True

            step_name = "Check exe"

            ' Bail early if the TNC is not found
            Dim strPath As String = strExecutionDirectory & strArdopProgramName

            If Not My.Computer.FileSystem.FileExists(strPath) Then
                Log("*** The Ardop TNC.exe is not found in the program directory. " & strPath & vbCr)
                MsgBox("The Ardop TNC.exe is not found in the program directory. " & strPath, MsgBoxStyle.Information)
                Me.Close()
                Exit Sub
            End If

            step_name = "Best channels"
            ' Load cached best channel parameters to file
            LoadBestChannelParameters()

            blnIsOpen = False

            step_name = "Menu set 1"
            If strCurrentSession = "Ardop Tortatra" Then
                Me.Text = " Ardop Tortatra Session - " & strMyCallsign
                blnPeerToPeer = False
                mnuBestChan.Enabled = True
                mnuNextChan.Enabled = True
                mnuForecast.Enabled = True
            ElseIf strCurrentSession = "Ardop Radio-only" Then
                Me.Text = " Ardop Tortatra Radio-only Session - " & strMyCallsign
                blnPeerToPeer = False
                mnuBestChan.Enabled = True
                mnuNextChan.Enabled = True
                mnuForecast.Enabled = True
            Else
                Me.Text = " Ardop Peer-to-Peer Session - " & strMyCallsign
                blnPeerToPeer = True
                mnuBestChan.Enabled = False
                mnuNextChan.Enabled = False
                mnuForecast.Enabled = False
            End If

            step_name = "Create Radio"
            ' create a radio for this session
            objRadio = New Radio("", 1500)

            ' Peer-to-peer takes precedence over radio-only when choosing the protocol session
            ' type.
            If blnPeerToPeer Then
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.P2P, True)
            ElseIf blnRadioOnlySession Then
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.RadioOnly, True)
            Else
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.CMS, True)
            End If
            objB2Protocol.B2PeerToPeer = blnPeerToPeer

            step_name = "Shell"
            Dim blnTNCReady As Boolean = True
            ' Now start the virtual TNC if it's not opened already
            If blnStartArdop Then
                ' A TNC process id saved by an earlier run is killed, if that process is still the
                ' TNC, before relaunching on the same port. Errors are ignored because the process
                ' may already be gone. The pause gives it time to exit.
                intTNCProcessId = objINIFile.GetInteger("Ardop TNC", "Process Id", -1)

                If intTNCProcessId <> -1 Then
                    Try
                        Dim p As Process
                        p = Process.GetProcessById(intTNCProcessId)
                        If p.ProcessName = Path.GetFileNameWithoutExtension(strArdopProgramName) Then
                            p.Kill()

                            Threading.Thread.Sleep(500)
                        End If
                    Catch
                        ' probably already gone
                    End Try
                    intTNCProcessId = -1
                    objINIFile.WriteInteger("Ardop TNC", "Process Id", intTNCProcessId)
                    objINIFile.Flush()
                End If

                Try
                    Dim strArguments As String

                    If blnArdop2 Then
                        strArguments = """" & strExecutionDirectory & strArdopProgramName & """ TCPIP " & intArdopCommandPort.ToString & " " & strArdopTNCAddress
                    Else
                        strArguments = """" & strExecutionDirectory & strArdopProgramName & """ TCPIP " & intArdopCommandPort.ToString & " " & strArdopTNCAddress
                    End If
                    ArdopLog("Launching ARDOP TNC: " & strArguments, True)
                    ' Shell returns the new process id, and 0 means it did not start. The id is
                    ' saved to the INI file so the next start or close can find the process. The 2
                    ' second pause gives the TNC time to open its port.
                    If blnLaunchARDOPShowTNC Then
                        intTNCProcessId = Shell(strArguments, AppWinStyle.NormalNoFocus)
                    Else
                        intTNCProcessId = Shell(strArguments, AppWinStyle.MinimizedNoFocus)
                    End If
                Catch ex As Exception
                    Exceptions("ArdopSession.Activated] " & ex.ToString(), True)
                    blnTNCReady = False
                End Try

                If blnTNCReady Then
                    If intTNCProcessId <= 0 Then
                        Log("*** Failure to start Ardop TNC.exe virtual TNC!" & vbCr)
                        MsgBox("Failure to start Ardop TNC.exe virtual TNC!", MsgBoxStyle.Critical, "Virtual  TNC Failure")
                        blnTNCReady = False
                    Else
                        objINIFile.WriteInteger("Ardop TNC", "Process Id", intTNCProcessId)
                        objINIFile.Flush()

                        Threading.Thread.Sleep(2000)
                    End If
                End If
            End If

            If blnTNCReady Then
                ' Now open the Ardop command port
                Dim blnSucceeded As Boolean = False
                ' Retries the command port every 200 ms for about 5 seconds while the TNC starts
                ' listening.
                Dim dttNow As Date = DateTime.Now.AddSeconds(5)
                While Not blnSucceeded And DateTime.Now < dttNow
                    blnSucceeded = OpenCommandPort()
                    If Not blnSucceeded Then
                        ArdopLog("Could not open command port.  Retrying", True)
                        Threading.Thread.Sleep(200)
                    End If
                End While

                If blnSucceeded Then
                    ArdopLog("Successfully opened command port to Ardop TNC.", True)
                Else
                    ArdopLog("*** Failure to open Command Port " & intArdopCommandPort.ToString & " to Ardop TNC at " & strArdopTNCAddress & vbCr & "Check and make sure port is unused." & vbCr, True)
                    Log("*** Failure to open Command Port " & intArdopCommandPort.ToString & " to Ardop TNC at " & strArdopTNCAddress & vbCr & "Check and make sure port is unused." & vbCr)
                    blnTNCReady = False
                End If
            End If

            If blnTNCReady Then
                step_name = "Open Data"
                ' Now open the Ardop data port
                If OpenDataPort() Then
                    ArdopLog("Successfully opened the data port.", True)
                Else
                    ArdopLog("*** Failure to open Data Port " & intArdopDataport.ToString & " to Ardop TNC. Check and make sure port is unused." & vbCr, True)
                    Log("*** Failure to open Data Port " & intArdopDataport.ToString & " to Ardop TNC. Check and make sure port is unused." & vbCr)
                    blnTNCReady = False
                End If
            End If

            If blnTNCReady Then
                step_name = "Send cmd 1"

                ' Start-up order matters: INITIALIZE, protocol, bandwidth, timeout and drive level
                ' first. From MYCALL on, each command is sent only if the previous one was
                ' acknowledged. CODEC TRUE comes last, and only its acknowledgement sets
                ' blnIsOpen.
                TNCCommandToSend("INITIALIZE")

                Threading.Thread.Sleep(200)             ' some wait for new TNCs

                TNCCommandToSend("PROTOCOLMODE ARQ")
                If blnArdop2 Then
                    TNCCommandToSend("ARQBW " & strArdopBandwidth)
                Else
                    ' Ardop 1 takes a "MAX" suffix, as in "ARQBW 2000MAX". Ardop 2 takes the plain
                    ' value, as in "ARQBW 2500".
                    TNCCommandToSend("ARQBW " & strArdopBandwidth & "MAX")
                End If
                ' Example: 10 call tries give ARQTIMEOUT 60.
                TNCCommandToSend("ARQTIMEOUT " & ((intArdopNumCallTries * 4) + 20).ToString)            ' total time = 4 seconds per try, plus 20 seconds of slop
                TNCCommandToSend("DRIVELEVEL " & intArdopDriveLevel.ToString)

                Dim blnMyCallSet As Boolean
                If blnRadioOnlySession And Not blnPeerToPeer Then
                    ' Radio-only sessions to an SOLRITRA register the base callsign with "-T" appended
                    ' instead of the full callsign.
                    blnMyCallSet = TNCCommandToSend("MYCALL " & GetBaseCallsign(strMyCallsign) & "-T")
                Else
                    blnMyCallSet = TNCCommandToSend("MYCALL " & strMyCallsign)
                End If

                If blnMyCallSet AndAlso TNCCommandToSend("GRIDSQUARE " & strMyGridSquare.ToUpper) Then
                    Dim blnCWIDSet As Boolean
                    If blnArdopMorseIdEnabled Then
                        blnCWIDSet = TNCCommandToSend("CWID TRUE")
                    Else
                        blnCWIDSet = TNCCommandToSend("CWID FALSE")
                    End If

                    If blnCWIDSet AndAlso TNCCommandToSend("AUTOBREAK TRUE") AndAlso TNCCommandToSend("LISTEN TRUE") Then
                        Dim strPTTPort As String

                        Dim blnCatActive As Boolean = blnArdop2
                        strPTTPort = objINIFile.GetString("Ardop TNC", "PTT Port", "External")

                        ' Finally open the port for audio
                        blnIsOpen = TNCCommandToSend("CODEC TRUE")
                        Threading.Thread.Sleep(200)             ' some wait for new TNCs
                    End If
                End If
            End If

            step_name = "Center Freq"
            Try
                Dim strFrequency As String
                strFrequency = txtCenterFrequency.Text
                ' Below 1.8 MHz the dial box is cleared. From 1.8 MHz up to 450 MHz, dial = center
                ' − 1.5 kHz (center 7102.000 gives dial 7100.500), and the protocol and radio are
                ' tuned. At 450 MHz and above nothing changes. A parse error is swallowed.
                If strFrequency Is Nothing OrElse KHzToHz(strFrequency) < 1800000 Then                         ' should be _above_ WARC band transmissions
                    txtDialFrequency.Clear()
                ElseIf KHzToHz(strFrequency) >= 1800000 And KHzToHz(strFrequency) < 450000000 Then
                    txtDialFrequency.Text = Format((KHzToHz(strFrequency) / 1000) - 1.5, "0.000")
                    If Not objB2Protocol Is Nothing Then
                        objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                    End If
                    If Not objRadio Is Nothing Then
                        objRadio.SetFrequency(KHzToHz(strFrequency), "", True)          ' and adjust the radio
                        objRadio.USBMod = True
                    End If
                End If
            Catch               ' probably a parse error of the center frequency string.  Just leave the dial frequency as is.
            End Try

            step_name = "Menu set 2"
            mnuArdop.Enabled = True
            Cursor = Cursors.Default
            If blnIsOpen Then
                If Not blnPeerToPeer Then
                    lblStatus.Text = "Disconnected"
                    Log("*** ARDOP Tortatra session" & vbCr)
                    mnuChannelSelection.Enabled = True
                    mnuMap.Enabled = True

                Else
                    lblStatus.Text = "Disconnected/Listening"
                    Log("*** ARDOP peer-to-peer session" & vbCr)

                    mnuChannelSelection.Enabled = False
                    mnuMap.Enabled = False
                End If
                blnInbound = True
                ' Start stays disabled for 8 seconds. tmrPoll enables it once this time passes and
                ' logs "Ready to start calling".
                dttEnableStart = Now.AddSeconds(8)          ' block starts for a few seconds
                EnableStart(False)
                Dim strRadioDescription As String = GetRadioDescription()

                If strRadioDescription <> "" Then
                    Log("*** Using " & strRadioDescription & vbCr)
                Else
                    Log("*** No radio has been selected." & vbCr)
                End If
                If blnRadioOnlySession Then
                    Log("*** Radio-only session" & vbCr)
                End If
                If blnArdop2 Then
                    Log("*** ARDOP 2 enabled" & vbCr)
                End If

                Log("*** Waiting for TNC to initialize..." & vbCr)

            Else
                ' On failure dttEnableStart keeps its value a year ahead, so tmrPoll never enables
                ' Start in this session.
                lblStatus.ForeColor = Color.Red
                lblStatus.Text = "TNC initialization failed"
                mnuStart.Enabled = False
            End If

            ' Get the toolbox in front again
            BringToFront()
        Catch ex As Exception
            Exceptions("Exception in Ardop_Activated (" & step_name & ") " & Err.Description, True)
            MsgBox("Exception: " & Err.Description)
        End Try

    End Sub

    ' Return whether the session is active
    Public Function Active() As Boolean Implements Session.Active
        Return blnActive
    End Function
    Public Sub CenterFrequency(strCenterFrequency As String) Implements Session.CenterFrequency
        txtCenterFrequency.Text = strCenterFrequency
    End Sub

    Public Sub CloseSession() Implements Session.CloseSession
        ArdopLog("CloseSession called", True)
        Me.Close()
    End Sub

    ''' <summary>
    ''' mnuStop is enabled exactly when Start is disabled, so this is True while a call or scan is
    ''' active.
    ''' </summary>
    Public Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
        Return mnuStop.Enabled                          ' The only active thread is trying to connect.
    End Function

    Public Function Radio() As Radio Implements Session.Radio
        Return objRadio
    End Function

    ''' <summary>
    ''' The callsign changed without a known frequency pairing, so the quality box is blanked.
    ''' </summary>
    Public Sub RemoteCallsign(strRemoteCallsign As String) Implements Session.RemoteCallsign
        txtRemoteCallsign.Text = strRemoteCallsign
        txtBearing.Text = LookupChannelBearing(strRemoteCallsign)
        SetPathQuality(-1)
    End Sub

    Public Sub ShowSession() Implements Session.ShowSession
        DialogForeground(Me)
    End Sub

    ''' <summary>
    ''' Start and the favorites controls follow blnEnable, while Stop and Abort take the opposite
    ''' state. Channel selection and map stay off in peer-to-peer sessions. The progress bar is
    ''' always reset.
    ''' </summary>
    Private Sub EnableStart(blnEnable As Boolean)
        ' Set up menus and fields for an open session (making it so) in the given state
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
        mnuStop.Enabled = Not blnEnable
        mnuAbort.Enabled = Not blnEnable            ' abort is allowed if anything is going on
        pbTransfer.Value = 0
    End Sub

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
                                        Optional strRelayOne As String = "", Optional strRelayTwo As String = "") Implements Session.StartAutomaticConnection

    End Sub

    ''' <summary>
    ''' Sends one command and blocks the calling thread, polling blnCmd every 10 ms until
    ''' OnTNCCommandResponse sees an acknowledgement. If there is no command port object, it returns
    ''' True without sending. If the port has dropped, the session is restarted and True is
    ''' returned. With blnEnableCmdTimeout cleared, the wait has no limit.
    ''' </summary>
    Public Function TNCCommandToSend(strCommand As String) As Boolean Implements Session.TNCCommandToSend

        ' Send a text command to the Ardop TNC
        ' Return True if acknowledged in a reasonable time

        If objIPPortCommands Is Nothing Then
            Return True                     ' this can be caught up with.  Just exit with true
        End If

        ' Cleared before sending so that an acknowledgement left over from an earlier command is
        ' not taken as the reply to this one.
        blnCmd = False                      ' could have just change.  Clear flag

        If Not (objIPPortCommands.Connected) Then
            ArdopLog("TNCCommandToSend command port closed.  Restart session.", True)
            RestartSession(True)                     ' that's a real problem somewhere
            Return True
        End If

        ArdopLog("Out: " & strCommand, True)
        Try
            objIPPortCommands.Send(GetBytes(strCommand & vbCr))
        Catch
            ArdopLog("TNCCommandToSend exception: " & Err.Description, True)
            RestartSession(True)
            Return False
        End Try

        Threading.Thread.Sleep(10)                  ' wait a bit

        strLastCommand = strCommand

        ' Option Compare Text makes these comparisons case-insensitive, so the "DISCONNECT" sent
        ' from Stop and the tmrPoll also returns here without waiting for a reply.
        If strCommand = "Disconnect" Or strCommand = "Robust True" Or strCommand = "Robust False" Or strCommand = "CLOSE" Then
            ' These are expected to produce varied responses, or no response.  Just accept these
            blnCmd = True
            Return True
        End If  ' Most other commands return with a "Cmd:" response parsed by OnTNCCommandResponse.

        ' With the timeout enabled, 10 seconds without an acknowledgement restarts the whole
        ' session and returns False.
        Dim dttNow As Date = Now.AddSeconds(10)         ' Total time before running watchdog restart
        While True
            Threading.Thread.Sleep(10)
            If blnCmd Then
                Return True
            ElseIf blnEnableCmdTimeout Then
                If dttNow < Now Then
                    ArdopLog("TNCCommandToSend command timeout.  Restart session.", True)
                    RestartSession(True)
                    Return False
                End If
            End If
        End While
    End Function

    ''' <summary>
    ''' Runs from the command-port socket event. Any first token other than the unsolicited notices
    ''' BUFFER, BUSY, NEWSTATE, PTT, PENDING and STATUS counts as a command acknowledgement. BUFFER,
    ''' BUSY and PTT are not written to the log. Only the queued status letters reach the UI;
    ''' tmrPoll processes them later.
    ''' </summary>
    Private Sub OnTNCCommandResponse(s As Object, e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPortCommands.OnDataIn
        ' Handle responses from the TNC to commands

        Dim strResponse As String
        strResponse = e.Text.Trim

        If strResponse = "" Then Exit Sub

        ' Tokens are upper-cased, and strTokens(1) is read only inside the branch where at least
        ' two tokens exist.
        Dim strTokens As String() = strResponse.ToUpper.Split(" ")
        If strTokens(0) <> "BUFFER" And strTokens(0) <> "BUSY" And strTokens(0) <> "NEWSTATE" And strTokens(0) <> "PTT" And strTokens(0) <> "PENDING" And strTokens(0) <> "STATUS" Then
            blnCmd = True
        End If
        If strTokens(0) <> "BUFFER" And strTokens(0) <> "BUSY" And strTokens(0) <> "PTT" Then
            ArdopLog("In:  " & strResponse, True)
        End If
        ' decode significant responses.  Most set flags
        If strTokens.Length > 1 Then
            Select Case strTokens(0)
                Case "PTT"
                    If Not objRadio Is Nothing Then
                        objRadio.PTT(strTokens(1))
                    End If
                Case "NEWSTATE"
                    ' Queued as "C" plus the state name for OnNewLinkStatus. DISC and OFFLINE also
                    ' force PTT off so the radio cannot be left keyed.
                    queTNCStatus.Enqueue("C" & strTokens(1))
                    If strTokens(1).Trim.ToUpper = "DISC" Or strTokens(1).Trim.ToUpper = "OFFLINE" Then
                        If Not IsNothing(objRadio) Then
                            objRadio.PTT(False)
                        End If
                    End If
                Case "CONNECTED"
                    intInputPacketSize = 0
                    intInputDataLen = 0

                    ' The remote callsign comes from the CONNECTED line. An optional third token
                    ' is the negotiated bandwidth, and "0" means none was reported.
                    strRemoteCallsign = strTokens(1).Replace("-0", "")                            ' Tortatra does not use -0.  This is to remove -0 resultant from ARQCALL comand

                    queTNCStatus.Enqueue("D")
                    If strTokens.Length > 2 Then
                        If strTokens(2) <> "0" Then
                            queTNCStatus.Enqueue("B" & strTokens(2))
                        End If
                    End If
                Case "BW"
                    If strTokens(1) <> "0" Then
                        queTNCStatus.Enqueue("B" & strTokens(1))
                    End If
                Case "FAULT"
                    queTNCStatus.Enqueue("F" & strResponse)
                Case "SPEEDTEST"
                    MsgBox("Computer speed test result: " & strTokens(1), MsgBoxStyle.Information)
                Case "BUSY"
                    If strTokens(1) = "TRUE" Then
                        blnBusy = True
                    Else
                        blnBusy = False
                    End If

                    If blnBusy Then
                        queTNCStatus.Enqueue("AChannel Busy")
                    Else
                        queTNCStatus.Enqueue("AChannel Free")
                    End If
                Case "BUFFER"
                    ' number of bytes still unacknowledged
                    Try
                        ' BUFFER reports bytes the TNC still holds. Bytes sent = queued minus
                        ' pending, floored at 0. Example: 1200 queued and BUFFER 300 reports 900
                        ' sent. A non-numeric count is logged, not thrown.
                        Dim intBytesPending As Integer = Math.Max(0, CInt(strTokens(1)))   ' just make sure it's not negative.  Should never be
                        intPendingOutputBytes = intBytesPending
                        Dim intCntBytes As Integer = Math.Max(0, intBytesQueued - intBytesPending)
                        OnTNCBytesSent(intCntBytes)                                         ' send this as bytes sent.  
                    Catch
                        Exceptions("[ArdopSession.OnWmCommandResponse] BUFFERS response: " & strResponse, True)
                    End Try
                Case "OFFSET"       ' audio offset inbound.  Display the offset
                    intOffset = strTokens(1)
                Case "MONCALL"
                    OnArdopCallsignHeard(strResponse)
            End Select
        Else
            ' Single-token responses. DISCONNECTED cancels any scheduled disconnect, clears
            ' reassembly state and queues a "Channel Free" so the busy label is reset.
            Select Case strTokens(0)
                Case "CANCELPENDING"
                    blnCallPending = False
                Case "CMD"
                    blnCmd = True
                Case "DISCONNECTED"
                    intOffset = 0
                    blnSuppressEcho = False
                    dttDisconnect = Date.MaxValue
                    dttEndSession = Now
                    queTNCStatus.Enqueue("AChannel Free")          ' send an invalidated channel free here
                    blnRequestBusy = True
                    blnInbound = True
                    pbTransfer.Value = 0
                    intInputPacketSize = 0
                    intInputDataLen = 0
                Case "PENDING"
                    blnCallPending = True
            End Select
        End If

    End Sub

    Private Sub InitProgressBar()
        ' Reset all the variables for displaying the progress bar

        intMsgTransmitBytes = 0
        intMsgReceiveBytes = 0
        pbTransfer.Value = 0                        ' Reset the progress bar
        blnBinaryTransfer = False                   ' no binary transfers here
        enmMsgTransferState = MsgTransferState.Idle
    End Sub

    ''' <summary>
    ''' Value is clamped to Maximum because a ProgressBar throws when Value exceeds Maximum.
    ''' </summary>
    Private Sub OnProgressUpdate() Handles Me.UpdateProgress
        If InvokeRequired Then
            If Not blnFormClosing Then
                BeginInvoke(New MethodInvoker(AddressOf OnProgressUpdate))
            End If
            Return
        End If

        Dim intBytes As Integer

        ' Use the convention that we update maximum on start of message, then value related to that as the 
        ' transfer makes progress.  The convention is that direction can change only at start of message, 
        ' so we know the maximum doesn't change except at start of message.

        If enmMsgTransferState = MsgTransferState.Receiving Then
            intBytes = intMsgReceiveBytes
            If pbTransfer.Maximum >= intBytes Then
                pbTransfer.Value = intBytes
            Else        ' An inconsistency or procotol fail if this is triggered.
                pbTransfer.Value = pbTransfer.Maximum
            End If
        Else
            intBytes = intMsgTransmitBytes
            If pbTransfer.Maximum >= intBytes Then
                pbTransfer.Value = intBytes
            Else        ' An inconsistency or procotol fail if this is triggered.
                pbTransfer.Value = pbTransfer.Maximum
            End If
        End If

    End Sub

    ''' <summary>
    ''' A size of 0 keeps the previous Maximum. Receiving fills the bar right to left and sending
    ''' fills it left to right, so the direction shows who is transferring.
    ''' </summary>
    Private Sub OnB2MsgTransfer(intSize As Integer, enmXfer As MsgTransferState) Handles objB2Protocol.B2MsgTransfer
        ' Reset for a new message of intsize.  Direction is Sending for B2F (local client), Receiving for FBB (remote server)
        ' who is sending the message.  (Confusing, backwards.)

        pbTransfer.Value = 0            ' reset the progress bar
        If intSize > 0 Then             ' assign a max
            pbTransfer.Maximum = intSize
        End If

        enmMsgTransferState = enmXfer
        If enmXfer = MsgTransferState.Receiving Then
            ' we are receiving from the Tortatra remote station.  
            intFullReceiveSize = intSize
            intFullSendSize = 0
            intMsgReceiveBytes = 0
            pbTransfer.RightToLeft = Windows.Forms.RightToLeft.Yes
            pbTransfer.RightToLeftLayout = True
        Else
            ' We are sending to the Tortatra remote station.
            intFullReceiveSize = 0
            intFullSendSize = intSize
            intMsgTransmitBytes = 0
            intBytesQueued = 0
            pbTransfer.RightToLeft = Windows.Forms.RightToLeft.Inherit
            pbTransfer.RightToLeftLayout = False
        End If

        dttTransferStart = Date.UtcNow
    End Sub

    ''' <summary>
    ''' This handler and OnB2SendingBinary both handle B2TransferBinary. When binary transfer ends,
    ''' the progress counters are reset as well as the echo flag.
    ''' </summary>
    Private Sub OnB2TransferBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnBinaryTransfer = blnValue            ' Save this state

        If Not blnValue Then InitProgressBar()
    End Sub

    ''' <summary>
    ''' intBytes is a running count (queued minus pending), so only its change is added to the
    ''' session total. The outbound figure is capped at the message size.
    ''' </summary>
    Private Sub OnTNCBytesSent(intBytes As Integer)

        ' Process Bytes Sent to the TNC.
        ' For Ardop we only understand how many bytes are queued to send.  We can deduce how many are transferred.

        If enmMsgTransferState = MsgTransferState.Sending And blnBinaryTransfer Then     ' update the progress bar
            If intBytes <> intMsgTransmitBytes Then
                intTotalSessionBytes += intBytes - intMsgTransmitBytes
                intMsgTransmitBytes = intBytes

                RaiseEvent UpdateProgress()

                Dim intBPM As Integer = 0
                Dim dblMinutes As Double = (DateTime.UtcNow - dttTransferStart).TotalMinutes
                ' 0.03 minutes is about 1.8 seconds. Example: 3000 bytes after 1.5 minutes gives
                ' 2000 BPM.
                If dblMinutes >= 0.03 Then      ' 2 seconds minimum profiling
                    intBPM = Convert.ToInt32(intMsgTransmitBytes / dblMinutes)
                End If

                ' We don't get confirmation when bytes are transmitted/acknowledged by the other side.  Just
                ' assume it's all been shipped at the time we lose track of it.

                Dim intSendReceive As Integer = Math.Min(intMsgReceiveBytes, intFullReceiveSize)
                Dim intSendTransmit As Integer = Math.Min(intBytes, intFullSendSize)
                queBufferStatus.Enqueue(GetBytes("In: " & intSendReceive.ToString & "/" & intFullReceiveSize.ToString _
                                                 & "  Out: " & intSendTransmit.ToString & "/" & intFullSendSize.ToString _
                                                 & "  BPM: " & intBPM.ToString))
            End If
        End If
    End Sub


    ''' <summary>
    ''' intBytes here is one frame's payload, so it is added, not compared. The message count is
    ''' capped at the announced size; the session total is not.
    ''' </summary>
    Private Sub OnTNCBytesReceived(intBytes As Integer)

        ' Process Bytes Received by the TNC.
        ' For Ardop we only understand how many bytes are queued to send.  We can deduce how many are transferred.

        If enmMsgTransferState = MsgTransferState.Receiving And blnBinaryTransfer Then     ' update the progress bar
            intTotalSessionBytes += intBytes
            intMsgReceiveBytes = Math.Min(intMsgReceiveBytes + intBytes, intFullReceiveSize)  ' don't allow more than the known message for the progress bar
            RaiseEvent UpdateProgress()

            Dim intBPM As Integer = 0
            Dim dblMinutes As Double = (DateTime.UtcNow - dttTransferStart).TotalMinutes
            If dblMinutes >= 0.03 Then      ' 2 seconds minimum profiling
                intBPM = Convert.ToInt32(intMsgReceiveBytes / dblMinutes)
            End If

            ' We don't get confirmation when bytes are transmitted/acknowledged by the other side.  Just
            ' assume it's all been shipped at the time we lose track of it.

            Dim intMin As Integer = intMsgTransmitBytes
            queBufferStatus.Enqueue(GetBytes("In: " & intMsgReceiveBytes.ToString & "/" & intFullReceiveSize.ToString _
                                             & "  Out: " & intMin.ToString & "/" & intFullSendSize.ToString _
                                             & "  BPM: " & intBPM.ToString))
        End If
    End Sub

    ''' <summary>
    ''' Appends a line of callsign, "|" and the center in kHz with three decimals to the peer
    ''' station file. It does this only in peer-to-peer sessions with a valid callsign and a numeric
    ''' center of at least 1800 kHz. An exact duplicate line is not added again.
    ''' </summary>
    Private Sub AddStationToP2PFile()
        ' Make sure this station is listed in the peer-to-peer file if we are a p2p client
        If blnFormClosing Then Exit Sub
        If Not blnPeerToPeer Then Exit Sub
        Dim strCallsign As String = txtRemoteCallsign.Text.Trim.ToUpper
        If Not objSELSALORInterop.IsValidCallsign(strCallsign) Then Exit Sub

        Try
            If IsNumeric(txtCenterFrequency.Text) Then
                ' This value is kHz held in a Double.
                Dim intFrequency As Double = ConvertStringToDouble(txtCenterFrequency.Text, "ARDOP frequency 1")
                If intFrequency < 1800 Then Exit Sub
                Dim strFile As String
                If My.Computer.FileSystem.FileExists(strDataDirectory & "Ardop Peer Stations.dat") Then
                    strFile = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Ardop Peer Stations.dat")
                Else
                    strFile = ""
                End If

                Dim strEntry As String = strCallsign & "|" & ConvertDoubleToString(intFrequency, "0.000") & vbCrLf
                If ((vbCrLf & strFile).IndexOf(vbCrLf & strEntry) <> -1) Then Exit Sub              ' Already there 
                strFile &= strEntry
                My.Computer.FileSystem.WriteAllText(strDataDirectory & "Ardop Peer Stations.dat", strFile, False)
            End If
        Catch
            Exceptions("[ArdopSession.AddStationToP2PFile] " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Carriage returns become CR LF for the text box, and each entry is also written to the events
    ''' log with a mode prefix.
    ''' </summary>
    Private Sub Log(strEntry As String)
        If strEntry Is Nothing Then Exit Sub
        If blnFormClosing Then Exit Sub
        ' Write to the log file and echo to display
        Try
            txtArdopSession.AppendText(strEntry.Replace(vbCr, vbCrLf))
            If Not blnPeerToPeer Then
                EventsLog("*** Ardop SELSALOR " & strEntry, True)
            Else
                EventsLog("*** Ardop P2P " & strEntry, True)
            End If
        Catch
        End Try ' Could be a cross-thread exception
    End Sub

    Private Sub mnuAbort_Click(sender As Object, e As EventArgs) Handles mnuAbort.Click
        If blnFormClosing Then Exit Sub
        ' Disabled before sending so a second Abort cannot be queued while the first is in
        ' progress.
        mnuAbort.Enabled = False            ' Race condition can allow reenabled.  Just disallow
        TNCCommandToSend("ABORT")           ' aborts the current call or send
        blnInbound = True
    End Sub

    Private Sub mnuCenterFrequency_Click(sender As Object, e As EventArgs) Handles mnuCenterFrequency.Click
        If blnFormClosing Then Exit Sub
        txtCenterFrequency.Focus()
    End Sub

    Private Sub mnuChannelSelection_Click(sender As Object, e As EventArgs) Handles mnuChannelSelection.Click

        If blnFormClosing Then Exit Sub
        If Not blnPeerToPeer Then
            Dim imfSelector As HFChannelSelector = New HFChannelSelector
            Dim stcSelection As HFChannel = imfSelector.ShowSelector(40, 43, objRadio)

            ' set the channel in any event.  If a channel is selected, set it; otherwise keep the one we have
            SetChannel(stcSelection)
        Else
            Dim pf = New P2PChannelSelector()
            pf.ShowDialog()
        End If

        ' At this point we've changed the favorites path qualities.  Show this in the
        ' favorites list.  We do this whether favorites are displayed or not.  It doesn't change
        ' the favorites order, so shouldn't affect the display.
        If blnRecomputeFavoritePaths Then
            RecomputeFavoritesPaths()
        End If

    End Sub

    ''' <summary>
    ''' The bandwidth is sent to the TNC before any frequency change. Mode must be numeric, as it
    ''' also sets intChannelBandwidth; otherwise the exception is logged. The display fields change
    ''' only above 1.8 MHz, for example 7102000 Hz gives center 7102.000 and dial 7100.500.
    ''' </summary>
    Private Sub SetChannel(stcChannel As HFChannel)
        ' Change active channel to the given parameters
        If Not Me Is Nothing Then
            If blnFormClosing Then Exit Sub
        End If

        Try

            If stcChannel Is Nothing Then Exit Sub
            If stcChannel.Mode Is Nothing Then Exit Sub
            If stcChannel.Mode = "" Then Exit Sub

            If blnArdop2 Then
                TNCCommandToSend("ARQBW " & stcChannel.Mode.ToString)       ' bandwidth has to be set first
            Else
                TNCCommandToSend("ARQBW " & stcChannel.Mode.ToString & "MAX")
            End If
            intChannelBandwidth = Convert.ToInt32(stcChannel.Mode)

            If stcChannel.Frequency > 1800000 Then
                txtRemoteCallsign.Text = stcChannel.Callsign
                txtCenterFrequency.Text = Format(ConvertIntToDouble(stcChannel.Frequency) / 1000, "0.000")
                txtDialFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "ARDOP frequency 2") - 1.5, "0.000")
                txtBearing.Text = Format(stcChannel.Bearing, "000")
                SetPathQuality(stcChannel.PathQuality)        ' paint the quality number
            End If

            ' The radio and protocol are retuned from the center box even when the display fields
            ' were left unchanged.
            If KHzToHz(txtCenterFrequency.Text) > 0 And Not objRadio Is Nothing Then
                objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True)         ' tell the radio to change frequencies
                objRadio.USBMod = True
                If Not objB2Protocol Is Nothing Then
                    objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                End If
            End If
        Catch
            If Not Me Is Nothing Then
                If blnFormClosing Then Exit Sub
            End If
            Exceptions("ArdopSession.SetChannel exception: " & Err.Description, True)
        End Try
    End Sub


    Private Sub mnuDial_Click(sender As Object, e As EventArgs) Handles mnuDial.Click
        ' User clicked on dial, gave focus back to center.  The change command activated with .Leave, and they can't
        ' type in the dial frequency any more.
        If blnFormClosing Then Exit Sub
        txtCenterFrequency.Focus()
    End Sub
    ''' <summary>
    ''' The speed test runs only when idle. Its result arrives as a SPEEDTEST response and is shown
    ''' in a message box.
    ''' </summary>
    Private Sub mnuDSPSpeedTest_Click(sender As Object, e As EventArgs) Handles mnuDSPSpeedTest.Click
        If blnFormClosing Then Exit Sub
        If mnuStart.Enabled Then
            If Not objSession Is Nothing Then
                objSession.TNCCommandToSend("Speedtest")
            End If
        Else
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Exclamation)
        End If

    End Sub
    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        ArdopLog("Exit clicked", True)
        Me.Close()
    End Sub

    Private Sub mnuRadioSetup_Click(sender As Object, e As EventArgs) Handles mnuRadioSetup.Click
        If blnFormClosing Then Exit Sub
        If objRadio Is Nothing Then
            objRadio = New Radio("", 1500)
        End If

        ' A True return restarts the session, so none of the retuning below runs.
        If objRadio.Edit("") Then
            ArdopLog("Radio setup exited.  Restart session.", True)
            RestartSession(True)
            Return          ' bag out because everything else will fail here
        End If

        Dim strFrequency As String
        strFrequency = txtCenterFrequency.Text
        If KHzToHz(strFrequency) < 1800000 Then                         ' should be _above_ WARC band transmissions
            txtDialFrequency.Clear()
            Return
        End If

        If KHzToHz(strFrequency) >= 1800000 And KHzToHz(strFrequency) < 450000000 Then
            txtDialFrequency.Text = Format((KHzToHz(strFrequency) / 1000) - 1.5, "0.000")
            If Not objRadio Is Nothing Then
                objRadio.SetFrequency(KHzToHz(strFrequency), "", True)          ' and adjust the radio
                objRadio.USBMod = True
            End If

            If Not objB2Protocol Is Nothing Then
                objB2Protocol.SetFrequency(txtCenterFrequency.Text)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Checks run in this order: callsign, dial frequency, US band legality, then busy channel. The
    ''' dial box is empty below 1.8 MHz, so the numeric check also rejects low center frequencies.
    ''' </summary>
    Private Sub mnuStart_Click(sender As Object, e As EventArgs) Handles mnuStart.Click
        Dim intBandwidth As Integer

        If blnFormClosing Then Exit Sub
        objINIFile.WriteString("Ardop TNC", "Last Session", FormatNetTime())

        enmChannelSkipState = ChannelSkipState.Idle
        lblChannelScan.Text = ""

        If Not objSELSALORInterop.IsValidCallsign(txtRemoteCallsign.Text) Then
            MsgBox("A valid amateur callsign is required.", MsgBoxStyle.Information)
            txtRemoteCallsign.Focus()
            Exit Sub
        End If

        If Not IsNumeric(txtDialFrequency.Text) Then
            MsgBox("Invalid frequency.  Enter center frequency in KHz", MsgBoxStyle.Information, "Invalid frequency")
            Exit Sub
        End If

        If IsUSham(strMyCallsign) Then
            Dim dblFrequency As Double = ConvertStringToDouble(txtCenterFrequency.Text.Trim, "ARDOP frequency 3")

            ' The peer-to-peer legality check uses the configured TNC bandwidth; SOLRITRA calls use the
            ' selected channel's bandwidth.
            If blnPeerToPeer Then
                intBandwidth = Convert.ToInt32(strArdopBandwidth)
            Else
                intBandwidth = intChannelBandwidth
            End If
            Dim strError As String = CheckLegalUSFrequency(dblFrequency, intBandwidth, blnPeerToPeer)
            If strError <> "" Then
                If MessageBox.Show(strError, "Invalid frequency", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                    Log("*** Connection cancelled" & vbCr)
                    Exit Sub
                End If
            End If
        End If

        If lblBusy.Text.IndexOf("Busy") > -1 Then
            If New BusyChannel().ShowDialog(Me) = DialogResult.Cancel Then
                Log("*** Connection cancelled." & vbCr)
                Exit Sub
            End If
        End If

        EnableStart(False)                          ' will re-enable on disconnect or completion
        ' Status and data queued before the call are discarded so they cannot be applied to the
        ' new link.
        queTNCData.Clear()
        queTNCStatus.Clear()
        queBufferStatus.Clear()
        intInputDataLen = 0
        intInputPacketSize = 0
        If Not IsNothing(objRadio) And txtCenterFrequency.Text <> "" Then
            ' Center kHz times 1000 gives Hz.
            objRadio.SetFrequency(CInt(ConvertStringToDouble(txtCenterFrequency.Text, "ARDOP frequency 4") * 1000), "", True)
            objRadio.USBMod = True
        End If
        objB2Protocol.ResetSession()                                                                ' in case the last session wedged.
        objB2Protocol.SetFrequency(txtCenterFrequency.Text)       ' and the current frequency indication here and in B2
        objUsageStats.CountConnection()

        If blnPeerToPeer Then
            objB2Protocol.SetCurrentDownloadServer("Peer-to-peer:" & txtRemoteCallsign.Text.Trim)
            objUsageStats.CountConnectionP2P()
        Else
            objB2Protocol.SetCurrentDownloadServer("SOLRITRA:" & txtRemoteCallsign.Text.Trim)
            If blnRadioOnlySession Then
                objUsageStats.CountConnectionRadio()
            Else
                objUsageStats.CountConnectionCMS()
            End If
        End If

        Log("*** Calling " & txtRemoteCallsign.Text.Trim() & vbCr)
        blnConnecting = True
        ' Cleared before ARQCALL so the resulting connection is treated as outbound.
        blnInbound = False
        dttDisconnect = Date.MaxValue
        TNCCommandToSend("ARQCALL " & txtRemoteCallsign.Text.Trim & " " & intArdopNumCallTries.ToString)
        AddStationToP2PFile()
    End Sub

    ''' <summary>
    ''' During a channel scan, Stop only ends the scan. Otherwise it sends BREAK, waits one second
    ''' with the UI blocked, then sends DISCONNECT.
    ''' </summary>
    Private Sub mnuStop_Click(sender As Object, e As EventArgs) Handles mnuStop.Click
        If blnFormClosing Then Exit Sub
        mnuStop.Enabled = False         ' Race condition can allow reenabled.  Just disallow

        If enmChannelSkipState <> ChannelSkipState.Idle Then
            enmChannelSkipState = ChannelSkipState.Idle
            EnableStart(True)
            lblChannelScan.Text = ""
        Else
            TNCCommandToSend("BREAK")
            Threading.Thread.Sleep(1000)
            TNCCommandToSend("DISCONNECT")
        End If
    End Sub

    Private Sub mnuTNCSetup_Click(sender As Object, e As EventArgs) Handles mnuTNCSetup.Click
        If blnFormClosing Then Exit Sub
        Dim sscSetup = New ArdopSetup
        If sscSetup.ShowDialog() = DialogResult.OK Then
            ' restart the TNC with new settings
            ArdopLog("TNC setup closed.  Restart session.", True)
            RestartSession(True)                 ' restart with new settings
        End If
    End Sub

    Private Sub mnuTransmitLevelTest_Click(sender As Object, e As EventArgs) Handles mnuTransmitLevelTest.Click
        If blnFormClosing Then Exit Sub
        If mnuStart.Enabled Then
            If Not (objSession Is Nothing) And Not objRadio Is Nothing Then
                objSession.TNCCommandToSend("DRIVELEVEL " & intArdopDriveLevel.ToString)
                objSession.TNCCommandToSend("TwoToneTest")
            End If
        Else
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Exclamation)
        End If

    End Sub

    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
        ' This side wants to disconnect abnormally.

        TNCCommandToSend("ABORT")
    End Sub

    ''' <summary>
    ''' Frames one protocol block for the data port as a 2-byte big-endian length followed by the
    ''' bytes. For example, 300 bytes gets the header 0x01 0x2C. The masks keep only 16 bits, so a
    ''' block must be at most 65535 bytes. The block is dropped if the data port is not connected.
    ''' </summary>
    Private Sub OnB2DataToSend(bytData() As Byte) Handles objB2Protocol.B2DataToSend
        ' Add the Ardop data framing to the data and send
        If blnFormClosing Then Exit Sub
        If Not objIPPortData.Connected Then Exit Sub
        Dim intBytes As Integer = bytData.Count
        ' The block size becomes the pending count, so a scheduled disconnect waits until a BUFFER
        ' response reports the TNC buffer empty.
        intPendingOutputBytes = intBytes
        Dim bytSend(intBytes + 1) As Byte
        bytSend(0) = (intBytes And 65280) >> 8
        bytSend(1) = intBytes And 255
        System.Buffer.BlockCopy(bytData, 0, bytSend, 2, intBytes)

        objIPPortData.DataToSendB = bytSend

        ' Running total of bytes handed to the TNC. A BUFFER response subtracts the still-pending
        ' count from it to get bytes sent.
        intBytesQueued += intBytes              ' update for progress bar
        If Not blnSuppressEcho Then
            Log("   " & GetString(bytData, 0, -1))
        End If

    End Sub

    ''' <summary>
    ''' Reassembles data-port frames. Each frame is a 2-byte big-endian count followed by that many
    ''' bytes: a 3-character tag and then the payload. The two count bytes are not stored in
    ''' bytInputData. Example: header 0x00 0x0B gives 11 bytes, which is "ARQ" plus 8 payload bytes.
    ''' intInputPacketSize = 0 means the next bytes start a new frame.
    ''' </summary>
    Private Sub OnDataIn(s As Object, e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPortData.OnDataIn
        If blnFormClosing Then Exit Sub
        Dim intLength As Integer, i As Integer

        If Not blnConnected Then
            ArdopLog("Data received while not connected.", True)
        End If

        ' Process incoming data from the ARDOP data connection.  All commands start with three ascii characters followed by other data to the end of the current data bytes
        intLength = e.TextB.Length

        ' Keep assembling a block of data for the current command.  One read can hold the end of one
        ' packet and the start of the next, and the 2 count bytes can arrive split across reads.
        Dim bytIn() As Byte = e.TextB
        Dim intPos As Integer = 0
        While intPos < intLength
            If intInputPacketSize = 0 Then             ' new pakcet starting.  Collect the 2 count bytes first
                If intInputDataLen = 0 Then ReDim bytInputData(1)
                bytInputData(intInputDataLen) = bytIn(intPos)
                intInputDataLen += 1
                intPos += 1
                If intInputDataLen < 2 Then Continue While

                ' Start assembling a packet
                intInputPacketSize = (CInt(bytInputData(0)) << 8) + bytInputData(1)     ' total length of packet including header
                intInputDataLen = 0
                If intInputPacketSize > 0 Then
                    ReDim bytInputData(intInputPacketSize - 1)
                End If
                Continue While
            End If

            ' add to existing packet
            Dim intCopy As Integer = Math.Min(intLength - intPos, intInputPacketSize - intInputDataLen)
            System.Buffer.BlockCopy(bytIn, intPos, bytInputData, intInputDataLen, intCopy)
            intInputDataLen += intCopy
            intPos += intCopy

            ' Only ARQ frames carry session data. Their payload (size minus the 3 tag bytes) is queued
            ' for tmrPoll, so the protocol always runs on the form's thread. IDF frames are discarded
            ' without logging.
            If intInputDataLen >= intInputPacketSize Then           ' done.  Deliver it
                If intInputPacketSize < 3 Then
                    ArdopLog("Received packet length is too short: " & intInputPacketSize.ToString, True)
                Else
                    Dim bytID(2) As Byte
                    System.Buffer.BlockCopy(bytInputData, 0, bytID, 0, 3)
                    Dim strID As String = ByteArrayToString(bytID)
                    If strID = "ARQ" Then   ' ARQ data frame
                        Dim bytPayload(intInputPacketSize - 4) As Byte
                        System.Buffer.BlockCopy(bytInputData, 3, bytPayload, 0, intInputPacketSize - 3)  ' note intLentgth already -2 from Ardop header length
                        OnTNCBytesReceived(intInputPacketSize - 3)                                                  ' update the progress bars

                        queTNCData.Enqueue(bytPayload)
                    ElseIf strID <> "IDF" Then
                        ArdopLog("Unexpected data tag: " & strID, True)
                    End If
                End If
                intInputDataLen = 0
                intInputPacketSize = 0
            End If
        End While

    End Sub

    Private Sub B2TextInput(strText As String) Handles objB2Protocol.B2TextInput
        objB2Protocol.B2DataReceived(GetBytes(strText))
    End Sub

    ''' <summary>
    ''' Delay is the longest a disconnect waits for the TNC buffer to drain, never less than 2
    ''' seconds. tmrPoll sends the actual DISCONNECT.
    ''' </summary>
    Private Sub OnB2Disconnect(Optional Delay As Integer = 5, Optional Break As Boolean = False, Optional blnHardDisconnect As Boolean = False) Handles objB2Protocol.B2Disconnect
        If blnFormClosing Then Exit Sub
        ArdopLog("Schedule disconnect in " & Delay.ToString & " seconds.", True)
        If Break Then
            TNCCommandToSend("BREAK")
        End If
        If Delay < 2 Then Delay = 2         ' Bug in Ardop 1.0.1.0.6 causes tail.  Last half second is often not sent.
        dttDisconnect = Now.AddSeconds(Delay)       ' when the tnc transmit buffer empties, disconnect
        pbTransfer.Value = 0                            ' reset
        blnRefreshRequest = True            ' request the forms be refreshed
    End Sub

    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
    End Sub

    Private Sub OnB2Log(strText As String) Handles objB2Protocol.B2Log
        Log(strText)
    End Sub

    ''' <summary>
    ''' Suppresses echoing outbound data to the session log while a binary transfer is in progress.
    ''' </summary>
    Private Sub OnB2SendingBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnSuppressEcho = blnValue              ' Save this state
    End Sub

    Private Sub OnLinkFault(strFault As String)
        Log("*** " & strFault & vbCr)
        Exceptions("[ArdopSession.OnLinkFault] LINK FAULT REPORT: " & strFault, True)

    End Sub

    ''' <summary>
    ''' Runs from the "D" status in tmrPoll. It clears the session text, resets counters and disarms
    ''' any pending disconnect before the protocol is started.
    ''' </summary>
    Private Sub OnNewConnection()

        If blnFormClosing Then Exit Sub

        InitProgressBar()               ' prepare for transfers

        blnConnecting = False
        blnConnected = True
        blnSuppressEcho = False
        blnRequestDisconnect = False        ' true if we requested a disconnect and might see an error because of it

        intPeakBPM = 0
        lblProgress.Text = "In: 0/0  Out: 0/0  BPM: 0/0"

        intTotalSessionBytes = 0
        dttStartSession = Now
        dttEndSession = dttStartSession

        EnableStart(False)

        intMsgTransmitBytes = 0
        intMsgReceiveBytes = 0

        dttDisconnect = Date.MaxValue           ' leave the disconnect timer disarmed for now

        EventsLog(vbCr, True)
        txtArdopSession.Clear()
        If blnInbound Or blnPeerToPeer Then
            Log("*** Connected to Peer: " & strRemoteCallsign & " @ " & [TimestampEx]() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
        Else            ' We are supposed to connect to an SOLRITRA station
            Log("*** Connected to Tortatra SOLRITRA: " & strRemoteCallsign & " @ " & [TimestampEx]() & "  USB Dial: " & txtDialFrequency.Text & vbCr)

            ' Log the bearing and range to the SOLRITRA here
            Dim strBearing As String = LookupChannelBearing(strRemoteCallsign)
            Dim intRange As Integer = LookupChannelRange(strRemoteCallsign)

            ' only log bearing and ranges if they are known
            If strBearing <> "" And intRange > 0 Then               ' don't indicate if they aren't both known
                If blnDistanceMiles Then
                    intRange = LookupChannelRangeMiles(strRemoteCallsign)
                    Log("*** Station Bearing: " & strBearing & ",  Range: " & intRange.ToString & " miles" & vbCr)
                Else
                    Log("*** Station Bearing: " & strBearing & ",  Range: " & intRange.ToString & " km" & vbCr)
                End If
            End If
        End If

        ' Make sure we received a valid callsign
        If Not objSELSALORInterop.IsValidCallsign(strRemoteCallsign) Then
            ' An invalid remote callsign ends the link here, and the protocol is never told of the
            ' connection.
            Log("*** Invalid callsign received from remote station. (" & strRemoteCallsign & ").  Disconnecting.")

            TNCCommandToSend("Disconnect")
            Exit Sub
        End If

        If blnInbound Then                          ' disable start if inbound.
            If mnuStart.Enabled Then
                EnableStart(False)
            End If
            objB2Protocol.B2PeerToPeer = True
        Else
            ' Otherwise make sure we are oriented toward to the Tortatra server
            blnInbound = False
        End If

        ' An inbound connection always uses the peer exchange, even in an SOLRITRA session.
        objB2Protocol.B2PeerToPeer = blnInbound Or blnPeerToPeer            ' determine whether to exchange messages

        ' call the new connection event in the protocol
        objB2Protocol.B2OnConnected(strRemoteCallsign, blnInbound)

    End Sub

    ''' <summary>
    ''' Keeps a heard-callsign log with the newest entry first. MONCALL is replaced by a timestamp,
    ''' so token 2 must be the callsign and token 3 the grid square. Older lines for the same
    ''' callsign, and lines more than 48 hours older than UTC now, are dropped.
    ''' </summary>
    Public Sub OnArdopCallsignHeard(strResponse As String)
        ' Write out a callsign heard file for Ardop and display in the main object

        ' Convert the incoming string to a standard record
        strResponse = strResponse.Replace("MONCALL", [Timestamp]())

        ' Read existing file
        Dim strPrevious As String
        If My.Computer.FileSystem.FileExists(strLogsDirectory & "ArdopCallsigns Heard.log") Then
            strPrevious = My.Computer.FileSystem.ReadAllText(strLogsDirectory & "ArdopCallsigns Heard.log")
        Else
            strPrevious = ""
        End If

        ' Catch the grid square heard from this station
        Dim strMessageTokens As String() = strResponse.Split(" ")
        AddGridSquare(strMessageTokens(2), strMessageTokens(3))

        ' Parse previously log file entries into a new file, deleting earlier entries for this station and any over 48 hours old
        Dim sbReport As New StringBuilder
        Dim strmPrevious As New StringReader(strPrevious)
        sbReport.Append(strResponse & vbCrLf)
        While True
            Dim strLine As String = strmPrevious.ReadLine
            If strLine Is Nothing Then Exit While
            ' Reading stops at the first blank line; anything after it is not kept.
            If strLine = "" Then Exit While

            Dim strTokens As String() = strLine.Split(" ")
            If strTokens(2) = strMessageTokens(2) Then Continue While       ' Filter out earlier MONCALLs for this callsign

            ' Filter out entries more than 48 hours old
            Dim dt As Date = strTokens(0) & " " & strTokens(1)
            If dt > Date.UtcNow.AddHours(-48) Then
                sbReport.Append(strLine & vbCrLf)
            End If
        End While

        ' Write out revised file
        Try
            My.Computer.FileSystem.WriteAllText(strLogsDirectory & "ArdopCallsigns Heard.log", sbReport.ToString, False)
        Catch ex As Exception
            Exceptions("[OnArdopCallsignHeard] " & Err.Description, True)
        End Try

        System.Threading.Thread.Sleep(100)              ' wait for file to unlock
    End Sub

    ''' <summary>
    ''' Each call creates a new port object. EOL = CR makes responses arrive one line at a time. The
    ''' data port sets no EOL, which is why OnDataIn reassembles frames itself.
    ''' </summary>
    Private Function OpenCommandPort() As Boolean

        ' Open the Ardop Command Port.

        Dim dttStart As Date = Now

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
                Threading.Thread.Sleep(10)
                blnCmd = False
                .Connected = True
                Threading.Thread.Sleep(100)                 ' Give system a chance to react
            End With

        Catch
            ArdopLog("Exception opening command port: " & Err.Description, True)
            Return False        ' Port did not open
        End Try


        Return objIPPortCommands.Connected
    End Function

    Private Function OpenDataPort() As Boolean

        objIPPortData = New nsoftware.IPWorks.Ipport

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


    ''' <summary>
    ''' Maps a TNC link state to status text. On disconnect it re-enables Start, except during
    ''' initialization, and reports the session only if a connection was made.
    ''' </summary>
    Private Sub OnNewLinkStatus(strStatus As String)
        Dim strDisplay As String = ""
        Select Case strStatus
            Case "ConnectPending"
                strDisplay = "Connection pending - Connection frame not yet accepted"""
            Case "OFFLINE"
                strDisplay = "Off line"
            Case "Disconnected", "DISC"
                If intInputDataLen > 0 Then
                    ArdopLog("Disconnected.  Input data buffer = " & intInputDataLen.ToString, True)
                End If
                Try
                    If Not blnInitializingTNC Then
                        EnableStart(True)
                    End If
                Catch
                    Log("*** Exception enabling menu bar items" & vbCr)
                End Try

                If Not blnPeerToPeer Then
                    strDisplay = "Disconnected"
                Else
                    strDisplay = "Disconnected/Listening"
                End If

                ' If no end time was recorded, the duration runs to now. Example: 12,000 bytes
                ' over 4 minutes logs an average of 3000 bytes/min.
                Dim dblMinutes As Double = dttEndSession.Subtract(dttStartSession).TotalMinutes
                If dblMinutes = 0 Then dblMinutes = Now.Subtract(dttStartSession).TotalMinutes

                If blnConnected Then
                    If blnPeerToPeer Then
                        Log("*** Disconnected from Peer: " & strRemoteCallsign & " @ " & [TimestampEx]() & vbCr)
                    Else
                        Log("*** Disconnected from Tortatra SOLRITRA: " & strRemoteCallsign & " @ " & [TimestampEx]() & vbCr)
                    End If

                    ' Complete the message sequence and report the session
                    Dim strEmailReport1 As String = ""
                    Dim strEmailReport2 As String = ""

                    intPeakBPM = Math.Max(intPeakBPM, intTotalSessionBytes / dblMinutes)
                    Log("*** Session: " & ConvertDoubleToString(dblMinutes, "##0.0") & " min;  Avg Throughput: " _
                        & CInt(intTotalSessionBytes / dblMinutes).ToString & " Bytes/min;  " _
                        & " 1 Min Peak Throughput: " & intPeakBPM.ToString & " Bytes/min" & vbCr)

                    If Not objB2Protocol Is Nothing Then
                        objB2Protocol.B2OnDisconnected()
                    End If
                    If blnInbound Then
                        ReportArdopP2PSession()
                    End If
                ElseIf blnConnecting Then
                    Log("*** Failure connecting to " & txtRemoteCallsign.Text.Trim & vbCr)
                    blnConnecting = False
                End If
                blnConnected = False
                blnInbound = True
                pbTransfer.Value = 0
            Case "Connecting"
                strDisplay = "Connecting - Sending repeated connect requests"
            Case "ISS"
                strDisplay = "Connected - In sending state"
            Case "ISSModeShift"
                strDisplay = "Connected - Shifting to receive state"
            Case "IRS"
                strDisplay = "Connected - In receiving state"                           ' Tortatra SOLRITRA is sending to us
            Case "IRSModeShift"
                strDisplay = "Connected - Shifting to transmit state"
            Case "IRStoISS"
                strDisplay = "Connected - In state transition"
            Case "IDLE"
                strDisplay = "Idle"
            Case "Disconnecting"
                strDisplay = "Disconnecting from the remote station"
                ' The session duration stops when the disconnect begins.
                dttEndSession = Now
            Case Else                           ' handle these unknown codes explicitly in B2
                strDisplay = strStatus
        End Select
        lblStatus.Text = strDisplay
    End Sub

    ''' <summary>
    ''' The center frequency in kHz is multiplied by 1000 to give Hz, and the mode reads like "ARDOP
    ''' 2500".
    ''' </summary>
    Private Sub ReportArdopP2PSession()
        If Not objB2Protocol Is Nothing Then
            Try
                Dim strMode As String = "ARDOP " & intChannelBandwidth.ToString
                Dim intFreq As Integer = ConvertStringToDouble(txtCenterFrequency.Text.Trim, "") * 1000
                objLogP2PMessages.ReportP2PSession(strRemoteCallsign, objB2Protocol.RemoteSID, strMode,
                        intFreq, objB2Protocol.LastCommand, objB2Protocol.TotalMessagesReceived, objB2Protocol.TotalMessagesSent,
                        objB2Protocol.B2BytesSent, objB2Protocol.B2BytesReceived, objB2Protocol.SessionTime, objB2Protocol.RemoteGridSquare, "")
            Catch
                Exceptions("Exception in ReportArdopP2PSession: " & Err.Description, True)
            End Try
        End If
    End Sub

    Private Sub Ardop_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Code in Ardop_Load
    End Sub

    ''' <summary>
    ''' The static flag limits shutdown to one pass. Order: save the window and per-mode fields,
    ''' send CLOSE while the command port is up, wait, disconnect both ports twice, dispose them,
    ''' then kill the TNC process.
    ''' </summary>
    Private Sub Ardop_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Close down

        Static blnClosing As Boolean

        blnFormClosing = True
        ArdopLog("ARDOP session form closing", True)

        If Not blnClosing Then
            blnClosing = True

            If WindowState = FormWindowState.Normal Then
                SaveSessionWindow(Me, "Ardop")
            End If

            If Not blnPeerToPeer Then
                objINIFile.WriteString(CallsignAndQualifier(), "Ardop SELSALOR Remote Callsign", txtRemoteCallsign.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier(), "Ardop SELSALOR Center Frequency", txtCenterFrequency.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier(), "Ardop SELSALOR Bearing", txtBearing.Text.Trim)
            Else
                objINIFile.WriteString(CallsignAndQualifier(), "Ardop P2P Remote Callsign", txtRemoteCallsign.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier(), "Ardop P2P Center Frequency", txtCenterFrequency.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier(), "Ardop P2P Bearing", txtBearing.Text.Trim)
            End If

            If Not objIPPortCommands Is Nothing Then
                If objIPPortCommands.Connected Then
                    AddStationToP2PFile()           ' make sure we have the peer in the file if we're closing while connected
                    TNCCommandToSend("CLOSE")       ' leave original state
                End If
            End If

            System.Threading.Thread.Sleep(1000)                 ' give things a chance to close gracefully

            If Not objIPPortData Is Nothing Then
                objIPPortData.Disconnect()
            End If
            If Not objIPPortCommands Is Nothing Then
                objIPPortCommands.Disconnect()
            End If

            System.Threading.Thread.Sleep(1000)             ' https://www.nsoftware.com/kb/faqs/post/why-do-i-receive-an-wsaebusy-error-frfo.aspx

            If Not objIPPortData Is Nothing Then            ' Release resources more aggressively here
                objIPPortData.Disconnect()
                Application.DoEvents()
                objIPPortData.Dispose()
                objIPPortData = Nothing
            End If

            If Not objIPPortCommands Is Nothing Then            ' Release resources more aggressively here
                objIPPortCommands.Disconnect()
                Application.DoEvents()
                objIPPortCommands.Dispose()
                objIPPortCommands = Nothing
            End If

            Try         ' kill the virtual TNC program
                Dim blnFound As Boolean = False
                ' Make sure the task wasn't killed separately
                Dim oProcesslist As Process() = Process.GetProcesses()
                Dim objProcess As Process
                For Each objProcess In oProcesslist
                    If objProcess.Id = intTNCProcessId Then
                        blnFound = True
                        Exit For
                    End If
                Next objProcess

                ' The process id is matched against running processes first, so Kill is attempted
                ' only while that id is present. HasExited is then polled every 100 ms.
                If blnFound Then                                'kill it if we load it earlier
                    Try
                        Dim p As Process
                        p = Process.GetProcessById(intTNCProcessId)
                        p.Kill()

                        Dim intCount As Integer = 0
                        Do
                            Threading.Thread.Sleep(100)
                            If p.HasExited Then
                                intTNCProcessId = -1
                                Exit Do
                            End If
                            intCount += 1
                        Loop While intCount <= 100000
                    Catch
                        Exceptions("[ArdopSession.FormClosed A] " & Err.Description, True)
                    End Try
                End If
            Catch
                Exceptions("[ArdopSession.FormClosed B] " & Err.Description, True)
            End Try
            ' Clears the saved id so the next start does not kill a process that may later reuse
            ' that id.
            objINIFile.WriteInteger("Ardop TNC", "Process Id", -1)

            If Not objRadio Is Nothing Then
                objRadio.CloseRadio()
            End If

            strCurrentSession = ""
            objMain.lblStatus.Text = "No active session."
            MainForeground()

        End If

        blnActive = False

    End Sub

    ''' <summary>
    ''' Runs on the form's thread, at the default 100 ms interval since none is set. All TNC status,
    ''' data and progress reach the UI through here.
    ''' </summary>
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick
        ' Check various indicators and timers and process them

        Dim d As Double                     ' used for channel skip time delta

        If (Me Is Nothing) Or Not blnActive Then Exit Sub

        If blnFormClosing Then Exit Sub

        ' At the default interval, the single propagation check happens about one second after
        ' start-up.
        If intCheckedPropagation >= 0 Then
            intCheckedPropagation += 1
            If intCheckedPropagation >= 10 Then
                intCheckedPropagation = -1
                Dim updateProp = New UpdatePropagation                  ' We need to calculate before we display so we use the latest
                If (Not blnPeerToPeer) Then
                    If updateProp.NeedPropagationUpdate() Then
                        Dim dialogProp = New DialogNeedPropUpdate
                        dialogProp.ShowDialog()
                    End If
                End If
            End If
        End If

        ' Runs once; setting the time to MaxValue stops it from firing again.
        If Now >= dttEnableStart Then                               ' TNC is assumed to be ready
            dttEnableStart = Date.MaxValue
            blnInitializingTNC = False
            EnableStart(True)
            Log("*** Ready to start calling." & vbCr)
        End If

        ' Disconnect and log remote session
        If dttDisconnect <> Date.MaxValue Then
            ' While bytes are still pending and the deadline has not passed, the disconnect is
            ' held. It is sent as soon as the TNC buffer is empty or the deadline passes,
            ' whichever comes first.
            If intPendingOutputBytes <> 0 And Not dttDisconnect < Now Then GoTo SkipSim
            dttDisconnect = Date.MaxValue

            TNCCommandToSend("DISCONNECT")
        End If                                                      ' disconnect
SkipSim:

        ' -------------------------------------------------------------
        '  Handle other status changes.

        ' Log status changes from the TNC event handler so we don't write from a different thread.  Assumption is that only one thread writes to the calling logfile.

        While queTNCStatus.Count > 0
            Dim strData As String = queTNCStatus.Dequeue().ToString()
            Select Case strData(0)
                Case "A"        ' Channel Free or Busy
                    Try
                        Dim strBusyText As String = strData.Substring(1)
                        If strData = "AChannel Busy" Then
                            lblBusy.ForeColor = Drawing.Color.Red
                        Else
                            lblBusy.ForeColor = lblStatus.ForeColor
                        End If
                        lblBusy.Text = strBusyText
                    Catch
                    End Try
                Case "B"        ' Bandwidth negotiated
                    lblBusy.Text = strData.Substring(1)
                Case "C"        ' disconnect or come online
                    OnNewLinkStatus(strData.Substring(1))
                Case "D"        ' return for new data connected.  Make sure we start with a clean slate
                    OnNewConnection()
                Case "F"
                    OnLinkFault(strData.Substring(1))
            End Select
        End While

        ' Display the current ARQ offset if it's changed so we can adjust it
        Static intOffsetLast As Integer
        If intOffsetLast <> intOffset Then
            intOffsetLast = intOffset
            If intOffset < 0 Then
                lblTune.Text = "Tune: " & intOffset.ToString
            ElseIf intOffset > 0 Then
                lblTune.Text = "Tune: +" & intOffset.ToString
            Else
                lblTune.Text = ""               ' Adjust midrange
            End If
        End If

        ' Log inbound data.  We read from the OnDataIn handler here so we always read and write from the same thread and avoid cross-thread exceptions from the GUI
        If enmChannelSkipState <> ChannelSkipState.Idle Then
            Select Case enmChannelSkipState
                Case ChannelSkipState.Waiting       ' Wait for not busy condition before starting to monitor for skipping
                    d = Now.Subtract(dttChannelSkip).TotalMilliseconds
                    If d > (intBestChanChannelSettleTime * 1000) Then
                        enmChannelSkipState = ChannelSkipState.Checking         ' start monitoring
                        dttChannelSkip = Now
                        lblChannelScan.Text = "Checking free channel"
                    End If

                Case ChannelSkipState.Checking       ' we are in a not busy state.  Make sure it lasts or we move on
                    d = Now.Subtract(dttChannelSkip).TotalMilliseconds
                    If d > (intBestChanFreeSeconds * 1000) Then              ' success here
                        enmChannelSkipState = ChannelSkipState.Idle
                        EnableStart(True)
                        lblChannelScan.Text = "Found free channel. Scanning completed.  Listen before transmitting."
                    Else
                        If blnBusy Then
                            SelectNextBestChannel()                     ' skip out of the busy channel
                        End If
                    End If
                Case Else               ' anything else should never happen.  Act as if we are disabled for this case

            End Select                          ' for verious cases of channel skip state
        End If                                  ' if channel skipping state active

        ' Data is delivered after the status queue in the same tick. A "D" connection entry
        ' therefore runs OnNewConnection before any payload that arrived with it.
        While queTNCData.Count > 0 And Not (objB2Protocol Is Nothing)
            objB2Protocol.B2DataReceived(queTNCData.Dequeue)
        End While

        ' Only the newest progress text stays visible; earlier entries are consumed without
        ' display.
        While queBufferStatus.Count > 0
            lblProgress.Text = GetString(queBufferStatus.Dequeue, 0, -1)
        End While
    End Sub

    ''' <summary>
    ''' Normalizes the center box to three decimals. A non-numeric entry becomes 0.000, and
    ''' TextChanged then clears the dial.
    ''' </summary>
    Private Sub txtCenterFrequency_Leave(sender As Object, e As EventArgs) Handles txtCenterFrequency.Leave
        ' If we type in a value, make sure we update the Dial value

        If Not IsNumeric(txtCenterFrequency.Text) Then txtCenterFrequency.Text = "0"        ' force it to prevent errors later

        txtCenterFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "ARDOP frequency 5"), "0.000")
    End Sub

    ''' <summary>
    ''' Fires on every edit, including programmatic ones. Each in-range value retunes the radio and
    ''' protocol. During Load the radio and protocol do not exist yet, so only the dial box is
    ''' updated.
    ''' </summary>
    Private Sub txtCenterFrequency_TextChanged(sender As Object, e As EventArgs) Handles txtCenterFrequency.TextChanged
        Dim strFrequency As String
        strFrequency = txtCenterFrequency.Text.Trim
        If strFrequency = "" Then txtDialFrequency.Clear()
        If KHzToHz(strFrequency) < 1800000 Then                         ' should be _above_ WARC band transmissions
            txtDialFrequency.Clear()
            Exit Sub
        End If

        If KHzToHz(strFrequency) >= 1800000 And KHzToHz(strFrequency) < 450000000 Then
            txtDialFrequency.Text = Format((KHzToHz(strFrequency) / 1000) - 1.5, "0.000")
            If Not objB2Protocol Is Nothing Then
                objB2Protocol.SetFrequency(txtCenterFrequency.Text)
            End If
            If Not objRadio Is Nothing Then
                objRadio.SetFrequency(KHzToHz(strFrequency), "", True)          ' and adjust the radio
                objRadio.USBMod = True
            End If

        End If
    End Sub

    Private Sub txtDialFrequency_Click(sender As Object, e As EventArgs) Handles txtDialFrequency.Click
        If blnFormClosing Then Exit Sub
        txtCenterFrequency.Focus()
    End Sub

    Private Sub txtCenterFrequency_Click(sender As Object, e As EventArgs) Handles txtCenterFrequency.Click

    End Sub

    ''' <summary>
    ''' blnFavoritesInitialized is False during loading so SelectedIndexChanged does not apply
    ''' channels. The first entry becomes the displayed default, and an empty list leaves the box
    ''' blank.
    ''' </summary>
    Private Sub SetupFavoriteChannelList()
        ' Fill in the recent favorites information
        ' and make it available to the combo box

        ' set the flag to clear initialization data from window events
        blnFavoritesInitialized = False

        ' Get favorites list
        Dim strFavorites() As String
        If blnPeerToPeer Then
            strFavorites = GetFavoriteChannels("Ardop P2P Favorites.dat", False)
        Else
            strFavorites = GetFavoriteChannels("Ardop SELSALOR Favorites.dat", True)
        End If

        ' perform loading
        cmbFavoriteChannels.Items.Clear()

        For i As Integer = 0 To strFavorites.Count - 1
            cmbFavoriteChannels.Items.Add(strFavorites(i))
        Next

        ' do this to set up default dail frequency.  There could be no entries in the list.
        If strFavorites.Count > 0 Then
            cmbFavoriteChannels.Text = strFavorites(0)
        Else            ' If no parameters were posted, make sure the boxes are empty
            cmbFavoriteChannels.Text = ""
        End If

        ' enable channel select logic
        blnFavoritesInitialized = True
    End Sub

    Private Sub cmbFavoriteChannels_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFavoriteChannels.SelectedIndexChanged
        If blnFavoritesInitialized Then
            SelectFavoriteChannel()
        End If
    End Sub

    Private Sub btnSelectFavorite_Click(sender As Object, e As EventArgs) Handles btnSelectFavorite.Click
        If blnFormClosing Then Exit Sub
        SelectFavoriteChannel()                     ' Select the current channel in the combobox
    End Sub

    ''' <summary>
    ''' A duplicate is reported and nothing changes. Otherwise the entry goes to the top only on OK,
    ''' though it is selected and the list saved in either case. Bandwidth comes from
    ''' intChannelBandwidth.
    ''' </summary>
    Private Sub btnAddToFavorites_Click(sender As Object, e As EventArgs) Handles btnAddToFavorites.Click
        ' Add the current channel settings to favorites
        If blnFormClosing Then Exit Sub
        Dim strRemoteCallsign As String = txtRemoteCallsign.Text
        Dim strCenterFrequency As String = txtCenterFrequency.Text
        If strRemoteCallsign = "" Or strCenterFrequency = "" Then Exit Sub      ' dead invalid entries
        Dim intQuality As Integer = Globals.LookupChannelPathQuality(strRemoteCallsign, strCenterFrequency)
        Dim strFavoriteChannel As String
        strFavoriteChannel = FormatFavoriteChannel(strRemoteCallsign, strCenterFrequency, intChannelBandwidth, intQuality, "", "")
        If CheckFavoriteEntry(cmbFavoriteChannels, strFavoriteChannel) Then
            MessageBox.Show("You already have an entry for this channel in your favorites list")
            Exit Sub
        End If
        If MessageBox.Show("Add " & StripPathQuality(strFavoriteChannel) & " to favorites?", "Confirm adding favorite", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
            cmbFavoriteChannels.Items.Insert(0, strFavoriteChannel)           ' put at the top of the list
            cmbFavoriteChannels.Text = strFavoriteChannel             ' make sure this one is selected
            StoreFavoriteChannelList()
        End If
    End Sub

    ''' <summary>
    ''' Removes the selected entry, then selects and applies the first remaining one.
    ''' </summary>
    Private Sub btnRemoveFromFavorites_Click(sender As Object, e As EventArgs) Handles btnRemoveFromFavorites.Click
        ' Remove selected channel from the favorites control
        If blnFormClosing Then Exit Sub
        If cmbFavoriteChannels.Items.Count <= 0 Then Exit Sub

        Dim strFavorite As String = cmbFavoriteChannels.Text
        If strFavorite = "" Then Exit Sub
        If MessageBox.Show("Remove " & StripPathQuality(strFavorite) & " from favorites?", "Confirm removing favorite", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
            cmbFavoriteChannels.Items.Remove(cmbFavoriteChannels.SelectedItem)
            If cmbFavoriteChannels.Items.Count > 0 Then
                cmbFavoriteChannels.Text = cmbFavoriteChannels.Items(0).ToString         ' make sure this one is selected
                SelectFavoriteChannel()
            Else
                cmbFavoriteChannels.Text = ""
            End If
            StoreFavoriteChannelList()
        End If

    End Sub

    Private Sub StoreFavoriteChannelList()
        ' Store the favorites list to file
        If blnPeerToPeer Then
            StoreFavorites(cmbFavoriteChannels, "Ardop P2P Favorites.dat")
        Else
            StoreFavorites(cmbFavoriteChannels, "Ardop SELSALOR Favorites.dat")
        End If
    End Sub

    ''' <summary>
    ''' ParseFavoriteChannel writes intChannelBandwidth directly, so selecting a favorite changes
    ''' the bandwidth used for the legality check and for new favorites. objRadio is used unguarded
    ''' for the dial offset; an offset of 1500 Hz gives 7102.000 → 7100.500.
    ''' </summary>
    Private Sub SelectFavoriteChannel()
        ' Read out the selected favorite and fill in the boxes

        If cmbFavoriteChannels.Items.Count <= 0 Then Exit Sub

        Dim strFavorite As String = cmbFavoriteChannels.Text
        If strFavorite = "" Then Exit Sub

        Dim strRemoteCallsign As String
        Dim strFrequency As String
        Dim intBandwidth As Integer
        Dim intFavoriteQuality As Integer
        Dim strFavorite1 As String
        Dim strFavorite2 As String

        ParseFavoriteChannel(strFavorite, strRemoteCallsign, strFrequency, intChannelBandwidth, intFavoriteQuality, strFavorite1, strFavorite2)

        ' Set the out-of-session values
        txtRemoteCallsign.Text = strRemoteCallsign
        txtCenterFrequency.Text = strFrequency
        txtDialFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "ARDOP frequency 6") - (objRadio.GetOffset / 1000), "0.000")
        txtBearing.Text = LookupChannelBearing(strRemoteCallsign)
        SetPathQuality(intFavoriteQuality)        ' paint the quality number

        If KHzToHz(txtCenterFrequency.Text) > 0 Then
            ' now set the frequency to be sure things work as planned. 
            If Not objB2Protocol Is Nothing Then            ' set up the protocol table while we're disconnected
                objB2Protocol.SetFrequency(txtCenterFrequency.Text)
            End If
            If Not objRadio Is Nothing Then
                objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True)          ' and adjust the radio
                objRadio.USBMod = True
            End If
        End If
    End Sub


    ''' <summary>
    ''' A negative quality blanks the box in black on white.
    ''' </summary>
    Private Sub SetPathQuality(intQuality As Integer)
        ' paint the path quality box in hue appropriate to quality, from negative to 455

        If intQuality >= 0 Then
            txtQuality.Text = FormatPathQuality(intQuality)
            txtQuality.ForeColor = SelectQualityForegroundColor(intQuality)
            txtQuality.BackColor = SelectQualityBackgroundColor(intQuality)
        Else        ' we are in no quality available state
            txtQuality.Text = ""            ' No quality to report in this band
            txtQuality.ForeColor = Drawing.Color.Black
            txtQuality.BackColor = Drawing.Color.White
        End If
    End Sub

    ''' <summary>
    ''' Rewrites only entries whose quality changed, keeping each entry's own bandwidth, with 0
    ''' replaced by 2500. A failing entry shows an error and the loop continues.
    ''' </summary>
    Private Sub RecomputeFavoritesPaths()
        ' Recompute the best channel table based on the losses between points
        If Me Is Nothing Then Exit Sub                  ' could be a race condition
        If blnFormClosing Then Exit Sub
        Dim strFavorite As String = ""
        For i As Integer = 0 To cmbFavoriteChannels.Items.Count - 1
            Try
                strFavorite = cmbFavoriteChannels.Items(i).ToString
                Dim strRemoteCallsign As String
                Dim strFrequency As String
                Dim intFavoriteQuality As Integer
                Dim strFavorite1 As String
                Dim strFavorite2 As String
                Dim intNewQuality As Integer
                Dim intBandwidth As Integer

                ParseFavoriteChannel(strFavorite, strRemoteCallsign, strFrequency, intBandwidth, intFavoriteQuality, strFavorite1, strFavorite2)

                If intBandwidth = 0 Then
                    intBandwidth = 2500
                End If

                intNewQuality = Globals.LookupChannelPathQuality(strRemoteCallsign, strFrequency)

                If intNewQuality <> intFavoriteQuality Then
                    cmbFavoriteChannels.Items(i) = FormatFavoriteChannel(strRemoteCallsign, strFrequency, intBandwidth, intNewQuality, strFavorite1, strFavorite2)
                End If

            Catch
                ' don't do anything if it fails except if we are ending
                If Me Is Nothing Then Exit Sub                  ' could be a race condition
                If blnFormClosing Then Exit Sub
                Exceptions("ArdopSession.RecomputeFavoritesPaths.ParseFavoriteChannel (" & strFavorite & ") Exception: " & Err.Description, True)


                MessageBox.Show("Error recomputing path for favorite channel: " & strFavorite, "Error computing paths", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Next
        blnRecomputeFavoritePaths = False
    End Sub

    Private Sub txtRemoteCallsign_Leave(sender As Object, e As EventArgs) Handles txtRemoteCallsign.Leave
        txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
        SetPathQuality(-1)
    End Sub

    Private Sub mnuBestChannelSetup_Click(sender As Object, e As EventArgs) Handles mnuBestChannelSetup.Click
        If blnFormClosing Then Exit Sub
        Dim bcsTest As New BestChannelSetup("ARDOP")
        bcsTest.ShowDialog()
    End Sub

    Private Sub mnuBestChan_Click(sender As Object, e As EventArgs) Handles mnuBestChan.Click
        If blnFormClosing Then Exit Sub
        If LoadBestChannels() Then
            SelectNextBestChannel()
        End If
    End Sub

    Private Sub mnuNextChan_Click(sender As Object, e As EventArgs) Handles mnuNextChan.Click
        If blnFormClosing Then Exit Sub
        SelectNextBestChannel()
    End Sub

    ''' <summary>
    ''' Does nothing unless objBestChannel exists. An empty callsign means the list is exhausted.
    ''' With auto-skip on, Start stays disabled until the Checking state finds the channel free.
    ''' </summary>
    Private Sub SelectNextBestChannel()
        ' Find and set up the next best channel 

        If blnFormClosing Then Exit Sub
        If Not Me.objBestChannel Is Nothing Then
            Cursor = Cursors.WaitCursor

            ' Call objBestChannel.NextBestChannel to select next best channel
            Dim channel As HFChannel = objBestChannel.NextBestChannel(blnRadioOnlySession, -1)
            If channel.Callsign = "" Then
                lblChannelScan.Text = "There are no more available channels"
                enmChannelSkipState = ChannelSkipState.Idle
                EnableStart(True)
            Else
                SetChannel(channel)

                If blnBestChanAutoSkip Then
                    enmChannelSkipState = ChannelSkipState.Waiting
                    dttChannelSkip = Now
                    lblChannelScan.Text = "Waiting for channel to settle"
                    EnableStart(False)          ' no starting until free
                Else
                    lblChannelScan.Text = "Listen before transmitting."

                End If
                mnuNextChan.Enabled = True          ' start off channel skip mode.  Watch for busy now
            End If
            Cursor = Cursors.Default
        End If

    End Sub

    Private Function LoadBestChannels() As Boolean

        ' Always return a TRUE now
        Return True
    End Function

    Private Sub ArdopSession_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        blnFormClosing = True
        ' no more events from menu or control stuff
    End Sub

    ''' <summary>
    ''' A forecast channel is applied only when idle, and it keeps the current bearing and
    ''' bandwidth.
    ''' </summary>
    Private Sub mnuForecast_Click(sender As Object, e As EventArgs) Handles mnuForecast.Click
        If txtRemoteCallsign.Text.Trim = "" Then Exit Sub

        Dim dfForecast As PropagationForecast = New PropagationForecast(txtRemoteCallsign.Text.Trim, 40, 43)

        If dfForecast.ShowDialog() = Windows.Forms.DialogResult.OK And mnuStart.Enabled Then        ' Found a channel
            Dim hfch As HFChannel = dfForecast.GetHFchannel()
            If hfch IsNot Nothing Then
                hfch.Bearing = txtBearing.Text.Trim
                hfch.BandWidth = intChannelBandwidth
                hfch.Mode = intChannelBandwidth.ToString

                SetChannel(hfch)
            End If
        End If
        dfForecast.Dispose()
    End Sub

    Private Sub ArdopSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress

        CheckShortcut(e.KeyChar)

    End Sub

    ''' <summary>
    ''' Shortcut letters ignore case, and each acts only when its menu item is enabled. X always
    ''' closes the form.
    ''' </summary>
    Private Sub CheckShortcut(chrIn As Char)
        ' Check for keyboard shortcuts
        Select Case Char.ToUpper(chrIn)
            Case "A"
                If mnuAbort.Enabled Then
                    mnuAbort_Click(Nothing, Nothing)
                Else
                    Exit Sub
                End If
            Case "B"
                If mnuBestChan.Enabled Then
                    mnuBestChan_Click(Nothing, Nothing)
                Else
                    Exit Sub
                End If
            Case "C"
                If mnuChannelSelection.Enabled Then
                    mnuChannelSelection_Click(Nothing, Nothing)
                Else
                    Exit Sub
                End If
            Case "F"
                If mnuForecast.Enabled Then
                    mnuForecast_Click(Nothing, Nothing)
                Else
                    Exit Sub
                End If
            Case "M"
                If mnuMap.Enabled Then
                    mnuMap_Click(Nothing, Nothing)
                Else
                    Exit Sub
                End If
            Case "N"
                If mnuNextChan.Enabled Then
                    mnuNextChan_Click(Nothing, Nothing)
                Else
                    Exit Sub
                End If
            Case "O"
                If mnuStop.Enabled Then
                    mnuStop_Click(Nothing, Nothing)
                Else
                    Exit Sub
                End If
            Case "S"
                If mnuStart.Enabled Then
                    mnuStart_Click(Nothing, Nothing)
                Else
                    Exit Sub
                End If
            Case "X"
                Me.Close()
            Case Else

        End Select

    End Sub

    Private Sub txtArdopSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtArdopSession.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    ''' <summary>
    ''' Radio-only sessions request the hybrid map type. A chosen channel is applied only when idle.
    ''' </summary>
    Private Sub mnuMap_Click(sender As Object, e As EventArgs) Handles mnuMap.Click
        ' Call up the map of channels here

        Dim strMapType As String                        ' Pass this up the chain because we don't know the type
        If blnRadioOnlySession Then
            strMapType = "Hybrid ARDOP SOLRITRA Map"
        Else
            strMapType = "ARDOP SOLRITRA Map"
        End If

        Dim stcChannel As HFChannel = ShowSOLRITRAMap(strMapType, blnRadioOnlySession, "40;43", txtRemoteCallsign.Text.Trim)
        If Not stcChannel Is Nothing And mnuStart.Enabled Then
            ' set up the new channel if appropriate
            SetChannel(stcChannel)
        End If
    End Sub

End Class

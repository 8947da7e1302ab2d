Option Compare Text
Imports System.Management
Imports System.Threading
Imports System.IO.Ports
Imports PropagationPrediction
Partial Public Class TwArdopSession
    Inherits System.Windows.Forms.Form
    Implements Session

#Region "Open"

    ''' <summary>
    ''' Brings the modem session up the first time the window is activated. It sets the window title
    ''' and menus for the session kind and creates the radio and B2 protocol objects. It opens the
    ''' serial port, takes the modem out of host mode, sets MYCALL, enters host mode, sends
    ''' INITIALIZE and the link settings, and turns on the codec. It then sets the dial frequency
    ''' and status. Only a successful CODEC TRUE leaves blnIsOpen True, and the status branch at the
    ''' end depends on it.
    ''' </summary>
    Private Sub Ardop_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated, Me.Shown

        ' strStep names the stage reached, so the Catch at the end can report which step threw.
        Dim strStep As String = "Starting"

        Try

            If blnActivated = True Then
                Exit Sub
            Else
                blnActivated = True
            End If

            ' A port name of Nothing closes the window at once, while an empty name falls through
            ' to the setup dialog below.
            If strTwArdopSerialPort Is Nothing Then
                Close()
                Exit Sub
            End If

            txtTwArdopSession.Clear()

            strStep = "Best channels"

            LoadBestChannelParameters()

            ' blnIsOpen stays False unless the codec command later succeeds, so any early exit or
            ' jump leaves the session marked as not open.
            blnIsOpen = False

            strStep = "Menu set 1"
            ' Option Compare Text makes these comparisons case-insensitive. Any session name other
            ' than the two Tortatra forms is treated as peer-to-peer, which disables best-channel,
            ' next-channel and forecast selection.
            If strCurrentSession = "Timewave PK-Link" Then
                Me.Text = " Timewave PK-Link Tortatra Session - " & strMyCallsign
                blnPeerToPeer = False
                mnuBestChan.Enabled = True
                mnuNextChan.Enabled = True
                mnuForecast.Enabled = True
            ElseIf strCurrentSession = "Timewave PK-Link Radio-only" Then
                Me.Text = " Timewave PK-Link Radio-only Session - " & strMyCallsign
                blnPeerToPeer = False
                mnuBestChan.Enabled = True
                mnuNextChan.Enabled = True
                mnuForecast.Enabled = True
            Else
                Me.Text = "Timewave PK-Link Peer-to-Peer Session - " & strMyCallsign
                blnPeerToPeer = True
                mnuBestChan.Enabled = False
                mnuNextChan.Enabled = False
                mnuForecast.Enabled = False

            End If

            strStep = "Create Radio"

            objRadio = New Radio("", 1500)

            ' Any protocol object left from an earlier activation is closed before it is replaced.
            If objB2Protocol IsNot Nothing Then objB2Protocol.Close()

            ' Peer-to-peer is tested first, so it wins over blnRadioOnlySession. The radio-only
            ' type comes from blnRadioOnlySession, not from the session name matched above.
            If blnPeerToPeer = True Then
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.P2P, True)
            ElseIf blnRadioOnlySession = True Then
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.RadioOnly, True)
            Else
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.CMS, True)
            End If

            objB2Protocol.B2PeerToPeer = blnPeerToPeer

            strStep = "Shell"

            Log("*** Starting Tortatra Timewave Ardop session." & vbCr)
            txtTwArdopSession.Refresh()
            ' DoEvents lets the log box repaint before the blocking serial work that follows.
            Application.DoEvents()

            ' If we don't have a configured serial port, offer user a chance to go configure.
            If strTwArdopSerialPort = "" Then

                ' If the user picks a port in the setup dialog, polling is stopped, the work is
                ' handed to RestartSession, and this activation ends without opening anything
                ' itself.
                Dim objTwArdopSetup As TwArdopSetup = New TwArdopSetup()
                Dim intRet As Integer = objTwArdopSetup.ShowDialog

                If intRet = DialogResult.OK Then
                    If strTwArdopSerialPort <> "" Then
                        blnRestarting = True
                        tmrPoll.Enabled = False
                        Call RestartSession(True)
                        Exit Sub
                    End If
                End If
            End If

            If strTwArdopSerialPort = "" Then
                Log("*** No serial port has been selected." & vbCr)
            End If

            Log("*** Initializing Port " & strTwArdopSerialPort & ", " & intTwArdopSerialBaud.ToString() & " baud." & vbCr)

            txtTwArdopSession.Refresh()
            Application.DoEvents()

            ' Open the serial port to talk to the modem.

            If OpenSerialPort() Then
                Log("*** Opened serial port " & strTwArdopSerialPort & vbCr)
            Else
                Log("*** Unable to open serial port " & strTwArdopSerialPort & vbCr)
                txtTwArdopSession.Refresh()
                mnuArdop.Enabled = True
                Me.Cursor = Cursors.Default
                Application.DoEvents()
                Exit Sub
            End If

            txtTwArdopSession.Refresh()
            Application.DoEvents()

            strStep = "Exit host mode"

            'Exit host mode

            CommandForce("JHOST0", 32, 1)
            Thread.Sleep(200)

            CommandForce("JHOST0", 32, 1)

            strStep = "Send cmd 1"

            ' These are written in text mode and each waits up to 100 ms for any input. Their
            ' results are ignored.
            TNCSendText("", 100)
            TNCSendText("ARDOP", 100)

            ' A radio-only Tortatra session registers the base callsign with a -T suffix. For
            ' example, if GetBaseCallsign returns "AB1CD", the modem gets "MYCALL AB1CD-T".
            If blnRadioOnlySession = True And blnPeerToPeer = False Then

                If TNCCommandToSend("MYCALL " & GetBaseCallsign(strMyCallsign) & "-T") = False Then
                    ' A MYCALL failure skips host mode, INITIALIZE and the codec, so blnIsOpen
                    ' stays False and the status shows failure.
                    GoTo Errexit
                End If

            Else

                If TNCCommandToSend("MYCALL " & strMyCallsign) = False Then
                    GoTo Errexit
                End If

            End If

            Log("*** Entering Host mode" & vbCr)

            ' A timeout of 0 means no wait for a reply. From here on, TNCCommandToSend frames
            ' commands through Command because blnHostMode is True.
            TNCSendText("JHOST4", 0)

            Thread.Sleep(20)

            blnAcknowledged = True
            blnHostMode = True

            ' Do the initial modem setup and input the first port buffer parameters

            If TNCCommandToSend("INITIALIZE") = False Then
                Log("*** Modem did not respond to INITIALIZE command.")
                txtTwArdopSession.Refresh()
                mnuArdop.Enabled = True
                Me.Cursor = Cursors.Default
                Application.DoEvents()
                Exit Sub
            End If

            Thread.Sleep(200)

            ' Load levels and bandwidth

            TNCCommandToSend("PROTOCOLMODE ARQ")

            ' The pattern gives space-separated two-digit fields in this order: day, month, year,
            ' hour, minute, second, all taken from UTC.
            Dim strTime As String = Format(Date.UtcNow, "dd MM yy HH mm ss")
            TNCCommandToSend("DATETIME " & strTime)

            Call SendArdopBandwidthCommand(intChannelBandwidth)

            ' The ARQ timeout grows with the number of call tries. For example, 5 tries gives
            ' 5*4+20 = 40.
            TNCCommandToSend("ARQTIMEOUT " & ((intNumCallTries * 4) + 20).ToString())

            TNCCommandToSend("TXLEVEL " & intTwArdopTxLevel.ToString())
            TNCCommandToSend("RXLEVEL " & intTwArdopRxLevel.ToString())

            Dim blnEnableCWID As Boolean = blnArdopMorseIdEnabled

            Dim blnEnableARDOP2 As Boolean = blnArdop2

            blnIsOpen = True

            ' Turn on Codec

            blnIsOpen = TNCCommandToSend("CODEC TRUE")

            Thread.Sleep(200)

' This label is reached both by normal flow and by a failed MYCALL, so the frequency and status
' are always set.
Errexit:

            strStep = "Center Freq"

            ' Set dial frequency from center frequency

            Try
                Dim strCenterFreq As String = txtCenterFrequency.Text
                ' The center frequency is entered in kHz and converted to Hz. Below 1.8 MHz the
                ' dial box is cleared, and only a peer-to-peer session sets the radio to 0. From
                ' 1.8 MHz up to 450 MHz the dial is the center minus 1.5 kHz: for "14109.0",
                ' 14109000 Hz / 1000 - 1.5 gives 14107.500. At 450 MHz and above nothing changes.
                ' Errors here are swallowed.
                If strCenterFreq Is Nothing OrElse KHzToHz(strCenterFreq) < 1800000 Then
                    txtDialFrequency.Clear()
                    If blnPeerToPeer = True Then
                        ' Radio checks
                        If objRadio IsNot Nothing Then
                            objRadio.SetFrequency(0, "", True, 0)
                            objRadio.USBMod = False
                        End If
                    End If
                ElseIf KHzToHz(strCenterFreq) >= 1800000 And KHzToHz(strCenterFreq) < 450000000 Then
                    txtDialFrequency.Text = Format((KHzToHz(strCenterFreq) / 1000) - 1.5, "0.000")
                    If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                    If objRadio IsNot Nothing Then
                        ' The radio is given the center frequency in Hz, not the dial value shown
                        ' in the box.
                        objRadio.SetFrequency(KHzToHz(strCenterFreq), "", True, 0)
                        objRadio.USBMod = False
                    End If
                End If
            Catch ex As Exception
            End Try

            strStep = "Menu set 2"

            mnuArdop.Enabled = True

            Me.Cursor = Cursors.Default

            ' On success, EnableStart(False) disables Start and the channel controls and enables
            ' Stop and Abort. dttEnableStart is set one second ahead.
            If blnIsOpen Then

                If blnPeerToPeer = False Then
                    lblStatus.Text = "Disconnected"
                Else
                    lblStatus.Text = "Disconnected/Listening"
                End If

                blnInbound = True

                dttEnableStart = Now.AddSeconds(1)
                EnableStart(False)

                Dim strRadio As String = GetRadioDescription()

                If strRadio <> "" Then
                    Log("*** Using " & strRadio & vbCr)
                Else
                    Log("*** No radio has been selected." & vbCr)
                End If

                If blnRadioOnlySession Then
                    Log("*** Radio-only session" & vbCr)
                End If

                If blnArdop2 Then
                    Log("*** ARDOP 2 enabled" & vbCr)
                End If

                Log("*** Completed TNC initialization." & vbCr)
            Else

                ' On failure the status turns red and Start is disabled, so no connection can be
                ' attempted.
                lblStatus.ForeColor = Color.Red
                lblStatus.Text = "TNC initialization failed"
                mnuStart.Enabled = False
            End If

            Me.BringToFront()

        Catch ex As Exception
            Exceptions("Exception in Ardop_Activated (" & strStep & ") " & Err.Description, True)
            MsgBox("Exception: " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the modem port at 8 data bits, no parity, one stop bit and no handshake, using
    ''' intTwArdopSerialBaud. It makes two attempts, waiting intCOMopenDelay after each failed one.
    ''' It returns True only when the port is open and its buffers are cleared. On failure it
    ''' disposes the port and sets objSerialPort to Nothing, except when the outer Catch is reached.
    ''' </summary>
    Private Function OpenSerialPort() As Boolean

        ' Open the serial modem port

        Try

            objSerialPort = New System.IO.Ports.SerialPort

            ' The handler is attached before Open so that no early bytes are missed. SerialPort
            ' raises DataReceived on a worker thread, which is why the UI methods below check
            ' InvokeRequired.
            AddHandler objSerialPort.DataReceived, AddressOf OnFrameDataReceived

            objSerialPort.PortName = strTwArdopSerialPort
            objSerialPort.WriteTimeout = 1000

            ' A threshold of 1 raises DataReceived as soon as a single byte arrives.
            ' ReceivedBytesThreshold stays at its default of 1: Mono's setter throws.
            objSerialPort.BaudRate = intTwArdopSerialBaud
            objSerialPort.DataBits = 8
            objSerialPort.StopBits = StopBits.One
            objSerialPort.Parity = Parity.None
            objSerialPort.Handshake = Handshake.None

            ' RTS and DTR are both asserted.
            objSerialPort.RtsEnable = True
            objSerialPort.DtrEnable = True
            ' DiscardNull stays at its default of False: Mono's setter throws.

            For i As Integer = 1 To 2

                Try
                    ' Each attempt records "?" before opening, "+" after a successful open, and
                    ' "!X" if Open throws.
                    RecordSerialPortDiagnostic("ARD", strTwArdopSerialPort, "?")
                    objSerialPort.Open()
                    RecordSerialPortDiagnostic("ARD", strTwArdopSerialPort, "+")
                Catch
                    RecordSerialPortDiagnostic("ARD", strTwArdopSerialPort, "!X")
                End Try

                If objSerialPort.IsOpen Then Exit For

                ' The delay also runs after the second failed attempt, so a port that never opens
                ' costs two delays.
                Thread.Sleep(intCOMopenDelay)

                If objSerialPort.IsOpen Then Exit For

            Next

            If objSerialPort.IsOpen = False Then
                DebugLog("The modem serial port '" & strTwArdopSerialPort & "' failed to open: " & Err.Description)
                Try
                    objSerialPort.Dispose()
                    RecordSerialPortDiagnostic("ARD", strTwArdopSerialPort, "-")
                    objSerialPort = Nothing
                Catch
                End Try
                Return False
            End If

            ' Stale bytes are discarded so that the first replies read belong to the commands sent
            ' from now on.
            objSerialPort.DiscardInBuffer()
            objSerialPort.DiscardOutBuffer()

            Return True

        Catch
            DebugLog("The serial modem port '" & strTwArdopSerialPort & "' failed to open: " & Err.Description)
            Return False
        End Try

    End Function

#End Region

#Region "Shared Functions"

#Region "Interface"

    Public Function Active() As Boolean Implements Session.Active
        Return blnActive
    End Function

    ' Not used except for P2P
    Public Sub CenterFrequency(ByVal strCenterFrequency As String) Implements Session.CenterFrequency
        txtCenterFrequency.Text = strCenterFrequency
    End Sub

    Public Sub CloseSession() Implements Session.CloseSession
        ArdopLog("CloseSession called", True)
        Me.Close()
    End Sub

    ''' <summary>
    ''' mnuStop is enabled exactly when EnableStart has disabled Start, so this tracks whether a
    ''' connection is under way.
    ''' </summary>
    Public Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
        'This is called when the start button is disabled because a connection is in process 
        '(in the user's name or not)
        ' And when a command is selected from the common menu 
        ' Possibly other times

        Return mnuStop.Enabled
    End Function

    Public Function Radio() As Radio Implements Session.Radio
        Return objRadio
    End Function

    Public Sub RemoteCallsign(ByVal strRemoteCallsign As String) Implements Session.RemoteCallsign

        ' Used for P2P Calls

        txtRemoteCallsign.Text = strRemoteCallsign
        ' A new remote callsign also looks up its bearing and clears the quality box.
        txtBearing.Text = LookupChannelBearing(strRemoteCallsign)
        txtQuality.Text = ""

    End Sub

    Public Sub ShowSession() Implements Session.ShowSession

        DialogForeground(Me)

    End Sub

    ''' <summary>
    ''' True enables the session type, channel selection, favorites and Start, and disables Stop and
    ''' Abort. False does the reverse. The progress bar is reset to 0 either way. Nothing is
    ''' marshalled, so call it only on the UI thread.
    ''' </summary>
    Private Sub EnableStart(blnEnable As Boolean)

        mnuSessionType.Enabled = blnEnable

        mnuChannelSelection.Enabled = blnEnable

        lblFavoriteChannels.Enabled = blnEnable
        cmbFavoriteChannels.Enabled = blnEnable
        btnSelectFavorite.Enabled = blnEnable
        btnAddToFavorites.Enabled = blnEnable
        btnRemoveFromFavorites.Enabled = blnEnable

        mnuStart.Enabled = blnEnable

        mnuStop.Enabled = Not blnEnable
        mnuAbort.Enabled = Not blnEnable

        pbTransfer.Value = 0

    End Sub

    Public Function StartAutoSend() As Boolean Implements Session.StartAutoSend

        ' Clicks Start only when it is enabled, and reports whether it did.
        If mnuStart.Enabled Then
            mnuStart.PerformClick()
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' The empty body means automatic connection requests are ignored by this session.
    ''' </summary>
    Public Sub StartAutomaticConnection(strCallsign As String, intFrequency As Integer, Optional strMode As String = "", Optional strRelayOne As String = "", Optional strRelayTwo As String = "") Implements Session.StartAutomaticConnection

    End Sub

#End Region

#Region "Modem Control"

    ''' <summary>
    ''' Writes text plus a carriage return. It returns False if the port is closed or the write
    ''' throws. With a positive timeout it returns whether any input arrived in time; with a timeout
    ''' of 0 or less it returns True at once.
    ''' </summary>
    Public Function TNCSendText(strText As String, Optional intTimeout As Integer = 100) As Boolean

        ' Send text to the TNC, terminated with a carriage return

        If objSerialPort.IsOpen = False Then Return False

        ArdopLog("Out text: " & strText, True)

        strLastCommand = strText

        ' The flag is cleared before the write, so the wait below sees only input that arrives
        ' after this send.
        blnInputReceived = False

        Try
            objSerialPort.Write(strText & vbCr)

        Catch
            Exceptions("[TwArdopSession.TNCSendText] Error writing to serial port: " & Err.Description, False)
            ArdopLog("TNCSendText exception: " & Err.Description, True)
            Return False
        End Try

        ' If requested, wait for input after this command - normal for commands - not used for output during CONNECT
        If intTimeout <= 0 Then Return True

        Return TNCSendWait(intTimeout)


    End Function

    ''' <summary>
    ''' Works like TNCSendText, but writes the bytes as given with no carriage return, no log entry
    ''' and no strLastCommand update.
    ''' </summary>
    Public Function TNCSendBytes(bytData() As Byte, Optional intTimeout As Integer = 100) As Boolean

        ' Send raw byte data to the TNC

        If objSerialPort.IsOpen = False Then
            Return False
        End If

        blnInputReceived = False

        Try

            objSerialPort.Write(bytData, 0, bytData.Length)

        Catch
            Exceptions("[TwArdopSession.TNCSendBytes] Error writing to serial port: " & Err.Description, False)
            ArdopLog("TNCSendBytes exception: " & Err.Description, True)
            Return False
        End Try

        ' If requested, wait for input after this command - normal for commands - not used for output during CONNECT
        If intTimeout <= 0 Then Return True

        Return TNCSendWait(intTimeout)

    End Function

    ''' <summary>
    ''' Polls every 10 ms until blnInputReceived is set or intTimeout ms pass, so 100 ms allows
    ''' about 10 polls. DoEvents runs UI events during the wait, so clicks and timers can re-enter
    ''' this form.
    ''' </summary>
    Private Function TNCSendWait(intTimeout As Integer) As Boolean

        ' Wait for input after a command

        Dim dttStart As DateTime = DateTime.UtcNow

        While blnInputReceived = False And (DateTime.UtcNow - dttStart).TotalMilliseconds < intTimeout

            Thread.Sleep(10)
            Application.DoEvents()

        End While

        Return blnInputReceived

    End Function

    ''' <summary>
    ''' Sends one modem command and waits for it to complete. With no port object it does nothing
    ''' and returns True. A closed port triggers a session restart and also returns True. A write
    ''' failure or a timeout restarts the session and returns False. CLOSE and JHOST0 never cause a
    ''' restart.
    ''' </summary>
    Public Function TNCCommandToSend(strCommand As String) As Boolean Implements Session.TNCCommandToSend

        ' Send a command to the TNC and wait for its response

        Dim blnRestartOnError As Boolean = True

        If objSerialPort Is Nothing Then Return True

        If strCommand = "CLOSE" Or strCommand = "JHOST0" Then
            blnRestartOnError = False
        End If

        ' blnCmd is cleared before sending, so only a response processed after this point can end
        ' the wait.
        blnCmd = False

        If objSerialPort.IsOpen = False Then
            If blnRestartOnError Then
                tmrPoll.Enabled = False
                blnRestarting = True
                ArdopLog("TNCCommandToSend serial port closed.  Restart session.", True)
                CloseRadio()
                RestartSession(True)
            End If
            Return True
        End If

        strLastCommand = strCommand

        Dim strToSend As String = strCommand
        ' A carriage return is appended only when one is missing, so it is never doubled.
        If Not strToSend.EndsWith(vbCr) Then
            strToSend &= vbCr
        End If

        ' In host mode the command is passed to Command for framing. Otherwise the raw text is
        ' written to the port.
        If blnHostMode Then
            Command(strToSend, 32, 0)
        Else
            ArdopLog("Out: " & strCommand, True)
            Try
                objSerialPort.Write(strToSend)
            Catch
                Exceptions("[TwArdopSession.TNCCommandToSend] Error writing to serial port: " & Err.Description, False)
                If blnRestartOnError Then
                    blnRestarting = True
                    tmrPoll.Enabled = False
                    ArdopLog("TNCCommandToSend exception: " & Err.Description, True)
                    CloseSerialPort(False)
                    CloseRadio()
                    RestartSession(True)
                End If
                Return False
            End Try
            Thread.Sleep(10)
        End If

        ' These commands do not wait for a response
        If strCommand = "Disconnect" Or strCommand = "Robust True" Or strCommand = "Robust False" Or strCommand = "CLOSE" Or strCommand = "JHOST0" Then
            Thread.Sleep(50)
            blnCmd = True
            Return True
        End If

        Dim dttTimeout As Date = Now.AddSeconds(10)

        Do
            Application.DoEvents()
            Thread.Sleep(10)
            If blnCmd Then Return True
        Loop While blnEnableCmdTimeout = False OrElse dttTimeout >= Now

        If blnRestartOnError Then
            blnRestarting = True
            tmrPoll.Enabled = False
            ArdopLog("TNCCommandToSend command timeout.  Restart session.", True)
            CloseSerialPort(False)
            CloseRadio()
            RestartSession(True)
        End If

        Return False

    End Function

    ''' <summary>
    ''' Handles one response line from the modem. The line is upper-cased and split on spaces, and
    ''' the first word decides the action. Every first word except the status words listed below
    ''' sets blnCmd, which releases a waiting TNCCommandToSend. Link events are passed on through
    ''' queTNCStatus as a one-letter kind code followed by data.
    ''' </summary>
    Private Sub TNCCommandResponse(strResponse As String)


        ' When in command mode, handle single line responses from the TNC.   
        ' CONNECTED command has parameters on one line

        ' Defined responses are:
        '   STATION IS BUSY
        '   CONNECT TO xxx FAILED
        '   DISCONNECTED
        '   CONNECTED
        '   RXCW (ignore)

        If strResponse = "" Then Exit Sub

        ' The split is on single spaces, so "NEWSTATE DISC" gives "NEWSTATE" and "DISC", while a
        ' double space would yield an empty element.
        Dim BufferArray() As String = strResponse.ToUpper.Split(CChar(" "))

        Dim strFirstCommand As String = BufferArray(0)

        ' NEWSTATE, PENDING, PTT and "BUFFER" messages do not take up the command queue

        Select Case strFirstCommand
            Case "BUFFER"
            Case "BUSY"
            Case "NEWSTATE"
            Case "PTT"
            Case "PENDING"
            Case "STATUS"
            Case Else
                blnCmd = True

        End Select

        If strFirstCommand <> "BUFFER" And strFirstCommand <> "BUSY" And strFirstCommand <> "PTT" Then   ' Don't log buffers or busy detect
            ' The log keeps the original case of the line, not the upper-cased copy.
            ArdopLog("In:  " & strResponse, True)
        End If

        ' The multi-word branch needs at least two words. A lone "BUSY" or "PTT" falls to the
        ' single-word branch and matches nothing there.
        If UBound(BufferArray) > 0 Then ' Multi word response

            Select Case BufferArray(0)

                Case "PTT"

                    ' This tells us the state of the PTT line, which controls the rig's TX/RX state
                    ' Right now, we synchronously set the Rx/Tx state immediately without queueing a command to the modem.

                    If Not (objRadio Is Nothing) Then

                        ' The upper-cased "TRUE" or "FALSE" converts with CBool. Any other text
                        ' makes CBool throw, and that exception leaves this method.
                        objRadio.PTT(CBool(BufferArray(1)))

                    End If

                Case "NEWSTATE"

                    ' For example, "NEWSTATE ISS" queues "CISS".
                    queTNCStatus.Enqueue("C" & BufferArray(1))   ' Add new state to queue - Offline, Disc, ISS, IRS

                    Select Case BufferArray(1).Trim.ToUpper
                        ' PTT is released when the modem goes to DISC or OFFLINE, so the radio
                        ' does not stay keyed after the link ends.
                        Case "DISC", "OFFLINE"
                            If Not IsNothing(objRadio) Then
                                objRadio.PTT(False)
                            End If
                        Case Else

                    End Select

                Case "CONNECTED"

                    ' Initialize automatic packet length adjustment for short packets for the link

                    SyncLock objInputPacketLock
                        intInputPacketSize = 0
                        intInputDataLen = 0
                    End SyncLock

                    ' For example, "CONNECTED AB1CD-0 500" sets the remote callsign to "AB1CD",
                    ' then queues "D" and "B500". A bandwidth of "0" queues nothing.
                    strRemoteCallsign = BufferArray(1).Replace("-0", "")

                    ' Clear out any status from the previous link
                    queTNCStatus.Enqueue("D")

                    If BufferArray.Length > 2 Then
                        ' If there's a bandwidth (SuggestedIRSBW), set suggested IRS bandwidth
                        If BufferArray(2) <> "0" Then
                            queTNCStatus.Enqueue("B" & BufferArray(2))
                        End If
                    End If

                Case "BW"
                    ' The modem issues a BW command when it is sure the IRS sent a BW negotiate
                    If BufferArray(1) <> "0" Then
                        queTNCStatus.Enqueue("B" & BufferArray(1))
                    End If

                Case "FAULT"

                    queTNCStatus.Enqueue("F" & strResponse)

                Case "SPEEDTEST"

                    Dim strSpeedTest As String = "Computer speed test result: " & BufferArray(1)
                    ' The log call is posted to objMain with BeginInvoke, so it runs on that
                    ' form's thread rather than the caller's.
                    objMain.BeginInvoke(Sub() BtechLog(strSpeedTest))

                Case "BUSY"

                    ' Process a BUSY DETECT response and update GUI

                    If BufferArray(1) = "TRUE" Then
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

                    ' Process a BUFFER COUNT response

                    Try
                        ' Both the pending count and the bytes sent are clamped at 0. For example,
                        ' with 1200 bytes queued, "BUFFER 300" passes 900 to OnTNCBytesSent. A
                        ' non-numeric count is caught and logged.
                        Dim newPendingOutputBytes As Integer = Math.Max(0, CInt(BufferArray(1)))

                        intPendingOutputBytes = newPendingOutputBytes

                        Dim bytesSent As Integer = Math.Max(0, intBytesQueued - newPendingOutputBytes)

                        OnTNCBytesSent(bytesSent)
                    Catch
                        Exceptions("[TwArdopSession.OnWmCommandResponse] BUFFERS response: " & strResponse, True)
                    End Try

                Case "OFFSET"       ' This reports center offset of incoming signal - identifies users on different freqs

                    intOffset = CInt(BufferArray(1))

                Case "MONCALL"

                    OnArdopCallsignHeard(strResponse)

            End Select

        Else    ' Single word response

            Select Case BufferArray(0)

                Case "CANCELPENDING"

                    ' This is received only after we ask to cancel a previous connection request

                    blnCallPending = False

                Case "CMD"

                    ' Command completed successfully

                    blnCmd = True

                ' On a link close this case resets the offset and echo suppression and records
                ' dttEndSession. It queues "AChannel Free" and marks the session inbound. It also
                ' zeroes the progress bar through SetTransferValue, which marshals to the UI
                ' thread, and clears the packet counters under the lock.
                Case "DISCONNECTED"

                    ' This is sent by the modem when the link is closed

                    intOffset = 0
                    blnSuppressEcho = False

                    dttDisconnect = Date.MaxValue

                    ' Track the time of the disconnect so we can hold off on the next connection if one already in progress
                    dttEndSession = Now
                    queTNCStatus.Enqueue("AChannel Free")
                    blnRequestBusy = True

                    blnInbound = True

                    SetTransferValue(0)

                    SyncLock objInputPacketLock
                        intInputPacketSize = 0
                        intInputDataLen = 0
                    End SyncLock

                Case "PENDING"
                    ' Incoming connection attempt

                    blnCallPending = True

            End Select

        End If

        Return

    End Sub

#End Region

#Region "Progress Bar"

    ''' <summary>
    ''' When called off the UI thread, the method re-posts itself with BeginInvoke and returns. A
    ''' failed post is swallowed. On the UI thread it zeroes both byte counts and the bar, clears
    ''' the binary flag and sets the state to Idle.
    ''' </summary>
    Private Sub InitProgressBar()

        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New MethodInvoker(AddressOf InitProgressBar))
            Catch
            End Try
            Exit Sub
        End If

        intMsgTransmitBytes = 0
        intMsgReceiveBytes = 0
        pbTransfer.Value = 0
        blnBinaryTransfer = False
        enmMsgTransferState = MsgTransferState.Idle

    End Sub


    Private Sub SetTransferValue(ByVal intValue As Integer)

        If Me.InvokeRequired Then
            Try
                ' The lambda captures intValue, so the posted call sets the same value.
                Me.BeginInvoke(New MethodInvoker(Sub() SetTransferValue(intValue)))
            Catch
            End Try
            Exit Sub
        End If

        Try
            ' A value outside the bar's Minimum to Maximum range makes ProgressBar throw. The
            ' error is swallowed and the bar keeps its earlier value.
            pbTransfer.Value = intValue
        Catch
        End Try

    End Sub

#End Region

#Region "Progress Screen"

    ''' <summary>
    ''' The form handles its own UpdateProgress event. The method exits if the form is disposed or
    ''' closing, and otherwise marshals to the UI thread.
    ''' </summary>
    Private Sub OnProgressUpdate() Handles Me.UpdateProgress

        If Me.IsDisposed Then Exit Sub

        If blnFormClosing Then Exit Sub

        ' Updates the pbTransfer control from the current message byte count

        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New MethodInvoker(AddressOf OnProgressUpdate))
            Catch
            End Try
            Exit Sub
        End If

        Dim intUpdate As Integer

        ' The bar shows received bytes while the state is Receiving and transmitted bytes in every
        ' other state. Values above Maximum are clamped: with Maximum 5000 and 6200 bytes sent,
        ' the bar shows 5000.
        If enmMsgTransferState = MsgTransferState.Receiving Then
            intUpdate = intMsgReceiveBytes

            If pbTransfer.Maximum >= intUpdate Then
                pbTransfer.Value = intUpdate
            Else
                pbTransfer.Value = pbTransfer.Maximum
            End If

        Else

            intUpdate = intMsgTransmitBytes

            If pbTransfer.Maximum >= intUpdate Then
                pbTransfer.Value = intUpdate
            Else
                pbTransfer.Value = pbTransfer.Maximum
            End If
        End If

    End Sub

#End Region

#End Region

End Class

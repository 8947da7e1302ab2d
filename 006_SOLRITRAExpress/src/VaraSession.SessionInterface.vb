Option Compare Text

Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.IO.Ports
Imports nsoftware.IPWorks

Partial Public Class VaraSession
    Inherits System.Windows.Forms.Form
    Implements Session


#Region "Initialization Routines"

    ''' <summary>
    ''' Runs in a fixed order: kill any TNC process left over from an earlier run, optionally launch
    ''' a new one, open the command port and then the data port, send the configuration commands,
    ''' and finally set MYCALL. Any failure returns False at that step, and nothing after it is
    ''' sent. Only the commands that TNCCommandToSend waits on can fail through it: a timeout or a
    ''' send error there restarts the session and returns False.
    ''' </summary>
    Private Function InitializeTNC() As Boolean
        'Pre: Globals.objINIFile initialized
        '     Globals.blnAutoLaunchVara set properly
        '     Globals.strVaraProgramFile set properly
        '     Globals.strVaraTNCAddress set properly
        '     Globals.intVaraCommandPort set properly
        '     Globals.intVaraDataPort set properly
        'Post: Returns TRUE if successful, FALSE if error
        '      intTNCProcessId contains process ID of a launched Vara TNC
        '      command and data ports connected to the Vara TNC if successful

        'First off, see if we have closed the Vara TNC without killing it.
        '    In that case, the PID of the TNC will still be in the .INI
        '    file, so we can try to kill it now if it still exists

        intTNCProcessId = Globals.objINIFile.GetInteger("Vara TNC", "Process Id", -1)
        ' -1 is the "no process recorded" value, so any other number in the INI is treated as a
        ' TNC process this program started and never killed; it is killed if it still runs the TNC
        ' program.
        If intTNCProcessId <> -1 Then
            Try
                'Should throw an exception if the process no longer exists 
                Dim objOldTNC As Process = Process.GetProcessById(intTNCProcessId)
                If objOldTNC.ProcessName = IO.Path.GetFileNameWithoutExtension(Globals.strVaraProgramFile) Then
                    objOldTNC.Kill()
                    ' Gives the killed process a moment to exit before a new one is launched and its
                    ' ports are opened again.
                    System.Threading.Thread.Sleep(500)
                End If
            Catch
            End Try
            ' The stored id is cleared and flushed whether the kill succeeded or threw, so a stale
            ' id is tried only once.
            intTNCProcessId = -1
            Globals.objINIFile.WriteInteger("Vara TNC", "Process Id", intTNCProcessId)
            Globals.objINIFile.Flush()
        End If

        'Launch the Vara TNC if configured to do so:

        intTNCProcessId = -1
        ' With auto-launch off, intTNCProcessId stays -1 and the TNC is expected to be already
        ' listening at strVaraTNCAddress.
        If Globals.blnAutoLaunchVara Then

            ' An unset path or a missing file stops before any launch. The menus are re-enabled so
            ' the user can fix the TNC setup from this window.
            If Globals.strVaraProgramFile = "" OrElse Not IO.File.Exists(Globals.strVaraProgramFile) Then
                Me.Cursor = Cursors.Default
                Dim x As Integer = MsgBox("Cannot find the " & strTNCname & " TNC program  " & Globals.strVaraProgramFile)
                mnuVara.Enabled = True
                mnuTNCSetup.Enabled = True
                Return False
            End If

            Log("*** Launching " & strTNCname & " TNC: " & Globals.strVaraProgramFile & vbCr)
            Try
                If (Globals.blnLaunchVaraShowTNC) Then
                    ' The path is wrapped in quotes so a folder name with spaces still launches.
                    ' Shell returns the new process id without waiting. The window is shown
                    ' without taking focus, or started minimized.
                    intTNCProcessId = Shell("""" & Globals.strVaraProgramFile & """", AppWinStyle.NormalNoFocus, False)
                Else
                    intTNCProcessId = Shell("""" & Globals.strVaraProgramFile & """", AppWinStyle.MinimizedNoFocus, False)
                End If
            Catch ex As Exception
                Log("Unable to launch " & Globals.strVaraProgramFile & "  " & Err.Description)
                Globals.Exceptions("Unable to launch " & Globals.strVaraProgramFile & "  " & Err.Description)
                Return False
            End Try

            ' A non-positive id is treated as a failed launch even though Shell did not throw.
            If intTNCProcessId <= 0 Then
                Log("*** Failure to start " & Globals.strVaraProgramFile & vbCr)
                MsgBox("Failure to start TNC " & Globals.strVaraProgramFile, MsgBoxStyle.Critical, "Virtual TNC Failure")
                Return False
            End If
            ' The id is persisted and flushed right after launch, before any port is opened. That
            ' way, if this session never kills the TNC, the next InitializeTNC finds the id and
            ' kills it.
            blnLaunchedVaraTNC = True
            Globals.objINIFile.WriteInteger("Vara TNC", "Process Id", intTNCProcessId)
            Globals.objINIFile.Flush()
            ' delay a little bit to make sure the Vara TNC has a chance to initialize before we hit it with commands
            System.Threading.Thread.Sleep(1000)
        End If

        ' Both ports must open. The command port is tried first, so a data-port failure is logged
        ' only once commands could already reach the TNC.
        If Not OpenCommandPort() Then
            blnIsOpen = False
            Log("*** Failure to open Command Port " + Globals.intVaraCommandPort.ToString() + " to " + strTNCname + " TNC at " & Globals.strVaraTNCAddress & vbCr & "Check and make sure the TNC is running." + vbCr)
            Return False
        End If

        If Not OpenDataPort() Then
            blnIsOpen = False
            Log("*** Failure to open Data Port " + Globals.intVaraDataPort.ToString() + " to " + strTNCname + " TNC. Check and make sure TNC is running." + vbCr)
            Return False
        End If


        Log("*** Successfully connected to " + strTNCname + " TNC at " & Globals.strVaraTNCAddress & " port " + Globals.intVaraCommandPort.ToString() + vbCr)

        System.Threading.Thread.Sleep(1000)

        ' PUBLIC is one of the commands that TNCCommandToSend does not wait on, so this returns at
        ' once.
        TNCCommandToSend("PUBLIC ON") 'needed for APRS

        If Globals.blnVaraMorseIdEnabled Or Globals.blnHamUser Or Globals.IsUSham(Globals.strMyCallsign) Then
            TNCCommandToSend("CWID ON")
        Else
            TNCCommandToSend("CWID OFF")
        End If

        If Globals.blnVaraCompression Then
            TNCCommandToSend("COMPRESSION ON")
        Else
            TNCCommandToSend("COMPRESSION OFF")
        End If

        If Not blnPeerToPeer Then
            Log("*** Maximum signal bandwidth is set to " + Globals.intVaraBandwidth.ToString() + " Hz." + vbCr)
        End If

        ' A bandwidth taken from a "V" channel mode in SetChannel has priority. Zero means no
        ' channel set one, so the configured maximum is used.
        If intVaraChannelBandwidth <> 0 Then
            SetBandwidth(intVaraChannelBandwidth, True) 'set the spectral bandwidth of the current channel
        Else
            SetBandwidth(Globals.intVaraBandwidth, True) 'temp setting
        End If

        TNCCommandToSend("RETRIES 10") 'raise retry count since good P2P files may resolve much better link issues

        ' The 7-character limit is checked on GetBaseCallsign's result. For example, a length of 8
        ' stops the session and a length of 7 passes.
        Dim intLength As Integer = Globals.GetBaseCallsign(Globals.strMyCallsign).Length

        ' if the Vara callsign exceeds 7 characters minus the SSID, don't start this session
        If intLength > 7 Then
            Dim result As DialogResult = MessageBox.Show("Your base callsign, " + Globals.GetBaseCallsign(Globals.strMyCallsign) + ", is " + intLength.ToString + " characters long which exceeds the Vara limit of 7 characters.", "Callsign too long", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' Radio-only is tested before post office, so if both flags are set the "-T" suffix wins.
        ' Peer-to-peer sessions always register the configured callsign unchanged. If MYCALL gets
        ' no reply, initialization fails.
        If Globals.blnRadioOnlySession And Not blnPeerToPeer Then
            If TNCCommandToSend("MYCALL " + Globals.GetBaseCallsign(Globals.strMyCallsign) + "-T") = False Then Return False
        ElseIf Globals.blnPostOfficeSession And Not blnPeerToPeer Then
            If TNCCommandToSend("MYCALL " + Globals.GetBaseCallsign(Globals.strMyCallsign) + "-L") = False Then Return False
        Else
            If TNCCommandToSend("MYCALL " + Globals.strMyCallsign) = False Then Return False
        End If
        'our initialization succeeded!
        Return True
    End Function
    ''' <summary>
    ''' The two "Always" settings decide directly. Any other setting polls only when no internet
    ''' connection is available.
    ''' </summary>
    Private Function DoAutoPolling() As Boolean
        If enmEnablePolling = Globals.HFAutoPolling.Disabled Then Return False
        If enmEnablePolling = Globals.HFAutoPolling.EnabledAlways Then Return True

        'If we have an internet connection available, then we're not autopolling:

        Return Not Globals.objSELSALORInterop.HaveInternetConnection("Vara autopolling", False)

    End Function

#End Region

#Region "Session Implementation"

    Public Function Active() As Boolean Implements Session.Active
        Active = blnActive
    End Function
    Public Sub CenterFrequency(ByVal strCenterFrequency As String) Implements Session.CenterFrequency
        txtCenterFrequency.Text = strCenterFrequency
    End Sub
    Public Sub CloseSession() Implements Session.CloseSession
        Globals.VaraLog(strTNCname, "--- Closing Session ---")
        Me.Close()
    End Sub
    ''' <summary>
    ''' The Stop menu is enabled exactly when EnableStart has disabled Start, so this reads True
    ''' while a connection is running.
    ''' </summary>
    Public Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
        Return mnuStop.Enabled
    End Function
    Public Function Radio() As Radio Implements Session.Radio
        Return objRadio
    End Function
    ''' <summary>
    ''' Bearing and distance come from the channel tables for this callsign. Path quality is reset
    ''' with -1 whenever the remote station changes.
    ''' </summary>
    Public Sub RemoteCallsign(ByVal strRemoteCallsign As String) Implements Session.RemoteCallsign
        txtRemoteCallsign.Text = strRemoteCallsign

        ' if looking up the remote callsign fails, it means we don't have a channel for it
        txtBearing.Text = Globals.LookupChannelBearing(strRemoteCallsign)
        txtDistance.Text = Globals.LookupChannelDistance(txtRemoteCallsign.Text)

        'Initialize our path quality:

        SetPathQuality(-1)
    End Sub
    Public Sub ShowSession() Implements Session.ShowSession
        Globals.DialogForeground(Me)
    End Sub
    ''' <summary>
    ''' Returns early if the menu is already gone or the form is closing, because this can be
    ''' reached after a session ends while the window is being torn down.
    ''' </summary>
    Private Sub EnableStart(blnEnable As Boolean)
        'called by P2PSessiom.Reset to re-enable the Start menu control after the session is completed
        If mnuStart Is Nothing Then Return
        If blnFormClosing Then Return
        Try
            ' Date.MaxValue is a time that Now never reaches, so any comparison of dttDisconnect
            ' against the clock stays false while idle.
            If blnEnable Then dttDisconnect = Date.MaxValue
            ' Peer-to-peer sessions never allow channel selection or the map, whatever blnEnable
            ' is.
            If blnPeerToPeer Then
                mnuChannelSelection.Enabled = False
                mnuMap.Enabled = False
            Else
                mnuChannelSelection.Enabled = blnEnable
                mnuMap.Enabled = blnEnable
            End If
            ' The progress bar is cleared on every call, even when the menu state does not change.
            SetTransferValue(0)
            ' The rest only runs when the Start state actually flips, so repeated calls do not
            ' toggle ALE scanning again.
            If mnuStart.Enabled <> blnEnable Then
                mnuStart.Enabled = blnEnable
                lblFavoriteChannels.Enabled = blnEnable
                cmbFavoriteChannels.Enabled = blnEnable
                btnSelectFavorite.Enabled = blnEnable
                btnAddToFavorites.Enabled = blnEnable
                btnRemoveFromFavorites.Enabled = blnEnable
                ' Automatic connection is never offered in peer-to-peer mode.
                mnuAutomaticConnection.Enabled = blnEnable And Not blnPeerToPeer
                mnuBestChannelSetup.Enabled = blnEnable
                mnuSetup.Enabled = blnEnable

                ' Stop and Abort are always the opposite of Start, which is what
                ' ConnectionInProgress relies on.
                mnuStop.Enabled = Not blnEnable
                mnuAbort.Enabled = Not blnEnable

                If objRadio IsNot Nothing And objAutoConnect Is Nothing Then
                    'Instead of the primary radio ALE scanning whenever the ARDOP session
                    'is selected & SELSALOR not being contacted, let the user kick it off. 
                    'The problem occurs when you start one Express that just sits there scanning,
                    'the other is doing a Telnet session, however, the 2nd Express instance
                    'is continually interrupted by the ALE scan of the non-communicating instance.
                    objRadio.EnableALEscanning(blnEnable)  'start ALE scanning on primary radio as soon as we completely initialize
                End If
            End If
        Catch ex As Exception
            ' Exceptions raised while the form is closing are dropped without a message.
            If mnuStart Is Nothing OrElse blnFormClosing Then Return
            Globals.Exceptions("VaraSession.EnableStart exception: " & Err.Description)
            MessageBox.Show("An error occurred enabling Start button.  Please restart the session.", "Error encountered", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Returns whether a click was actually performed. A disabled menu, meaning a session is busy,
    ''' gives False.
    ''' </summary>
    Public Function StartAutoSend() As Boolean Implements Session.StartAutoSend
        'Called from frmMain

        If blnPeerToPeer Then
            If mnuStart.Enabled Then
                mnuStart.PerformClick()
                Return True
            Else
                Return False
            End If
        End If

        If mnuAutomaticConnection.Enabled Then
            mnuAutomaticConnection.PerformClick()
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub StartAutomaticConnection(ByVal strCallsign As String, ByVal intFrequency As Integer, Optional strMode As String = "", Optional strRelayOne As String = "", Optional strRelayTwo As String = "") Implements Session.StartAutomaticConnection
        'empty because we didn't implement this here.
    End Sub
    ''' <summary>
    ''' Sends one command terminated by CR, then waits until blnCmd becomes True. For replied
    ''' commands this method only clears the flag, so it must be set by the code handling TNC
    ''' replies. With no command port the command is skipped and True is returned.
    ''' </summary>
    Public Function TNCCommandToSend(ByVal strCommand As String) As Boolean Implements Session.TNCCommandToSend
        'used to send immediate commands to the Vara TNC while avoiding any locks
        'the hang if we send while in the middle of a large data transfer
        'used only during session initialization now.  Other commands
        'are just inserted into the end of objMain.hstQueuedCommands

        If objIPPortCommands Is Nothing Then Return True

        blnCmd = False
        Try
            ' A dropped connection restarts the session but still reports True to the caller.
            If Not objIPPortCommands.Connected() Then

                Globals.RestartSession(True)
                Return True
            End If
        Catch
            ' Send to the TNC failed, indicate Vara session is not working
            Globals.RestartSession(True)

            Return False
        End Try

        ' Remembered before sending, so the reply handling can tell which command is being
        ' answered.
        strLastCommand = strCommand

        Try
            objIPPortCommands.Send(Globals.GetBytes(strCommand & vbCr))
        Catch
            ' Send to the TNC failed, indicate Vara session is not working
            Globals.RestartSession(True)

            Return False
        End Try

        System.Threading.Thread.Sleep(10)
        Globals.VaraLog(strTNCname, "Out: " & strCommand)

        ' These commands are not waited on; the method sets blnCmd itself after a short pause.
        ' Under Option Compare Text the = tests ignore case, but StartsWith is a String method and
        ' stays case-sensitive, so "public on" would wait for a reply.
        If strCommand = "DISCONNECT" Or strCommand = "ABORT" Or strCommand.StartsWith("LISTEN") Or strCommand.StartsWith("PUBLIC") Then
            System.Threading.Thread.Sleep(100)   'added 120516
            blnCmd = True
            Return True
        End If

        ' Polls every 10 ms. MemoryBarrier makes each pass re-read blnCmd as written by another
        ' thread. While blnEnableCmdTimeout is False the loop waits indefinitely; when it is True
        ' and no reply comes, it exits after about 10 seconds.
        Dim dttTimeoutTime As Date = Now.AddSeconds(10) ' wait til 10 secs before restarting the session.  Used to be 5 seconds, but that wasn't long enough sometimes
        Do
            System.Threading.Thread.Sleep(10)
            System.Threading.Thread.MemoryBarrier()
            If blnCmd Then
                Return True
            End If
        Loop While Not blnEnableCmdTimeout OrElse dttTimeoutTime >= Now

        ' A timeout is handled like a send failure: log, restart the session, report False.
        Log("*** Timeout while waiting for reply from VARA TNC to command." & vbCr)
        Globals.RestartSession(True)
        Return False
    End Function

#End Region

#Region "Progress Bar"

    ''' <summary>
    ''' Clears both byte baselines and the binary flag and returns to Idle, so the next transfer
    ''' starts from an empty bar.
    ''' </summary>
    Private Sub InitProgressBar()
        intMsgTransmitBytesStart = 0
        intMsgReceiveBytesStart = 0

        SetTransferValue(0)
        blnBinaryTransfer = False
        enmMsgTransferState = Globals.MsgTransferState.Idle
    End Sub

    ''' <summary>
    ''' Off the UI thread, it re-queues itself through BeginInvoke and returns. On the UI thread, it
    ''' shows the bytes moved since the current baseline, clamped to Maximum. For example, with
    ''' Maximum 5000, a baseline of 1200 and a counter of 7000, the difference is 5800, so the bar
    ''' shows 5000.
    ''' </summary>
    Private Sub OnProgressUpdate() Handles Me.UpdateProgress
        If blnFormClosing Then Return
        If pbTransfer Is Nothing OrElse pbTransfer.IsDisposed Then Return
        If pbTransfer.InvokeRequired Then
            Try
                pbTransfer.BeginInvoke(New MethodInvoker(AddressOf OnProgressUpdate))
            Catch
            End Try
            Return
        End If

        If enmMsgTransferState = Globals.MsgTransferState.Receiving Then
            ' If the counter has not passed the baseline, the bar shows zero rather than a
            ' negative value, which would throw.
            If intMsgReceiveBytesStart < intMsgReceiveBytes Then
                Dim intReceiveBytes As Integer = intMsgReceiveBytes - intMsgReceiveBytesStart
                If pbTransfer.Maximum >= intReceiveBytes Then
                    pbTransfer.Value = intReceiveBytes
                Else
                    pbTransfer.Value = pbTransfer.Maximum
                End If
            Else
                pbTransfer.Value = 0
            End If
        Else
            ' Any state other than Receiving, including Idle, shows the transmit counters.
            If intMsgTransmitBytesStart < intMsgTransmitBytes Then
                Dim intTransmitBytes As Integer = intMsgTransmitBytes - intMsgTransmitBytesStart
                If pbTransfer.Maximum >= intTransmitBytes Then
                    pbTransfer.Value = intTransmitBytes
                Else
                    pbTransfer.Value = pbTransfer.Maximum
                End If
            Else
                pbTransfer.Value = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread when needed. BeginInvoke failures, such as a window handle that no
    ''' longer exists, are swallowed.
    ''' </summary>
    Private Sub SetTransferValue(intValue As Integer)
        If InvokeRequired Then
            Try
                BeginInvoke(New MethodInvoker(Sub() pbTransfer.Value = intValue))
            Catch
            End Try
            Return
        End If

        pbTransfer.Value = intValue
    End Sub

#End Region

#Region "File Transfer Protocol"


    ''' <summary>
    ''' Called at the start of each B2 message. Receiving sizes the bar to that one message, sets
    ''' the baseline to the current receive counter and fills the bar right-to-left. Sending adds
    ''' each size to intFullSendSize. For example, two outbound messages of 3000 and 2000 bytes give
    ''' a Maximum of 5000. A receive resets the send total to zero.
    ''' </summary>
    Private Sub OnB2MsgTransfer(intSize As Integer, enmXfer As Globals.MsgTransferState) Handles objB2Protocol.B2MsgTransfer
        If InvokeRequired Then
            Try
                BeginInvoke(New MethodInvoker(Sub() OnB2MsgTransfer(intSize, enmXfer)))
            Catch
            End Try
            Return
        End If

        SetTransferValue(0)

        enmMsgTransferState = enmXfer
        If enmXfer = Globals.MsgTransferState.Receiving Then
            intFullReceiveSize = intSize
            pbTransfer.Maximum = intFullReceiveSize
            intFullSendSize = 0
            intMsgReceiveBytesStart = intMsgReceiveBytes
            pbTransfer.RightToLeft = RightToLeft.Yes
            pbTransfer.RightToLeftLayout = True
        Else
            intFullReceiveSize = 0
            intFullSendSize += intSize
            pbTransfer.Maximum = intFullSendSize
            intMsgTransmitBytesStart = intMsgTransmitBytes
            pbTransfer.RightToLeft = RightToLeft.Inherit
            pbTransfer.RightToLeftLayout = False
        End If

        ' dttTransferStart is UTC and is only used for the bytes-per-minute rate. dttActivity is
        ' local time.
        dttTransferStart = Date.UtcNow
        dttActivity = Now
    End Sub

    ''' <summary>
    ''' The binary flag gates all byte counting in OnTNCBytesSent and OnTNCBytesReceived. Its end
    ''' resets the progress bar.
    ''' </summary>
    Private Sub OnB2TransferBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnBinaryTransfer = blnValue
        If Not blnValue Then
            'reset progress when binary transfer ends
            InitProgressBar()
        End If
    End Sub

    ''' <summary>
    ''' intBytes is treated as a running total of sent bytes: the session total grows by its
    ''' difference from the previous value. The status line is rebuilt only when the count or the
    ''' SNR changed. Outside a binary send, only an SNR change produces an idle status line.
    ''' </summary>
    Private Sub OnTNCBytesSent(intBytes As Integer)
        If enmMsgTransferState = Globals.MsgTransferState.Sending And blnBinaryTransfer Then
            If intBytes <> intMsgTransmitBytes Or strLastSNR <> strDisplayedSNR Then
                intTotalSessionBytes += intBytes - intMsgTransmitBytes
                intMsgTransmitBytes = intBytes
                RaiseEvent UpdateProgress()

                Dim intBytesPM As Integer = 0
                Dim intTransmitTime As Double = (Date.UtcNow - dttTransferStart).TotalMinutes
                ' The rate waits until 0.03 minutes (1.8 s) have passed, to avoid huge figures
                ' from tiny intervals. For example, 6000 bytes after 2 minutes shows 3000 BPM.
                If intTransmitTime >= 0.03 Then
                    intBytesPM = CInt(intMsgTransmitBytes / intTransmitTime)
                End If

                ' Shown counts are capped at the announced sizes, so the status never shows more
                ' bytes than the total.
                Dim intReceiveSize As Integer = Math.Min(intMsgReceiveBytes, intFullReceiveSize)
                Dim intSendSize As Integer = Math.Min(intBytes, intFullSendSize)
                strDisplayedSNR = strLastSNR
                ' Status lines are queued as bytes in queBufferStatus rather than written to a
                ' control here.
                queBufferStatus.Enqueue(Globals.GetBytes("In: " & intReceiveSize.ToString & "/" & intFullReceiveSize.ToString & "  Out: " & intSendSize.ToString & "/" & intFullSendSize.ToString & "  BPM: " & intBytesPM.ToString & "  SNR: " & strLastSNR & " dB"))
            End If
        Else
            If strLastSNR <> strDisplayedSNR Then
                strDisplayedSNR = strLastSNR
                queBufferStatus.Enqueue(Globals.GetBytes("In: 0/0  Out: 0/0  BPM: 0  SNR: " & strLastSNR & " dB"))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unlike the send path, intBytes is added as an increment to both the message and session
    ''' counters. During a binary receive a status line is queued on every call. The shown size is
    ''' measured from the message baseline and capped at the announced size.
    ''' </summary>
    Private Sub OnTNCBytesReceived(intBytes As Integer)
        If enmMsgTransferState = Globals.MsgTransferState.Receiving And blnBinaryTransfer Then
            intMsgReceiveBytes += intBytes
            intTotalSessionBytes += intBytes
            Dim intReceiveSize As Integer = Math.Min(intMsgReceiveBytes - intMsgReceiveBytesStart, intFullReceiveSize)
            RaiseEvent UpdateProgress()

            Dim intBytesPM As Integer = 0
            Dim intReceiveTime As Double = (Date.UtcNow - dttTransferStart).TotalMinutes
            If intReceiveTime >= 0.03 Then
                intBytesPM = CInt(intMsgReceiveBytes / intReceiveTime)
            End If
            strDisplayedSNR = strLastSNR

            Dim intSendSize As Integer = Math.Min(0, intFullSendSize)
            queBufferStatus.Enqueue(Globals.GetBytes("In: " & intReceiveSize.ToString & "/" & intFullReceiveSize.ToString & "  Out: " & intSendSize.ToString & "/" & intFullSendSize.ToString & "  BPM: " & intBytesPM.ToString & "  SNR: " & strLastSNR & " dB"))
        Else
            If strLastSNR <> strDisplayedSNR Then
                strDisplayedSNR = strLastSNR
                queBufferStatus.Enqueue(Globals.GetBytes("In: 0/0  Out: 0/0  BPM: 0  SNR: " & strLastSNR & " dB"))
            End If
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Only peer-to-peer sessions record stations. The callsign is trimmed and uppercased and must
    ''' be valid. The centre frequency must be numeric and at least 1800 kHz. For example, N0CALL at
    ''' 7101.5 becomes the line "N0CALL|7101.500".
    ''' </summary>
    Private Sub AddStationToP2PFile()
        'Pre: objRadio and CenterFrequency initialized
        'Post: writes callsign and frequency as a new line in the Vara P2P stations file
        'Notes: Doesn't write if we already have an entry for this station

        If Not blnPeerToPeer Then Return

        Try
            Dim strCallsign As String = txtRemoteCallsign.Text.Trim.ToUpper
            If Globals.IsValidCallsign(strCallsign) = False Then Return  'not a valid callsign

            If IsNumeric(txtCenterFrequency.Text) Then
                Dim dblFrequency As Double = Globals.ConvertStringToDouble(txtCenterFrequency.Text, "VaraHF 1")
                If dblFrequency < 1800 Then Return  'not a valid frequency
                Dim strStations As String
                If My.Computer.FileSystem.FileExists(Globals.strDataDirectory & "Vara Peer Stations.dat") Then
                    strStations = My.Computer.FileSystem.ReadAllText(Globals.strDataDirectory & "Vara Peer Stations.dat")
                Else
                    strStations = ""
                End If

                Dim strNewLine As String = strCallsign & "|" & Globals.ConvertDoubleToString(dblFrequency, "0.000") & vbCrLf

                ' A duplicate is detected by searching the whole file text for the exact line, so
                ' the same callsign on another frequency is still added.
                If (vbCrLf & strStations).IndexOf(vbCrLf & strNewLine) <> -1 Then Return 'we already have this station/frequency
                strStations &= strNewLine


                Try
                    ' The whole file is rewritten (append False) with the old text plus the new
                    ' line.
                    My.Computer.FileSystem.WriteAllText(Globals.strDataDirectory & "Vara Peer Stations.dat", strStations, False)
                Catch
                    Globals.Exceptions("[VaraSession.AddStationToP2PFile] Exception writing to stations file: " & Err.Description)
                    MessageBox.Show("Error writing to " & Globals.strDataDirectory & "Vara Peer Stations.dat -- " & Err.Description)
                End Try

            End If
        Catch ex As Exception
            If blnFormClosing Then Return
            Globals.Exceptions("[VaraSession.AddStationToP2PFile] " & Err.Description)
            MessageBox.Show("Error adding station to P2P file: " & Err.Description)
        End Try

    End Sub
    ''' <summary>
    ''' Off the UI thread, it re-posts itself through BeginInvoke. CR is turned into CRLF for the
    ''' text box. The event log entry is tagged by session type, checked in the order peer-to-peer,
    ''' radio-only, post office, then the default. Errors while logging are swallowed.
    ''' </summary>
    Private Sub Log(strEntry As String)
        If strEntry Is Nothing Then Return
        If blnFormClosing Then Return
        If txtVaraSession Is Nothing OrElse txtVaraSession.IsDisposed Then Return
        If txtVaraSession.InvokeRequired Then
            Try
                txtVaraSession.BeginInvoke(New Action(Of String)(AddressOf Log), New Object() {strEntry})
            Catch
            End Try
            Return
        End If

        Try
            Dim blnSendToP2P As Boolean = (objB2Protocol IsNot Nothing AndAlso objB2Protocol.B2PeerToPeer)
            Globals.AppendBoundedP2PSessionText(txtVaraSession, strEntry.Replace(vbCr, vbCrLf), blnSendToP2P)
            If blnPeerToPeer Then
                Globals.EventsLog(strTNCname & " HF P2P " & strEntry)
            ElseIf Globals.blnRadioOnlySession Then
                Globals.EventsLog(strTNCname & " HF Radio-only " & strEntry)
            ElseIf Globals.blnPostOfficeSession Then
                Globals.EventsLog(strTNCname & " HF Post Office " & strEntry)
            Else
                Globals.EventsLog(strTNCname & " HF SELSALOR " & strEntry)
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Abort is disabled first so a second click cannot resend. ABORT does not wait for a reply.
    ''' Then any auto-poll session is disconnected, SNR is reported and automatic connection is
    ''' stopped.
    ''' </summary>
    Private Sub mnuAbort_Click(sender As System.Object, e As System.EventArgs) Handles mnuAbort.Click
        If blnFormClosing Then Return
        mnuAbort.Enabled = False
        TNCCommandToSend("ABORT")
        blnInbound = True
        If objCurrentAutoPollSession IsNot Nothing Then DisconnectAutoPoll(-1)
        ReportSNR()
        StopAutoConnect()
    End Sub
    Private Sub mnuCenterFrequency_Click(sender As System.Object, e As System.EventArgs) Handles mnuCenterFrequency.Click
        'Post: txtCenterFrequency focused

        If txtCenterFrequency Is Nothing OrElse blnFormClosing Then Return
        txtCenterFrequency.Focus()
    End Sub
    Private Sub mnuChannelSelection_Click(sender As System.Object, e As System.EventArgs) Handles mnuChannelSelection.Click
        If blnFormClosing Then Return
        ' The HF selector's result goes through SetChannel. The peer-to-peer selector's dialog
        ' result is not used here. Vara FM picks from the packet selector's Vara FM channels
        ' (frequency in kHz); a cancelled selector returns no callsign.
        If strTNCname = "Vara FM" Then
            Dim stcChannel As Globals.VHFChannel = New PacketSELSALORChannelSelector().ShowSelector(True)
            If stcChannel.Callsign <> "" Then
                txtRemoteCallsign.Text = stcChannel.Callsign
                txtCenterFrequency.Text = Format(stcChannel.Frequency, "0.000")
                txtBearing.Text = stcChannel.Bearing.ToString
                txtDistance.Text = stcChannel.Range.ToString
            End If
        ElseIf Not blnPeerToPeer Then
            Dim objHFChannel As New HFChannelSelector
            Dim objChannel As Globals.HFChannel = objHFChannel.ShowSelector(Globals.intVara2300, Globals.intVara2300, objRadio)
            SetChannel(objChannel)
        Else
            Dim objP2PChannel As New P2PChannelSelector
            objP2PChannel.ShowDialog()
            objP2PChannel.Dispose()
        End If
        If Globals.blnRecomputeFavoritePaths Then RecomputeFavoritesPaths()
    End Sub
    ''' <summary>
    ''' strProcess names the current step, so the exception message shows how far the method got.
    ''' Under Option Compare Text the mode comparisons ignore case, but StartsWith("V") does not.
    ''' </summary>
    Private Sub SetChannel(stcChannel As Globals.HFChannel, Optional blnLog As Boolean = True)
        'sets local variables to new channel

        Dim strProcess As String = "Starting"
        If stcChannel Is Nothing OrElse blnFormClosing Then Return
        Try

            If stcChannel Is Nothing OrElse stcChannel.Mode Is Nothing OrElse stcChannel.Mode = "" Then
                'nothing to do
                Return
            End If

            strProcess = "SetChannel bandwidth"

            'Now set the channel bandwidth

            If stcChannel.Mode = "V500" Or stcChannel.Mode = "500" Then
                SetBandwidth(500, False)
            ElseIf stcChannel.Mode = "V2750" Or stcChannel.Mode = "2750" Then
                SetBandwidth(2750, False)
            Else
                SetBandwidth(2300, False)
            End If

            strProcess = "Set remembered channel"

            If blnFormClosing Or txtRemoteCallsign Is Nothing Or txtCenterFrequency Is Nothing _
                    Or txtDialFrequency Is Nothing Or txtBandwidth Is Nothing Then Return

            ' Remembered values apply only when the channel has a callsign, a frequency above
            ' 1800000 Hz and remembering is enabled. For example, 7101500 Hz shows a centre of
            ' "7101.500" and a dial of 1.5 kHz lower, "7100.000".
            If stcChannel IsNot Nothing AndAlso stcChannel.Callsign IsNot Nothing AndAlso stcChannel.Frequency > 1800000 And Globals.blnRememberFrequency Then
                Try
                    strProcess = "Set remembered callsign"
                    txtRemoteCallsign.Text = stcChannel.Callsign

                    strProcess = "Set remembered frequency"
                    txtCenterFrequency.Text = Format(Globals.ConvertIntToDouble(stcChannel.Frequency) / 1000, "0.000")
                    txtDialFrequency.Text = Format(Globals.ConvertStringToDouble(txtCenterFrequency.Text, "VaraHF 2") - intDialOffset / 1000, "0.000")
                Catch
                End Try

                strProcess = "Check remembered mode"
                If stcChannel.Mode IsNot Nothing AndAlso stcChannel.Mode <> "" AndAlso stcChannel.Mode.StartsWith("V") Then
                    strProcess = "Set remembered bandwidth"
                    ' The digits after "V" become the channel bandwidth and are capped by the
                    ' configured maximum for display and for the TNC. For example, "V2750" with a
                    ' 2300 maximum applies 2300. intVaraChannelBandwidth keeps the uncapped value
                    ' for InitializeTNC. Non-numeric digits throw into the outer handler.
                    intVaraChannelBandwidth = Convert.ToInt32(stcChannel.Mode.Substring(1))
                    Dim intTemp As Integer = intVaraChannelBandwidth
                    If intTemp > Globals.intVaraBandwidth Then intTemp = Globals.intVaraBandwidth
                    txtBandwidth.Text = intTemp.ToString
                    SetBandwidth(intTemp, False)
                Else
                    txtBandwidth.Text = ""
                End If

                strProcess = "Set remembered bearing and range"
                Try
                    txtBearing.Text = Globals.LookupChannelBearing(stcChannel.Callsign)
                    txtDistance.Text = Globals.LookupChannelDistance(stcChannel.Callsign)
                Catch ex As Exception
                    Globals.Exceptions("VaraSession.SetChannel Exception setting Bearing & Range: " & Err.Description)
                End Try

                strProcess = "Set remembered path quality"
                Try
                    SetPathQuality(stcChannel.PathQuality)
                Catch ex As Exception
                    Globals.Exceptions("VaraSession.SetChannel Exception setting path quality: " & Err.Description)
                End Try

            End If

            strProcess = "Set remembered frequency 2"
            ' This runs whether or not remembered values were applied, using whatever centre
            ' frequency is in the text box. USB mode is set on the radio even when that text gives
            ' no frequency.
            If objRadio IsNot Nothing Then
                If Globals.KHzToHz(txtCenterFrequency.Text) > 0 Then
                    'now change the frequency
                    If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                    objRadio.SetFrequency(Globals.KHzToHz(txtCenterFrequency.Text.Trim), "", blnLog)
                End If
                objRadio.USBMod = True
            End If

        Catch ex As Exception
            If blnFormClosing Then Return
            Globals.Exceptions("Exception in Vara.SetChannel (" & strProcess & "): " & Err.Description)
            MessageBox.Show("Error selecting channel.  Please close and reopen the session.", "Set channel error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class

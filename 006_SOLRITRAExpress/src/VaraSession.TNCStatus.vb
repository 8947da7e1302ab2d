Option Compare Text

Imports System.Management
Imports System.IO
Imports System.Threading

Imports SOLRITRA_Express.Common
Imports System.Net.Mail
Imports System.ComponentModel
Imports nsoftware.IPWorks

Partial Public Class VaraSession
    Inherits System.Windows.Forms.Form
    Implements Session

#Region " VARA Session "

    ''' <summary>
    ''' Called from tmrPoll_Tick for each queued "C" entry, with the link state word from the TNC.
    ''' It turns that word into the status label text. DISCONNECTED also closes out the session: it
    ''' logs statistics, notifies the B2 protocol, reports inbound P2P sessions and resets the
    ''' connection flags. Option Compare Text makes these Select Case matches case-insensitive, so
    ''' "ISSModeShift" also matches an upper-cased "ISSMODESHIFT".
    ''' </summary>
    Private Sub OnNewLinkStatus(ByVal strStatus As String)
        Dim strConnectionStatus As String = ""
        Globals.VaraLog(strTNCname, "New link status: " & strStatus, True)
        Select Case strStatus
            Case "CONNECTPENDING"
                strConnectionStatus = "Connection pending - Connection not yet accepted"
            Case "OFFLINE"
                strConnectionStatus = "Off line"
            Case "DISCONNECTED"
                Try
                    ' Start is re-enabled only when no auto-connect object exists, so during
                    ' auto-connect the menu stays as it is.
                    If objAutoConnect Is Nothing Then
                        EnableStart(True)
                    End If
                Catch ex As Exception
                    Log("*** Exception enabling menu bar items" & vbCr)
                End Try
                    If Not blnPeerToPeer Then
                        strConnectionStatus = "Disconnected"
                    Else
                        strConnectionStatus = "Disconnected/Listening"
                    End If
                ' Session length in minutes runs from the start stamp to the end stamp set by
                ' DISCONNECTING. For example, a start at 10:00 and an end at 10:05 gives 5.0. If
                ' no later end stamp was taken and the difference is zero, the current time is
                ' used instead.
                Dim intSessionTime As Double = dttEndSession.Subtract(dttStartSession).TotalMinutes
                If intSessionTime = 0 Then
                    intSessionTime = Now.Subtract(dttStartSession).TotalMinutes
                End If
                If blnConnected Then
                    If blnPeerToPeer Then
                        Log("*** Disconnected from Peer: " & strRemoteCallsign & " @ " & TimestampEx() & vbCr)
                    Else
                        Log("*** Disconnected from Tortatra SOLRITRA: " & strRemoteCallsign & " @ " & TimestampEx() & vbCr)
                    End If
                    Dim dblSnrAvg As Double = 0
                    Dim strSnrAvg = ""
                    ' The average covers every SN report counted in OnTNCCommandResponse. With no
                    ' samples, the log line shows 0.0 but the P2P report gets an empty string.
                    If intNumSNR > 0 Then
                        dblSnrAvg = dblSNRtotal / intNumSNR
                        strSnrAvg = Globals.ConvertDoubleToString(dblSnrAvg, "0.0")
                    End If
                    ' The session average can raise the recorded peak. For example, 12000 bytes
                    ' over 4 minutes is 3000 bytes/min, which replaces a stored peak of 2500.
                    intPeakBPM = CInt(Math.Max(intPeakBPM, intTotalSessionBytes / intSessionTime))
                    Log("*** Session: " & Globals.ConvertDoubleToString(intSessionTime, "##0.0") & " min;  Avg Throughput: " & CInt(intTotalSessionBytes / intSessionTime).ToString & " Bytes/min; 1 Min Peak: " & intPeakBPM.ToString & " Bytes/min; Average SNR: " & Globals.ConvertDoubleToString(dblSnrAvg, "0.0") & " dB" & vbCr)
                    If Not objB2Protocol Is Nothing Then
                        objB2Protocol.B2OnDisconnected()
                    End If
                    ' Only inbound peer-to-peer sessions are written to the P2P session log.
                    If blnPeerToPeer And blnInbound Then
                        ReportVaraP2PSession(strSnrAvg)
                    End If
                ElseIf blnConnecting Then
                    Log("*** Failure connecting with " & txtRemoteCallsign.Text.Trim & vbCr)
                    blnConnecting = False
                End If
                ' Runs on every DISCONNECTED, whether or not a link was up. blnInbound goes back
                ' to True, so the next CONNECTED line is parsed as an incoming call unless an
                ' outgoing call clears it first.
                DisconnectAutoPoll(0)
                DisconnectAutoConnection()
                blnConnected = False
                blnInbound = True
                blnEncryptedConnection = False
                blnReportedEncryptedConnection = False
                ' While connected, the busy label showed "Connected"; it is put back to the last
                ' known channel state held in blnBusy.
                lblProgress.Text = "In: 0/0  Out: 0/0  BPM: 0/0"
                Try
                    If blnBusy Then
                        lblBusy.Text = "Channel busy"
                        lblBusy.ForeColor = clrBusy
                        lblBusy.BackColor = clrBackBusy
                    Else
                        lblBusy.Text = "Channel free"
                        lblBusy.ForeColor = clrFree
                        lblBusy.BackColor = clrBackFree
                    End If
                Catch ex As Exception
                End Try
            ' The busy label is reused to show which station is being called until an A entry or
            ' disconnect overwrites it.
            Case "CONNECTING"   ' Caller
                Try
                    strConnectionStatus = "Connecting - Sending repeated connect requests"
                    lblBusy.Text = "Calling " & txtRemoteCallsign.Text.Trim
                    lblBusy.ForeColor = clrCalling
                    lblBusy.BackColor = clrBackCalling
                Catch ex As Exception
                End Try
            Case "ISS"
                strConnectionStatus = "Connected - In sending state"
            Case "ISSModeShift"
                strConnectionStatus = "Connected - Shifting to receive state"
            Case "IRS"
                strConnectionStatus = "Connected - In receiving state"
            Case "IRSModeShift"
                strConnectionStatus = "Connected - Shifting to transmit state"
            Case "IRStoISS"
                strConnectionStatus = "Connected - In state transition"
            Case "DISCONNECTING"
                strConnectionStatus = "Disconnecting from the remote station"
                ' This timestamp is the end point the DISCONNECTED case uses for session duration.
                dttEndSession = Now
            ' Unrecognised link states are shown to the user exactly as received.
            Case Else
                strConnectionStatus = strStatus
        End Select
        lblStatus.Text = strConnectionStatus
    End Sub

    ''' <summary>
    ''' Writes one peer-to-peer session record using counters held by the B2 protocol object. It
    ''' exits early if there is no logger, if the form is closing, or if there is no protocol
    ''' object.
    ''' </summary>
    Private Sub ReportVaraP2PSession(ByVal strSNRavg As String)
        If objLogP2PMessages Is Nothing OrElse blnFormClosing OrElse objB2Protocol Is Nothing Then Exit Sub

        Try
            Dim strProtocolInfo As String = strTNCname & " " & strConnectionBandwidth
            ' The centre frequency text is multiplied by 1000 and rounded by CInt; for example,
            ' "7.105" becomes 7105. ConvertStringToDouble parses the text, and if it fails, the
            ' Catch below handles it.
            Dim intDialFrequency As Integer = CInt(ConvertStringToDouble(txtCenterFrequency.Text, "") * 1000)

            objLogP2PMessages.ReportP2PSession(strRemoteCallsign, objB2Protocol.RemoteSID, strProtocolInfo, intDialFrequency, objB2Protocol.LastCommand,
                              objB2Protocol.TotalMessagesReceived, objB2Protocol.TotalMessagesSent,
                              objB2Protocol.B2BytesSent, objB2Protocol.B2BytesReceived, objB2Protocol.SessionTime,
                              objB2Protocol.RemoteGridSquare, strSNRavg)
        Catch ex As Exception
            ' The guards are checked again because the form may have begun closing, or objects may
            ' have been cleared, while the report was being made. In that case the exception is
            ' dropped silently.
            If objLogP2PMessages Is Nothing OrElse blnFormClosing OrElse objB2Protocol Is Nothing Then Exit Sub
            Exceptions("VaraSession.ReportVaraP2PSession exception: " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles each line from the TNC command port. It sets flags directly and passes UI work to
    ''' tmrPoll_Tick through QueueStatus, using single-letter codes: A for channel, C for link
    ''' state, D for new connection, F for fault and S for SNR. The text is upper-cased first, so
    ''' every comparison below is against upper-case words.
    ''' </summary>
    Private Sub OnTNCCommandResponse(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPortCommands.OnDataIn
        Dim strStatus As String = e.Text.Trim.ToUpper
        If strStatus = "" Then Exit Sub

        ' BUSY, BUFFER and PTT lines are not written to VaraLog; every other response is logged.
        If Not strStatus.StartsWith("BUSY") And Not strStatus.StartsWith("BUFFER") And Not strStatus.StartsWith("PTT") Then
            VaraLog(strTNCname, " In: " & strStatus, True)
        End If
        Dim arrStatus() As String = strStatus.ToUpper.Split(CChar(" "))
        ' A line with an argument, such as "BUSY ON", goes through this branch; single-word
        ' replies such as OK, WRONG or DISCONNECTED go through the Else branch.
        If arrStatus.Length > 1 Then
            Select Case arrStatus(0).Trim
                Case "BUSY"
                    If arrStatus(1).Trim = "ON" Then
                        blnBusy = True
                        QueueStatus("AChannel Busy")
                    Else
                        blnBusy = False
                        QueueStatus("AChannel Free")
                    End If
                Case "PTT"
                    If Not objRadio Is Nothing Then
                        ' The TNC's PTT requests are passed straight to the radio object when one
                        ' exists; otherwise they are ignored.
                        If arrStatus(1) = "ON" Then
                            objRadio.PTT(True)
                        Else
                            objRadio.PTT(False)
                        End If
                    End If
                ' Bandwidth defaults to "2300" unless a fourth token is present. For an outgoing
                ' call with a third token, the remote station is that third token; otherwise it is
                ' the second. For example, "CONNECTED AAA-0 BBB 500" on an outgoing call gives
                ' remote "BBB" and bandwidth "500". Any "-0" is stripped, so "AAA-0" becomes
                ' "AAA".
                Case "CONNECTED"
                    strConnectionBandwidth = "2300"
                    If arrStatus.Length >= 4 Then
                        strConnectionBandwidth = arrStatus(3)
                    End If
                    If arrStatus.Length > 2 And Not blnInbound Then
                        strRemoteCallsign = arrStatus(2).Replace("-0", "")
                    Else
                        strRemoteCallsign = arrStatus(1).Replace("-0", "")
                    End If
                    QueueStatus("D")
                Case "BUFFER"
                    Try
                        ' The reported buffer figure counts bytes still waiting in the TNC, so the
                        ' bytes sent are what was queued minus that figure, clamped at zero. For
                        ' example, 1000 queued and "BUFFER 250" reports 750. A non-numeric value
                        ' makes CInt throw, and that is logged as an exception.
                        Dim intBytesUnsent As Integer = Math.Max(0, CInt(arrStatus(1)))
                        Dim intBytesSentToTNC As Integer = Math.Max(0, intBytesQueued - intBytesUnsent)
                        OnTNCBytesSent(intBytesSentToTNC)
                    Catch ex As Exception
                        Exceptions("[VaraSession.OnWmCommandResponse] BUFFERS response: " & strStatus, True)
                    End Try
                Case "REGISTERED"
                    ' The length test always passes inside this branch, so any REGISTERED line
                    ' with an argument marks the TNC as registered. It also records that an answer
                    ' arrived, which tmrPoll_Tick reports once.
                    If arrStatus.Length > 1 Then blnVaraTNCRegistered = True
                    blnGotVaraRegistration = True
                Case "ENCRYPTION"
                    If arrStatus.Length > 1 Then
                        ' Only "ENCRYPTION READY" sets the flag; tmrPoll_Tick logs it once when no
                        ' link is up.
                        If arrStatus(1) = "READY" Then
                            blnEncryptionReady = True
                        End If
                    End If
                Case "ENCRYPTED"
                    If arrStatus.Length > 1 Then
                        ' Only "ENCRYPTED LINK" sets the flag. OnNewLinkStatus clears it on
                        ' disconnect, so each connection reports it afresh.
                        If arrStatus(1) = "LINK" Then
                            blnEncryptedConnection = True
                        End If
                    End If
                Case "SN"
                    Try
                        ' Every report adds to the running total and count used for the averages.
                        ' A status entry is queued only when the text changes, so "5.2", "5.2",
                        ' "4.8" gives three samples but only two S entries.
                        Dim strSN As String = arrStatus(1).Trim
                        Dim dblSN As Double = ConvertStringToDouble(strSN, "")
                        dblSNRtotal += dblSN
                        intNumSNR += 1
                        If strSN <> strLastSNR Then
                            strLastSNR = strSN
                            QueueStatus("S" & strSN)
                        End If
                    Catch ex As Exception
                    End Try
                Case "BITRATE"

            End Select
        Else
            Select Case arrStatus(0)
                Case "OK"
                    ' blnCmd is set when the TNC answers OK.
                    blnCmd = True
                Case "WRONG"
                    ' WRONG replies to the listed commands are not raised as faults. Any other
                    ' WRONG becomes an F entry that names the last command sent. blnCmd is set in
                    ' both cases.
                    If Not strLastCommand.StartsWith("CWID") _
                        And Not strLastCommand.StartsWith("COMPRESSION") _
                        And Not strLastCommand.StartsWith("TORTATRA SESSION") _
                        And Not strLastCommand.StartsWith("P2P SESSION") Then
                        QueueStatus("F" & strStatus & " Last command was " & strLastCommand)
                    End If
                    blnCmd = True
                ' A bare DISCONNECTED moves the forced-disconnect deadline a year ahead, so
                ' tmrPoll_Tick stops sending DISCONNECT. It then queues channel free and a C
                ' DISCONNECTED entry, which runs the OnNewLinkStatus teardown on the next tick.
                Case "DISCONNECTED"
                    intOffset = 0
                    blnSuppressEcho = False
                    EventsLog("*** " & strTNCname & " TNC reported disconnection", True)
                    dttDisconnect = Now.AddYears(1)     ' No more disconnect attempts
                    QueueStatus("AChannel Free")
                    QueueStatus("CDISCONNECTED")
                    blnRequestBusy = True
                    SetTransferValue(0)
            End Select
        End If
    End Sub

    Private Sub Vara_Activated(sender As Object, e As EventArgs) Handles Me.Activated

    End Sub

    ''' <summary>
    ''' Returns the path of the VARA executable, or an empty string, and stores any path it settles
    ''' on in the INI file. The stored value comes first. If the stored path is under "c:\program
    ''' files" (compared in lower case) while C:\VARA\Vara.exe exists, C:\VARA is chosen instead. An
    ''' invalid stored path makes GetFullPath throw; a message box is shown and the search below
    ''' runs.
    ''' </summary>
    Private Function FindVara() As String
        Try
            strVaraProgramFile = objINIFile.GetString("Vara TNC", "Vara Program File", "C:\VARA\Vara.exe")
            strVaraProgramFile = Path.GetFullPath(strVaraProgramFile)
            If strVaraProgramFile.ToLower.StartsWith("c:\program files") _
                    AndAlso File.Exists("C:\VARA\Vara.exe") Then
                strVaraProgramFile = "C:\VARA\Vara.exe"
                objINIFile.WriteString("Vara TNC", "Vara Program File", strVaraProgramFile)
                Return strVaraProgramFile
            End If

            If Not strVaraProgramFile = "" Then
                If File.Exists(strVaraProgramFile) Then
                    Return strVaraProgramFile
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Exception parsing Vara program folder: " & ex.Message)
        End Try

        ' Cleared so a stored path that was not found cannot be returned by the probes below.
        strVaraProgramFile = ""

        ' Figure out which default directory Vara.exe is in, then update the ini file
        '
        If File.Exists("C:\VARA\VARA.exe") Then
            ' This program file location is preferred by VARA and VARA HF
            '
            strVaraProgramFile = "C:\VARA\VARA.exe"
            objINIFile.WriteString("Vara TNC", "Vara Program File", strVaraProgramFile)
        ElseIf File.Exists("C:\Program Files (x86)\VARA\VARA.exe") Then
            ' 32-bit code running on 64-bit Windows
            '
            strVaraProgramFile = "C:\Program Files (x86)\VARA\VARA.exe"
            objINIFile.WriteString("Vara TNC", "Vara Program File", strVaraProgramFile)
        ElseIf File.Exists("C:\Program Files\VARA\VARA.exe") Then
            ' 64-bit code running on 64-bit Windows
            '
            strVaraProgramFile = "C:\Program Files\VARA\VARA.exe"
            objINIFile.WriteString("Vara TNC", "Vara Program File", strVaraProgramFile)
        ElseIf File.Exists(strExecutionDirectory & "VARA.exe") Then
            ' VARA executable is in the same directory as SOLRITRA Express
            '
            strVaraProgramFile = strExecutionDirectory & "VARA.exe"
            objINIFile.WriteString("Vara TNC", "Vara Program File", strVaraProgramFile)
        End If

        If Not strVaraProgramFile = "" Then
            ' Default or found Vara location
            '
            Return strVaraProgramFile
        End If

        ' Vara not found.
        ' Allow the user to point us to it.
        '
        Dim dlgDownloadVara As New DialogDownloadVara

        ' The user's choice is saved only when the dialog returns OK with a non-empty path.
        ' Otherwise an empty string is returned and the INI entry is left unchanged.
        If dlgDownloadVara.ShowDialog() = Windows.Forms.DialogResult.OK Then
            strVaraProgramFile = dlgDownloadVara.GetProgramFile()
            If Not strVaraProgramFile = "" Then
                objINIFile.WriteString("Vara TNC", "Vara Program File", strVaraProgramFile)
            End If
        End If

        Return strVaraProgramFile
    End Function

    Private Sub Vara_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' Set first so that tmrPoll_Tick and ReportVaraP2PSession exit early from this point on.
        blnFormClosing = True
        ' Hang up the senior protocol handler
        '
        If Not objB2Protocol Is Nothing Then
            objB2Protocol.Close()
        End If

        ' The timers are stopped before any ports are closed, so no tick can use ports that are
        ' being torn down.
        tmrPoll.Enabled = False
        tmrAutoPoll.Enabled = False
        tmrStartAutoConnect.Enabled = False

        ' The steps below sleep for about one second, and waiting for the TNC to exit can take up
        ' to about fifteen more.
        Me.Cursor = Cursors.WaitCursor

        ' The shutdown block runs only while blnShutdownStarted is False, and it sets it to True
        ' before doing anything else.
        If Not blnShutdownStarted Then
            blnShutdownStarted = True
            Thread.Sleep(100)
            ' do not save window position if window is minimized
            ' Example: if running VARA SCS with other programs in it and it was
            ' minimized before running inside SOLRITRA express, you do not want it to
            ' show minimized the next time you start it in SOLRITRA Express.
            If WindowState = FormWindowState.Normal Then
                SaveSessionWindow(Me, "Vara HF")
            End If
            ' The fields are saved under the callsign-qualified section, with separate SELSALOR and
            ' P2P keys, so each mode reopens with its own last values.
            If Not blnPeerToPeer Then
                objINIFile.WriteString(CallsignAndQualifier, "Vara SELSALOR Remote Callsign", txtRemoteCallsign.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier, "Vara SELSALOR Center Frequency", txtCenterFrequency.Text.Trim)
                objINIFile.WriteInteger(CallsignAndQualifier, "Vara SELSALOR Channel Bandwidth", intVaraChannelBandwidth)
                objINIFile.WriteString(CallsignAndQualifier, "Vara SELSALOR Bearing", txtBearing.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier, "Vara SELSALOR Range", txtDistance.Text.Trim)
            Else
                objINIFile.WriteString(CallsignAndQualifier, "Vara P2P Remote Callsign", txtRemoteCallsign.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier, "Vara P2P Center Frequency", txtCenterFrequency.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier, "Vara P2P Bearing", txtBearing.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier, "Vara P2P Range", txtDistance.Text.Trim)
                objINIFile.WriteInteger(CallsignAndQualifier, "Vara P2P Channel Bandwidth", intVaraChannelBandwidth)
            End If

            ' The station is added to the P2P file and LISTEN OFF is sent only while the command
            ' port is still connected. The one-second pause sits between that command and the
            ' closing of the ports.
            If Not objIPPortCommands Is Nothing Then
                Try
                    If objIPPortCommands.Connected Then
                        AddStationToP2PFile()
                        TNCCommandToSend("LISTEN OFF")
                    End If
                Catch ex As Exception

                End Try
            End If

            Thread.Sleep(1000)

            ' The data port is closed before the command port. Each disconnect and dispose failure
            ' is swallowed, and the reference is always set to Nothing.
            If Not objIPPortData Is Nothing Then
                Try
                    If objIPPortData.Connected Then
                        objIPPortData.Disconnect()
                    End If
                    Try
                        objIPPortData.Dispose()
                    Catch ex As Exception

                    End Try
                Catch ex As Exception
                End Try
                objIPPortData = Nothing
            End If

            If Not objIPPortCommands Is Nothing Then
                Try
                    If objIPPortCommands.Connected Then
                        objIPPortCommands.Disconnect()
                    End If
                    Try
                        objIPPortCommands.Dispose()
                    Catch ex As Exception

                    End Try
                Catch ex As Exception
                End Try
                objIPPortCommands = Nothing
            End If
            If Not objBestChannel Is Nothing Then
                objBestChannel.SaveChannelStats()
            End If
            ' Only a TNC that this session launched is stopped. The process list is scanned for
            ' the stored id first, because GetProcessById throws when no process has that id.
            If blnLaunchedVaraTNC Then
                ' we exited the TNC here just in case the helper object that loads does not next time
                Try
                    Dim blnFoundTNCprocess As Boolean = False
                    Dim processlist() As Process = Process.GetProcesses

                    For Each theprocess As Process In processlist
                        If theprocess.Id = intTNCProcessId Then
                            blnFoundTNCprocess = True
                            Exit For
                        End If
                    Next
                    If blnFoundTNCprocess Then
                        Try
                            Dim PrevTNCprocess As Process = Process.GetProcessById(intTNCProcessId)
                            If Not PrevTNCprocess Is Nothing Then
                                Dim i As Integer
                                PrevTNCprocess.Kill()
                                ' After Kill, HasExited is polled every 100 ms, up to 151 times
                                ' (about 15 seconds). The id is reset to -1 only when exit is
                                ' confirmed.
                                For i = 0 To 150
                                    Thread.Sleep(100)
                                    If PrevTNCprocess.HasExited Then
                                        intTNCProcessId = -1
                                        Exit For
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                            Exceptions("[VaraSession.FormClosed A] " & Err.Description, True)
                        End Try
                    End If
                Catch ex As Exception
                    Exceptions("[VaraSession.FormClosed B] " & Err.Description, True)
                End Try
            End If
            ' The stored process id is cleared even if the kill failed or was not attempted.
            objINIFile.WriteInteger("Vara TNC", "Process Id", -1)
            If Not objRadio Is Nothing Then
                objRadio.CloseRadio()
            End If
            strCurrentSession = ""
            objMain.UpdateMainStatusBar("No active session.", Nothing, False)
            MainForeground()
        End If
        ' These run even when the shutdown block was skipped. Clearing blnActive makes
        ' tmrPoll_Tick return at once.
        Me.Cursor = Cursors.Default
        blnActive = False
    End Sub

#End Region

#Region " Polling Timer Handling "

    ''' <summary>
    ''' Entries are a one-letter code followed by text: A channel, B label text, C link state, D new
    ''' connection, F fault, S SNR. tmrPoll_Tick reads them in order.
    ''' </summary>
    Private Sub QueueStatus(ByVal strStatus As String)
        queTNCStatus.Enqueue(strStatus)
    End Sub

    ''' <summary>
    ''' The form's main loop: one pass per tick. strPhase names the current step, so the exception
    ''' log shows where a failure happened.
    ''' </summary>
    Private Sub tmrPoll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPoll.Tick
        Dim strPhase As String = "Starting"
        If blnActive = False Or blnFormClosing Then Exit Sub
        Try
            strPhase = "Check need prop update"
            ' Counts ticks from zero upward and fires once on the tenth tick, then is set to -1 so
            ' it never fires again. Auto-connect is started only after this check, so any
            ' propagation prompt comes first.
            If Not intCheckedPropagation < 0 Then
                intCheckedPropagation += 1
                If intCheckedPropagation >= 10 Then
                    intCheckedPropagation = -1
                    Dim objPropagation As New UpdatePropagation
                    If Not blnPeerToPeer And strTNCname <> "Vara FM" Then
                        If objPropagation.NeedPropagationUpdate = True Then
                            Dim dlgNeedPropUpdate As New DialogNeedPropUpdate
                            If dlgNeedPropUpdate.ShowDialog = Windows.Forms.DialogResult.Yes Then
                                LoadBestChannels()
                            End If
                        End If
                    End If
                    If blnAllowHFAutoConnect Then
                        tmrStartAutoConnect.Enabled = True
                    End If
                End If
            End If

            strPhase = "Check need disconnect"
            ' Once the deadline passes, it is pushed 10 seconds ahead. DISCONNECT is then sent on
            ' each expiry while connected, until a TNC DISCONNECTED moves the deadline a year out.
            If dttDisconnect < Now Then
                dttDisconnect = Now.AddSeconds(10)
                If blnConnected Then
                    EventsLog("*** Forced disconnect. Disconnect timer triggered", True)
                    TNCCommandToSend("DISCONNECT")
                End If
            End If

            strPhase = "Read events"
            ' The whole queue is drained each tick, in arrival order.
            Do While queTNCStatus.Count > 0
                Dim strStatus As String = queTNCStatus.Dequeue.ToString
                If Not strStatus = "AChannel Free" And Not strStatus = "AChannel Busy" Then
                    VaraLog(strTNCname, "Status change: " & strStatus, True)
                End If
                Select Case strStatus(0)
                    Case "A"    ' Channel status
                        Try
                            ' While connected, the label stays on the connected station whatever
                            ' the channel state. When not connected, the label and blnBusy change
                            ' only while Start is enabled, so a "Calling" label is not
                            ' overwritten.
                            If blnConnected Then
                                lblBusy.ForeColor = clrConnected
                                lblBusy.BackColor = clrBackConnected
                                lblBusy.Text = "Connected " & strRemoteCallsign   ' We know the channel state now
                            Else
                                If mnuStart.Enabled Then
                                    ' No session active
                                    If strStatus = "AChannel Busy" Then
                                        lblBusy.ForeColor = clrBusy
                                        lblBusy.BackColor = clrBackBusy
                                        blnBusy = True
                                    Else
                                        lblBusy.ForeColor = clrFree
                                        lblBusy.BackColor = clrBackFree
                                        blnBusy = False
                                    End If
                                    lblBusy.Text = strStatus.Substring(1)   ' We know the channel state now
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Case "B"    ' New status message
                        lblBusy.Text = strStatus.Substring(1)
                    Case "C"    ' New link status
                        OnNewLinkStatus(strStatus.Substring(1))
                    Case "D"    ' New connection
                        OnNewConnection()
                    Case "F"    ' Fault
                        OnLinkFault(strStatus.Substring(1))
                    Case "S"    ' SN updated
                        Try
                            If blnConnected And Not blnDoingSNRskip And Not objAutoConnect Is Nothing Then
                                If blnBinaryTransfer Then
                                    ' During binary transfer, the running average is used once at
                                    ' least three samples exist. For example, a total of 6.0 over
                                    ' 3 samples gives 2.0, which is below a minimum of 3.0 and
                                    ' triggers a skip. Otherwise the single latest value is
                                    ' compared.
                                    If intNumSNR >= 3 Then
                                        Dim dblAvgSN As Double = dblSNRtotal / intNumSNR
                                        If dblAvgSN < dblMinAutoSNR Then
                                            Log("*** Vara SNR of " & dblAvgSN.ToString("0.0") & " is less than minimum allowed of " & dblMinAutoSNR.ToString("0.0") & "; skipping to next channel." & vbCr)
                                            ' Set before NextChannel so that further S entries do
                                            ' not trigger more skips.
                                            blnDoingSNRskip = True
                                            NextChannel()
                                        End If
                                    End If
                                Else
                                    Dim dblSN As Double = ConvertStringToDouble(strStatus.Substring(1), "Vara SN")
                                    If dblSN < dblMinAutoSNR Then
                                        Log("*** Vara SNR of " & dblSN.ToString("0.0") & " is less than minimum allowed of " & dblMinAutoSNR.ToString("0.0") & "; skipping to next channel." & vbCr)
                                        blnDoingSNRskip = True
                                        NextChannel()
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Case "E"

                End Select

            Loop
            strPhase = "Check set tune"
            ' The label is redrawn only when intOffset differs from the value last copied into
            ' intShownTuneOffset.
            ' For example, -20 shows "Tune: -20", 15 shows "Tune: +15", and 0 clears the label.
            If Not intShownTuneOffset = intOffset Then
                intShownTuneOffset = intOffset
                If intOffset < 0 Then
                    lblTune.Text = "Tune: " & intOffset.ToString
                ElseIf intOffset > 0 Then
                    lblTune.Text = "Tune: +" & intOffset.ToString
                Else
                    lblTune.Text = ""
                End If
            End If
            strPhase = "Check report Vara registration"
            ' Reported once and held back until no link is up. It is skipped for TNCs named
            ' Mercury or Ultra; Option Compare Text makes those name tests case-insensitive.
            If blnGotVaraRegistration And Not blnReportedVaraRegistration And Not blnConnected Then
                blnReportedVaraRegistration = True
                If Not strTNCname = "Mercury" And Not strTNCname = "Ultra" Then
                    If blnVaraTNCRegistered Then
                        Log("*** This is a registered version of Vara TNC that can operate at full speed." & vbCr)
                    Else
                        Log("*** This is an unregistered version of Vara TNC that is speed restricted." & vbCr)
                    End If
                End If
            End If
            strPhase = "Check report encryption"
            ' blnReportedEncryptionReady is never cleared in this code, so this message appears at
            ' most once.
            If blnEncryptionReady And Not blnReportedEncryptionReady And Not blnConnected Then
                blnReportedEncryptionReady = True
                Log("*** AES-256 encryption is enabled in the " & strTNCname & " TNC" & vbCr)
            End If

            strPhase = "Check encrypted connection"
            ' Waits until the remote callsign is known, so the message can name the station. It is
            ' reported once per connection.
            If blnEncryptedConnection And Not blnReportedEncryptedConnection And blnConnected And strRemoteCallsign <> "" Then
                blnReportedEncryptedConnection = True
                Log("*** Connection to " & strRemoteCallsign & " is encrypted." & vbCr)
            End If

            strPhase = "Check auto connect in progress"
            ' Auto-connect gets the current busy state before its timer step runs; auto-polling is
            ' stepped on every tick.
            If Not objAutoConnect Is Nothing Then
                objAutoConnect.blnChannelBusy = blnBusy
                AutoConnectTimer()
            End If

            AutoPollingTimer(blnBusy)

            strPhase = "Read TNC input data queue"
            ' Data stays queued until a protocol object exists. Each chunk passed on counts toward
            ' the session byte total and resets the inactivity clock.
            Do While queTNCData.Count > 0 And Not objB2Protocol Is Nothing
                Dim arrBytesAvailable As Byte() = queTNCData.Dequeue
                intTotalBytesForSession += arrBytesAvailable.Count
                objB2Protocol.B2DataReceived(arrBytesAvailable)
                dttActivity = Now
            Loop
            strPhase = "Update progress display"
            ' Every queued progress entry overwrites the label, so only the newest one stays
            ' visible.
            Do While queBufferStatus.Count > 0
                lblProgress.Text = GetString(queBufferStatus.Dequeue, 0, -1)
            Loop

            strPhase = "Check inactivity termination"
            If blnConnected Then
                ' When the protocol turns the timeout off, the activity time is refreshed on each
                ' tick, so no timeout can build up.
                If Not objB2Protocol.EnableConnectionTimeout Then
                    dttActivity = Now
                Else

                    Dim ts = Now - dttActivity
                    Dim diffInSeconds As Double = ts.TotalSeconds
                    If blnPeerToPeer Then
                        ' Only peer-to-peer links time out, after more than 300 seconds without
                        ' data. The clock is reset after sending DISCONNECT, so the command is not
                        ' repeated on every tick.
                        If diffInSeconds > 300 Then
                            Log("*** P2P session inactivity timeout.  Disconnecting." & vbCr)
                            TNCCommandToSend("DISCONNECT")
                            dttActivity = Now
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Exceptions("Exception in VaraSession.tmrPoll_Tick (" & strPhase & "): " & Err.Description, True)
        End Try

    End Sub

#End Region

End Class

Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Threading
Imports nsoftware.IPWorks

Partial Public Class VaraSession
    Inherits System.Windows.Forms.Form
    Implements Session

    Private Sub OnNewConnection()

        'Handles State change to CONNECTED

        If Me Is Nothing Then Exit Sub
        ' After close starts, the controls below may already be disposed.
        If blnFormClosing Then Exit Sub

        InitProgressBar()

        blnConnecting = False
        blnConnected = True

        blnSuppressEcho = False         ' Vara Disconnect muting fix

        dttActivity = Now          'the last time something happened
        intTotalBytesForSession = 0
        intPeakBPM = 0         ' peak bytes per minute
        intNumSNR = 0
        strLastSNR = ""
        strDisplayedSNR = ""
        dblSNRtotal = 0
        blnDoingSNRskip = False
        lblProgress.Text = "In: 0/0  Out: 0/0  BPM: 0/0"
        intTotalSessionBytes = 0        ' for b2f protocol
        dttStartSession = Now           ' for b2f protocol
        ' Start and end are made equal so the DISCONNECTED handler can tell that no DISCONNECTING
        ' was seen.
        dttEndSession = dttStartSession       ' for b2f protocol, for no charge - when connection failed

        EnableStart(False)

        ' reset progress bar components
        intMsgTransmitBytes = 0
        intMsgReceiveBytes = 0
        intFullReceiveSize = 0
        intFullSendSize = 0
        intBytesQueued = 0

        intMsgTransmitBytesStart = 0
        intMsgReceiveBytesStart = 0

        dttDisconnect = Date.MaxValue

        EventsLog(vbCr, True)
        txtVaraSession.Clear()
        objUsageStats.CountConnection()

        Dim strBandwidth = ""
        If strConnectionBandwidth <> "" Then
            strBandwidth = "  Signal bandwidth " & strConnectionBandwidth & " Hz"
        End If

        ' Inbound links count as peer-to-peer even when the peer-to-peer flag is off. Bearing and
        ' range are looked up only for links that are not peer-to-peer.
        If blnInbound = True Or blnPeerToPeer = True Then
            objUsageStats.CountConnectionP2P()
            If blnInbound = True Then
                Log("*** Peer-to-Peer Vara Connection from " & strRemoteCallsign & " @ " & TimestampEx() &
                    "  USB Dial: " & txtDialFrequency.Text & strBandwidth & vbCr)
            Else
                Log("*** Peer-to-Peer Vara Connection to " & strRemoteCallsign & " @ " & TimestampEx() &
                    "  USB Dial: " & txtDialFrequency.Text & strBandwidth & vbCr)
            End If
        Else
            If blnRadioOnlySession Then
                objUsageStats.CountConnectionRadio()
                Log("*** Radio-Only Vara Connection to " & strRemoteCallsign & " @ " & TimestampEx() &
                    "  USB Dial: " & txtDialFrequency.Text & strBandwidth & vbCr)
            Else
                objUsageStats.CountConnectionCMS()
                Log("*** Tortatra Vara Connection to " & strRemoteCallsign & " @ " & TimestampEx() &
                    "  USB Dial: " & txtDialFrequency.Text & strBandwidth & vbCr)
            End If
            ' find the distance and bearing to the station we're connecting to
            Dim strBearing As String = LookupChannelBearing(strRemoteCallsign)
            Dim intDistance As Integer = LookupChannelRange(strRemoteCallsign)
            ' Range is logged only when both a bearing and a nonzero range are known. The miles
            ' lookup is used only for display.
            If strBearing <> "" And intDistance > 0 Then
                If blnDistanceMiles Then
                    intDistance = LookupChannelRangeMiles(strRemoteCallsign)
                    Log("*** Station Bearing: " & strBearing & ",  Range: " & intDistance.ToString & " miles" & vbCr)
                Else
                    Log("*** Station Bearing: " & strBearing & ",  Range: " & intDistance.ToString & " km" & vbCr)
                End If
            End If
        End If

        ' Do a check to see if the program thinks the callsign is valid.
        If Not IsValidCallsign(strRemoteCallsign) Then
            Log("Invalid callsign, " & strRemoteCallsign & ", Disconnecting.")
            If blnConnected Then
                EventsLog("*** Forced disconnect. Invalid callsign " & strRemoteCallsign, True)
                TNCCommandToSend("DISCONNECT")
            End If
        Else
            If blnEncryptedConnection Then
                lblStatus.Text = "Connected to " & strRemoteCallsign & " (encrypted)"
            Else
                lblStatus.Text = "Connected to " & strRemoteCallsign
            End If

            Try
                lblBusy.Text = "Connected " & strRemoteCallsign
                lblBusy.ForeColor = clrConnected
                lblBusy.BackColor = clrBackConnected
            Catch ex As Exception

            End Try

            If blnInbound = True Then
                If mnuStart.Enabled = True Then  'Stopped because incoming connect
                    EnableStart(False)
                End If
                objB2Protocol.B2PeerToPeer = True
            Else
                blnInbound = False
            End If
            If objAutoConnect IsNot Nothing Then
                ' disconnect now done in the Disconnected event
                objAutoConnect.blnConnected = True
            End If
            ' Set just before B2OnConnected, and true for any inbound or outgoing peer-to-peer
            ' link.
            objB2Protocol.B2PeerToPeer = blnInbound Or blnPeerToPeer
            objB2Protocol.B2OnConnected(strRemoteCallsign, blnInbound)
        End If

    End Sub

    Public Sub OnWMCallsignHeard(ByVal strResponse As String)
        'raw TNC response: Vara heard MONCALL <callsign> <snr> <grid square>
        strResponse = strResponse.Replace("MONCALL", Timestamp) ' replace with the current timestamp

        ' read the existing heard log
        Dim strExisting As String
        If My.Computer.FileSystem.FileExists(strLogsDirectory & "Vara Callsigns Heard.log") Then
            strExisting = My.Computer.FileSystem.ReadAllText(strLogsDirectory & "Vara Callsigns Heard.log")
        Else
            strExisting = ""
        End If

        ' Callsign index 2 relies on Timestamp adding exactly one space, so the line reads date,
        ' time, callsign and the next field. A response with fewer than four fields throws here,
        ' before the file is written.
        Dim strFields() As String = strResponse.Split(" ")      'vara heard callsign grid_square frequency
        AddGridSquare(strFields(2), strFields(3))

        Dim sb1 As New StringBuilder
        Dim sr1 As New StringReader(strExisting)

        ' The new report is written first, so the file lists newest first.
        sb1.Append(strResponse & vbCrLf)

        Do While True
            Dim strLine As String = sr1.ReadLine
            If strLine Is Nothing Then Exit Do
            ' A blank line ends the read, and any entries after it are lost on the rewrite.
            If strLine = "" Then Exit Do

            Dim strFields1() As String = strLine.Split(" ")      'date time callsign ...
            ' Older entries for the same callsign are skipped, so each callsign appears once, as
            ' its newest report at the top.
            If strFields1(2) = strFields(2) Then Continue Do
            ' Entries older than 48 hours are pruned on every write. The stored date and time are
            ' compared with UtcNow, so they are taken as UTC, and CDate parses them with the
            ' current culture's date format.
            If CDate(strFields1(0) & " " & strFields1(1)) > DateTime.UtcNow.AddHours(-48) Then
                sb1.Append(strLine & vbCrLf)
            End If
        Loop

        Try
            ' The whole file is overwritten with the rebuilt list.
            My.Computer.FileSystem.WriteAllText(strLogsDirectory & "Vara Callsigns Heard.log", sb1.ToString, False)
        Catch ex As Exception
            Exceptions("[OnVaraCallsignHeard] " & Err.Description, True)
        End Try

        Thread.Sleep(100)
    End Sub

    Private Function OpenCommandPort() As Boolean '  Ipport

        Dim dttTimeout As Date = Now

        objIPPortCommands = New nsoftware.IPWorks.Ipport

        Try
            With objIPPortCommands
                .Linger = True
                .KeepAlive = True
                .AcceptData = True
                ' Incoming command data is split into lines on CR, so each OnDataIn carries one
                ' modem reply.
                .EOL = vbCr
                .RemoteHost = strVaraTNCAddress
                .RemotePort = intVaraCommandPort
                ' Dropping the connection first means a fresh connect is made even if the object
                ' reports connected. blnCmd is cleared before connecting so only a later OK or
                ' WRONG sets it.
                .Connected = False
                Thread.Sleep(10)
                blnCmd = False
                .Connected = True
                Thread.Sleep(100)
            End With
        Catch
            Log("Could not connect to VARA TNC at " & strVaraTNCAddress & " port " & intVaraCommandPort.ToString & "  " & Err.Description & vbCr)
            Exceptions("[VaraSession.OpenCommandPort] Could not connect to VARA TNC at " & strVaraTNCAddress & " port " & intVaraCommandPort.ToString & "  " & Err.Description, True)
            MessageBox.Show("Unable to open Vara command port - " & strVaraTNCAddress & ": " & intVaraCommandPort.ToString & " -- " & Err.Description,
                            "Unable to open Vara command port", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        If objIPPortCommands.Connected Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Function OpenDataPort() As Boolean

        objIPPortData = New nsoftware.IPWorks.Ipport

        Try
            With objIPPortData
                .Linger = True
                .KeepAlive = True
                .AcceptData = True
                .Connect(strVaraTNCAddress, intVaraDataPort)
            End With
        Catch
            Exceptions("[VaraSession.OpenDataPort] Exception opening Vara data port: " & Err.Description, True)
            Exceptions("[VaraSession.OpenDataPort] Unable to open Vara data port - " & strVaraTNCAddress & ": " & intVaraDataPort.ToString & " - restarting session", True)
            MessageBox.Show("Unable to open Vara data port - " & strVaraTNCAddress & ": " & intVaraDataPort.ToString & " -- " & Err.Description,
                            "Unable to open Vara data port", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The flag is set before Close so the closing code can see that a restart was
            ' requested.
            blnRestartSession = True
            Close()
            Return False
        End Try

        ' Blocks the calling thread for up to 10 seconds, checking every 100 ms. The return value
        ' is whatever the connection state is at the end.
        Dim dttTimein As Date = Now.AddSeconds(10)

        Do While True
            If dttTimein < Now Then Exit Do
            If objIPPortData.Connected Then Exit Do
            Thread.Sleep(100)
        Loop

        Return objIPPortData.Connected

    End Function

    Private Sub OnNewLinkStatus(ByVal strStatus As String)   ' The TNC told us something about the protocol
        Dim strText As String = ""

        VaraLog("New link status: " & strStatus, True)

        Select Case strStatus
            Case "CONNECTPENDING"
                strText = "Connection pending - Connection not yet accepted"""
            Case "OFFLINE"                       '    The TNC reports it is offline.
                strText = "Off line"
            Case "DISCONNECTED"                  ' we are disconnected.

                Try
                    ' Start is re-enabled only when no automatic connection is running.
                    If objAutoConnect Is Nothing Then EnableStart(True)
                Catch
                    Log("*** Exception enabling menu bar items" & vbCr)
                End Try

                If blnPeerToPeer = False Then strText = "Disconnected" Else strText = "Disconnected/Listening"

                ' DISCONNECTING sets dttEndSession. If it never came, end still equals start and
                ' the duration is zero, so the elapsed time since connection is used instead.
                Dim dblDuration As Double = dttEndSession.Subtract(dttStartSession).TotalMinutes

                If dblDuration = 0 Then dblDuration = Now.Subtract(dttStartSession).TotalMinutes

                If blnConnected Then
                    If blnPeerToPeer Then
                        Log("*** Disconnected from Peer: " & strRemoteCallsign & " @ " & TimestampEx() & vbCr)
                    Else
                        Log("*** Disconnected from Tortatra SOLRITRA: " & strRemoteCallsign & " @ " & TimestampEx() & vbCr)
                    End If

                    Dim dblAverageSNR As Double = 0
                    Dim strSNR As String = ""
                    If intNumSNR > 0 Then
                        dblAverageSNR = dblSNRtotal / intNumSNR
                        ' With no SN reports strSNR stays empty, and the log shows 0.0 dB.
                        strSNR = ConvertDoubleToString(dblAverageSNR, "0.0")
                    End If

                    ' The one-minute peak is raised to the whole-session average if that is
                    ' higher. For example, 30000 bytes over 2.5 minutes gives 12000 bytes per
                    ' minute.
                    intPeakBPM = CInt(Math.Max(intPeakBPM, intTotalSessionBytes / dblDuration))    'include the last minute data in the peak
                    Log("*** Session: " & ConvertDoubleToString(dblDuration, "##0.0") & " min;  Avg Throughput: " &
                    CInt(intTotalSessionBytes / dblDuration).ToString & " Bytes/min; 1 Min Peak: " &
                    intPeakBPM.ToString & " Bytes/min; Average SNR: " & ConvertDoubleToString(dblAverageSNR, "0.0") & " dB" & vbCr)

                    If objB2Protocol IsNot Nothing Then objB2Protocol.B2OnDisconnected()
                    ' Only inbound peer-to-peer sessions are reported.
                    If blnPeerToPeer And blnInbound Then
                        ReportVaraP2PSession(strSNR)
                    End If
                Else
                    ' A link that never connected is logged once as a failure, and the flag is
                    ' cleared.
                    If blnConnecting Then
                        Log("*** Failure connecting with " & txtRemoteCallsign.Text.Trim & vbCr)
                        blnConnecting = False
                    End If
                End If

                DisconnectAutoPoll(0)
                DisconnectAutoConnection()

                blnConnected = False
                ' After any disconnect the link is assumed inbound. A following CONNECTED uses
                ' this flag to choose the callsign field, so an outgoing call must clear it first.
                blnInbound = True
                blnEncryptedConnection = False
                blnReportedEncryptedConnection = False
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
            Case "CONNECTING"
                Try
                    strText = "Connecting - Sending repeated connect requests"
                    lblBusy.Text = "Calling " & txtRemoteCallsign.Text.Trim
                    lblBusy.ForeColor = clrCalling
                    lblBusy.BackColor = clrBackCalling
                Catch ex As Exception

                End Try
            Case "ISS"
                strText = "Connected - In sending state"
            Case "ISSModeShift"
                strText = "Connected - Shifting to receive state"
            Case "IRS"
                strText = "Connected - In receiving state"
            Case "IRSModeShift"
                strText = "Connected - Shifting to transmit state"
            Case "IRStoISS"
                strText = "Connected - In state transition"
            Case "DISCONNECTING"
                strText = "Disconnecting from the remote station"
                ' Marks the end of the session for the duration worked out on DISCONNECTED.
                dttEndSession = Now                        ' time out GPS reporting session here
            Case Else
                strText = strStatus
        End Select

        lblStatus.Text = strText

    End Sub

    Private Sub ReportVaraP2PSession(ByVal strSNRavg As String)
        ' report P2P session

        If Me Is Nothing Then Exit Sub
        If objLogP2PMessages Is Nothing Then Exit Sub
        If objB2Protocol Is Nothing Then Exit Sub
        If blnFormClosing Then Exit Sub

        Try

            ' transfer info to LogP2PMessages object for logging and display
            Dim strVaraBW As String = "Vara " & strConnectionBandwidth
            ' The frequency text is multiplied by 1000 and rounded to an Integer. For example,
            ' "3.5" gives 3500. Text that cannot be parsed goes to the catch below.
            Dim intFrequency As Integer = 1000 * ConvertStringToDouble(txtCenterFrequency.Text, "")

            objLogP2PMessages.ReportP2PSession(strRemoteCallsign, objB2Protocol.RemoteSid,
                                               strVaraBW, intFrequency, objB2Protocol.LastCommand, objB2Protocol.TotalMessagesReceived,
                                               objB2Protocol.TotalMessagesSent, objB2Protocol.B2BytesSent, objB2Protocol.B2BytesReceived,
                                               objB2Protocol.SessionTime, objB2Protocol.RemoteGridSquare, strSNRavg)

        Catch ex As Exception
            ' The checks are repeated so an exception raised while the form is closing is not
            ' logged.
            If Me Is Nothing Then Exit Sub
            If objLogP2PMessages Is Nothing Then Exit Sub
            If objB2Protocol Is Nothing Then Exit Sub
            If blnFormClosing Then Exit Sub
            Exceptions("VaraSession.ReportVaraP2PSession exception: " & Err.Description, True)
        End Try
    End Sub

    Private Sub OnTNCCommandResponse(s As Object, e As IpportDataInEventArgs) Handles objIPPortCommands.OnDataIn

        Dim strResponse As String = e.Text.Trim.ToUpper   ' Incoming TNC message
        If strResponse = "" Then Exit Sub
        ' BUSY, BUFFER and PTT replies are kept out of the Vara log.
        If Not strResponse.StartsWith("BUSY") And
            Not strResponse.StartsWith("BUFFER") And
            Not strResponse.StartsWith("PTT") Then
            VaraLog(" In: " & strResponse, True)
        End If

        Dim strFields() As String = strResponse.ToUpper.Split(New Char() {" "c})
        ' Replies with two or more words go to the first Select, and single words to the second. A
        ' DISCONNECTED line that carries extra words matches neither.
        If strFields.Length > 1 Then
            Select Case strFields(0).Trim

                Case "BUSY"
                    If strFields(1).Trim = "ON" Then
                        blnBusy = True
                        ' The first character tags the kind of status for the consumer of
                        ' queTNCStatus.
                        QueueStatus("A" & "Channel Busy")
                    Else
                        blnBusy = False
                        QueueStatus("A" & "Channel Free")
                    End If

                Case "PTT"
                    If Not objRadio Is Nothing Then ' Allow control of radio PTT
                        If strFields(1) = "ON" Then
                            objRadio.PTT(True)
                        Else
                            objRadio.PTT(False)
                        End If
                    End If

                Case "CONNECTED"
                    ' "CONNECTED" <remote call sign>
                    strConnectionBandwidth = "2300" ' Bandwidth fix
                    If strFields.Length >= 4 Then
                        strConnectionBandwidth = strFields(3)
                    End If
                    ' For an outgoing link with a third field, the remote callsign is field 2,
                    ' otherwise field 1. Every "-0" in it is removed.
                    If strFields.Length > 2 And blnInbound = False Then strRemoteCallsign = strFields(2).Replace("-0", "") Else strRemoteCallsign = strFields(1).Replace("-0", "")
                    QueueStatus("D")

                Case "BUFFER"
                    Try
                        ' Bytes sent is what was queued minus what the modem still holds, floored
                        ' at zero. For example, 1000 queued with BUFFER 300 gives 700 sent. A
                        ' non-numeric count is caught and only logged.
                        Dim intBytesRemaining As Integer = Math.Max(0, CInt(strFields(1)))
                        Dim intBytesSent = Math.Max(0, intBytesQueued - intBytesRemaining)
                        OnTNCBytesSent(intBytesSent)
                    Catch
                        Exceptions("[ArdopSession.OnWmCommandResponse] BUFFERS response: " & strResponse, True)
                    End Try

                Case "REGISTERED"
                    If strFields.Length > 1 Then blnVaraTNCRegistered = True
                    blnGotVaraRegistration = True

                Case "ENCRYPTION"   ' Encryption is ready at the TNC
                    If strFields.Length > 1 Then
                        If strFields(1) = "READY" Then blnEncryptionReady = True
                    End If

                Case "ENCRYPTED"    ' End to end communication is encrypted
                    If strFields.Length > 1 Then
                        If strFields(1) = "LINK" Then blnEncryptedConnection = True
                    End If

                Case "SN"
                    ' we are going to try to record the average SNR over the path for the session
                    Try
                        Dim strSNR As String = strFields(1).Trim
                        Dim dblSNR As Double = ConvertStringToDouble(strSNR, "")
                        ' Every SN report counts toward the session average. A status is queued
                        ' only when the text differs from the last one.
                        dblSNRtotal += dblSNR
                        intNumSNR += 1

                        If strSNR <> strLastSNR Then
                            strLastSNR = strSNR

                            QueueStatus("S" & strSNR)
                        End If
                    Catch ex As Exception

                    End Try

                ' The reported bit rate is accepted and ignored.
                Case "BITRATE"  ' the TNC reported the actual bit rate being used

            End Select

        Else

            Select Case strFields(0)
                Case "OK"
                    blnCmd = True

                Case "WRONG"
                    ' WRONG replies to these commands are not shown. blnCmd is still set, so
                    ' anything waiting on a reply goes on.
                    If Not strLastCommand.StartsWith("CWID") And
                       Not strLastCommand.StartsWith("COMPRESSION") And
                       Not strLastCommand.StartsWith("TORTATRA SESSION") And
                       Not strLastCommand.StartsWith("P2P SESSION") Then QueueStatus("F" & strResponse & " Last command was " & strLastCommand)
                    blnCmd = True

                Case "DISCONNECTED"

                    intOffset = 0
                    blnSuppressEcho = False         ' Vara Disconnect muting fix

                    EventsLog("*** Vara TNC reported disconnection", True)

                    ' Pushes the disconnect time a year ahead.
                    dttDisconnect = Now.AddYears(1)

                    QueueStatus("A" & "Channel Free")
                    QueueStatus("C" & "DISCONNECTED")

                    blnRequestBusy = True
                    pbTransfer.Value = 0

            End Select
        End If

    End Sub

    Private Sub Vara_Activated(sender As Object, e As EventArgs) Handles Me.Activated

    End Sub

    Private Function FindVara() As String

        strVaraProgramFile = objINIFile.GetString("Vara TNC", "Vara Program File", "C:\VARA\Vara.exe")

        ' A saved path under either Program Files folder is replaced by C:\VARA\Vara.exe when that
        ' file exists, and the new path is saved.
        If strVaraProgramFile.ToLower.StartsWith("c:\program files") Then
            If File.Exists("C:\VARA\Vara.exe") Then  ' use the new one
                strVaraProgramFile = "C:\VARA\Vara.exe"
                objINIFile.WriteString("Vara TNC", "Vara Program File", strVaraProgramFile)
                Return strVaraProgramFile
            End If
        End If

        If strVaraProgramFile <> "" Then
            If File.Exists(strVaraProgramFile) Then Return strVaraProgramFile  ' we found it.
        End If

        ' we did not find the Vara program at the file we were last using.
        ' Look in  some well known locations
        strVaraProgramFile = ""
        ' The well-known locations are tried in this order. The first match is written back to the
        ' settings.
        If File.Exists("C:\VARA\VARA.exe") Then
            strVaraProgramFile = "C:\VARA\VARA.exe"
            objINIFile.WriteString("Vara TNC", "Vara Program File", strVaraProgramFile)
        Else
            If File.Exists("C:\Program Files (x86)\VARA\VARA.exe") Then
                strVaraProgramFile = "C:\Program Files (x86)\VARA\VARA.exe"
                objINIFile.WriteString("Vara TNC", "Vara Program File", strVaraProgramFile)
            Else
                If File.Exists("C:\Program Files\VARA\VARA.exe") Then
                    strVaraProgramFile = "C:\Program Files\VARA\VARA.exe"
                    objINIFile.WriteString("Vara TNC", "Vara Program File", strVaraProgramFile)
                Else
                    If File.Exists(strExecutionDirectory & "VARA.exe") Then
                        strVaraProgramFile = strExecutionDirectory & "VARA.exe"
                        objINIFile.WriteString("Vara TNC", "Vara Program File", strVaraProgramFile)
                    End If
                End If
            End If
        End If
        If strVaraProgramFile <> "" Then Return strVaraProgramFile
        ' we can't find the program so show the requestor for the install file or the location of the installed program

        Dim objDialogDownloadVara As New DialogDownloadVara

        If objDialogDownloadVara.ShowDialog() = DialogResult.OK Then
            strVaraProgramFile = objDialogDownloadVara.GetProgramFile
            If strVaraProgramFile <> "" Then objINIFile.WriteString("Vara TNC", "Vara Program File", strVaraProgramFile)
        End If

        ' An empty string means nothing was found or the dialog was cancelled.
        Return strVaraProgramFile      ' we might have found something

    End Function

    Private Sub Vara_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        ' Set first so handlers that check blnFormClosing stop touching the form during teardown.
        blnFormClosing = True

        tmrPoll.Enabled = False
        tmrAutoPoll.Enabled = False
        tmrStartAutoConnect.Enabled = False

        Cursor = Cursors.WaitCursor

        ' df keeps the teardown from running twice, since this handler can run again after the
        ' ports are already disposed.
        If Not df Then  ' disposing not already done
            df = True

            Thread.Sleep(100)       ' to let queued events run

            ' Bounds are saved only in the Normal state, so minimized or maximized sizes are never
            ' stored.
            If WindowState = FormWindowState.Normal Then SaveSessionWindow(Me, "Vara HF")

            ' Peer-to-peer and Tortatra settings are kept under separate keys in the station's
            ' section.
            If blnPeerToPeer = False Then
                objINIFile.WriteString(CallsignAndQualifier(), "Vara SELSALOR Remote Callsign", txtRemoteCallsign.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier(), "Vara SELSALOR Center Frequency", txtCenterFrequency.Text.Trim)
                objINIFile.WriteInteger(CallsignAndQualifier(), "Vara SELSALOR Channel Bandwidth", intVaraChannelBandwidth)
                objINIFile.WriteString(CallsignAndQualifier(), "Vara SELSALOR Bearing", txtBearing.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier(), "Vara SELSALOR Range", txtDistance.Text.Trim)
            Else
                objINIFile.WriteString(CallsignAndQualifier(), "Vara P2P Remote Callsign", txtRemoteCallsign.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier(), "Vara P2P Center Frequency", txtCenterFrequency.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier(), "Vara P2P Bearing", txtBearing.Text.Trim)
                objINIFile.WriteString(CallsignAndQualifier(), "Vara P2P Range", txtDistance.Text.Trim)
                objINIFile.WriteInteger(CallsignAndQualifier(), "Vara P2P Channel Bandwidth", intVaraChannelBandwidth)
            End If

            ' LISTEN OFF can go out only while the command port is still connected, so it comes
            ' before the ports are closed.
            If Not objIPPortCommands Is Nothing Then
                If objIPPortCommands.Connected Then
                    AddStationToP2PFile() ' Add the station to our list for APRS reporting
                    TNCCommandToSend("LISTEN OFF")
                End If
            End If

            Thread.Sleep(1000)

            ' The data port is closed before the command port. Errors are ignored and the
            ' reference is cleared either way.
            If Not objIPPortData Is Nothing Then
                Try
                    If objIPPortData.Connected Then objIPPortData.Disconnect()
                    Application.DoEvents()
                    objIPPortData.Dispose()
                Catch
                End Try
                objIPPortData = Nothing
            End If

            If Not objIPPortCommands Is Nothing Then
                Try
                    If objIPPortCommands.Connected Then objIPPortCommands.Disconnect()
                    Application.DoEvents()
                    objIPPortCommands.Dispose()
                Catch
                End Try
                objIPPortCommands = Nothing
            End If

            If objBestChannel IsNot Nothing Then objBestChannel.SaveChannelStats()

            ' stop the Vara TNC program if we launched it
            If blnLaunchedVaraTNC Then
                Dim blnFound As Boolean
                Try
                    ' The process list is searched first because GetProcessById throws when no
                    ' process has that id.
                    Dim RunningProcesses() As Process = Process.GetProcesses()
                    For Each p As Process In RunningProcesses
                        If p.Id = intTNCProcessId Then
                            blnFound = True
                            Exit For
                        End If
                    Next
                    If blnFound Then
                        Try
                            Dim p = Process.GetProcessById(intTNCProcessId)
                            If Not p Is Nothing Then
                                p.Kill()
                                ' Allows up to 151 checks 100 ms apart, roughly 15 seconds. The
                                ' stored id is reset to -1 only if the process is seen to exit.
                                For i As Integer = 0 To 150 ' Wait up to 15 seconds for program to exit
                                    Thread.Sleep(100)
                                    If p.HasExited Then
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
            ' Written as -1 whether or not the kill succeeded.
            objINIFile.WriteInteger("Vara TNC", "Process Id", -1)

            If Not objRadio Is Nothing Then objRadio.CloseRadio()

            strCurrentSession = ""
            objMain.lblStatus.Text = "No active session."
            MainForeground()
        End If

        Cursor = Cursors.Default

        blnActive = False

    End Sub
    Private Sub QueueStatus(ByVal strStatus As String)
        queTNCStatus.Enqueue(strStatus)
    End Sub

End Class

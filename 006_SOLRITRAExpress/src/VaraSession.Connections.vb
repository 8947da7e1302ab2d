' Drives the VARA link from the client side: it resets and logs session state when a connection
' comes up, keeps a rolling log of heard callsigns, and opens the TCP command and data ports to
' the VARA TNC. OnNewConnection clears the per-session counters before it logs the connection
' type. It then either forces a disconnect for a bad callsign or hands the link to the B2 protocol
' object, which is told the direction and whether the link is peer-to-peer. Option Compare Text
' makes string comparisons here case-insensitive, including callsign matches.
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
        If blnFormClosing Then Exit Sub

        InitProgressBar()

        blnConnecting = False
        blnConnected = True

        blnSuppressEcho = False         ' Vara Disconnect muting fix

        ' Every byte and SNR counter is zeroed here so that progress and statistics count only
        ' this connection.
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
        ' Start and end are set to the same instant, so a connection that fails before the end
        ' time is updated shows zero duration.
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

        ' The latest possible date marks that no disconnect time is pending.
        dttDisconnect = Date.MaxValue

        EventsLog(vbCr, True)
        txtVaraSession.Clear()
        objUsageStats.CountConnection()

        Dim strBandwidth = ""
        If strConnectionBandwidth <> "" Then
            strBandwidth = "  Signal bandwidth " & strConnectionBandwidth & " Hz"
        End If

        ' Inbound and outbound peer-to-peer links count as P2P; the remaining links count as
        ' radio-only or as connections to a gateway.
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
            ' Bearing and range are logged only when the channel lookup finds both. A zero or
            ' negative range skips the log line, and the range is looked up again in miles if the
            ' user prefers miles.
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
            ' On an invalid callsign the TNC is told to drop the link, and the status labels, the
            ' auto-connect flag and the B2 protocol are left untouched.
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

            ' Any error while colouring the busy indicator is swallowed, so it cannot stop the
            ' protocol start below.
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
            ' Peer-to-peer B2 mode is on for any inbound link or an outbound P2P link.
            ' B2OnConnected then starts the protocol exchange with the remote callsign and
            ' direction.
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

        Dim strFields() As String = strResponse.Split(" ")      'vara heard callsign grid_square frequency
        AddGridSquare(strFields(2), strFields(3))

        Dim sb1 As New StringBuilder
        Dim sr1 As New StringReader(strExisting)

        ' The new sighting is written first, so the log reads newest first. For example, hearing a
        ' callsign again replaces its older line instead of adding a second one.
        sb1.Append(strResponse & vbCrLf)

        Do While True
            Dim strLine As String = sr1.ReadLine
            If strLine Is Nothing Then Exit Do
            ' Reading stops at the first blank line, so any lines after a blank one are dropped
            ' when the file is rewritten.
            If strLine = "" Then Exit Do

            Dim strFields1() As String = strLine.Split(" ")      'date time callsign ...
            If strFields1(2) = strFields(2) Then Continue Do
            ' Only entries from the last 48 hours are kept, so the file never grows past two days
            ' of distinct callsigns.
            If CDate(strFields1(0) & " " & strFields1(1)) > DateTime.UtcNow.AddHours(-48) Then
                sb1.Append(strLine & vbCrLf)
            End If
        Loop

        Try
            My.Computer.FileSystem.WriteAllText(strLogsDirectory & "Vara Callsigns Heard.log", sb1.ToString, False)
        Catch ex As Exception
            Exceptions("[OnVaraCallsignHeard] " & Err.Description, True)
        End Try

        Thread.Sleep(100)
    End Sub

    ''' <summary>
    ''' Builds a new IPWorks socket for VARA text commands and returns whether it connected. On an
    ''' exception it logs the error, shows a message box and returns False.
    ''' </summary>
    Private Function OpenCommandPort() As Boolean '  Ipport

        Dim dttTimeout As Date = Now

        objIPPortCommands = New nsoftware.IPWorks.Ipport

        Try
            With objIPPortCommands
                .Linger = True
                .KeepAlive = True
                .AcceptData = True
                ' The end-of-line is set to carriage return, so incoming data is split into one
                ' line per TNC command response.
                .EOL = vbCr
                .RemoteHost = strVaraTNCAddress
                .RemotePort = intVaraCommandPort
                ' Setting Connected to False and then True makes the socket start a fresh
                ' connection.
                .Connected = False
                Thread.Sleep(10)
                ' blnCmd is reset before connecting, so state left from an earlier command socket
                ' is not carried over.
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

    ''' <summary>
    ''' Opens the second socket, which carries the message bytes. If the connect call throws, the
    ''' session is flagged for restart and the form is closed.
    ''' </summary>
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
            blnRestartSession = True
            Close()
            Return False
        End Try

        ' Polls every 100 ms for up to 10 seconds. For example, a link that comes up after 2.3 s
        ' exits on about the 24th check, and one that never comes up returns False after the
        ' deadline.
        Dim dttTimein As Date = Now.AddSeconds(10)

        Do While True
            If dttTimein < Now Then Exit Do
            If objIPPortData.Connected Then Exit Do
            Thread.Sleep(100)
        Loop

        Return objIPPortData.Connected

    End Function


End Class

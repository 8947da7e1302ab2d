Option Compare Text
Imports System.ComponentModel
Imports System.Text
Imports SOLRITRA_Express.Globals

''' <summary>
''' Runs one network session to a post office server: Connect opens a TCP link to the server chosen
''' from the saved list, and the server's login prompts are answered before the session is handed to
''' objB2Protocol. Incoming bytes are only queued by the socket event; tmrPoll_Tick drains that
''' queue on the UI thread, drives the login state machine in enmState, counts down the auto-connect
''' interval and enforces the handshake timeout. Outgoing protocol data passes through DataToSend,
''' and every status line goes through Log. Disconnects reach ProcessDisconnected from the socket,
''' from a timeout or from the protocol, and it resets the state and re-enables Start.
''' </summary>
Public Class TelnetMESHSession
    Implements Session

    'Public event needed to return progress to the Windows Forms interface.
    Public Event UpdateProgress()

    ''' <summary>
    ''' Login state for the current link; it is changed from socket events, Connect and
    ''' tmrPoll_Tick, and it decides how tmrPoll_Tick treats each chunk of input.
    ''' </summary>
    Private enmState As ELinkStates = ELinkStates.Undefined
    ''' <summary>
    ''' Set on load and cleared on FormClosed; tmrPoll_Tick does nothing while it is False, and
    ''' Active() reports it.
    ''' </summary>
    Private blnActive As Boolean

    Private blnFormClosing As Boolean = False   'True if we want to force a close.
    Private blnConnected As Boolean             'True if the ipPort.Connected.
    Private blnSuppressEcho As Boolean          'True if binary data being sent
    Private intCheckSum As Integer              'Checksum for message proposal
    Private intInboundMessageCount As Integer   'No. of messages in inbound proposal
    Private intInboundProposalIndex As Integer  'Pointer to messages in inbound proposal
    Private intProposed As Integer              'Messages proposed to be sent/received
    ''' <summary>
    ''' Counts down one step about every second while disconnected; -1 means no auto-connect is
    ''' pending, and 0 triggers a connect attempt.
    ''' </summary>
    Private intAutoConnectCount As Integer = -1 'Seconds left to next auto-connect
    ''' <summary>
    ''' Full auto-connect interval in seconds from the last parsed setting; the countdown is
    ''' reloaded from it while connected and after a failed attempt.
    ''' </summary>
    Private intAutoConnectInitCount As Integer = -1 'Seconds to next auto-connect
    Private intConnectTries As Integer = 0      'Number of tries to connect.
    ''' <summary>
    ''' Counts poll ticks, not seconds, during the handshake states; tmrPoll_Tick drops the link
    ''' when it passes its limit.
    ''' </summary>
    Private intTimeout As Integer = 0           'Used to check for timeout
    Private intRemotePort As Integer = 8772     'Remote port for connection.
    Private intMsgTransmitBytesStart As Integer 'No. of MsgBytes sent at start of connection
    Private intMsgTransmitBytes As Integer      'No. of UncompressedSize sent in this connection
    Private intMsgReceiveBytesStart As Integer 'No. of MsgBytes received at start of connection
    Private intMsgReceiveBytes As Integer 'No. of MsgBytes received in this connection
    Private enmMsgTransferState As MsgTransferState
    Private blnBinaryTransfer As Boolean
    Private strRemoteHostCity As String         'Remote host name (ex:Williston,Florida).
    Private strRemoteHost As String             'Remote host name (ip address or domain name).
    Private strRemoteHostName As String         'Remote host name (convertable to DNS name).
    ''' <summary>
    ''' Last auto-connect setting seen by tmrPoll_Tick; it starts empty, so the first tick always
    ''' parses the global setting.
    ''' </summary>
    Private strAutoConnect As String = ""
    Private WithEvents objB2Protocol As B2Protocol
    ''' <summary>
    ''' Synchronized because socket events add to it while the UI timer removes from it; each item
    ''' is the byte array of one data-in event.
    ''' </summary>
    Private queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2))
    ''' <summary>
    ''' Saved servers keyed by callsign; being sorted, the combo list shows them in key order.
    ''' </summary>
    Private dicFavorites As New SortedDictionary(Of String, TelnetStationClass)
    ''' <summary>
    ''' Server of the current or last connect attempt, set by Connect from the combo selection.
    ''' </summary>
    Private objCurrentStation As TelnetStationClass

    ''' <summary>
    ''' Values run roughly in the order of a session: connect, answer the callsign prompt, answer
    ''' the password prompt, then protocol traffic and disconnect.
    ''' </summary>
    Private Enum ELinkStates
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

    Private Sub TelnetMESHSession_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Without the main form or the INI file nothing is initialized, tmrStartup never starts
        ' and blnActive stays False.
        If objMain Is Nothing Or objINIFile Is Nothing Then Exit Sub
        blnActive = True
        blnFormClosing = False
        strAutoConnectTelnetMESH = objINIFile.GetString("Telnet PostOffice", "AutoConnect", "Disabled")
        SetSessionWindow(Me, "Telnet MESH", 755, 400)
        SetTextFontAndColors(txtTelnetSession, True)
        enmState = ELinkStates.Undefined
        ' The real setup is deferred to the first tick so the form can show before the server list
        ' and protocol object are built.
        tmrStartup.Enabled = True
    End Sub

    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick
        ' The timer is stopped first and the Static flag is never reset, so the setup below runs
        ' only once per form instance.
        tmrStartup.Enabled = False
        Static blnBusy As Boolean
        If Not blnBusy Then
            blnBusy = True
            mnuMESHcontrol.Enabled = True
            ' Replaces the whole dictionary with the stored list, so any earlier in-memory edits
            ' are discarded.
            dicFavorites = GetFavoriteStations(TelnetStationType.PostOffice, "Telnet PostOffice Favorites.dat", strSOLRITRARelayPort)
            SetupFavoriteStations()
            ' A protocol object left from an earlier setup is closed before a new one is made.
            If objB2Protocol IsNot Nothing Then
                objB2Protocol.Close()
            End If
            ' The same flag also selects the "-L" callsign suffix sent at login in tmrPoll_Tick.
            If blnNetPOonlyPOmessages Then
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.PostOffice, False)
            Else
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.MESH, False)
            End If
            objB2Protocol.B2PeerToPeer = False
            SetStartEnabled(True)
            tmrPoll.Start()
            Log("*** Network Post Office session." & vbCr)
            Log("*** Ready" & vbCr)
        End If
    End Sub

    Private Sub TelnetMESHSession_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    End Sub

    ''' <summary>
    ''' The same event is also handled by OnB2SendingBinary, so both flags follow each
    ''' binary-transfer change.
    ''' </summary>
    Private Sub OnB2TransferBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnBinaryTransfer = blnValue
    End Sub

    ''' <summary>
    ''' Returns Nothing for blank combo text or for text typed in that matches no saved key, so
    ''' Connect refuses to start.
    ''' </summary>
    Private Function GetSelectedStation() As TelnetStationClass
        Dim strText As String = cmbStationList.Text.Trim
        If strText = "" Then Return Nothing
        If dicFavorites.ContainsKey(strText) Then Return dicFavorites(strText)
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the combo from dicFavorites and selects the saved last server, or the first entry
    ''' when none matches; selecting fires cmbStationList_TextChanged, which writes the choice back
    ''' to the INI file.
    ''' </summary>
    Private Sub SetupFavoriteStations()
        Dim strFavorite As String = objINIFile.GetString(CallsignAndQualifier(), "Telnet PostOffice LastFavorite", "")
        Dim intSelected As Integer = 0
        cmbStationList.Items.Clear()
        Dim intIndex As Integer = 0
        For Each objStation In dicFavorites
            cmbStationList.Items.Add(objStation.Key)
            ' Option Compare Text makes this match case-insensitive, whereas the dictionary lookup
            ' in GetSelectedStation depends on the dictionary's own comparer.
            If objStation.Key = strFavorite Then
                intSelected = intIndex
            End If
            intIndex += 1
        Next
        If dicFavorites.Count > 0 Then
            cmbStationList.SelectedIndex = intSelected
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the link reaches the Callsign state within 30 seconds; every failure
    ''' path closes the port, restores the cursor and re-enables Start.
    ''' </summary>
    Private Function Connect() As Boolean
        SetStartEnabled(False)
        intTimeout = 0 'Reset the timeout

        'If we already have a connection, close it.
        If objTCPPort IsNot Nothing Then
            Try
                objTCPPort.Connected = False
                RemoveHandler objTCPPort.OnConnected, AddressOf OnConnected
                RemoveHandler objTCPPort.OnDataIn, AddressOf OnDataIn
                RemoveHandler objTCPPort.OnDisconnected, AddressOf OnDisconnected
                RemoveHandler objTCPPort.OnError, AddressOf OnError
                objTCPPort.Dispose()
            Catch
            End Try
            objTCPPort = Nothing
        End If
        ' The station is read before any network work, so an empty or unknown selection stops here
        ' without touching objB2Protocol.
        objCurrentStation = GetSelectedStation()

        If objCurrentStation Is Nothing Then
            MsgBox("You must select a server to connect to.", MsgBoxStyle.Exclamation)
            SetStartEnabled(True)
            Return False
        End If
        Me.Cursor = Cursors.WaitCursor  'Show we are busy.
        Log("*** Connecting to network post office " & objCurrentStation.strCallsign &
            " at " & objCurrentStation.strIPaddress &
            " port " & objCurrentStation.strPort & _
            "   Stand by..." & vbCr)
        ' The log line is painted before the blocking connect so the user sees the attempt.
        txtTelnetSession.Refresh()
        Application.DoEvents()
           
        Try
            ' The protocol is reset and given the server names before any bytes arrive, because
            ' the login ends with objB2Protocol taking over the data.
            objB2Protocol.ResetSession()
            objB2Protocol.SetCurrentMessageServer(objCurrentStation.strCallsign)
            objB2Protocol.SetCurrentDownloadServer("Post-office:" & objCurrentStation.strCallsign)

            'Set the name for the remote host and city.
            strRemoteHostName = objCurrentStation.strCallsign
            ' Cuts the callsign at the first space, or else the first dot, and uppercases it; for
            ' example "ab1cd home" becomes "AB1CD", while a name with no separator, or one
            ' starting with it (index 0), is kept as is.
            Dim intIdx As Integer = strRemoteHostName.IndexOf(" ")
            If intIdx < 0 Then intIdx = strRemoteHostName.IndexOf(".")
            If intIdx > 0 Then  'Trim off any address
                strRemoteHostName = strRemoteHostName.Substring(0, intIdx).Trim.ToUpper
            End If
            strRemoteHost = objCurrentStation.strIPaddress
            strRemoteHostCity = objCurrentStation.strCallsign & " at " & objCurrentStation.strIPaddress & " port " & objCurrentStation.strPort
            ' A non-numeric port throws here and is handled by the outer Catch, which reports the
            ' exception to the user.
            intRemotePort = Convert.ToInt32(objCurrentStation.strPort)

            ' A fresh port object is made for every attempt, and its handlers are attached by hand
            ' because these objects are not tied to the form's WithEvents field handlers.
            objTCPPort = New nsoftware.IPWorks.Ipport()
            objTCPPort.Timeout = 30
            objTCPPort.Linger = True

            'Set the local IP address as defined in the setup options menu.
            If strLocalIPAddress <> "Default" Then objTCPPort.LocalHost = strLocalIPAddress

            AddHandler objTCPPort.OnConnected, AddressOf OnConnected
            AddHandler objTCPPort.OnDataIn, AddressOf OnDataIn
            AddHandler objTCPPort.OnDisconnected, AddressOf OnDisconnected
            AddHandler objTCPPort.OnError, AddressOf OnError

            enmState = ELinkStates.Connecting
            objTCPPort.Linger = True
            Dim dtmNow As Date = Now
            intTimeout = 0
            Try
                ' On failure the handlers are removed and the object dropped, so no late event
                ' from this attempt can reach the form.
                objTCPPort.Connect(strRemoteHost, intRemotePort)
            Catch
                Log("*** " & Err.Description & vbCr)
                Try
                    objTCPPort.Connected = False
                Catch
                End Try
                Try
                    RemoveHandler objTCPPort.OnConnected, AddressOf OnConnected
                    RemoveHandler objTCPPort.OnDataIn, AddressOf OnDataIn
                    RemoveHandler objTCPPort.OnDisconnected, AddressOf OnDisconnected
                    RemoveHandler objTCPPort.OnError, AddressOf OnError
                Catch
                End Try
                objTCPPort = Nothing
                enmState = ELinkStates.Undefined
                Me.Cursor = Cursors.Default
                SetStartEnabled(True)
                Return False
            End Try
            Log("*** Connected to network post office " & objCurrentStation.strCallsign & vbCr)

            'Wait for a Callsign from the Tortatra 2000 Gateway Server.
            intTimeout = 0
            ' Pumps both the socket's events and the UI messages so OnConnected can move the state
            ' out of Connecting; the loop also ends early if OnError sets Disconnected.
            Do Until Now.Subtract(dtmNow).TotalSeconds >= 30 Or enmState <> ELinkStates.Connecting
                Threading.Thread.Sleep(100)
                objTCPPort.DoEvents()
                Application.DoEvents()
            Loop
            ' Any other state, including a timeout still at Connecting, falls through to the
            ' shared failure cleanup below.
            If enmState = ELinkStates.Callsign Then
                Log("*** Connected to " & strRemoteHostCity & " at " & _
                    TimeStampText(True) & vbCr)

                Me.Cursor = Cursors.Default

                intTimeout = 0 'Reset the timeout
                SetStopEnabled(True)

                Return True
            End If

        Catch
            Exceptions("TelnetMESHSession.Connect exception: " & Err.Description, True)
            Me.Cursor = Cursors.Default
            Dim result As Integer = MessageBox.Show("Exception trying to connect: " & Err.Description,
                "Connect exception", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


        'If here, no connect.
        Log("*** No Connection to telnet server" & vbCr)
        enmState = ELinkStates.Undefined

        'Be sure the connection is closed.
        If objTCPPort IsNot Nothing Then
            Try
                objTCPPort.Linger = False
                objTCPPort.Connected = False
            Catch
            End Try
            objTCPPort = Nothing
        End If

        Me.Cursor = Cursors.Default 'Show we are not busy
        SetStartEnabled(True)
        Return False
    End Function

    ''' <summary>
    ''' Sends one buffer and adds its length to the transmit count once, since the retry resumes at
    ''' the send line and not at the count.
    ''' </summary>
    Private Sub DataToSend(ByVal bytOutput() As Byte)
        If IsDisposed Then Return
        If blnFormClosing Then Exit Sub       'No interface any more.
        If objTCPPort Is Nothing Then Exit Sub    'No active connection.

        Dim intCount As Integer    'Number of loops for error.
        Dim intSend As Integer     'The number of bytes sent.

        On Error GoTo SendError

        intMsgTransmitBytes += bytOutput.Length
        objTCPPort.DataToSendB = bytOutput
        Exit Sub

SendError:
        If objTCPPort Is Nothing Then Exit Sub
        ' When the socket reports it would block, the part already sent is cut off and the send is
        ' retried after a one-second pause, up to 20 times; any other error, or a further block,
        ' logs the error and closes the link without sending the rest.
        If intCount < 20 And Err.Description.StartsWith("Operation would block") Then
            intSend = objTCPPort.BytesSent
            If intSend > 0 Then
                'Reduce the length of the buffer by the number of bytes already sent.
                Dim bytTemp(bytOutput.Length - (intSend + 1)) As Byte
                Array.Copy(bytOutput, intSend, bytTemp, 0, bytTemp.Length)
                bytOutput = bytTemp
            End If
            'Idle 1 second because buffer is full.
            Threading.Thread.Sleep(1000)
            Application.DoEvents()
            intCount += 1
            Resume
        End If
        DropLink(Err.Description)
    End Sub

    ''' <summary>
    ''' Logs a send failure and closes the socket; the socket's disconnect handling then resets the
    ''' state and tells the protocol the link is gone.
    ''' </summary>
    Private Sub DropLink(strReason As String)
        Log("*** " & strReason & vbCr)
        Try
            If objTCPPort IsNot Nothing Then objTCPPort.Disconnect()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' tmrDisconnect_Tick calls this again, so once started the timer keeps firing every 5 seconds
    ''' until Start or an auto-connect stops it, which is why both stop it before connecting.
    ''' </summary>
    Private Sub Disconnect(Optional ByVal intInterval As Integer = 5000)
        enmState = ELinkStates.Disconnecting    'Set in transition.
        tmrDisconnect.Interval = intInterval    'Disconnect in intInterval milliseconds and start the timer.
        tmrDisconnect.Start()
    End Sub

    ''' <summary>
    ''' Writes one line to the session window and mirrors it to the events log with a "TLN " prefix;
    ''' calls from other threads are re-posted to the UI thread.
    ''' </summary>
    Private Sub Log(ByVal strEntry As String)
        If strEntry Is Nothing Then Exit Sub
        If blnFormClosing Then Exit Sub
        If txtTelnetSession Is Nothing Then Exit Sub
        If txtTelnetSession.IsDisposed Then Exit Sub

        If txtTelnetSession.InvokeRequired Then
            Try
                txtTelnetSession.BeginInvoke(New Action(Of String)(AddressOf Log), New Object() {strEntry})
            Catch
            End Try
        Else
            Try
                ' Each CR becomes CRLF, so "abc" & vbCr is shown as one line, and text lacking a
                ' final CRLF gets one added.
                strEntry = strEntry.Replace(vbCr, vbCrLf)
                If Not strEntry.EndsWith(vbCrLf) Then strEntry &= vbCrLf
                txtTelnetSession.AppendText(strEntry)
                EventsLog("TLN " & strEntry, True)
            Catch
            End Try
        End If
    End Sub

    Private Sub mnuClose_Click(sender As Object, e As EventArgs) Handles mnuClose.Click
        Me.Close()
    End Sub

    Private Sub mnuSetup_Click(sender As Object, e As EventArgs) Handles mnuSetup.Click
        Dim objSetup As New TelnetMESHSetup
        ' Restarting is left to RestartSession only when the setup dialog returns OK.
        If objSetup.ShowDialog = DialogResult.OK Then RestartSession(True)
    End Sub

    Private Sub mnuStart_Click(sender As Object, e As EventArgs) Handles mnuStart.Click
        EventsLog("", True)
        Try
            tmrDisconnect.Stop()
        Catch
        End Try
        ' The session window is cleared so each attempt starts with a fresh log.
        txtTelnetSession.Clear()
        Connect()
    End Sub

    Private Sub mnuStop_Click(sender As Object, e As EventArgs) Handles mnuStop.Click
        ' Only drops the link; the cleanup happens when the disconnect reaches
        ' ProcessDisconnected.
        If objTCPPort IsNot Nothing Then objTCPPort.Connected = False
    End Sub

    ''' <summary>
    ''' Both enable setters can be called from socket or protocol threads; they re-post themselves
    ''' to the UI thread and do nothing once the form is closing.
    ''' </summary>
    Private Sub SetStartEnabled(blnEnabled As Boolean)
        If IsDisposed Then Return
        If blnFormClosing Then Exit Sub
        If InvokeRequired Then
            Try
                Me.BeginInvoke(New Action(Of Boolean)(AddressOf SetStartEnabled), New Object() {blnEnabled})
            Catch
            End Try
        Else
            mnuStart.Enabled = blnEnabled
        End If
    End Sub

    Private Sub SetStopEnabled(blnEnabled As Boolean)
        If IsDisposed Then Return
        If blnFormClosing Then Exit Sub
        If InvokeRequired Then
            Try
                Me.BeginInvoke(New Action(Of Boolean)(AddressOf SetStopEnabled), New Object() {blnEnabled})
            Catch
            End Try
        Else
            mnuStop.Enabled = blnEnabled
        End If
    End Sub

    Private Sub mnuAddStation_Click(sender As Object, e As EventArgs) Handles mnuAddStation.Click
        Dim objDialog As New DialogAddTelnetStation(True)
        If objDialog.ShowDialog() = DialogResult.OK Then
            Dim objStation As TelnetStationClass = objDialog.GetStation()
            ' The new server is saved, made the remembered choice and reloaded into the global
            ' mail server list before the combo is rebuilt, so the rebuild selects it.
            AddStation(objStation)
            StoreFavoriteStations(dicFavorites, "Telnet PostOffice Favorites.dat")
            objINIFile.WriteString(CallsignAndQualifier(), "Telnet PostOffice LastFavorite", objStation.strCallsign)
            LoadMailServerList()
            SetupFavoriteStations()
        End If
    End Sub

    ''' <summary>
    ''' An existing callsign is updated in place and its object kept, so anything already holding
    ''' that station, such as objCurrentStation, sees the new values; otherwise the station is added
    ''' under its callsign.
    ''' </summary>
    Private Sub AddStation(objStation As TelnetStationClass)
        If dicFavorites.ContainsKey(objStation.strCallsign) Then
            dicFavorites(objStation.strCallsign).strPassword = objStation.strPassword
            dicFavorites(objStation.strCallsign).strIPaddress = objStation.strIPaddress
            dicFavorites(objStation.strCallsign).strPort = objStation.strPort
            dicFavorites(objStation.strCallsign).intAutoMonitorTime = objStation.intAutoMonitorTime
            dicFavorites(objStation.strCallsign).blnAutoSendMessages = objStation.blnAutoSendMessages
            dicFavorites(objStation.strCallsign).enmStationType = objStation.enmStationType
        Else
            dicFavorites.Add(objStation.strCallsign, objStation)
        End If
    End Sub

    Private Sub mnuRemoveStation_Click(sender As Object, e As EventArgs) Handles mnuRemoveStation.Click
        Dim strText As String = cmbStationList.Text.Trim
        If strText = "" Then Exit Sub
        Dim dlgResult As MsgBoxResult = MsgBox("Remove entry for " & strText, MsgBoxStyle.Question Or MsgBoxStyle.YesNo)
        ' Only Yes can be returned by a Yes/No box, so the Ok test never changes the outcome.
        If (dlgResult = MsgBoxResult.Yes) Or (dlgResult = MsgBoxResult.Ok) Then
            Try
                dicFavorites.Remove(strText)
            Catch ex As Exception
            End Try
            StoreFavoriteStations(dicFavorites, "Telnet PostOffice Favorites.dat")
            ' Clearing the remembered server makes the rebuilt combo fall back to its first entry.
            objINIFile.WriteString(CallsignAndQualifier(), "Telnet PostOffice LastFavorite", "")
            LoadMailServerList()
            SetupFavoriteStations()
        End If
    End Sub

    Private Sub mnuEditStation_Click(sender As Object, e As EventArgs) Handles mnuEditStation.Click
        Dim objStation As TelnetStationClass = GetSelectedStation()
        If objStation Is Nothing = True Then Exit Sub
        Dim objDialog As New DialogAddTelnetStation(True)
        objDialog.SetStation(objStation)
        If objDialog.ShowDialog() = DialogResult.OK Then
            Dim objNewStation As TelnetStationClass = objDialog.GetStation()
            If objNewStation Is Nothing = True Then Exit Sub
            ' A renamed server has its old key removed first so it is not kept twice; the new
            ' callsign is then added, or merged into a saved entry that already uses it.
            If objNewStation.strCallsign <> objStation.strCallsign Then
                dicFavorites.Remove(objStation.strCallsign)
            End If
            AddStation(objNewStation)
            StoreFavoriteStations(dicFavorites, "Telnet PostOffice Favorites.dat")
            objINIFile.WriteString(CallsignAndQualifier(), "Telnet PostOffice LastFavorite", objNewStation.strCallsign)
            LoadMailServerList()
            SetupFavoriteStations()
        End If
    End Sub

    ''' <summary>
    ''' Main loop of the session, running on the UI thread: it ticks the auto-connect countdown,
    ''' starts scheduled connects, enforces the handshake timeout and feeds queued input to the
    ''' login steps or to the protocol.
    ''' </summary>
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick
        Static strOutput As New StringBuilder
        Static intPollState As Integer = 0

        If Not blnActive Or blnFormClosing Then
            Exit Sub
        End If

        Try
            ' The timer is stopped while the tick runs because Connect and DataToSend pump
            ' messages, which could otherwise run this handler again in the middle of a tick.
            tmrPoll.Stop()
        Catch
        End Try

        ' With the Timer's default 100 ms interval, every tenth tick is about one second, so a
        ' 60-second interval reaches 0 after about 600 ticks.
        If (intPollState Mod 10 = 0) AndAlso intAutoConnectCount > 0 Then
            intAutoConnectCount -= 1
        End If
        intPollState += 1

        'Auto-connect logic
        If strAutoConnectTelnetMESH <> strAutoConnect Then  ' Changes in value
            Try
                strAutoConnect = strAutoConnectTelnetMESH
                intAutoConnectInitCount = ParseInterval(strAutoConnect)
                Dim strText As String = "Time to next Autoconnect = " & FormatInterval(intAutoConnectInitCount, False)
                tsAutoconnect.Text = strText
                intAutoConnectCount = intAutoConnectInitCount
            Catch
                Exceptions("TelnetMESHSession.tmrPoll_Tick Autoconnect value change exception: " & Err.Description, True)
            End Try
        End If

        If blnConnected Then
            SetStopEnabled(True)
            SetStartEnabled(False)
            ' While connected the countdown is held at the full interval, so the next auto-connect
            ' is timed from the end of the session.
            intAutoConnectCount = intAutoConnectInitCount
        Else
            SetStopEnabled(False)
            If mnuStart.Enabled Then
                Try
                    If intAutoConnectCount > 0 Then
                        tsAutoconnect.Text = "Time to next Autoconnect = " & FormatInterval(intAutoConnectCount, False)
                    End If
                    ' Setting -1 before Connect keeps the attempt from firing twice; a failed
                    ' attempt reloads the full interval, and the timer is restarted here because
                    ' the restart at the end of the tick is skipped.
                    If intAutoConnectInitCount > 0 And intAutoConnectCount = 0 Then
                        tsAutoconnect.Text = "Time to next Autoconnect = 0:00"
                        intAutoConnectCount = -1
                        EventsLog("", True)
                        Try
                            tmrDisconnect.Stop()
                        Catch
                        End Try
                        txtTelnetSession.Clear()
                        If Not Connect() Then
                            intAutoConnectCount = intAutoConnectInitCount
                        End If
                        tmrPoll.Start()
                        Exit Sub
                    End If
                Catch
                    Exceptions("TelnetMESHSession.tmrPoll_Tick Update countdown time exception: " & Err.Description, True)
                End Try
            End If
        End If
        If objB2Protocol IsNot Nothing Then
            ' Whenever the protocol reports that the connection timeout should not run, the
            ' counter is held at 0.
            If Not objB2Protocol.EnableConnectionTimeout() Then intTimeout = 0
        End If

        Try
            ' Only the connecting and login states count toward the timeout; with 100 ms ticks the
            ' limit of 400 is at least about 40 seconds, and 18000 in Accepted is at least about
            ' 30 minutes.
            If enmState <> ELinkStates.Undefined And enmState <> ELinkStates.Commands _
                And enmState <> ELinkStates.Disconnecting And enmState <> ELinkStates.Disconnected _
                And enmState <> ELinkStates.Disconnecting Then

                intTimeout += 1

                Dim intLimit As Integer = 400
                If enmState = ELinkStates.Accepted Then
                    intLimit = 18000
                End If
                If intTimeout > intLimit Then
                    intTimeout = 0
                    Log("*** No connection to Post Office Server (" & strRemoteHost & " port " & intRemotePort.ToString & ") at " & _
                        Format(DateTime.UtcNow, "yyyy\/MM\/dd HH\:mm UTC") & vbCr)
                    objTCPPort.Connected = False
                    Try
                        RemoveHandler objTCPPort.OnConnected, AddressOf OnConnected
                        RemoveHandler objTCPPort.OnDataIn, AddressOf OnDataIn
                        RemoveHandler objTCPPort.OnDisconnected, AddressOf OnDisconnected
                        RemoveHandler objTCPPort.OnError, AddressOf OnError
                    Catch
                    End Try
                    Try
                        objTCPPort.Dispose()
                    Catch
                    End Try
                    objTCPPort = Nothing
                    ' The handlers were removed above, so no disconnect event will follow, and the
                    ' cleanup is called directly.
                    ProcessDisconnected()
                End If
            End If

        Catch
            Exceptions("TelnetMESHSession.tmrPoll_Tick Check timeout exception: " & Err.Description, True)
        End Try

        Try

            'Whenever there is data pending to be processed.
            Do While queDataInput.Count > 0

                Dim bytData() As Byte
                Try
                    bytData = queDataInput.Dequeue()
                Catch
                    Exit Do
                End Try

                Dim strData As String = ByteArrayToString(bytData)
                ' A repeated callsign prompt while the password is awaited sends the state back so
                ' the callsign is answered again.
                If enmState = ELinkStates.Password Then ' we can receive gibberish under wine contains "CALLSIGN :"
                    If strData.ToUpper.Contains("CALLSIGN :") Then
                        enmState = ELinkStates.Callsign
                    End If
                End If

                Select Case enmState

                    Case ELinkStates.Callsign
                        'Callsign request
                        Dim intPosition As Integer
                        ' While waiting for a prompt, a chunk without a colon is dropped and is
                        ' not passed to the protocol.
                        intPosition = GetString(bytData, 0, -1).IndexOf(":")
                        If intPosition = -1 Then 'No prompt yet
                            Exit Select
                        End If
                        'Respond with callsign
                        If blnRadioOnlySession Then
                            DataToSend(GetBytes(GetBaseCallsign(strMyCallsign) & "-T" & vbCr))
                        Else
                            If blnNetPOonlyPOmessages Then
                                DataToSend(GetBytes(strMyCallsign & "-L" & vbCr))
                            Else
                                DataToSend(GetBytes(strMyCallsign & vbCr))
                            End If
                        End If
                        enmState = ELinkStates.Password

                    Case ELinkStates.Password
                        'Password request
                        Dim intPosition As Integer
                        intPosition = GetString(bytData, 0, -1).IndexOf(":")
                        If intPosition = -1 Then
                            Exit Select 'No prompt yet
                        End If
                        'Respond with the password.
                        DataToSend(GetBytes("CMSTelnet" & vbCr))
                        enmState = ELinkStates.Accepted

                        ' The protocol is told the link is up only after the login, so it starts
                        ' its exchange once the server is ready for it.
                        objB2Protocol.B2OnConnected("SELSALOR", False) 'Spoof a SELSALOR connection
 
                    Case ELinkStates.IncomingCallsign
                        Dim strCallsign As String = GetString(bytData, 0, -1)
                        objB2Protocol.B2OnConnected(strCallsign, True)

                    Case Else
                        ' Every chunk not used by the login steps is counted as received and
                        ' passed to the protocol, including chunks arriving in Connecting or after
                        ' a disconnect.
                        intMsgReceiveBytes += bytData.Length
                        objB2Protocol.B2DataReceived(bytData)
                End Select

            Loop



        Catch
            Exceptions("TelnetMESHSession.tmrPoll_Tick process pending input exception: " & Err.Description, True)
        End Try

        tmrPoll.Start()
    End Sub

    Private Sub tmrDisconnect_Tick(sender As Object, e As EventArgs) Handles tmrDisconnect.Tick
        Try
            ' Disconnect restarts this timer with the 5-second default before the port is closed.
            tmrDisconnect.Stop()
        Catch
        End Try
        Disconnect()
        If objTCPPort IsNot Nothing Then objTCPPort.Connected = False
    End Sub

    Public Function Active() As Boolean Implements Session.Active
        Return Me.blnActive
    End Function

    Public Sub CenterFrequency(strCenterFrequency As String) Implements Session.CenterFrequency
    End Sub

    Public Sub CloseSession() Implements Session.CloseSession
        Me.Close()
    End Sub

    ''' <summary>
    ''' True while Stop is enabled, which Connect sets on success and tmrPoll_Tick keeps set while
    ''' connected.
    ''' </summary>
    Public Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
        Return mnuStop.Enabled
    End Function

    Public Function Radio() As Radio Implements Session.Radio
    End Function

    Public Sub RemoteCallsign(strCallsign As String) Implements Session.RemoteCallsign
    End Sub

    Public Sub ShowSession() Implements Session.ShowSession
        DialogForeground(Me)
    End Sub

    Public Function TNCCommandToSend(strCommand As String) As Boolean Implements Session.TNCCommandToSend
    End Function

    ''' <summary>
    ''' True means a connect attempt was started, not that it succeeded.
    ''' </summary>
    Public Function StartAutoSend() As Boolean Implements Session.StartAutoSend
        If mnuStart.Enabled Then
            mnuStart.PerformClick()
            Return True
        Else
            Return False
        End If
    End Function

    Sub StartAutomaticConnection(strCallsign As String, intFrequency As Integer, Optional strMode As String = "", Optional strRelayOne As String = "", Optional strRelayTwo As String = "") Implements Session.StartAutomaticConnection

    End Sub

    Private Sub cmbStationList_TextChanged(sender As Object, e As EventArgs) Handles cmbStationList.TextChanged
        'Remember what was selected.
        objINIFile.WriteString(CallsignAndQualifier(), "Telnet PostOffice LastFavorite", cmbStationList.Text.Trim())
    End Sub

    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
        ' Both protocol abort and disconnect requests close the socket directly; the state is
        ' reset through the socket's disconnect handling.
        If objTCPPort IsNot Nothing Then objTCPPort.Disconnect()
    End Sub

    Private Sub OnB2DataToSend(bytData() As Byte) Handles objB2Protocol.B2DataToSend
        DataToSend(bytData)
        ' Outgoing protocol data is echoed to the log except while a binary transfer is in
        ' progress.
        If Not blnSuppressEcho Then Log("   " & GetString(bytData, 0, -1)) ' Log is reluctant to log linefeed, probably other special chars too
    End Sub

    Private Sub OnB2Disconnect() Handles objB2Protocol.B2Disconnect
        If objTCPPort IsNot Nothing Then objTCPPort.Disconnect()
    End Sub

    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
    End Sub

    Private Sub B2TextInput(strText As String) Handles objB2Protocol.B2TextInput
        ' Text the protocol raises as input is fed back into it as received data.
        objB2Protocol.B2DataReceived(GetBytes(strText))
    End Sub

    Private Sub OnB2Log(strText As String) Handles objB2Protocol.B2Log
        Log(strText)
    End Sub

    Private Sub OnB2SendingBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnSuppressEcho = blnValue
    End Sub

    Private Sub OnConnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportConnectedEventArgs)
        ' A zero status marks success; moving to Callsign ends the wait loop in Connect and starts
        ' prompt handling in tmrPoll_Tick.
        If e.StatusCode = 0 Then
            blnConnected = True
            enmState = ELinkStates.Callsign
        Else
            blnConnected = False
        End If
    End Sub

    Private Sub OnDataIn(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs)
        ' Only queues the bytes; all parsing is left to tmrPoll_Tick so the login state changes on
        ' the UI thread.
        queDataInput.Enqueue(e.TextB)
    End Sub

    Private Sub OnDisconnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDisconnectedEventArgs)
        ProcessDisconnected()
    End Sub

    ''' <summary>
    ''' Shared cleanup for socket disconnects and timeouts; calls from other threads are re-posted
    ''' to the UI thread, and it does nothing once the form is closing.
    ''' </summary>
    Private Sub ProcessDisconnected()
        If IsDisposed Then Return
        If blnFormClosing Then Exit Sub
        If InvokeRequired Then
            Try
                BeginInvoke(New MethodInvoker(AddressOf ProcessDisconnected))
            Catch
            End Try
        Else
            ' With blnConnected cleared, the next poll tick resumes the auto-connect countdown and
            ' leaves Start enabled.
            blnConnected = False
            enmState = ELinkStates.Disconnected
            blnRefreshRequest = True
            Log("*** Disconnected at " & TimeStampText(True) & vbCr)
            If objB2Protocol IsNot Nothing Then objB2Protocol.B2OnDisconnected()
            SetStartEnabled(True)
            SetStopEnabled(False)
        End If
    End Sub

    ''' <summary>
    ''' Closes the socket and tells the protocol the link is gone; setting Disconnected also ends a
    ''' pending wait in Connect.
    ''' </summary>
    Private Sub OnError(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportErrorEventArgs)
        Try
            objTCPPort.Linger = False
            objTCPPort.Disconnect()
            If objB2Protocol IsNot Nothing Then objB2Protocol.B2OnDisconnected()
        Catch
        End Try
        enmState = ELinkStates.Disconnected
    End Sub

    Private Sub TelnetMESHSession_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The window refuses to close while connected, so the user must stop the session first.
        If blnConnected Then
            e.Cancel = True
            Exit Sub
        End If
        ' Set before the port is closed so Log and the enable setters ignore the events this close
        ' raises.
        blnFormClosing = True   'Force a close.
        If objTCPPort IsNot Nothing Then objTCPPort.Connected = False
        strCurrentSession = ""
        objMain.UpdateMainStatusBar("No active session.", "", False)
        MainForeground()
    End Sub

    Private Sub TelnetMESHSession_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Timers are stopped before the port is closed so no tick uses the protocol or port after
        ' this point.
        If objB2Protocol IsNot Nothing Then objB2Protocol.Close()
        Try
            tmrDisconnect.Stop()
        Catch
        End Try
        Try
            tmrPoll.Stop()
        Catch
        End Try
        blnFormClosing = True   'Force a close.
        If objTCPPort IsNot Nothing Then
            objTCPPort.Linger = False
            objTCPPort.Connected = False
        End If
        ' The window position is saved only in the normal state, so a minimized or maximized size
        ' is not stored.
        If WindowState = FormWindowState.Normal Then SaveSessionWindow(Me, "Telnet MESH")
        blnActive = False
    End Sub

    Private Sub TelnetMESHSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    Private Sub txtTelnetSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtTelnetSession.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    ''' <summary>
    ''' Single-key shortcuts, not case-sensitive: O stops, S starts and X closes; Stop and Start run
    ''' only when their menu items are enabled.
    ''' </summary>
    Private Sub CheckShortcut(chrIn As Char)
        Select Case Char.ToUpper(chrIn)
            Case "O"c
                If Not mnuStop.Enabled Then Exit Sub
                mnuStop_Click(Nothing, Nothing)
            Case "S"c
                If Not mnuStart.Enabled Then Exit Sub
                mnuStart_Click(Nothing, Nothing)
            Case "X"c
                Me.Close()
        End Select
    End Sub


End Class

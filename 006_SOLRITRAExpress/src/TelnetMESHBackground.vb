Option Compare Text

Imports System.Threading
Imports nsoftware.IPWorks
Imports TortatraInterop

Public Class TelnetMESHBackground

#Region "Common Variable Declarations"

    'Define enums for Telnet link state and data transfer state
    Private Enum ELinkStates
        ''' <summary>
        ''' The link moves from Connecting to Callsign (on TCP connect, or at once for CMS), then
        ''' Password, then Accepted after login. Disconnecting and Disconnected mark teardown. The
        ''' poll timer counts toward a timeout in every state except Undefined, Commands,
        ''' Disconnecting and Disconnected.
        ''' </summary>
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
    End Enum 'ELinkStates

    ''' <summary>
    ''' Written by the TCP event handlers, the reader thread, Connect and the poll timer. Read by
    ''' Connect's wait loop and by the poll timer's login state machine.
    ''' </summary>
    Private enmState As ELinkStates = ELinkStates.Undefined 'Current Telnet link state
    Private blnActive As Boolean 'True if background processing is currently underway; False otherwise
    Private blnFormClosing As Boolean = False 'True if this form is in the process of closing
    Private blnConnected As Boolean 'True if connected to mail server; False otherwise
    ''' <summary>
    ''' Set from the B2TransferBinary event so binary payloads sent through OnB2DataToSend are not
    ''' echoed into the log as text.
    ''' </summary>
    Private blnSuppressEcho As Boolean 'True if logging of the most recent data transmission is to be suppressed; false otherwise
	Private blnRadioOnly As Boolean = False 'True for a radio-only connection to SOLRITRA Relay; False otherwise
	Private blnLocalDatabase As Boolean = False 'True for connecting to the SOLRITRA Relay local database

    'Control variables
    Private intCheckSum As Integer 'Checksum value to compare to sender checksum
    Private intInboundMessageCount As Integer 'Number of handshake inbound message proposals
    Private intInboundProposalIndex As Integer 'Index into inbound handshake messages
    Private intProposed As Integer 'Number of messages proposed in the current data direction
    ''' <summary>
    ''' Reset to intAutoConnectInitCount at the end of ProcessDisconnected; nothing shown here
    ''' counts it down.
    ''' </summary>
    Private intAutoConnectCount As Integer = -1 'Auto-connect countdown timer (in poll timer ticks)
    Private intAutoConnectInitCount As Integer = -1 'Auto-connect countdown timer initialization value (in poll timer ticks)
    Private intConnectTries As Integer = 0 'Telnet connection attempt count
    ''' <summary>
    ''' Counts poll ticks since the last successful read or write. Each tick is about 100 ms, so a
    ''' limit of 400 ticks is roughly 40 seconds. Data arriving or being sent resets it to zero
    ''' through Interlocked.Exchange.
    ''' </summary>
    Private intTimeout As Integer = 0 'Timeout count for server reads and writes
    ''' <summary>
    ''' 8772 is used for plain connections and 8773 when the CMS connection uses SSL; relay, post
    ''' office and peer connections take the port from the station record instead.
    ''' </summary>
    Private intRemotePort As Integer = 8772
	Private intMsgTransmitBytesStart As Integer 'Telnet protocol bytes at start of last message transmission
	Private intMsgTransmitBytes As Integer 'Telnet protocol bytes for last message transmission
	Private intMsgReceiveBytesStart As Integer 'Telnet protocol bytes at start of last message reception
	Private intMsgReceiveBytes As Integer 'Telnet protocol bytes for last message reception
    ''' <summary>
    ''' Nonzero tells the SSL reader thread to stop and suppresses sends and disconnect handling
    ''' while teardown is in progress. It is read and written with Interlocked because both threads
    ''' touch it.
    ''' </summary>
    Private _stopRead As Integer = 0
    ''' <summary>
    ''' Set to 1 by the first caller of ProcessDisconnected so teardown runs once per session;
    ''' SendMessageToPostOffice clears it before each new connection.
    ''' </summary>
    Private _disconnectStarted As Integer = 0

    Private enmMsgTransferState As MsgTransferState 'Current state of message send/receive process
    Private blnBinaryTransfer As Boolean 'True for a binary data transfer; false otherwise

	Private strCallsign As String 'Remote callsign for the node to or from which messages are to be transferred
	Private strRemoteHostCity As String
	Private strRemoteHost As String
	Private strRemoteHostName As String
	Private strIPaddress As String
	Private strAutoConnect As String = ""
	''' <summary>
	''' WithEvents so the Handles clauses below receive the protocol's data, log, abort and
	''' disconnect callbacks.
	''' </summary>
	Private WithEvents objB2Protocol As B2Protocol

	'Message data storage
	Private queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2)) 'Incoming data queue

	''' <summary>
	''' The station chosen by the current SendMessageToPostOffice call. Connect, the login prompts
	''' and ProcessDisconnected all read its callsign, address, port and password.
	''' </summary>
	Private objCurrentStation As TelnetStationClass

	''' <summary>
	''' Only the non-CMS path creates this IPWorks port; CMS sessions use objCMSconnection instead,
	''' so most code checks both for Nothing.
	''' </summary>
	Private objTCPPort As Ipport 'Must be declared for use in timer handling routine below

	''' <summary>
	''' Held by every poll tick and by Close, so Close cannot pull the timer away while a tick is
	''' still running.
	''' </summary>
	Private ReadOnly objPollTimerLock As New Object
	Private WithEvents tmrPoll As Timers.Timer 'Timer used for polling the TCP buffer for received data
	Private WithEvents tmrDisconnect As Timers.Timer
    ''' <summary>
    ''' Nonzero once Close has begun. Ticks that fire afterwards exit at once, and the tick no
    ''' longer restarts the timer.
    ''' </summary>
    Private intPollTimerClosing As Integer
    ''' <summary>
    ''' Non-Nothing only for a CMS session; its presence is what makes Connect skip creating the
    ''' IPWorks port and makes DataToSend choose the SSL path.
    ''' </summary>
    Private objCMSconnection As Enumerations.CMSconnection = Nothing
    ''' <summary>
    ''' Runs TcpClientRead for SSL CMS sessions. It is cleared by the thread itself on exit, or by
    ''' StopTcpClientRead after a successful join.
    ''' </summary>
    Public thrReadTcpClient As System.Threading.Thread = Nothing

    ''' <summary>
    ''' Creates the protocol object and starts polling at construction, so the queue is serviced
    ''' before any connection exists.
    ''' </summary>
    Public Sub New(enmSessionTypeArg As B2Protocol.B2SessionType)
        MyBase.New()
        enmSessionType = enmSessionTypeArg
        ' Only radio-only and peer-to-peer session types pass True as the second B2Protocol
        ' argument; all other types pass False.
        Dim blnRadio As Boolean = enmSessionType = B2Protocol.B2SessionType.RadioOnly Or enmSessionType = B2Protocol.B2SessionType.P2P
        ' MESH sessions should work the same way in background telnet as they do in direct telnet; 
        ' these are the only two instances where what goes it is NOT empty stuff to IAC SB Negotiate

        If Not objB2Protocol Is Nothing Then objB2Protocol.Close()
        ' One protocol object serves every later SendMessageToPostOffice call; each call resets
        ' its session rather than replacing it.
        objB2Protocol = New B2Protocol(enmSessionTypeArg, blnRadio)
        objB2Protocol.B2PeerToPeer = False ' background connection supports both P2P and PO; we'll set the type at the Connect Hub level

        ' Start up a polling timer
        tmrPoll = New Timers.Timer
        ' With AutoReset on, the timer would keep firing. PollTimerTick stops it on entry and
        ' restarts it on exit, so each 100 ms interval is measured from the end of the previous
        ' tick's work.
        tmrPoll.AutoReset = True
        tmrPoll.Interval = 100
        tmrPoll.Start()

        tmrDisconnect = New Timers.Timer
        tmrDisconnect.AutoReset = False
    End Sub

    ''' <summary>
    ''' Marks the object as closing, so logging stops and ticks exit. It then detaches the poll
    ''' timer and closes the protocol.
    ''' </summary>
    Public Sub Close()
        blnFormClosing = True
        ' Interlocked makes the flag visible to the timer thread, which reads it both before and
        ' after processing a tick.
        Interlocked.Exchange(intPollTimerClosing, 1)

        Dim t As Timers.Timer = Nothing
        ' Taking the lock waits for any tick already running. The timer field is then cleared so
        ' PollTimerTick's final restart check finds Nothing.
        SyncLock objPollTimerLock
            t = tmrPoll
            tmrPoll = Nothing
        End SyncLock
        ' The timer is stopped and disposed outside the lock, so a tick blocked on the lock can
        ' proceed and exit on the closing flag.
        If t IsNot Nothing Then
            Try
                t.Stop()
            Catch
            End Try
            t.Dispose()
        End If

        If Not tmrDisconnect Is Nothing Then tmrDisconnect.Stop()
        If Not objB2Protocol Is Nothing Then objB2Protocol.Close()
    End Sub

    'Log an event to the event log and the Telnet log
    Private Sub Log(strEntry As String, Optional blnAddCrLf As Boolean = True)
        ' Logging is skipped once Close has started. Failures in the event log are swallowed so a
        ' logging problem cannot break the session.
        If strEntry Is Nothing Or blnFormClosing Then Return
        Try
            EventsLog("Background " & strEntry, blnAddCrLf)
        Catch
        End Try
    End Sub 'Log

    Private enmSessionType As B2Protocol.B2SessionType

    '--- Send to Post Office Server on demand
    'returns "" if OK, otherwise returns error string.
    Public Function SendMessageToPostOffice(strMessageId As String, objServer As TelnetStationClass, blnP2P As Boolean) As String
        ' Attempt to connect to a post office.

        objCurrentStation = objServer
        ' Writes a separator entry to the event log before the session's own entries.
        Log("", True) ' log this to the event log so the order of events is clear
        blnRadioOnly = False
		blnLocalDatabase = False
		Dim strCallsign = objServer.strCallsign
        ' Both flags may still be set from a previous session; clearing them lets the new
        ' session's reader thread run and its disconnect be processed.
        Interlocked.Exchange(_stopRead, 0)
        Interlocked.Exchange(_disconnectStarted, 0)

        ' The callsign alone picks the session kind. The three mail-server names mark CMS, the
        ' relay local database and the radio-only relay; any other callsign is a post office, or a
        ' peer when blnP2P is set. blnLocalDatabase and blnRadioOnly record that choice for later
        ' steps.
        If strCallsign = strCMSMailServer Then
            Log("*** Beginning background connection to CMS ***", True)
		ElseIf strCallsign = strSOLRITRARelayLocalMailServer Then
			Log("*** Beginning background connection to SOLRITRA Relay local database ***", True)
			blnLocalDatabase = True
		ElseIf strCallsign = strSOLRITRARelayROMailServer Then
			Log("*** Beginning background connection to radio-only SOLRITRA Relay ***", True)
			blnRadioOnly = True
        Else
            If blnP2P Then
                Log("*** Beginning background connection to P2P Telnet server " & strCallsign & " at " & objServer.strIPaddress & " ***", True)
            Else
                Log("*** Beginning background connection to network post office " & strCallsign & " at " & objServer.strIPaddress & " ***", True)
            End If

        End If
        If strMessageId <> "" Then
            Log("*** Sending message: " & strMessageId & " ***", True)
        ElseIf objServer.blnAutoSendMessages Then
            Log("*** Send messages in the Outbox ***", True)
        End If

        ' Do we have an Internet connection here?
        If strCallsign = strCMSMailServer AndAlso Not objSELSALORInterop.HaveInternetConnection("Telnet background MESH", False) Then
            ' Only CMS needs the Internet check; relay and peer stations may be reachable on a
            ' local network.
            Log("*** Background server is unable to send to CMS, because an Internet connection is not available", True)
            Return "*** Background server is unable to send to CMS, because an Internet connection is not available"
        End If


        ' Clears protocol state left from any earlier session on this shared instance before the
        ' new server and send options are applied.
        objB2Protocol.ResetSession()
        objB2Protocol.SetCurrentMessageServer(strCallsign)
        objB2Protocol.SetSendAllMessages(objCurrentStation.blnAutoSendMessages)

        ' Overrides the False set in the constructor, so the protocol runs the peer-to-peer or
        ' post-office exchange for this call.
        objB2Protocol.B2PeerToPeer = blnP2P
        ' Peer-to-peer sessions skip the specific-message selection and use only the send-all
        ' setting above.
        If blnP2P = False Then objB2Protocol.SendSpecificMessage(strMessageId)

        ' Connect returns once the link has reached a login state or has failed. The login itself
        ' and the message exchange then proceed on the poll timer thread.
        Dim strConnectResult As String = Connect(blnP2P)

        If strConnectResult = "" Then
            ' Blocks the caller until the protocol reports the session closed. The loop has no
            ' limit of its own, so it relies on the poll timer timeout, an abort or a remote
            ' disconnect to end the session.
            While objB2Protocol.IsConnected
                Thread.Sleep(100)
            End While 'Wait for session to end
            If strCallsign = strCMSMailServer Then
                Log("*** Successfully finished background connection to CMS ***", True)
			ElseIf strCallsign = strSOLRITRARelayROMailServer Or strCallsign = strSOLRITRARelayLocalMailServer Then
				Log("*** Successfully finished background connection to SOLRITRA Relay ***", True)
			Else
                If blnP2P Then
                    Log("*** Successfully finished background connection to P2P Telnet station " & strCallsign & " at " & objServer.strIPaddress & " ***", True)
                Else
                    Log("*** Successfully finished background connection to network post office " & strCallsign & " at " & objServer.strIPaddress & " ***", True)
                End If
            End If

        Else

            If strCallsign = strCMSMailServer Then
                Log("*** Error during background connection to CMS: " & strConnectResult, True)
            ElseIf strCallsign = strSOLRITRARelayROMailServer Or strCallsign = strSOLRITRARelayLocalMailServer Then
                Log("*** Error during background connection to SOLRITRA Relay: " & strConnectResult, True)
            Else
                Log("*** Error during background connection to network post office " & strCallsign & " : " & strConnectResult, True)
            End If


        End If


        ' this return value may not matter
        Return strConnectResult

    End Function

    Private Sub OnB2TransferBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        ' Called from the B2F protocol instance when there's a change in the flow between sending or receiving binary data.
        blnBinaryTransfer = blnValue
    End Sub

    ''' <summary>
    ''' Tears down any previous link, then fills in the remote host details for the chosen server
    ''' type. It opens either a CMS connection or an IPWorks TCP port, and waits up to 30 seconds
    ''' for a login state. Nothing is returned on success and an error text on failure.
    ''' </summary>
    Private Function Connect(blnP2P As Boolean) As String
        ' Attempt to establish a Telnet connection to the specified Telnet server.
        ' Returns '"" if successful, error string if unsuccessful

        intTimeout = 0

        ' Handlers are removed before the old port is dropped, so late events from it cannot
        ' change this session's state or queue.
        If Not objTCPPort Is Nothing Then
            Try
                RemoveHandler objTCPPort.OnConnected, AddressOf Me.OnConnected
                RemoveHandler objTCPPort.OnDataIn, AddressOf Me.OnDataIn
                RemoveHandler objTCPPort.OnDisconnected, AddressOf Me.OnDisconnected
                RemoveHandler objTCPPort.OnError, AddressOf Me.OnError
            Catch
            End Try
            If Not objTCPPort Is Nothing Then
                objTCPPort.Connected = False
            End If
            objTCPPort = Nothing
        End If

        ' A CMS connection left from a previous session is closed here so two connections never
        ' coexist.
        If Not objCMSconnection Is Nothing Then
            objCMSconnection.Close()
            objCMSconnection = Nothing
        End If

        enmState = ELinkStates.Connecting
        Dim dttStartTime As DateTime = Now()
        intTimeout = 0

        ' Reset again here because Connect may be reached with protocol state changed since the
        ' caller's reset.
        objB2Protocol.ResetSession()

        Select Case objCurrentStation.strCallsign
            Case strCMSMailServer
                ' The interop call opens the connection itself and returns Nothing when no server
                ' answers. The failure return leaves enmState at Connecting and blnConnected
                ' unchanged.
                objCMSconnection = objSELSALORInterop.ConnectToServer("", 8773, True, 20) ' 20-second timeout
                If objCMSconnection Is Nothing Then
                    Log("*** Background send: No CMS server is available", True)
                    Return "*** Background send: No CMS server is available"
                Else

                    ' The connection is already open, so the state jumps straight to Callsign.
                    ' That also makes the 30-second wait loop below end at once.
                    blnConnected = True
                    enmState = ELinkStates.Callsign
                    strCallsign = strCMSMailServer
                    strRemoteHostName = strCallsign
                    strIPaddress = objCMSconnection.strCMSIP
                    strRemoteHost = objCMSconnection.strCMSIP
                    strRemoteHostCity = objCMSconnection.strCMSCity
                    objB2Protocol.SetCurrentDownloadServer("Telnet:" & strRemoteHostCity)

                    ' Only SSL CMS connections get a reader thread; all their input reaches
                    ' queDataInput through TcpClientRead.
                    If objCMSconnection.blnSSL Then
                        intRemotePort = 8773
                        thrReadTcpClient = New Thread(AddressOf TcpClientRead)
                        ' A background thread does not keep the process alive if the application
                        ' exits mid-session.
                        thrReadTcpClient.IsBackground = True
                        thrReadTcpClient.Priority = ThreadPriority.Normal
                        thrReadTcpClient.Start()
                    Else
                        intRemotePort = 8772
                    End If

                End If

			Case strSOLRITRARelayLocalMailServer
				strCallsign = objCurrentStation.strCallsign
				strRemoteHostName = objCurrentStation.strCallsign
				strRemoteHost = objCurrentStation.strIPaddress
				strIPaddress = objCurrentStation.strIPaddress
				' Convert.ToInt32 throws on a non-numeric port string, and the exception leaves
				' Connect uncaught; a Nothing port string becomes 0.
				intRemotePort = Convert.ToInt32(objCurrentStation.strPort)
				strRemoteHostCity = strCallsign & " at " & strIPaddress & " port " & intRemotePort.ToString
				objB2Protocol.SetCurrentDownloadServer("Telnet: SOLRITRA_Relay local database")

			Case strSOLRITRARelayROMailServer
				strCallsign = objCurrentStation.strCallsign
				strRemoteHostName = objCurrentStation.strCallsign
				strRemoteHost = objCurrentStation.strIPaddress
				strIPaddress = objCurrentStation.strIPaddress
				intRemotePort = Convert.ToInt32(objCurrentStation.strPort)
				strRemoteHostCity = strCallsign & " at " & strIPaddress & " port " & intRemotePort.ToString
				objB2Protocol.SetCurrentDownloadServer("Radio-only-Telnet: SOLRITRA_Relay")

			Case Else
                strCallsign = objCurrentStation.strCallsign
                strRemoteHostName = objCurrentStation.strCallsign
                strRemoteHost = objCurrentStation.strIPaddress
                strIPaddress = objCurrentStation.strIPaddress
                intRemotePort = Convert.ToInt32(objCurrentStation.strPort)
                strRemoteHostCity = strCallsign & " at " & strIPaddress & " port " & intRemotePort.ToString
                ' The download-server label records whether mail came from a peer or a post
                ' office; the CMS and relay branches set their own labels.
                If blnP2P Then
                    objB2Protocol.SetCurrentDownloadServer("Peer-to-peer:" & strCallsign)
                Else
                    objB2Protocol.SetCurrentDownloadServer("Post-office:" & strCallsign)
                End If


        End Select


        Select Case objCurrentStation.strCallsign
            Case strCMSMailServer
                Log("*** Connecting to CMS " & strRemoteHostCity & " at " & strIPaddress & " port " & intRemotePort.ToString, True)
			Case strSOLRITRARelayLocalMailServer
				Log("*** Connecting to SOLRITRA Relay local database at " & strIPaddress & " port " & intRemotePort.ToString, True)
				' Connection counts are recorded for relay and post-office connections only, not
				' for CMS or peer-to-peer sessions.
				objUsageStats.CountConnection()
				objUsageStats.CountConnectionMESH()
			Case strSOLRITRARelayROMailServer
				Log("*** Connecting to radio-only SOLRITRA Relay at " & strIPaddress & " port " & intRemotePort.ToString, True)
				objUsageStats.CountConnection()
				objUsageStats.CountConnectionMESH()
			Case Else
                If blnP2P Then
                    Log("*** Connecting to P2P Telnet station " & strCallsign & " at " & strIPaddress & " port " & intRemotePort.ToString, True)
                Else
                    Log("*** Connecting to network post office " & strCallsign & " at " & strIPaddress & " port " & intRemotePort.ToString, True)

                    objUsageStats.CountConnection()
                    objUsageStats.CountConnectionMESH()
                End If

                ' The base callsign is all we need to identify; chop any remark from the sysop name.
                Dim I As Integer = strRemoteHostName.IndexOf(" ")

                ' Example: "AB1CD remark" is cut at the space to "AB1CD". A name with no space but
                ' a dot, such as "ab1cd.xyz", becomes "AB1CD".
                If I < 0 Then I = strRemoteHostName.IndexOf(".") 'Cover for the (apparent) fact that web login seems to identify with "name.password".

                If I > 0 Then strRemoteHostName = strRemoteHostName.Substring(0, I).Trim.ToUpper

        End Select

        ' Lets pending Windows Forms messages run before the blocking TCP connect call.
        Application.DoEvents()

        ' Only non-CMS sessions reach this; the CMS branch above already holds its connection in
        ' objCMSconnection.
        If IsNothing(objCMSconnection) Then

            objTCPPort = New Ipport

            objTCPPort.Timeout = 30 'Wait at most 30 seconds for a given blocking TCPPort call to complete
            objTCPPort.Linger = True

            ' Binds the outgoing connection to a chosen local address unless the setting is
            ' "Default".
            If strLocalIPAddress <> "Default" Then objTCPPort.LocalHost = strLocalIPAddress

            ' These handlers feed the state machine: OnConnected moves to Callsign, OnDataIn
            ' queues bytes, and OnDisconnected and OnError run teardown.
            AddHandler objTCPPort.OnConnected, AddressOf Me.OnConnected
            AddHandler objTCPPort.OnDataIn, AddressOf Me.OnDataIn
            AddHandler objTCPPort.OnDisconnected, AddressOf Me.OnDisconnected
            AddHandler objTCPPort.OnError, AddressOf Me.OnError

            ' Connect to mail server

            enmState = ELinkStates.Connecting

            objTCPPort.Linger = True 'Enable graceful connection termination behavior

            dttStartTime = Now()
            intTimeout = 0

            Try
                ' Connect may report success through the OnConnected event rather than returning
                ' with the link up, which is why the wait loop below watches enmState.
                objTCPPort.Connect(strRemoteHost, intRemotePort)
            Catch
                ' Err.Description carries the exception text from the failed connect into both the
                ' log and the returned error.
                Log("*** " & Err.Description)
                enmState = ELinkStates.Undefined
                Return "Error connecting to " & objCurrentStation.strCallsign & ": " & Err.Description
            End Try

        End If 'CMS is not connected

        'Wait up to 30 seconds for the TCP connection to be established.
        intTimeout = 0

        ' Polls every 100 ms for up to 30 seconds from dttStartTime. The loop ends early once
        ' OnConnected, or the CMS branch, has moved the state out of Connecting.
        While Now().Subtract(dttStartTime).TotalSeconds < 30 And enmState = ELinkStates.Connecting
            Thread.Sleep(100)
            ' Pumps the IPWorks port's events on this thread so OnConnected can fire while the
            ' caller waits.
            If Not objTCPPort Is Nothing Then objTCPPort.DoEvents()
            Application.DoEvents()
        End While

        ' Any state past Connecting counts as connected, because login prompts may already have
        ' been answered by the poll timer before this check runs.
        If enmState = ELinkStates.Callsign Or enmState = ELinkStates.Password Or enmState = ELinkStates.Accepted Then
            Log("*** Connected to " & strRemoteHostCity & " at " & TimeStampText(True), True)
            intTimeout = 0
            Return ""
        Else
            If Not objTCPPort Is Nothing Then
                ' Turning Linger off before closing drops the half-open connection immediately
                ' instead of waiting for a graceful close.
                objTCPPort.Linger = False
                objTCPPort.Connected = False
            End If
            Log("*** No Connection to mail server " & objCurrentStation.strCallsign)
            ' Undefined stops the poll timer from counting a timeout against a connection that
            ' never came up.
            enmState = ELinkStates.Undefined 'Force reconnection

            Return "Unable to connect to post office server " & objCurrentStation.strCallsign
        End If
    End Function

	''' <summary>
	''' Ends the SSL reader thread by setting the stop flag and closing the connection. The flag
	''' alone is only checked between reads, so a read still in progress would not see it.
	''' </summary>
	Private Sub StopTcpClientRead()
		If Not thrReadTcpClient Is Nothing Then
			Dim thr = thrReadTcpClient
			If thr IsNot Nothing Then
				Interlocked.Exchange(_stopRead, 1)
				Try
					If Not objCMSconnection Is Nothing Then objCMSconnection.Close()
				Catch
				End Try
				' The reader thread calls Disconnect and ProcessDisconnected itself, and a thread
				' cannot join itself, so the join is skipped in that case.
				If Thread.CurrentThread IsNot thr Then
					Try
						' Waits at most 2 seconds. The field is cleared only if it still refers to
						' this same thread, because a new session may have started another.
						If thr.Join(2000) AndAlso ReferenceEquals(thrReadTcpClient, thr) Then
							thrReadTcpClient = Nothing
						End If
					Catch
					End Try
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Runs on its own thread for SSL CMS sessions. It copies each received chunk into queDataInput
	''' for the poll timer to process, and ends on stop, on remote close or on a read error.
	''' </summary>
	Private Sub TcpClientRead()
		' Each read takes at most 2048 bytes; larger server transmissions arrive as several queue
		' entries.
		Dim buffer(2047) As Byte
		' Rechecked on each pass, so closing or clearing the connection ends the loop after the
		' current read.
		While Interlocked.CompareExchange(_stopRead, 0, 0) = 0 AndAlso Not objCMSconnection Is Nothing AndAlso Not objCMSconnection.objTcpClient Is Nothing AndAlso Not objCMSconnection.objSSL Is Nothing
			Dim actualBytesRead As Integer
			Try
				' A disposed stream or an I/O error ends the loop quietly as a normal disconnect;
				' any other exception is also reported through Exceptions.
				actualBytesRead = objCMSconnection.objSSL.Read(buffer, 0, buffer.Length)
			Catch e As ObjectDisposedException
				' this happens when the socket is closed
				Exit While
			Catch f As IO.IOException
				'Some unrecoverable socket error. Idle out.
				Exit While
			Catch e As Exception
				Exceptions("TelnetMESHBackground.TcpClientRead exception: " & e.Message, True)
				Exit While
			End Try
			' A zero-byte read means the server closed the stream. A stop request that arrived
			' during the read ends the loop without queuing the data.
			If actualBytesRead = 0 OrElse _stopRead <> 0 Then Exit While
			' A fresh array of exactly the bytes read is queued because the 2048-byte buffer is
			' reused by the next read. Example: a 300-byte read queues a 300-element copy.
			Dim tempBuffer(actualBytesRead - 1) As Byte
			Array.Copy(buffer, tempBuffer, actualBytesRead)
			' If the queue refuses the chunk, the session is torn down rather than dropping data
			' silently.
			If Not TryEnqueueBoundedP2PInput(queDataInput, tempBuffer) Then
				EventsLog("*** Background Telnet input queue limit exceeded. Disconnecting.", True)
				Disconnect(5000)
				Exit While
			End If
			' Incoming data proves the link is alive, so the poll timer's timeout count restarts.
			Interlocked.Exchange(intTimeout, 0)
		End While
		' Clears the field only if it still refers to this thread, so a newer session's reader is
		' never lost.
		If ReferenceEquals(thrReadTcpClient, System.Threading.Thread.CurrentThread) Then
			thrReadTcpClient = Nothing
		End If
		' A read loop that ended without a stop request means the server or the network closed the
		' link, so normal disconnect processing runs.
		If _stopRead = 0 Then ProcessDisconnected()
	End Sub

    Private Sub DataToSend(bytOutput() As Byte, Optional blnRedactOutput As Boolean = False)
        ' Transfer data to the TCP port

        If Not IsNothing(objCMSconnection) AndAlso objCMSconnection.blnSSL = True Then
            ' SSL CMS sessions write through the SSL stream; all others go through the IPWorks
            ' port with the retry logic below.
            DataToSendSSL(bytOutput, blnRedactOutput)
        Else

            Dim intLastAttempt As Integer
            Dim intErrors As Integer

            ' The handler at L0 retries writes that fail because the socket send buffer is full.
            On Error GoTo L0

            'Track bytes transferred
            intMsgTransmitBytes += bytOutput.Length

            ' Assigning DataToSendB sends the bytes. On success the timeout count is reset and the
            ' method returns before reaching the handler.
            objTCPPort.DataToSendB = bytOutput
            Interlocked.Exchange(intTimeout, 0)
            Exit Sub

L0:

            ' Only "Operation would block" errors are retried, at most 20 times, about 20 seconds
            ' in all. Any other error, or a 21st blocking error, is logged and starts a disconnect
            ' without sending the rest.
            If intErrors < 20 And Err.Description.StartsWith("Operation would block") Then 'Socket buffer full
                intLastAttempt = objTCPPort.BytesSent
                ' BytesSent reports how much of the failed send went out, and only the rest is
                ' resent. Example: 100 bytes with 40 sent gives an array bound of 100 - 41 = 59,
                ' so 60 elements copied from index 40.
                If intLastAttempt > 0 Then
                    'Cut out the part that has already been transferred
                    Dim bytCut(bytOutput.Length - (intLastAttempt + 1)) As Byte
                    Array.Copy(bytOutput, intLastAttempt, bytCut, 0, bytCut.Length)
                    bytOutput = bytCut
                End If
                ' Waits one second so the socket buffer can drain before the retry.
                Thread.Sleep(1000)
                Application.DoEvents()
                intErrors += 1
                ' Resume re-runs the DataToSendB assignment that failed, now with the shortened
                ' array. The byte count added earlier is not added again.
                Resume 'Try again to send the message
            Else
                Log("*** " & Err.Description)
                Disconnect(5000)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes one chunk to the SSL CMS stream. The trace records a placeholder in place of redacted
    ''' data; only this path uses the redaction flag.
    ''' </summary>
    Private Sub DataToSendSSL(bytOutput() As Byte, blnRedactOutput As Boolean)
        If blnRedactOutput Then
            IoTrace("Out to CMS", "<password redacted>" & vbCr)
        Else
            IoTrace("Out to CMS", bytOutput)
        End If

        ' No writes are made once teardown or Close has begun, since the stream may already be
        ' closed.
        If _stopRead <> 0 OrElse blnFormClosing Then Exit Sub
        If Not objCMSconnection Is Nothing AndAlso Not objCMSconnection.objSSL Is Nothing Then
            Try
                objCMSconnection.objSSL.Write(bytOutput)
                Interlocked.Exchange(intTimeout, 0)
            Catch e As ObjectDisposedException
                ' A disposed stream during shutdown is expected and not reported. Other exception
                ' types are not caught here and pass to the caller.
                If _stopRead <> 0 OrElse blnFormClosing Then Exit Sub
                Exceptions("TelnetMESHBackground.DataToSendSSL ObjectDisposedException: " & e.Message, True)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Begins a delayed teardown. The Disconnecting state stops the poll timer counting a timeout,
    ''' and tmrDisconnect performs the actual close after intInterval milliseconds.
    ''' </summary>
    Private Sub Disconnect(Optional intInterval As Integer = 5000)
        enmState = ELinkStates.Disconnecting
        tmrDisconnect.Interval = intInterval
        tmrDisconnect.Start()
    End Sub

#End Region 'Common Variable Declarations

#Region "Processing"

    '+++ Handle Poll Timer ticks by checking connection and incoming data
    Private Sub tmrPoll_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrPoll.Elapsed
        ' Serialises ticks with Close through the shared lock, and drops any tick that fires after
        ' closing has begun.
        SyncLock objPollTimerLock
            If Interlocked.CompareExchange(intPollTimerClosing, 0, 0) <> 0 Then Exit Sub
            Try
                PollTimerTick()
            Finally
                If Interlocked.CompareExchange(intPollTimerClosing, 0, 0) = 0 AndAlso Not tmrPoll Is Nothing Then tmrPoll.Start()
            End Try
        End SyncLock
    End Sub

    Private Sub PollTimerTick()
        Static strIncoming As New System.Text.StringBuilder
        Dim bytInput() As Byte

        Try
            ' Stopping first keeps a slow tick from overlapping the next; the timer is restarted
            ' at the end of the tick.
            tmrPoll.Stop()
        Catch
        End Try

        ' Verify that the connection is still alive
        If Not objB2Protocol.EnableConnectionTimeout Then
            ' The timeout only counts while the protocol asks for it, so long message transfers do
            ' not trip it.
            intTimeout = 0 ' no timeout required during message send/receive (unless there is no internet connection active with server)
        End If

        ' Only states where the link is being set up or in use count toward the timeout.
        If enmState <> ELinkStates.Undefined And enmState <> ELinkStates.Commands And enmState <> ELinkStates.Disconnecting And enmState <> ELinkStates.Disconnected And enmState <> ELinkStates.Disconnecting Then
            intTimeout += 1
            ' Limits are in 100 ms ticks: 400 is about 40 seconds to get through login. 18000 is
            ' about 30 minutes once logged in, or 3000, about 5 minutes, for peer-to-peer.
            Dim intTimeoutLimit As Integer = 400
            If enmState = ELinkStates.Accepted Then
                intTimeoutLimit = 18000
                If objB2Protocol.B2PeerToPeer Then
                    intTimeoutLimit = 3000
                End If
            End If

            ' When the limit is exceeded, the TCP port is closed and dropped and normal disconnect
            ' processing runs. That in turn stops the SSL reader and closes a CMS connection.
            If intTimeout > intTimeoutLimit Then
                'Reset to disconnect
                intTimeout = 0
                Log("*** No connection to Post Office Server (" & strRemoteHost & " port " & intRemotePort.ToString & ") at " & Format(DateTime.UtcNow, "yyyy\/MM\/dd HH\:mm UTC"))
                If Not objTCPPort Is Nothing Then
                    objTCPPort.Connected = False
                    Try
                        RemoveHandler objTCPPort.OnConnected, AddressOf Me.OnConnected
                        RemoveHandler objTCPPort.OnDataIn, AddressOf Me.OnDataIn
                        RemoveHandler objTCPPort.OnDisconnected, AddressOf Me.OnDisconnected
                        RemoveHandler objTCPPort.OnError, AddressOf Me.OnError
                    Catch
                    End Try
                    Try
                        objTCPPort.Dispose()
                    Catch
                    End Try
                    objTCPPort = Nothing
                End If

                Call ProcessDisconnected()
            End If
        End If

        ' Drains every queued chunk in arrival order on this timer thread, so login replies and
        ' protocol data are handled on one thread.
        Do While queDataInput.Count > 0 'Process incoming data

            Try
                ' If Dequeue fails, processing stops for this tick; anything left waits for the
                ' next tick.
                bytInput = queDataInput.Dequeue
            Catch
                'Ignore the error. Just get out of the loop.
                Exit Do
            End Try

            Dim strInput As String = ByteArrayToString(bytInput)
            ' A server that rejects the password shows the callsign prompt again. Switching back
            ' to Callsign makes this same chunk resend the callsign and restart the login.
            If enmState = ELinkStates.Password AndAlso strInput.ToUpper.Contains("CALLSIGN :") Then enmState = ELinkStates.Callsign

            Select Case enmState
                Case ELinkStates.Callsign
                    ' Any received chunk containing a colon is treated as the prompt. The callsign
                    ' is sent once, followed by a carriage return.
                    If GetString(bytInput, 0, -1).IndexOf(":") > -1 Then
                        If blnRadioOnly Then
                            ' The suffix depends on the session: -T for radio-only relay sessions,
                            ' and -L for post-office sessions or MESH sessions when
                            ' blnNetPOonlyPOmessages is set. All others send the plain base
                            ' callsign.
                            DataToSend(GetBytes(GetBaseCallsign(strMyCallsign) & "-T" & vbCr))
                        ElseIf enmSessionType = B2Protocol.B2SessionType.PostOffice Or (enmSessionType = B2Protocol.B2SessionType.MESH And blnNetPOonlyPOmessages) Then
                            DataToSend(GetBytes(GetBaseCallsign(strMyCallsign) & "-L" & vbCr))
                        Else
                            DataToSend(GetBytes(GetBaseCallsign(strMyCallsign) & vbCr))
                        End If
                        enmState = ELinkStates.Password
                    End If

                Case ELinkStates.Password
                    If GetString(bytInput, 0, -1).IndexOf(":") > -1 Then
                        ' The station's own password is sent with the redaction flag so it is not
                        ' traced. Without one, a fixed default login string is sent instead.
                        If objCurrentStation.strPassword <> "" Then
                            DataToSend(GetBytes(objCurrentStation.strPassword & vbCr), True)
                        Else
                            DataToSend(GetBytes("CMSTelnet" & vbCr))
                        End If
                        ' After the password the link counts as logged in. Calling B2OnConnected
                        ' lets the protocol start the exchange, so later chunks go to the Case
                        ' Else branch.
                        enmState = ELinkStates.Accepted
                        ' if we have objects ready to send, start doing so...
                        objB2Protocol.B2OnConnected("SELSALOR", False)
                    End If

                Case ELinkStates.IncomingCallsign
                    Dim strCallsign = GetString(bytInput, 0, -1)
                    ' In this state the received bytes are taken as the remote station's callsign
                    ' and passed to the protocol as an incoming connection.
                    objB2Protocol.B2OnConnected(strCallsign, True)

                Case Else
                    'Track bytes transferred
                    intMsgReceiveBytes += bytInput.Length

                    ' After login, every chunk is counted and passed to the protocol unchanged.
                    objB2Protocol.B2DataReceived(bytInput)

            End Select
        Loop 'Incoming character queue

        ' The timer restarts only if Close has not begun and has not already detached it.
        If Interlocked.CompareExchange(intPollTimerClosing, 0, 0) = 0 AndAlso Not tmrPoll Is Nothing Then tmrPoll.Start()
    End Sub

    '+++ Disconnect from the Telnet mail server wait another 5 seconds, then disconnect from WRM
    Private Sub tmrDisconnect_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrDisconnect.Elapsed
        Try
            ' Stopped so the Elapsed event does not fire again before this teardown completes.
            tmrDisconnect.Stop()
        Catch
        End Try

        'Disconnect from the mail server
        enmState = ELinkStates.Disconnecting

        ' Drops the TCP link first, then stops the SSL reader before its CMS connection is closed
        ' and cleared.
        If Not objTCPPort Is Nothing Then
            objTCPPort.Connected = False
        End If

        StopTcpClientRead()

        If Not objCMSconnection Is Nothing Then
            objCMSconnection.Close()
            objCMSconnection = Nothing
        End If

    End Sub 'tmrDisconnect_Tick

    '+++ Handle B2F protocol callback signals

    '--- Tell the input data processing state machine to terminate the current data transfer
    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
        ' Closes the link and runs ProcessDisconnected; for TCP sessions the port's
        ' OnDisconnected event follows and is ignored by the _disconnectStarted guard.
        If Not objTCPPort Is Nothing Then objTCPPort.Disconnect()
		StopTcpClientRead()
		If Not objCMSconnection Is Nothing Then
			objCMSconnection.Close()
			objCMSconnection = Nothing
		End If
		ProcessDisconnected()
	End Sub 'OnB2Abort

    '--- Send data in response to an inquiry from the B2F protocol object
    Private Sub OnB2DataToSend(ByVal bytData() As Byte) Handles objB2Protocol.B2DataToSend
        ' All protocol output goes through DataToSend, which picks the SSL stream or the TCP port
        ' for the session.
        DataToSend(bytData)
        If Not blnSuppressEcho Then Log("   " & GetString(bytData, 0, -1))
    End Sub 'OnB2DataToSend

    '--- Disconnect from the mail server when so notified by the B2F protocol object
    Private Sub OnB2Disconnect() Handles objB2Protocol.B2Disconnect
        ' Close the Telnet connection to the CMS
        If Not objTCPPort Is Nothing Then objTCPPort.Disconnect()
		' The reader is stopped before the connection is closed, so a read that fails during the
		' close is taken as a requested stop rather than a remote disconnect.
		StopTcpClientRead()
		If Not objCMSconnection Is Nothing Then
			objCMSconnection.Close()
			objCMSconnection = Nothing
		End If

		' Called directly because an SSL CMS session raises no port event. The _disconnectStarted
		' guard stops a following OnDisconnected event from repeating the work.
		ProcessDisconnected()
    End Sub 'OnB2Disconnect

    '--- Allows the B2F protocol object to trigger menu activation in PeerToPeer
    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
        'Menu activation flow control; not applicable here
    End Sub 'OnB2FQ

    '--- Input text data to the B2F Protocol state machine
    Private Sub B2TextInput(strText As String) Handles objB2Protocol.B2TextInput
		' Feeds text from the protocol back into its own input path as bytes.
		objB2Protocol.B2DataReceived(GetBytes(strText))
	End Sub


    '--- Log text reported by the B2F protocol object
    Private Sub OnB2Log(strText As String) Handles objB2Protocol.B2Log
        Log(strText)
    End Sub 'OnB2Log 

    '--- Record the status of a binary data send process
    Private Sub OnB2SendingBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        ' The same B2TransferBinary event also sets blnBinaryTransfer through OnB2TransferBinary.
        blnSuppressEcho = blnValue
    End Sub 'OnB2SendingBinary

    '+++ Handle TCP port connection and disconnection events
	Private Sub OnConnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportConnectedEventArgs)
		' A status code of zero means the TCP connection succeeded. Moving to Callsign ends
		' Connect's wait loop and arms the login state machine for the first prompt.
		If e.StatusCode = 0 Then
			blnConnected = True
			enmState = ELinkStates.Callsign
		Else
			blnConnected = False
		End If
	End Sub 'OnConnect

	'--- Handle incoming data to the Telnet port
	Private Sub OnDataIn(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs)
		'Receive new bytes until the receive buffer for Telnet is empty
		If Not TryEnqueueBoundedP2PInput(queDataInput, e.TextB) Then
			' A chunk the queue refuses starts a delayed teardown; nothing from this event is
			' queued.
			EventsLog("*** Background Telnet input queue limit exceeded. Disconnecting.", True)
			Disconnect(5000)
			Return
		End If
		' Any incoming data restarts the poll timer's timeout count.
		Interlocked.Exchange(intTimeout, 0)
	End Sub

    Private Sub OnDisconnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDisconnectedEventArgs)
        ProcessDisconnected()
    End Sub

	Private Sub ProcessDisconnected()
		' Runs only for a session that was connected, and only once. Interlocked.Exchange returns
		' the previous value, so a second caller sees 1 and returns.
		If Not blnConnected OrElse Interlocked.Exchange(_disconnectStarted, 1) = 1 Then Return
		blnConnected = False
		enmState = ELinkStates.Disconnected
		Log("*** Disconnected at " & TimeStampText(True), True)

        ' The SSL reader is stopped before its connection is closed; when this runs on the reader
        ' thread itself, StopTcpClientRead skips the join.
        StopTcpClientRead()

        If Not objCMSconnection Is Nothing Then
            objCMSconnection.Close()
            objCMSconnection = Nothing
        End If


        If Not objB2Protocol Is Nothing Then
            ' The protocol is told first. The CMS check interval is then adjusted only when
            ' intTelnetBackgroundMonitorTime is -1: sessions with traffic shorten it and idle
            ' sessions lengthen it.
            objB2Protocol.B2OnDisconnected()
            ' Assuming we always try to send something when there's traffic from/to a tactical address, 
            ' The CMS telnet check period doesn't need to be AS frequent here, because in most cases, we are
            ' using the TAC relay to send messages to the rest of the system.
            If objCurrentStation.strCallsign = strCMSMailServer And intTelnetBackgroundMonitorTime = -1 Then
                ' note, even if we don't send/receive a message, this call is counted by CMS
                ' because mail access was successful.
                If objB2Protocol.TotalMessagesReceived > 0 Or objB2Protocol.TotalMessagesSent > 0 Then
                    ' halve the time
                    If blnUseSOLRITRARelay And blnTelnetRelayLocal Then
                        ' defaults to 2 hours for MSRelay connect - reduce this to a minimum of every hour
                        If intCurTelnetBackgroundTime > 60 Then intCurTelnetBackgroundTime = intCurTelnetBackgroundTime \ 2
                    Else
                        ' Example: 240 is halved to 120. 120 is not above the limit, so the
                        ' interval stays at 120 until an idle session raises it again.
                        If intCurTelnetBackgroundTime > 120 Then intCurTelnetBackgroundTime = intCurTelnetBackgroundTime \ 2
                    End If
                Else
                    'increase the time up to 4 hours (local) or 32 hours (CMS)
                    If blnUseSOLRITRARelay And blnTelnetRelayLocal Then
                        ' defaults to 2 hours for MSRelay connect - increase this to a maximum of every 4 hours if 
                        ' no traffic is being sent or received
                        If intCurTelnetBackgroundTime < 240 Then intCurTelnetBackgroundTime = intCurTelnetBackgroundTime * 2
                    Else
                        ' Each idle CMS session adds 60 percent, rounded by CInt, until the value
                        ' reaches 1920. Example: 120 becomes 192, then 192 + 115 = 307.
                        If intCurTelnetBackgroundTime < 1920 Then
                            Dim intMinInc As Integer = CInt(intCurTelnetBackgroundTime * 0.6)
                            ' Keeps the interval growing when a very small current value would
                            ' round the increment down to zero.
                            If intMinInc < 1 Then intMinInc = 1
                            intCurTelnetBackgroundTime += intMinInc
                        End If
                    End If

                End If
            End If

            ' Restores the auto-connect countdown to its start value after every completed
            ' session.
            intAutoConnectCount = intAutoConnectInitCount
        End If
    End Sub

    '--- Handle errors on the TCP port
	Private Sub OnError(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportErrorEventArgs)
        Try
            If Not objTCPPort Is Nothing Then
                ' Linger is turned off so the failing connection closes at once rather than
                ' waiting for a graceful shutdown.
                objTCPPort.Linger = False
                objTCPPort.Disconnect()
            End If
            ' The protocol is notified directly here, so blnConnected and the check-interval
            ' adjustment in ProcessDisconnected are left unchanged.
            If Not objB2Protocol Is Nothing Then objB2Protocol.B2OnDisconnected()
        Catch
        End Try
        ' Disconnected stops the poll timer from counting a timeout for this session.
        enmState = ELinkStates.Disconnected
    End Sub 'OnError

#End Region 'Processing
End Class

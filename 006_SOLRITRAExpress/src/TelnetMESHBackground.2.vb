' Runs an unattended Telnet session that delivers and collects messages with CMS, a SOLRITRA Relay
' (local-database or radio-only), a network post office or a P2P station, driving a B2Protocol
' instance over either an IPWorks Ipport socket or, for SSL CMS links, a reader thread on the CMS
' connection's SSL stream. SendMessageToPostOffice configures the protocol, calls Connect, and
' then blocks until the protocol reports the session closed. Bytes arriving on either transport
' are queued in queDataInput. tmrPoll fires every 100 ms on a pool thread, drains that queue,
' answers the callsign and password prompts and hands everything else to B2Protocol, whose events
' send data back through DataToSend. The disconnect paths meet in ProcessDisconnected, which
' cleans up once and retunes the CMS background monitor interval; Option Compare Text makes the
' string equality and Select Case callsign matches case-insensitive.
Option Compare Text

Imports System.Net.IPAddress
Imports System.Text

Imports nsoftware.IPWorks
Imports TortatraInterop.Enumerations

Public Class TelnetMESHBackground
    ''' <summary>
    ''' Link state drives both the login handshake in tmrPoll_Tick and the timeout rule; Connect
    ''' waits while it stays Connecting, and OnConnected, OnError or the CMS branch of Connect move
    ''' it on.
    ''' </summary>
    Private enmState As ELinkStates = ELinkStates.Undefined
    Private blnActive As Boolean
    Private blnFormClosing As Boolean = False
    Private blnConnected As Boolean
    Private blnSuppressEcho As Boolean
    Private blnRadioOnly As Boolean = False
    Private blnLocalDatabase As Boolean = False
    Private intCheckSum As Integer
    Private intInboundMessageCount As Integer
    Private intInboundProposalIndex As Integer
    Private intProposed As Integer
    ''' <summary>
    ''' ProcessDisconnected restores this from intAutoConnectInitCount after each handled
    ''' disconnect; both start at -1.
    ''' </summary>
    Private intAutoConnectCount As Integer = -1
    Private intAutoConnectInitCount As Integer = -1
    Private intConnectTries As Integer = 0
    ''' <summary>
    ''' Counts 100 ms poll ticks since Connect last zeroed it, but only while the link is in an
    ''' active state; tmrPoll_Tick forces a disconnect past 400 ticks, or past 18000 once Accepted.
    ''' </summary>
    Private intTimeout As Integer = 0
    ''' <summary>
    ''' Default only; Connect overwrites it for every station type, using 8773 for SSL CMS links.
    ''' </summary>
    Private intRemotePort As Integer = 8772
    Private intMsgTransmitBytesStart As Integer
    Private intMsgTransmitBytes As Integer
    Private intMsgReceiveBytesStart As Integer
    Private intMsgReceiveBytes As Integer
    Private enmMsgTransferState As Globals.MsgTransferState
    Private blnBinaryTransfer As Boolean
    Private strCallsign As String
    Private strRemoteHostCity As String
    Private strRemoteHost As String
    Private strRemoteHostName As String
    Private strIPaddress As String
    Private strAutoConnect As String = ""
    Private WithEvents objB2Protocol As B2Protocol
    ''' <summary>
    ''' Synchronized because OnDataIn and TcpClientRead enqueue from other threads while
    ''' tmrPoll_Tick dequeues on a pool thread; each item is one received chunk as a byte array
    ''' (initial capacity 32000, growth factor 2).
    ''' </summary>
    Private queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2))
    Private objCurrentStation As Globals.TelnetStationClass
    Private objTCPPort As Ipport
    Private WithEvents tmrPoll As Timers.Timer
    Private WithEvents tmrDisconnect As Timers.Timer
    Private objCMSconnection As CMSconnection = Nothing
    ''' <summary>
    ''' Set only for SSL CMS connections; cleared by the thread itself when its read loop ends, or
    ''' by StopTcpClientRead.
    ''' </summary>
    Public thrReadTcpClient As Threading.Thread = Nothing

    ''' <summary>
    ''' New instance of this class
    ''' </summary>
    ''' <param name="enmSessionType"></param>
    Public Sub New(enmSessionType As B2Protocol.B2SessionType)
        ' RadioOnly and P2P sessions make the protocol send-only, and other session types leave it
        ' bidirectional; the P2P flag starts false because SendMessageToPostOffice sets it on each
        ' call.
        Dim blnSendOnly As Boolean = (enmSessionType = B2Protocol.B2SessionType.RadioOnly) Or (enmSessionType = B2Protocol.B2SessionType.P2P)
        objB2Protocol = New B2Protocol(enmSessionType, blnSendOnly)
        objB2Protocol.B2PeerToPeer = False

        ' The poll timer starts at construction, so the input queue is serviced every 100 ms even
        ' before any connection exists.
        tmrPoll = New Timers.Timer
        tmrPoll.AutoReset = True
        tmrPoll.Interval = 100
        tmrPoll.Start()
    End Sub

    ''' <summary>
    ''' Send the specified message to the Post Office with specified callsign using Telnet
    ''' </summary>
    ''' <param name="strMessageId"></param>
    ''' <param name="objServer"></param>
    ''' <param name="blnP2P"></param>
    ''' <returns></returns>
    Public Function SendMessageToPostOffice(strMessageId As String, objServer As Globals.TelnetStationClass, blnP2P As Boolean) As String
        ' Connect and tmrPoll_Tick read the station's callsign, address, port and password from
        ' here, so it must be set before Connect runs.
        objCurrentStation = objServer

        Log("", True)

        ' Both login-suffix flags are cleared on every call so a previous relay run cannot carry
        ' over; the Select below sets at most one of them.
        blnRadioOnly = False
        blnLocalDatabase = False  'Allow connection to SOLRITRA Relay database

        Select Case objServer.strCallsign
            Case strCMSMailServer
                Log("*** Beginning background connection to CMS ***")
            Case strSOLRITRARelayLocalMailServer
                Log("*** Beginning background connection to SOLRITRA Relay local database ***")
                blnLocalDatabase = True
            Case strSOLRITRARelayROMailServer
                Log("*** Beginning background connection to radio-only SOLRITRA Relay ***")
                blnRadioOnly = True
            Case Else
                If blnP2P Then
                    Log("*** Beginning background connection to P2P Telnet server " & objServer.strCallsign & " at " & objServer.strIPaddress & " ***")
                Else
                    Log("*** Beginning background connection to network post office " & objServer.strCallsign & " at " & objServer.strIPaddress & " ***")
                End If
        End Select

        If strMessageId <> "" Then
            Log("*** Sending message: " & strMessageId & " ***")
        ElseIf objServer.blnAutoSendMessages Then
            Log("*** Send messages in the Outbox ***")
        End If

        ' If we are sending to CMS over Telnet, an Internet connection must be available
        If (objServer.strCallsign = strCMSMailServer) AndAlso Not objSELSALORInterop.HaveInternetConnection("Telnet background MESH", False) Then
            Log("*** Background server is unable to send to CMS, because an Internet connection is not available")
            Return "*** Background server is unable to send to CMS, because an Internet connection is not available"
        End If

        objB2Protocol.ResetSession()
        objB2Protocol.SetCurrentMessageServer(objServer.strCallsign)
        objB2Protocol.SetSendAllMessages(objCurrentStation.blnAutoSendMessages)
        objB2Protocol.B2PeerToPeer = blnP2P
        ' P2P sessions select no specific message; otherwise strMessageId (possibly empty) picks
        ' the message, and blnAutoSendMessages decides whether the rest of the Outbox goes too.
        If blnP2P = False Then
            objB2Protocol.SendSpecificMessage(strMessageId)
        End If

        Dim strErr = Connect(blnP2P)
        If strErr = "" Then
            ' No timeout here: the call returns only after B2Protocol stops reporting a
            ' connection, while tmrPoll_Tick and the protocol event handlers carry all traffic in
            ' the meantime.
            While objB2Protocol.IsConnected()
                Threading.Thread.Sleep(100)
            End While

            Select Case objServer.strCallsign
                Case strCMSMailServer
                    Log("*** Successfully finished background connection to CMS ***")
                Case strSOLRITRARelayROMailServer, strSOLRITRARelayLocalMailServer
                    Log("*** Successfully finished background connection to SOLRITRA Relay ***")
                Case Else
                    If blnP2P Then
                        Log("*** Successfully finished background connection to P2P Telnet station " & objServer.strCallsign & " at " & objServer.strIPaddress & " ***")
                    Else
                        Log("*** Successfully finished background connection to network post office " & objServer.strCallsign & " at " & objServer.strIPaddress & " ***")
                    End If
            End Select
        Else
            Select Case objServer.strCallsign
                Case strCMSMailServer
                    Log("*** Error during background connection to CMS: " & strErr)
                Case strSOLRITRARelayROMailServer, strSOLRITRARelayLocalMailServer
                    Log("*** Error during background connection to SOLRITRA Relay: " & strErr)
                Case Else
                    Log("*** Error during background connection to network post office " & objServer.strCallsign & " : " & strErr)
            End Select
        End If

        ' An empty string means the session connected and ran to completion; anything else is the
        ' error text from Connect.
        Return strErr
    End Function
    ''' <summary>
    ''' Shares the B2TransferBinary event with OnB2SendingBinary, so both flags always hold the same
    ''' value.
    ''' </summary>
    Private Sub OnB2TransferBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnBinaryTransfer = blnValue
    End Sub
    ''' <summary>
    ''' Tears down any previous transport, opens the new one and waits up to 30 seconds for the
    ''' state to leave Connecting; it returns "" once a login state is reached, otherwise an error
    ''' message.
    ''' </summary>
    Private Function Connect(blnP2P As Boolean) As String
        Dim dtmAttemptConnection As Date

        intTimeout = 0
        ' Handlers are removed before disposal so events from the old socket no longer reach this
        ' object while the new attempt runs.
        If objTCPPort IsNot Nothing Then
            If objTCPPort IsNot Nothing Then objTCPPort.Connected = False
            RemoveHandler objTCPPort.OnConnected, AddressOf OnConnected
            RemoveHandler objTCPPort.OnDataIn, AddressOf OnDataIn
            RemoveHandler objTCPPort.OnDisconnected, AddressOf OnDisconnected
            RemoveHandler objTCPPort.OnError, AddressOf OnError
            objTCPPort.Dispose()
            objTCPPort = Nothing
        End If
        If objCMSconnection IsNot Nothing Then
            objCMSconnection.Close()
            objCMSconnection = Nothing
        End If

        enmState = ELinkStates.Connecting
        dtmAttemptConnection = Now
        intTimeout = 0
        objB2Protocol.ResetSession()

        Select Case objCurrentStation.strCallsign
            Case strCMSMailServer
                ' For CMS the interop layer opens the link itself; a null result returns an error
                ' before any Ipport is created.
                objCMSconnection = objSELSALORInterop.ConnectToServer("", 8773, True, 20)
                If objCMSconnection Is Nothing Then
                    Log("*** Background send: No CMS server is available")
                    Return "*** Background send: No CMS server is available"
                End If
                ' No OnConnected event fires on this path, so the state jumps straight to
                ' Callsign, which also makes the wait loop below exit at once.
                blnConnected = True
                enmState = ELinkStates.Callsign
                strCallsign = strCMSMailServer
                strRemoteHostName = strCMSMailServer
                strIPaddress = objCMSconnection.strCMSIP
                strRemoteHost = objCMSconnection.strCMSIP
                strRemoteHostCity = objCMSconnection.strCMSCity
                objB2Protocol.SetCurrentDownloadServer("Telnet:" & strRemoteHostCity)
                ' With SSL there is no Ipport to raise OnDataIn, so received bytes reach
                ' queDataInput only through the TcpClientRead thread.
                If objCMSconnection.blnSSL Then
                    intRemotePort = 8773
                    thrReadTcpClient = New Threading.Thread(AddressOf TcpClientRead)
                    thrReadTcpClient.Priority = Threading.ThreadPriority.Normal
                    thrReadTcpClient.Start()
                Else
                    intRemotePort = 8772
                End If

            Case strSOLRITRARelayLocalMailServer
                strCallsign = objCurrentStation.strCallsign
                strRemoteHostName = objCurrentStation.strCallsign
                strRemoteHost = objCurrentStation.strIPaddress
                strIPaddress = objCurrentStation.strIPaddress
                ' Convert.ToInt32 throws on a non-numeric port string, and nothing in Connect or
                ' SendMessageToPostOffice catches it, so the exception leaves both.
                intRemotePort = Convert.ToInt32(objCurrentStation.strPort)
                strRemoteHostCity = strCallsign & " at " & strIPaddress & " port " & intRemotePort.ToString()
                objB2Protocol.SetCurrentDownloadServer("Telnet: SOLRITRA_Relay local database")

            Case strSOLRITRARelayROMailServer
                strCallsign = objCurrentStation.strCallsign
                strRemoteHostName = objCurrentStation.strCallsign
                strRemoteHost = objCurrentStation.strIPaddress
                strIPaddress = objCurrentStation.strIPaddress
                intRemotePort = Convert.ToInt32(objCurrentStation.strPort)
                strRemoteHostCity = strCallsign & " at " & strIPaddress & " port " & intRemotePort.ToString()
                objB2Protocol.SetCurrentDownloadServer("Radio-only-Telnet: SOLRITRA_Relay")

            Case Else
                strCallsign = objCurrentStation.strCallsign
                strRemoteHostName = objCurrentStation.strCallsign
                strRemoteHost = objCurrentStation.strIPaddress
                strIPaddress = objCurrentStation.strIPaddress
                intRemotePort = Convert.ToInt32(objCurrentStation.strPort)
                strRemoteHostCity = strCallsign & " at " & strIPaddress & " port " & intRemotePort.ToString()
                If blnP2P Then
                    objB2Protocol.SetCurrentDownloadServer("Peer-to-peer:" & strCallsign)
                Else
                    objB2Protocol.SetCurrentDownloadServer("Post-office:" & strCallsign)
                End If
        End Select

        Select Case objCurrentStation.strCallsign
            Case strCMSMailServer
                Log("*** Connecting to CMS " & strRemoteHostCity & " at " & strIPaddress & " port " & intRemotePort.ToString())
            Case strSOLRITRARelayLocalMailServer
                Log("*** Connecting to SOLRITRA Relay local database at " & strIPaddress & " port " & intRemotePort.ToString())
                ' Usage counters are bumped for relay and non-P2P post office connections only;
                ' CMS and P2P connections are not counted.
                objUsageStats.CountConnection()
                objUsageStats.CountConnectionMESH()
            Case strSOLRITRARelayROMailServer
                Log("*** Connecting to radio-only SOLRITRA Relay at " & strIPaddress & " port " & intRemotePort.ToString())
                objUsageStats.CountConnection()
                objUsageStats.CountConnectionMESH()
            Case Else
                If blnP2P Then
                    Log("*** Connecting to P2P Telnet station " & strCallsign & " at " & strIPaddress & " port " & intRemotePort.ToString())
                Else
                    Log("*** Connecting to network post office " & strCallsign & " at " & strIPaddress & " port " & intRemotePort.ToString())
                    objUsageStats.CountConnection()
                    objUsageStats.CountConnectionMESH()
                End If
                ' Shortens the host name to its first word by cutting at the first space, or else
                ' at the first dot, and only when that cut is past position 0; for example, "ABC1
                ' Relay" becomes "ABC1", while a name with neither character stays whole.
                Dim intIndex As Integer = strRemoteHostName.IndexOf(" ")
                If intIndex < 0 Then intIndex = strRemoteHostName.IndexOf(".")
                If intIndex > 0 Then strRemoteHostName = strRemoteHostName.Substring(0, intIndex).Trim.ToUpper
        End Select

        Application.DoEvents()

        'Create a new instance of the socket
        If IsNothing(objCMSconnection) Then
            objTCPPort = New Ipport()

            'Specify the number of seconds that the component will wait for a message to be sent or received
            'The default value is 60 seconds
            objTCPPort.Timeout = 30

            'Specify the linger setting to avoid the "address already in use" error
            objTCPPort.Linger = True

            'Specify a particular computer name or dotted IP Address of your computer 
            'for a computer with multiple IP addresses or network cards.
            If strLocalIPAddress <> "Default" Then
                objTCPPort.LocalHost = strLocalIPAddress
            End If

            'Add any event procedure handler
            AddHandler objTCPPort.OnConnected, AddressOf OnConnected
            AddHandler objTCPPort.OnDataIn, AddressOf OnDataIn
            AddHandler objTCPPort.OnDisconnected, AddressOf OnDisconnected
            AddHandler objTCPPort.OnError, AddressOf OnError

            'Specify the connection parameters
            enmState = ELinkStates.Connecting
            objTCPPort.Linger = True
            dtmAttemptConnection = Now
            intTimeout = 0
            Try
                ' On a failed Connect call, the error text is returned at once and the handlers
                ' stay attached; the next Connect removes them along with the port.
                objTCPPort.Connect(strRemoteHost, intRemotePort)
            Catch
                Log("*** " & Err.Description)
                Return "Error connecting to " & objCurrentStation.strCallsign & ": " & Err.Description
            End Try
        End If

        intTimeout = 0
        ' The timer restarts here (dtmAttemptConnection was just reset), and the loop polls every
        ' 100 ms; Ipport.DoEvents lets the component raise OnConnected or OnError so the state can
        ' leave Connecting.
        While (Now.Subtract(dtmAttemptConnection).TotalSeconds < 30 And enmState = ELinkStates.Connecting)
            Threading.Thread.Sleep(100)
            If objTCPPort IsNot Nothing Then objTCPPort.DoEvents()
            Application.DoEvents()
        End While

        ' Password or Accepted can already be reached, because tmrPoll_Tick answers prompts on its
        ' own thread while this loop waits.
        If (enmState = ELinkStates.Callsign) Or (enmState = ELinkStates.Password) Or (enmState = ELinkStates.Accepted) Then
            Log("*** Connected to " & strRemoteHostCity & " at " & Globals.TimeStampText(True))
            intTimeout = 0
            Return ""
        Else
            ' On failure the socket closes without lingering, and setting Undefined also stops
            ' tmrPoll_Tick from counting timeout ticks.
            If objTCPPort IsNot Nothing Then
                objTCPPort.Linger = False
                objTCPPort.Connected = False
            End If
            Log("*** No Connection to mail server " & objCurrentStation.strCallsign)
            enmState = ELinkStates.Undefined
            Return "Unable to connect to post office server " & objCurrentStation.strCallsign
        End If
    End Function
    ''' <summary>
    ''' Aborts a reader that may be blocked in a read; clearing the reference makes later calls
    ''' no-ops.
    ''' </summary>
    Private Sub StopTcpClientRead()
        If thrReadTcpClient IsNot Nothing Then
            thrReadTcpClient.Abort()
            thrReadTcpClient = Nothing
        End If
    End Sub

    ' Monitor For TCP data from the HTTPs server when using SSL authentication to add data to the receive queue
    Private Sub TcpClientRead()
        ' The 2048-byte buffer is reused for every read, so each read is copied into a new array
        ' of exactly intCnt bytes (a 300-byte read gives bytData(299)) before queuing; otherwise
        ' the next read would overwrite queued data.
        Dim bytReads(2047) As Byte
        While objCMSconnection IsNot Nothing AndAlso objCMSconnection.objTcpClient IsNot Nothing
            Dim bytData As Byte()
            Dim intCnt As Integer
            ' Get Input from the Server
            Try
                ' A read exception and a zero-byte read (stream closed) both end the loop and fall
                ' through to ProcessDisconnected.
                intCnt = objCMSconnection.objSSL.Read(bytReads, 0, bytReads.Length)
            Catch
                Exit While
            End Try

            If intCnt = 0 Then
                Exit While
            End If
            ReDim bytData(intCnt - 1)
            Array.Copy(bytReads, bytData, intCnt)
            queDataInput.Enqueue(bytData)
        End While
        ' The thread clears its own reference first so that StopTcpClientRead, called from
        ' ProcessDisconnected, does not abort the thread running it.
        thrReadTcpClient = Nothing
        ProcessDisconnected()
    End Sub
    Private Sub DataToSend(bytOutput As Byte())
        ' SSL CMS links write to the SSL stream; every other link goes through the Ipport.
        If objCMSconnection IsNot Nothing AndAlso objCMSconnection.blnSSL Then
            DataToSendSSL(bytOutput)
        Else
            On Error GoTo ErrorHandler
            Dim intCnt As Integer
            Dim intSent As Integer

            ' Only the Ipport path adds to the transmit byte count.
            intMsgTransmitBytes += bytOutput.Length
            objTCPPort.DataToSendB = bytOutput
            Exit Sub

' For "Operation would block" errors, this handler retries up to 20 times, one second apart;
' Resume re-runs the failing DataToSendB assignment, not the count increment above it.
ErrorHandler:
            If intCnt < 20 And (Err.Description.StartsWith("Operation would block")) Then
                intSent = objTCPPort.BytesSent
                If intSent > 0 Then
                    ' Drops the bytes Ipport already sent: the upper bound Length-(intSent+1)
                    ' gives Length-intSent elements, so 100 bytes with 40 sent leaves a 60-byte
                    ' array copied from index 40.
                    Dim bytNew(bytOutput.Length - (intSent + 1)) As Byte
                    Array.Copy(bytOutput, intSent, bytNew, 0, bytNew.Length)
                    bytOutput = bytNew
                End If

                Threading.Thread.Sleep(1000)
                Application.DoEvents()
                intCnt += 1
                Resume
            End If
            ' After 20 would-block retries, or on any other error, the data is dropped and only
            ' logged.
            Log("*** Send failed: " & Err.Description)
        End If
    End Sub
    ''' <summary>
    ''' Traces the outgoing bytes, then writes them to the SSL stream with no retry; a Write
    ''' exception goes back to the caller.
    ''' </summary>
    Private Sub DataToSendSSL(bytOutput As Byte())
        IoTrace("Out to CMS", bytOutput)
        objCMSconnection.objSSL.Write(bytOutput)
    End Sub
    ''' <summary>
    ''' Closes nothing itself: Disconnecting suspends tmrPoll_Tick's timeout counting, and
    ''' tmrDisconnect fires after intInterval milliseconds (default 5000).
    ''' </summary>
    Private Sub Disconnect(Optional intInterval As Integer = 5000)
        enmState = ELinkStates.Disconnecting
        tmrDisconnect.Interval = intInterval
        tmrDisconnect.Start()
    End Sub
    ''' <summary>
    ''' Logging stops once blnFormClosing is set, and EventsLog exceptions are swallowed so logging
    ''' never interrupts the session threads.
    ''' </summary>
    Private Sub Log(strEntry As String, Optional blnAddCrLf As Boolean = True)
        ' Display and log Outbox session output
        If strEntry Is Nothing Then Exit Sub
        If blnFormClosing Then Exit Sub

        Try
            EventsLog("Background " & strEntry, blnAddCrLf)
        Catch
        End Try
    End Sub
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Elapsed
        Dim bytData As Byte()
        Static strMessage As New StringBuilder

        Try
            ' The timer is stopped while the queue drains, so Elapsed events do not overlap on
            ' pool threads. It is restarted at ExitSub, or after an exception.
            tmrPoll.Stop()

            ' When the protocol disables the connection timeout, the counter is pinned at zero
            ' each tick, so the limit below never trips.
            If Not objB2Protocol.EnableConnectionTimeout Then intTimeout = 0       'For VHF connections

            ' Timeout ticks accumulate in Initialized, Connecting, Callsign, Password, Accepted
            ' and IncomingCallsign, but not in Undefined, Commands, Disconnecting or Disconnected.
            If enmState <> ELinkStates.Undefined And enmState <> ELinkStates.Commands And enmState <> ELinkStates.Disconnecting And
                    enmState <> ELinkStates.Disconnected And enmState <> ELinkStates.Disconnecting Then

                intTimeout += 1
                ' At 100 ms per tick, 400 ticks allows 40 seconds before login completes, and
                ' 18000 ticks allows 30 minutes once Accepted.
                Dim intMaxTimeout As Integer = 400
                If enmState = ELinkStates.Accepted Then
                    intMaxTimeout = 18000
                End If

                If intTimeout > intMaxTimeout Then
                    intTimeout = 0
                    Log("*** No connection to Post Office Server (" & strRemoteHost & " port " & intRemotePort.ToString & ") at " & Format(Date.UtcNow, "yyyy\/MM\/dd HH\:mm UTC"))
                    ' Only the Ipport is closed here; ProcessDisconnected handles the SSL reader
                    ' and CMS connection, and only if blnConnected is still set.
                    If objTCPPort IsNot Nothing Then
                        objTCPPort.Connected = False
                        objTCPPort.Dispose()
                        objTCPPort = Nothing
                    End If
                    ProcessDisconnected()
                    GoTo ExitSub
                End If
            End If

            While queDataInput.Count > 0
                Try
                    ' A failed Dequeue ends the drain for this tick; any remaining chunks wait for
                    ' the next one.
                    bytData = queDataInput.Dequeue()
                Catch
                    Exit While
                End Try
                Dim strTest As String = ByteArrayToString(bytData)
                ' ToUpper is needed because Option Compare Text does not affect String.Contains; a
                ' fresh callsign prompt that arrives while awaiting the password prompt moves the
                ' handshake back one step.
                If enmState = ELinkStates.Password AndAlso strTest.ToUpper.Contains("CALLSIGN :") Then
                    ' Handle second callsign exchange
                    enmState = ELinkStates.Callsign
                End If
                Select Case enmState
                    Case ELinkStates.Callsign
                        ' Any chunk containing a colon counts as the prompt, and chunks without
                        ' one are discarded in this state; radio-only relays get the base callsign
                        ' plus "-T", the local database gets the full callsign plus "-L", and
                        ' others get the plain callsign.
                        If GetString(bytData, 0, -1).IndexOf(":") <> -1 Then
                            If blnRadioOnly Then
                                DataToSend(GetBytes(GetBaseCallsign(strMyCallsign) & "-T" & vbCr))
                            ElseIf blnLocalDatabase Then
                                DataToSend(GetBytes(strMyCallsign & "-L" & vbCr))
                            Else
                                DataToSend(GetBytes(strMyCallsign & vbCr))
                            End If
                            enmState = ELinkStates.Password
                        End If
                    Case ELinkStates.Password
                        If GetString(bytData, 0, -1).IndexOf(":") <> -1 Then
                            ' Without a stored station password, the fixed string "CMSTelnet" is
                            ' sent instead.
                            If objCurrentStation.strPassword <> "" Then
                                DataToSend(GetBytes(objCurrentStation.strPassword & vbCr))
                            Else
                                DataToSend(GetBytes("CMSTelnet" & vbCr))
                            End If
                            ' Once the password is sent, B2Protocol owns the session, and every
                            ' later chunk reaches it through the Case Else branch.
                            enmState = ELinkStates.Accepted
                            objB2Protocol.B2OnConnected("SELSALOR", False)
                        End If

                    ' Each chunk in this state is passed to B2Protocol as the remote callsign of
                    ' an incoming connection.
                    Case ELinkStates.IncomingCallsign
                        Dim strCallsign As String = GetString(bytData, 0, -1)
                        objB2Protocol.B2OnConnected(strCallsign, True)

                    Case Else
                        ' Case Else covers Accepted and every other remaining state, so any chunk
                        ' received outside the login prompts goes to the protocol, and only these
                        ' chunks add to the receive byte count.
                        intMsgReceiveBytes += bytData.Length
                        objB2Protocol.B2DataReceived(bytData)

                End Select
            End While

' Both the timeout branch and normal fall-through arrive here, and the Catch also restarts the
' timer, so polling resumes after every tick.
ExitSub:
            tmrPoll.Start()
        Catch ex As Exception
            Log("*** " & ex.Message)
            tmrPoll.Start()
        End Try
    End Sub

    Private Sub tmrDisconnect_Tick(sender As Object, e As EventArgs) Handles tmrDisconnect.Elapsed
        ' Closes every transport this object may hold: the Ipport, the SSL reader thread and the
        ' CMS connection.
        tmrDisconnect.Stop()

        Disconnect()
        If objTCPPort IsNot Nothing Then objTCPPort.Connected = False
        StopTcpClientRead()
        If objCMSconnection IsNot Nothing Then
            objCMSconnection.Close()
            objCMSconnection = Nothing
        End If

    End Sub
    ''' <summary>
    ''' A protocol abort closes the transports like B2Disconnect does, but it does not call
    ''' ProcessDisconnected itself.
    ''' </summary>
    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
        If objTCPPort IsNot Nothing Then
            objTCPPort.Disconnect()
        End If
        StopTcpClientRead()
        If objCMSconnection IsNot Nothing Then
            objCMSconnection.Close()
            objCMSconnection = Nothing
        End If
    End Sub

    Private Sub OnB2DataToSend(bytData As Byte()) Handles objB2Protocol.B2DataToSend
        DataToSend(bytData)
        ' Every outgoing chunk is echoed to the log as text, except while a binary transfer has
        ' set blnSuppressEcho.
        If blnSuppressEcho = False Then Log("   " & GetString(bytData, 0, -1), True)
    End Sub
    Private Sub OnB2Disconnect() Handles objB2Protocol.B2Disconnect
        If objTCPPort IsNot Nothing Then
            objTCPPort.Disconnect()
        End If
        StopTcpClientRead()
        If objCMSconnection IsNot Nothing Then
            objCMSconnection.Close()
            objCMSconnection = Nothing
        End If
        ProcessDisconnected()
    End Sub

    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
    End Sub
    ''' <summary>
    ''' Text raised by the protocol is fed straight back into it as bytes.
    ''' </summary>
    Private Sub B2TextInput(strText As String) Handles objB2Protocol.B2TextInput
        'Send text to the Binary message receiver
        objB2Protocol.B2DataReceived(GetBytes(strText))
    End Sub
    Private Sub OnB2Log(strText As String) Handles objB2Protocol.B2Log
        Log(strText)
    End Sub
    ''' <summary>
    ''' Handles the same event as OnB2TransferBinary; here the flag turns off the echo in
    ''' OnB2DataToSend during binary transfers.
    ''' </summary>
    Private Sub OnB2SendingBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnSuppressEcho = blnValue
    End Sub
    Private Sub OnConnected(s As Object, e As IpportConnectedEventArgs)
        ' A nonzero status leaves the state at Connecting, so Connect's wait runs its full 30
        ' seconds and reports failure.
        If e.StatusCode = 0 Then
            blnConnected = True
            enmState = ELinkStates.Callsign
        Else
            blnConnected = False
        End If
    End Sub

    Private Sub OnDataIn(s As Object, e As IpportDataInEventArgs)
        ' Only queues the chunk; all processing happens in tmrPoll_Tick.
        queDataInput.Enqueue(e.TextB)
    End Sub

    Private Sub OnDisconnected(s As Object, e As IpportDisconnectedEventArgs)
        ProcessDisconnected()
    End Sub
    ''' <summary>
    ''' Perform neccessary shutdown cleanup
    ''' </summary>
    Private Sub ProcessDisconnected()
        ' The blnConnected guard means the first caller does the cleanup, and later calls from the
        ' other disconnect paths do nothing; only a successful OnConnected or the CMS branch of
        ' Connect sets the flag.
        Dim intMultiple As Integer
        If blnConnected Then
            blnConnected = False
            enmState = ELinkStates.Disconnected
            Log("*** Disconnected at " & Globals.TimeStampText(True))
            StopTcpClientRead()
            If objCMSconnection IsNot Nothing Then
                objCMSconnection.Close()
                objCMSconnection = Nothing
            End If
            If objB2Protocol IsNot Nothing Then
                objB2Protocol.B2OnDisconnected()

                ' Update background monitor timer and adjust if appropriate
                If (objCurrentStation.strCallsign = strCMSMailServer) And (intTelnetBackgroundMonitorTime = -1) Then
                    If objB2Protocol.TotalMessagesReceived > 0 Or objB2Protocol.TotalMessagesSent > 0 Then
                        If blnUseSOLRITRARelay And blnTelnetRelayLocal Then
                            If intCurTelnetBackgroundTime > 60 Then
                                intCurTelnetBackgroundTime = intCurTelnetBackgroundTime \ 2
                            End If
                        Else
                            If intCurTelnetBackgroundTime > 120 Then
                                intCurTelnetBackgroundTime = intCurTelnetBackgroundTime \ 2
                            End If
                        End If
                    Else
                        ' Without traffic, a local relay doubles the interval while it is below
                        ' 240, which can overshoot: 150 becomes 300.
                        If blnUseSOLRITRARelay And blnTelnetRelayLocal Then
                            If intCurTelnetBackgroundTime < 240 Then  ' Four minutes maximum monitor time
                                intCurTelnetBackgroundTime *= 2
                            End If
                        Else
                            ' Increment the monitor time (minimum of 1 minute) up to 32 minutes
                            If intCurTelnetBackgroundTime < 1920 Then
                                ' Otherwise the interval grows by 60% while below 1920, with a
                                ' minimum step of 1: 100 becomes 160, then 256, and 1500 jumps
                                ' once to 2400; CInt rounds, so 1 becomes 2.
                                intMultiple = CInt(intCurTelnetBackgroundTime * 0.6)
                                If intMultiple < 1 Then intMultiple = 1
                                intCurTelnetBackgroundTime += intMultiple
                            End If
                        End If
                    End If
                End If
                ' The auto-connect count resets after every handled disconnect, whether or not the
                ' interval changed.
                intAutoConnectCount = intAutoConnectInitCount
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes the socket without linger and notifies the protocol, ignoring any exceptions;
    ''' Disconnected then ends Connect's wait loop with a failure result.
    ''' </summary>
    Private Sub OnError(s As Object, e As IpportErrorEventArgs)
        Try
            If objTCPPort IsNot Nothing Then
                objTCPPort.Linger = False
                objTCPPort.Disconnect()
            End If
            If objB2Protocol IsNot Nothing Then objB2Protocol.B2OnDisconnected()
        Catch
        End Try
        enmState = ELinkStates.Disconnected
    End Sub
    ''' <summary>
    ''' A normal outgoing session moves from Connecting through Callsign and Password to Accepted,
    ''' and ends in Disconnected.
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
End Class

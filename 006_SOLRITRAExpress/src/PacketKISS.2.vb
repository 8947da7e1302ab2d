' Drives a KISS packet TNC, reached over a serial port or TCP, through the TNCKissInterface
' library and exposes it as an IPacketTNC. Open builds the layers in order: an optional raw serial
' port, the escape characters for the TNC type, then the COMPort, KISS channel, data link provider
' and a single Connection set up from Globals. The library's connection events are queued by
' ConnectionEventHandler and drained by OnPoll, which runs on a one-shot 100 ms timer. OnPoll
' reports state changes to Globals.queTNCEvents, moves received bytes into queReceivedData for
' DataReceived, and raises the byte-count events. Connect, Disconnect and DataToSend act on that
' one connection and do nothing until Open has created it. Close stops polling under the lock that
' OnPoll holds, then tears the layers down from the connection to the port.
Option Compare Text
Option Strict On
Imports System.IO
Imports TNCKissInterface

Public Class PacketKISS
    Implements IPacketTNC 'Implements the IPacketTNC interface

    'This driver interfaces with either a hardware TNC that implements KISS or with a
    '  TNC emulator such as Win-KAM.

#Region " Declarations "

    Private intInactivityTimeout As Integer = 5 * 60 * 1000 'disconnect after this much time not connected (5 minutes)
    ''' <summary>
    ''' Connect sets this and intBytesReceived to -1. That cannot equal a count of zero or more, so
    ''' the first connected poll always raises BytesSent and posts a status line.
    ''' </summary>
    Private intBytesSent As Integer 'Bytes sent to remote station in current session
    Private intBytesReceived As Integer 'Bytes received from remote station in current session
    Private blnLogEvents As Boolean = True 'Send events to connection logger.
    Private blnConnected As Boolean 'True if a connect has completed but not disconnected
    Private blnCalling As Boolean 'True if a connect has been issued but not yet completed
    ''' <summary>
    ''' Set only after every step of Open has succeeded. While it is True, Open skips all setup and
    ''' just returns True.
    ''' </summary>
    Private blnInitialized As Boolean

    'Exit command to return to NON-KISS mode for our supported TNCs
    Private ReadOnly bytExitKiss As Byte() = {&HC0, &HFF, &HC0}
    Private ReadOnly bytKantronicsExitHost As Byte() = {&HC0, &H71, &HC0}
    Private ReadOnly bytPTCExitHost As Byte() = {&HAA, &HAA, &H1F, &HC1, &H5, &H4A, &H48, &H4F, &H53, &H54, &H30, &H54, &HFA}
    Private ReadOnly bytKenwoodExitConv As Byte() = {3, 3, 3}
    Private ReadOnly bytTimewaveExitHost As Byte() = {&H1, &H4F, &H48, &H4F, &H4E, &H17} 'Packet HOST, CTL-O/Return, CTL-W 

    'KISS Interface
    Private objComPort As TNCKissInterface.COMPort
    ''' <summary>
    ''' Declared WithEvents so that SerialPortRead is wired through its Handles clause. Assigning
    ''' Nothing detaches the handler.
    ''' </summary>
    Private WithEvents objSerial As Ports.SerialPort 'Win-Kam only
    Private objConnection As TNCKissInterface.Connection
    Private objTNCChannel As TNCKissInterface.TNCChannel
    Private objDLProvider As TNCKissInterface.DataLinkProvider
    Private objConnectionParamBuf As TNCKissInterface.Connection.ConnectionParameterBuf

    ''' <summary>
    ''' Runs as a one-shot timer. OnPoll re-arms it as its last step, so polls never overlap, and a
    ''' poll that returns early stops polling.
    ''' </summary>
    Private tmrPoll As System.Timers.Timer
    Private ReadOnly objPollLock As New Object 'Held by OnPoll while it runs
    Private blnPollStopped As Boolean 'True once Close has stopped polling
    ''' <summary>
    ''' Updated by KeepAlive each time data is sent, received or read from the raw serial port.
    ''' </summary>
    Private objLastChannelEventTime As DateTime
    ''' <summary>
    ''' Synchronized because ConnectionEventHandler enqueues on the library's thread while OnPoll
    ''' dequeues on the timer thread.
    ''' </summary>
    Private queConnection As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' Holds received chunks, each trimmed to its exact length, in arrival order. In script mode
    ''' OnPoll also adds a "CONNECTED" line here.
    ''' </summary>
    Private queReceivedData As Queue = Queue.Synchronized(New Queue)
    Private strErrorDescription As String = "" 'Most recent error description.
    '  Cleared at start of call that sets it. Null when no error.

    Private strRemoteCallsign As String 'Station ID of remote host.
    Private strTNCKissVersion As String 'KISS TNC version
    Private strNetRemoteCallsign As String
    Private strNetRelayOne As String
    Private strNetRelayTwo As String
    ''' <summary>
    ''' Chosen by InitializeTNC and copied into the COMPort by InitializeKISSDriver, so
    ''' InitializeTNC must run first.
    ''' </summary>
    Private strEscapeChars As String = ""

#End Region

#Region " Public Functions "

    Public Sub Abort() Implements IPacketTNC.Abort
    End Sub

    ''' <summary>
    ''' Order matters. Polling stops first, so no poll touches the connection while it closes. Then
    ''' the connection, provider, channel and port close top-down, with sleeps that give each layer
    ''' time to finish. The timer object itself is released last.
    ''' </summary>
    Public Sub Close() Implements IPacketTNC.Close

        If tmrPoll IsNot Nothing Then
            ' Taking the lock waits for any OnPoll in progress. Setting the flag makes a poll the
            ' timer has already dispatched return at once without re-arming.
            SyncLock objPollLock
                blnPollStopped = True
                tmrPoll.Stop()
            End SyncLock
        End If

        If objConnection IsNot Nothing Then
            objConnection.DisconnectNoWait()
            objConnection.Close()
            System.Threading.Thread.Sleep(Globals.intComCloseTime)
        End If

        If objDLProvider IsNot Nothing Then
            ' The connection is detached from the provider before the provider closes.
            If objConnection IsNot Nothing Then objDLProvider.RemoveConnection(objConnection)
            objDLProvider.Close()
            System.Threading.Thread.Sleep(500)
        End If

        If objTNCChannel IsNot Nothing Then
            System.Threading.Thread.Sleep(200)
            objTNCChannel.Close()
            System.Threading.Thread.Sleep(Globals.intComCloseTime)
        End If

        ' Only the port closes are guarded. A failure there is reported through Globals.Exceptions
        ' rather than thrown to the caller.
        Try

            If objComPort IsNot Nothing Then
                objComPort.Close()
                System.Threading.Thread.Sleep(Globals.intComCloseTime)
                objComPort = Nothing
            End If

            If objSerial IsNot Nothing Then
                objSerial.Close()
                System.Threading.Thread.Sleep(Globals.intComCloseTime)
                objSerial.Dispose()
            End If

        Catch Excep As Exception
            Globals.Exceptions("[PacketTNC.Close] " & Err.Description, True)
        End Try

        ' The poll timer was stopped before the layers above were closed, and is released here.
        If tmrPoll IsNot Nothing Then
            tmrPoll.Close()
        End If

    End Sub

    ''' <summary>
    ''' Returns at once if Open has not created a connection or if one is already up. ConnectNoWait
    ''' returns before the link forms, so success or failure arrives later as a connection event
    ''' that OnPoll reports.
    ''' </summary>
    Public Sub Connect(ByVal strRemoteCallsign As String, _
    Optional ByVal strRelayOne As String = "", Optional ByVal strRelayTwo As String = "", _
    Optional ByVal strConnectionType As String = "Direct") Implements IPacketTNC.Connect

        Application.DoEvents()
        If objConnection Is Nothing OrElse objConnection.isConnected Then Return
        Try
            ' Relays are used only for the "Digipeater" and "Script" types. Any other type
            ' connects directly and ignores the relay arguments.
            If strConnectionType = "Digipeater" Or strConnectionType = "Script" Then
                'Connect path specified
                If strRelayOne <> "" And strRelayTwo <> "" Then
                    objConnection.ConnectNoWait(strRemoteCallsign, strRelayOne, strRelayTwo)
                ElseIf strRelayOne <> "" And strRelayTwo = "" Then
                    objConnection.ConnectNoWait(strRemoteCallsign, strRelayOne)
                Else
                    objConnection.ConnectNoWait(strRemoteCallsign)
                End If
            Else
                'No connect path specified
                objConnection.ConnectNoWait(strRemoteCallsign)
            End If
        Catch
            ' Connect errors go to a message box, not to ErrorDescription.
            MessageBox.Show("Connection error: " & Err.Description)
        End Try

        intBytesReceived = -1
        intBytesSent = -1

    End Sub

    ''' <summary>
    ''' Unlike Connect, this uses the waiting Disconnect call. The resulting state change still
    ''' reaches the event text through OnPoll.
    ''' </summary>
    Public Sub Disconnect(Optional ByVal blnHardDisconnect As Boolean = False) Implements IPacketTNC.Disconnect

        If objConnection Is Nothing Then Return
        Try
            objConnection.Disconnect()

        Catch
            Globals.Exceptions("[PacketTNC.Disconnect] " & Err.Description, True)
        End Try

    End Sub

    Public Event BytesSent As IPacketTNC.TNCBytesSentEventHandler Implements IPacketTNC.TNCBytesSent
    Public Event BytesReceived As IPacketTNC.TNCBytesReceivedEventHandler Implements IPacketTNC.TNCBytesReceived

    Public Function ErrorDescription() As String Implements IPacketTNC.ErrorDescription
        Return strErrorDescription
    End Function
#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Works in two guarded phases: first it rebuilds the COMPort, then it creates the channel,
    ''' provider and connection parameters. strInitStep names the step reached, so the error text
    ''' shows where an exception happened. On failure objComPort is closed and set to Nothing, and
    ''' the function returns False.
    ''' </summary>
    Private Function InitializeKISSDriver() As Boolean

        Dim strInitStep As String = "Starting"

        Dim strCallsign As String

        Try

            strInitStep = "Closing serial port"
            ' Releases the raw port opened by InitializeSerialPort so that the device is free for
            ' the COMPort created below.
            If objSerial IsNot Nothing Then
                Try
                    If objSerial.IsOpen Then
                        objSerial.Close()
                        System.Threading.Thread.Sleep(Globals.intComCloseTime)
                    End If
                    objSerial.Dispose()
                Catch

                End Try
                objSerial = Nothing

            End If
            strInitStep = "Closing Com port"
            If objComPort IsNot Nothing Then
                Try
                    objComPort.Close()
                    System.Threading.Thread.Sleep(Globals.intComCloseTime)
                Catch

                End Try
                objComPort = Nothing
            End If

            ' An empty port name returns False without setting any error text.
            If Globals.strPacketTNCSerialPort = "" Then Return False

            strInitStep = "Creating new COMPort"
            'Create a new COMPort object.
            If Globals.strPacketTNCSerialPort = "TCP" Then
                objComPort = New COMPort("TCP", Globals.strPacketTCPHost, Globals.intPacketTCPPort)
            Else
                objComPort = New COMPort(Globals.strPacketTNCSerialPort, Globals.intPacketSerialPortBaud)
            End If


            strInitStep = "Find KISS TNC version"

            Try
                ' Reads the version of the assembly that defines COMPort. It is used only in event
                ' messages.
                Dim objAssembly As Reflection.Assembly = Reflection.Assembly.GetAssembly(objComPort.GetType)
                strTNCKissVersion = objAssembly.GetName.Version.ToString
            Catch
                strTNCKissVersion = "(unknown)"
            End Try

            strInitStep = "Set escape sequence"
            'it's very strange that this escaping occurs to one COM port but not the other
            objComPort.escapedCharList = strEscapeChars  'this seems to enable sending as text instead of the raw byte

            strInitStep = "Check if Com port enabled"
            'Check if the Com port was enabled and report the condition.
            If objComPort.TCPMode AndAlso objComPort.client Is Nothing Then
                Globals.queTNCEvents.Enqueue("*** Failed to open TCP connection to TNC" + vbCr)
                Return False
            End If
            If Not objComPort.Enabled Then
                strInitStep = "Com port not enabled"
                Globals.queTNCEvents.Enqueue("*** KISS AX.25 driver version " & strTNCKissVersion & _
                    " init failed: " & Globals.strPacketTNCSerialPort & " failed to enable" & vbCr)
                strErrorDescription = ("[PacketTNC.InitializeKISSDriver A] " & _
                    Globals.strPacketTNCSerialPort & " failed to enable")
                objComPort.Close()
                System.Threading.Thread.Sleep(Globals.intComCloseTime)
                objComPort = Nothing
                Return False
            End If

            strInitStep = "Completed initialization part 1"

        Catch
            strErrorDescription = "[PacketTNC.InitializeKISSDriver B] (" & strInitStep & ") " & Err.Description
            If objComPort IsNot Nothing Then
                Try
                    objComPort.Close()
                    System.Threading.Thread.Sleep(Globals.intComCloseTime)
                Catch

                End Try
                objComPort = Nothing
            End If

            Return False

        End Try

        strInitStep = "Initialization part 2 start"
        strCallsign = Globals.strMyCallsign
        ' When a shortened callsign is configured, it replaces the full callsign as the provider's
        ' station ID.
        If Globals.strMyShortenedCallsign <> "" Then
            strCallsign = Globals.strMyShortenedCallsign
        End If

        Try

            'Create a new KISS channel object...same one for both incoming and outgoing messages
            strInitStep = "Check Port 2"
            ' A TNC type whose name contains "Port 2" uses KISS channel 1; every other type uses
            ' channel 0.
            If Globals.strPacketTNCType.Contains("Port 2") Then
                objTNCChannel = objComPort.CreateChannel(1)
            Else
                objTNCChannel = objComPort.CreateChannel(0)
            End If
            strInitStep = "Packet monitor enable"
            'turn on packetmonitoring
            objTNCChannel.packetMonitorEnable = TNCChannel.PacketMonitorType.pktMNfromTNC

            objDLProvider = objTNCChannel.CreateProvider(strCallsign)
            ' Digipeating is off, so this provider does not relay frames for other stations.
            objDLProvider.digipeatEnable = False

            'Create Classes
            strInitStep = "Set TNC parameters"
            objConnectionParamBuf = New TNCKissInterface.Connection.ConnectionParameterBuf
            With objConnectionParamBuf
                ' The poll threshold is fixed, whatever the air rate.
                .pollThresh = 30000

                ' Only an air rate of exactly 9600 selects the 9600 set of Globals. Frack is
                ' multiplied by 1000 for ackTimer, so 4 becomes 4000. TXDelay uses integer
                ' division, so 255 becomes 25 in the KISS 10 ms units.
                If Globals.intPacketAirDataRate <> 9600 Then 'kill the 9600 bps selection
                    .ackTimer = Globals.intPacketFrack * 1000
                    .pendingAckTimer = Globals.intPacketRespTime
                    .maxRetry = Globals.intPacketMaxRetries
                    .maxIFrame = Globals.intPacketMaxFrameSize
                    .maxWindowSize = Globals.intPacketMaxFrames
                    .useIPoll = Globals.bPacketIPoll
                    objTNCChannel.SetPersistence(Globals.intPacketPersistance)
                    objTNCChannel.SetSlotTime(Globals.intPacketSlotTime)
                    objTNCChannel.SetTXDelay(Globals.intPacketTXDelay \ 10)
                Else
                    .ackTimer = Globals.intPacket9600Frack * 1000
                    .pendingAckTimer = Globals.intPacket9600RespTime
                    .maxRetry = Globals.intPacket9600MaxRetries
                    .maxIFrame = Globals.intPacket9600MaxFrameSize
                    .maxWindowSize = Globals.intPacket9600MaxFrames
                    .useIPoll = Globals.bPacket9600IPoll
                    objTNCChannel.SetPersistence(Globals.intPacket9600Persistance)
                    objTNCChannel.SetSlotTime(Globals.intPacket9600SlotTime)
                    objTNCChannel.SetTXDelay(Globals.intPacket9600TXDelay \ 10)
                End If

                ' Ack mode is switched on only for the model "ACKMODE". Otherwise the buffer's
                ' default is kept.
                If Globals.strPacketTNCModel = "ACKMODE" Then
                    .useAckMode = True
                End If

            End With
            ' Puts the channel in half-duplex transmit mode.
            objTNCChannel.SetTXFullDuplex(0)

        Catch

            strErrorDescription = "[PacketTNC.InitializeKISSDriver C] (" & strInitStep & ") " & Err.Description

            If objComPort IsNot Nothing Then
                Try
                    objComPort.Close()
                    System.Threading.Thread.Sleep(Globals.intComCloseTime)
                Catch

                End Try
                objComPort = Nothing
            End If

            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Opens a plain System.IO.Ports port at 8 data bits, no parity and one stop bit, with no
    ''' handshake and RTS and DTR raised. Any raw port or COMPort already held is released first.
    ''' The open is retried Globals.intCOMopenTries times.
    ''' </summary>
    Private Function InitializeSerialPort(ByVal strSerialPort As String, ByVal intSerialBaud As Integer) As Boolean

        'Check that the port name is valid
        If Not Globals.IsValidPortName(Globals.strPacketTNCSerialPort) Then
            Globals.queTNCEvents.Enqueue("*** Serial port " & Globals.strPacketTNCSerialPort & " is not a valid port name" & vbCr)
            Globals.Exceptions("[PacketTNC.InitializeSerialPort] Serial port failed IsValidPortName check...port may have been removed.", True)
            Return False
        End If

        'Close a previous serial port
        If objSerial IsNot Nothing Then

            objSerial.Close()
            System.Threading.Thread.Sleep(Globals.intComCloseTime)
            Try
                objSerial.Dispose()
            Catch

            End Try
            objSerial = Nothing
        End If
        If objComPort IsNot Nothing Then
            objComPort.Close()
            System.Threading.Thread.Sleep(Globals.intComCloseTime)
            objComPort = Nothing
        End If

        'Create a new Serial Port object to use for initialixation
        objSerial = New System.IO.Ports.SerialPort

        objSerial.PortName = strSerialPort
        ' A threshold of 1 raises DataReceived for every arriving byte, which drives
        ' SerialPortRead.
        objSerial.ReceivedBytesThreshold = 1
        objSerial.BaudRate = intSerialBaud
        objSerial.DataBits = 8
        objSerial.StopBits = IO.Ports.StopBits.One
        objSerial.Parity = IO.Ports.Parity.None
        objSerial.Handshake = IO.Ports.Handshake.None
        objSerial.RtsEnable = True
        objSerial.DtrEnable = True

        'Open the serial port.
        Dim strError As String = ""
        ' Each try opens the port, checks it, waits 500 ms and checks again, then pauses 100 ms.
        ' strError is cleared at the start of every try, so only the last try's failure text
        ' survives. For example, with three tries that all throw, the third exception's text is
        ' reported.
        For i As Integer = 1 To Globals.intCOMopenTries

            Try
                strError = ""
                objSerial.Open()
                If objSerial.IsOpen Then
                    Exit For
                End If

                System.Threading.Thread.Sleep(500)
                If objSerial.IsOpen Then
                    Exit For
                End If
            Catch
                strError = Err.Description
            End Try
            System.Threading.Thread.Sleep(100)
        Next
        ' Discarding both buffers drops any stale bytes left on the line before the port is used.
        If objSerial.IsOpen Then
            objSerial.DiscardInBuffer()
            objSerial.DiscardOutBuffer()
        Else
            ' An error text containing "ThreadAbortException" is not treated as a failure: control
            ' falls through and the function returns True.
            If Not strError.Contains("ThreadAbortException") Then
                strErrorDescription = "[PacketTNC.InitializeSerialPort] " & strError
                objSerial = Nothing
                Return False
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Its only action is choosing the escape characters: Kenwood types get "C" and all others get
    ''' none. It returns True in every case.
    ''' </summary>
    Private Function InitializeTNC(ByVal strTNCType As String) As Boolean

        'Interface SOLRITRA Express with the specified TNC.

        strEscapeChars = ""
        If strTNCType.Contains("Kenwood") Then
            strEscapeChars = "C"
        End If

        Globals.queTNCEvents.Enqueue("*** KISS TNC " & Globals.strPacketTNCType & " initialized" & vbCr)

        Return True
    End Function

    ''' <summary>
    ''' Runs on the library's thread and only queues the event, so all state handling happens in
    ''' OnPoll.
    ''' </summary>
    Private Sub ConnectionEventHandler(ByVal src As Object, ByVal cev As ConnectionEvents)
        queConnection.Enqueue(cev)
    End Sub

    Private Sub IndicationEventHandler(ByVal src As Object, ByVal iev As IndicationEvents)
        ' An indication with code 0 is written to the TNC events as an error. Every other code is
        ' ignored.
        If iev.GetIndication = 0 Then Globals.queTNCEvents.Enqueue("Error: " & iev.GetData.ToString & vbCrLf)
    End Sub

    ''' <summary>
    ''' The Static locals keep their values from one poll to the next. CurState holds the latest
    ''' state dequeued, and CurReadState holds the last state reported, so each transition is
    ''' announced only once. bytIn holds 10001 bytes and is reused by every read.
    ''' </summary>
    Private Sub OnPoll(ByVal s As System.Object, ByVal e As Timers.ElapsedEventArgs)

        Static bytIn(10000) As Byte
        Static CurState As Connection.ConnectionState = Connection.ConnectionState.Disconnected
        Static CurReadState As Connection.ConnectionState = Connection.ConnectionState.Disconnected

        SyncLock objPollLock
        ' Returning inside the SyncLock releases the lock but skips re-arming the timer, so
        ' polling ends here.
        If blnPollStopped OrElse objConnection Is Nothing Then Return

        While queConnection.Count > 0
            ' Every queued event is examined in order, but CurState keeps only the last one, which
            ' decides whether data is read below.
            CurState = DirectCast(queConnection.Dequeue, ConnectionEvents).GetState

            Select Case CurState
                Case Connection.ConnectionState.Connected
                    If CurReadState <> Connection.ConnectionState.Connected Then
                        CurReadState = Connection.ConnectionState.Connected
                        strRemoteCallsign = objConnection.connectedStation.destinationStation.stationIDString
                        ' Drops a "-0" suffix, so "X-0" is shown as "X".
                        strRemoteCallsign = strRemoteCallsign.Replace("-0", "")

                        Globals.queTNCEvents.Enqueue(
                        "*** Connected to " & strRemoteCallsign & " at " & Globals.TimeStampText(True) & vbCr)

                        ' During a script, a "CONNECTED" line is fed into the received data so the
                        ' script sees it like text from the TNC.
                        If Globals.blnInScript Then queReceivedData.Enqueue(Globals.GetBytes("CONNECTED" & vbCr))

                    End If
                Case Connection.ConnectionState.ConnectPending
                    If CurReadState <> Connection.ConnectionState.ConnectPending Then
                        CurReadState = Connection.ConnectionState.ConnectPending
                        Globals.queTNCEvents.Enqueue("*** Connection pending" + vbCr)
                    End If
                Case Connection.ConnectionState.Disconnected
                    ' A drop straight from pending means the connect attempt failed, so that is
                    ' reported before the disconnect time.
                    If CurReadState = Connection.ConnectionState.ConnectPending Then
                        Globals.queTNCEvents.Enqueue("*** Connection failure" + vbCr)
                        Globals.queTNCEvents.Enqueue("*** Disconnected at " & Globals.TimeStampText(True) & vbCr)
                    ElseIf CurReadState <> Connection.ConnectionState.Disconnected Then
                        Globals.queTNCEvents.Enqueue("*** Disconnected at " & Globals.TimeStampText(True) & vbCr)
                    End If
                    CurReadState = Connection.ConnectionState.Disconnected

                Case Connection.ConnectionState.disconnectPending
                    If CurReadState <> Connection.ConnectionState.disconnectPending Then
                        CurReadState = Connection.ConnectionState.disconnectPending
                        Globals.queTNCEvents.Enqueue("*** Disconnect pending" + vbCr)
                    End If

            End Select
        End While

        If CurState = Connection.ConnectionState.Connected Then
            ' Because bytIn is overwritten on the next poll, the n bytes received are copied into
            ' an array of exactly that size before being queued.
            Dim n As Integer = objConnection.Recv(bytIn, False)
            If n > 0 Then
                Dim bytInOne(n - 1) As Byte 'Trim down to length actually received
                For i As Integer = 0 To n - 1
                    bytInOne(i) = bytIn(i)
                Next
                queReceivedData.Enqueue(bytInOne)
                KeepAlive()
                RaiseEvent BytesReceived(objConnection.bytesReceived)

            End If

            ' Compares against the counts seen on the last poll. A status line and BytesSent go
            ' out only when either count has changed.
            If objConnection.bytesReceived <> intBytesReceived Or objConnection.bytesSent <> intBytesSent Then
                RaiseEvent BytesSent(objConnection.bytesSent)
                Globals.queTNCStatus.Enqueue("Received: " & objConnection.bytesReceived & "  Sent: " & _
                    objConnection.bytesSent)
                intBytesReceived = objConnection.bytesReceived
                intBytesSent = objConnection.bytesSent
            End If
        End If

        ' Re-arms the one-shot timer, so the next poll starts 100 ms after this one ends.
        tmrPoll.Enabled = True
        End SyncLock

    End Sub

    ''' <summary>
    ''' Setup runs in order: the raw serial port (unless the configured port starts with "TCP"), the
    ''' TNC escape characters, the KISS driver, then the connection and its handlers. The poll timer
    ''' is created disabled and one-shot, and it is started only after blnInitialized is set. Any
    ''' failed step returns False and leaves blnInitialized False.
    ''' </summary>
    Public Function Open(ByVal strSerialPort As String, ByVal intSerialBaud As Integer) As Boolean Implements IPacketTNC.Open

        ' The library's log path is set on every call, even when the driver is already
        ' initialized.
        TNCKissInterface.Support.pktLogFile = Globals.strLogsDirectory & "AX25TNCLog.log"
        If blnInitialized = False Then
            'Initialize Interface to the Serial Port
            If Not Globals.strPacketTNCSerialPort.StartsWith("TCP") Then
                If Not InitializeSerialPort(strSerialPort, intSerialBaud) Then Return False
            End If

            'Initialize the TNC.
            If Not InitializeTNC(Globals.strPacketTNCType) Then Return False

            'Initialize the KISS driver.
            If Not InitializeKISSDriver() Then Return False

            'Create Classes
            objConnection = objDLProvider.CreateConnection(objConnectionParamBuf)

            'Connect Events
            With objConnection

                AddHandler .registerStateHandlersFull.ReportConnectionEvents, AddressOf Me.ConnectionEventHandler
                AddHandler .registerIndicationHandlers.ReportIndicationEvents, AddressOf Me.IndicationEventHandler

            End With
            objLastChannelEventTime = Now

            tmrPoll = New System.Timers.Timer
            tmrPoll.Interval = 100
            tmrPoll.Enabled = False
            tmrPoll.AutoReset = False
            AddHandler tmrPoll.Elapsed, AddressOf Me.OnPoll

            blnInitialized = True
            tmrPoll.Start()

        End If

        Return True
    End Function

    ''' <summary>
    ''' Does not block. It returns the oldest received chunk, or Nothing when the queue is empty,
    ''' and counts as activity.
    ''' </summary>
    Public Function DataReceived() As Byte() Implements IPacketTNC.DataReceived
        If queReceivedData.Count > 0 Then
            KeepAlive()
            Return DirectCast(queReceivedData.Dequeue, Byte())
        Else
            Return Nothing
        End If

    End Function

    Public Sub DataToSend(ByVal bytData As Byte()) Implements IPacketTNC.DataToSend

        ' Data passed in while there is no connection, or while it is not connected, is not sent.
        If objConnection Is Nothing Then Exit Sub
        If objConnection.isConnected Then
            objConnection.Send(bytData)
            KeepAlive()
        End If

    End Sub

    Public Sub SendStationId() Implements IPacketTNC.SendStationId
    End Sub

    Public Sub SendTest() Implements IPacketTNC.SendTest

    End Sub

    ''' <summary>
    ''' Runs on the serial port's event thread. Text is added to the Static strData, and each
    ''' complete CR-terminated line is cut from the front, leaving any partial line for the next
    ''' event. For example, "AB" &amp; vbCr &amp; "C" gives strBuffer "AB" &amp; vbCr and leaves
    ''' "C".
    ''' </summary>
    Private Sub SerialPortRead() Handles objSerial.DataReceived
        Dim bytanswer() As Byte
        Dim intBytesToRead As Integer = objSerial.BytesToRead
        Static strData As String = ""
        Dim intX As Integer

        'Candidate for further refactoring and banish to OmmniModem
        Dim strBuffer As String

        If intBytesToRead > 0 Then
            ReDim bytanswer(intBytesToRead - 1)
            objSerial.Read(bytanswer, 0, intBytesToRead)
            strData = strData & Globals.GetString(bytanswer, 0, -1)
            intX = strData.IndexOf(vbCr)

            Do While intX > -1
                strBuffer = strData.Substring(0, 1 + intX)
                If strData.Length > 1 + intX Then
                    strData = strData.Substring(1 + intX, strData.Length - (1 + intX))
                Else
                    strData = ""
                End If
                intX = strData.IndexOf(vbCr)
            Loop
            KeepAlive()
        End If
    End Sub

    ''' <summary>
    ''' Records the time of the latest activity in objLastChannelEventTime.
    ''' </summary>
    Public Sub KeepAlive()
        objLastChannelEventTime = Now
    End Sub

    ''' <summary>
    ''' Writes text to the raw port, adding a CR unless blnNoCR is True, then waits intDelay
    ''' milliseconds (300 by default) while still pumping UI messages.
    ''' </summary>
    Private Sub SerialPortWriteLine(ByVal strText As String, Optional ByVal intDelay As Integer = 300, Optional ByVal blnNoCR As Boolean = False)

        'Send a line of text with delay
        If blnNoCR = False Then
            objSerial.Write(strText & vbCr)
        Else
            objSerial.Write(strText)
        End If

        DoDelay(intDelay)

    End Sub

    ''' <summary>
    ''' Waits until the end time has passed, sleeping 10 ms between DoEvents calls. A delay of 300
    ''' therefore takes about 30 passes, with the UI still responsive.
    ''' </summary>
    Private Sub DoDelay(ByVal intDelay As Integer)
        'Delay
        Dim StartDelayTime As DateTime = Now.AddMilliseconds(intDelay)

        While StartDelayTime >= Now
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        End While

    End Sub

#End Region

End Class

Option Compare Text

Imports TNCKissInterface
Imports System.IO.Ports

''' <summary>
''' Implements IPacketTNC over the TNCKissInterface library. Open builds a chain of COMPort,
''' TNCChannel, DataLinkProvider and Connection. Library events are queued, and a one-shot 100 ms
''' timer (OnPoll) drains those queues, pulls received bytes into queReceivedData and reports byte
''' counts. Callers then read with DataReceived and write with DataToSend. Because of Option Compare
''' Text, every "=" and "&lt;&gt;" string test here ignores case, but String.Contains and StartsWith
''' calls do not.
''' </summary>
Public Class PacketKISS
    Implements IPacketTNC

    Private intInactivityTimeout As Integer = 5 * 60 * 1000
    ''' <summary>
    ''' Last byte counts reported by OnPoll; Connect sets both to -1 so the first poll after a
    ''' connect always differs from the connection's counters and reports them.
    ''' </summary>
    Private intBytesSent As Integer
    Private intBytesReceived As Integer
    Private blnLogEvents As Boolean = True
    Private blnConnected As Boolean
    Private blnCalling As Boolean

    Private blnInitialized As Boolean
    Private bytExitKiss As Byte() = New Byte() {&HC0, &HFF, &HC0}
    Private bytKantronicsExitHost As Byte() = New Byte() {&HC0, &H71, &HC0}
    Private bytPTCExitHost As Byte() = New Byte() {&HAA,
                                                   &HAA,
                                                   &H1F,
                                                   &HC1,
                                                   &H5,
                                                   &H4A,
                                                   &H48,
                                                   &H4F,
                                                   &H53,
                                                   &H54,
                                                   &H30,
                                                   &H54,
                                                   &HFA}

    Private bytKenwoodExitConv As Byte() = New Byte() {&H3, &H3, &H3}
    Private bytTimewaveExitHost As Byte() = New Byte() {&H1, &H4F, &H48, &H4F, &H4E, &H17}
    ''' <summary>
    ''' Raw serial port opened by InitializeSerialPort only when the configured port is not TCP;
    ''' WithEvents routes its DataReceived event to SerialPortRead.
    ''' </summary>
    Private WithEvents objSerial As SerialPort
    ''' <summary>
    ''' The next four fields form one chain, each created from the one before:
    ''' objComPort.CreateChannel gives objTNCChannel, which creates objDLProvider, which creates
    ''' objConnection from objConnectionParamBuf; Close tears them down in reverse.
    ''' </summary>
    Private objComPort As COMPort
    Private objConnection As Connection
    Private objTNCChannel As TNCChannel
    Private objDLProvider As DataLinkProvider
    Private objConnectionParamBuf As Connection.ConnectionParameterBuf
    ''' <summary>
    ''' One-shot timer (AutoReset False); OnPoll re-enables it at its end, so two polls never run at
    ''' once.
    ''' </summary>
    Private tmrPoll As System.Timers.Timer
    Private ReadOnly objPollLock As New Object 'Held by OnPoll while it runs
    Private blnPollStopped As Boolean 'True once Close has stopped polling
    Private objLastChannelEventTime As DateTime

    ''' <summary>
    ''' Connection events arrive on the library's thread and are dequeued on the timer thread;
    ''' Queue.Synchronized locks each Enqueue and Dequeue call.
    ''' </summary>
    Private queConnection As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' Byte arrays from the connection (plus a "CONNECTED" line in script mode), filled by OnPoll
    ''' and drained one array per call by DataReceived.
    ''' </summary>
    Private queReceivedData As Queue = Queue.Synchronized(New Queue)
    Private strErrorDescription As String = ""

    Private strRemoteCallsign As String
    Private strTNCKissVersion As String
    Private strNetRemoteCallsign As String
    Private strNetRelayOne As String
    Private strNetRelayTwo As String

    ''' <summary>
    ''' Set by InitializeTNC before InitializeKISSDriver copies it into objComPort.escapedCharList,
    ''' so InitializeTNC must run first.
    ''' </summary>
    Private strEscapeChars As String = ""

    Public Event BytesSent As IPacketTNC.TNCBytesSentEventHandler Implements IPacketTNC.TNCBytesSent
    Public Event BytesReceived As IPacketTNC.TNCBytesReceivedEventHandler Implements IPacketTNC.TNCBytesReceived

    Public Sub Abort() Implements IPacketTNC.Abort
    End Sub

    ''' <summary>
    ''' Stops polling, then tears down in reverse order of Open: detach handlers, disconnect and
    ''' close the connection, remove it from the provider, close the channel, then the COM port and
    ''' serial port, and finally release the timer. Each step has its own Try, so one failure does
    ''' not skip the rest.
    ''' </summary>
    Public Sub Close() Implements IPacketTNC.Close
        'Closes modem
        ' Polling is stopped first, after a running poll ends, so no poll uses what is closed below.
        If tmrPoll IsNot Nothing Then
            SyncLock objPollLock
                blnPollStopped = True
                tmrPoll.Stop()
            End SyncLock
        End If

        If objConnection IsNot Nothing Then
            ' Handlers are detached first so no more events are queued while the connection is
            ' being closed.
            Try
                RemoveHandler objConnection.registerStateHandlersFull.ReportConnectionEvents, AddressOf ConnectionEventHandler
                RemoveHandler objConnection.registerIndicationHandlers.ReportIndicationEvents, AddressOf IndicationEventHandler
            Catch ex As Exception
                'Do nothing
            End Try

            Try
                ' DisconnectNoWait returns without waiting for the link to finish disconnecting;
                ' Close follows at once.
                objConnection.DisconnectNoWait()
                objConnection.Close()
            Catch ex As Exception
                'Do nothing
            End Try
            ' The pause gives the connection time to shut down before the provider underneath it
            ' is closed.
            Threading.Thread.Sleep(intComCloseTime)
        End If

        ' The provider is closed only when a connection also exists, because both calls share one
        ' Try.
        If objDLProvider IsNot Nothing Then
            If objConnection IsNot Nothing Then
                Try
                    objDLProvider.RemoveConnection(objConnection)
                    objDLProvider.Close()
                Catch ex As Exception
                    'Do nothing
                End Try
            End If
            Threading.Thread.Sleep(500)
        End If

        ' Closing the channel precedes closing the COMPort it was created from.
        If objTNCChannel IsNot Nothing Then
            Threading.Thread.Sleep(200)
            Try
                objTNCChannel.Close()
            Catch ex As Exception
                'Do nothing
            End Try
            Threading.Thread.Sleep(intComCloseTime)
        End If

        Try
            'Remove PacketTNC COMPort
            If objComPort IsNot Nothing Then
                Try
                    objComPort.Close()
                    ' Serial diagnostics are recorded only for real serial ports, not for the TCP
                    ' transport.
                    If strPacketTNCSerialPort <> "TCP" Then
                        RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "-")
                    End If
                Catch ex As Exception
                    'Do nothing
                End Try
                Threading.Thread.Sleep(intComCloseTime)
                objComPort = Nothing
            End If

            ' objSerial exists only when Open went through InitializeSerialPort; Close and Dispose
            ' are tried separately so Dispose still runs if Close throws.
            If objSerial IsNot Nothing Then
                Try
                    objSerial.Close()
                Catch ex As Exception

                End Try
                Threading.Thread.Sleep(intComCloseTime)
                Try
                    objSerial.Dispose()
                    RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "-")
                Catch ex As Exception

                End Try
                objSerial = Nothing
            End If
        Catch ex As Exception
            Exceptions("[PacketTNC.Close] " & Err.Description, True)
        End Try

        ' tmrPoll is stopped and closed but left assigned; the handler is removed first so a
        ' pending Elapsed does not call OnPoll again.
        If Not tmrPoll Is Nothing Then
            'Shutdown the poll timer object
            Try
                RemoveHandler tmrPoll.Elapsed, AddressOf OnPoll
            Catch ex As Exception
                'Do nothing
            End Try

            Try
                tmrPoll.Stop()
            Catch ex As Exception
                'Do nothing
            End Try

            Try
                tmrPoll.Close()
            Catch ex As Exception
                'Do nothing
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Starts a connection without blocking; the result arrives later as connection events that
    ''' OnPoll turns into messages. Does nothing when Open has not created a connection or the link
    ''' is already up.
    ''' </summary>
    Public Sub Connect(ByVal strRemoteCallsign As String,
                       Optional ByVal strRelayOne As String = "",
                       Optional ByVal strRelayTwo As String = "",
                       Optional ByVal strConnectionType As String = "Direct") Implements IPacketTNC.Connect
        'Called to open connection
        System.Windows.Forms.Application.DoEvents()

        If objConnection IsNot Nothing Then
            If Not objConnection.isConnected Then
                Try
                    ' Relays are used only for the "Digipeater" and "Script" types
                    ' (case-insensitive under Option Compare Text). Any other type connects direct
                    ' even when relays are given.
                    If (strConnectionType = "Digipeater") Or (strConnectionType = "Script") Then
                        ' With relay one blank and relay two set, the Else branch below connects
                        ' direct, so relay two is never used without relay one.
                        If (strRelayOne <> "") And (strRelayTwo <> "") Then
                            objConnection.ConnectNoWait(strRemoteCallsign, strRelayOne, strRelayTwo)
                        ElseIf (strRelayOne <> "") And (strRelayTwo = "") Then
                            objConnection.ConnectNoWait(strRemoteCallsign, strRelayOne)
                        Else
                            objConnection.ConnectNoWait(strRemoteCallsign)
                        End If
                    Else
                        objConnection.ConnectNoWait(strRemoteCallsign)
                    End If
                Catch ex As Exception
                    ' Errors from ConnectNoWait are shown to the user in a message box rather than
                    ' logged.
                    MessageBox.Show("Connection error: " & Err.Description)
                End Try
                ' Forces OnPoll to report counts on its next pass, since the connection's counters
                ' can never equal -1.
                intBytesReceived = -1
                intBytesSent = -1
            End If
        End If

    End Sub

    ''' <summary>
    ''' Uses the blocking Disconnect, unlike Close, which uses DisconnectNoWait; failures go to the
    ''' Exceptions log.
    ''' </summary>
    Public Sub Disconnect(Optional blnHardDisconnect As Boolean = False) Implements IPacketTNC.Disconnect
        If objConnection IsNot Nothing Then
            Try
                objConnection.Disconnect()
            Catch ex As Exception
                Exceptions("[PacketTNC.Disconnect] " & Err.Description, True)
            End Try
        End If
    End Sub

    Public Function ErrorDescription() As String Implements IPacketTNC.ErrorDescription
        'Returns current TNC error description
        Return strErrorDescription
    End Function

    ''' <summary>
    ''' Builds the KISS transport in two guarded parts, each reporting errors tagged with strStep so
    ''' the failing step is named. Part 1 replaces any open port with a new COMPort (TCP or serial),
    ''' and part 2 creates the channel, provider and link parameters. Returns False after closing
    ''' the COMPort on any failure.
    ''' </summary>
    Private Function InitializeKISSDriver() As Boolean
        Dim strStep As String = "Starting"
        Try
            'Common serial code: start
            strStep = "Closing serial port"
            ' The raw SerialPort must be released before COMPort opens the same port name.
            If Not objSerial Is Nothing Then
                Try
                    If objSerial.IsOpen Then
                        objSerial.Close()
                        Threading.Thread.Sleep(intComCloseTime)
                    End If
                    Try
                        objSerial.Dispose()
                    Catch ex As Exception

                    End Try
                Catch ex As Exception
                End Try
                objSerial = Nothing
            End If


            strStep = "Closing Com port"
            If Not objComPort Is Nothing Then
                Try
                    objComPort.Close()
                    Threading.Thread.Sleep(intComCloseTime)
                Catch ex As Exception
                End Try
                objComPort = Nothing
            End If
            ' With no configured port there is nothing to open, so the driver is not built.
            If strPacketTNCSerialPort = "" Then
                Return False
            End If


            strStep = "Creating new COMPort"
            ' "TCP" as the port name selects the TCP host and port settings instead of a serial
            ' port and baud rate.
            If strPacketTNCSerialPort = "TCP" Then
                objComPort = New COMPort("TCP", strPacketTCPHost, intPacketTCPPort)
            Else
                RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "?")
                objComPort = New COMPort(strPacketTNCSerialPort, intPacketSerialPortBaud)
            End If

            strStep = "Find KISS TNC version"
            'Find KISS TNC version
            Try
                ' Reads the version of the assembly that defines COMPort, only for the status
                ' messages below; any failure yields "(unknown)".
                Dim assy As Reflection.Assembly
                assy = Reflection.Assembly.GetAssembly(objComPort.GetType)
                strTNCKissVersion = assy.GetName.Version.ToString
            Catch ex As Exception
                strTNCKissVersion = "(unknown)"
            End Try

            strStep = "Set escape sequence"
            ' Must be set before any traffic so the Kenwood escape setting from InitializeTNC
            ' takes effect.
            objComPort.escapedCharList = strEscapeChars

            strStep = "Check if Com port enabled"
            ' In TCP mode a missing client means the TCP connection to the TNC was not made.
            If objComPort.TCPMode AndAlso objComPort.client Is Nothing Then
                queTNCEvents.Enqueue("*** Failed to open TCP connection to TNC" & vbCr)
                Return False
            End If

            If Not objComPort.Enabled Then
                strStep = "Com port not enabled"
                If strPacketTNCSerialPort <> "TCP" Then
                    RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "!X")
                End If
                queTNCEvents.Enqueue("*** KISS AX.25 driver version " & strTNCKissVersion & " init failed: " & strPacketTNCSerialPort & " failed to enable" & vbCr)
                strErrorDescription = "[PacketTNC.InitializeKISSDriver A] " & strPacketTNCSerialPort & " failed to enable"
                objComPort.Close()
                Threading.Thread.Sleep(intComCloseTime)
                objComPort = Nothing
                Return False
            Else
                If strPacketTNCSerialPort <> "TCP" Then
                    RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "+")
                End If
            End If


            'common serial code: end

            strStep = "Completed initialization part 1"

        Catch ex As Exception
            ' Only a failure while constructing the serial COMPort is recorded as a serial
            ' diagnostic; failures at later steps just set the error text.
            If strPacketTNCSerialPort <> "TCP" Then
                If strStep = "Creating new COMPort" Then
                    RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "!X")
                End If
            End If
            strErrorDescription = "[PacketTNC.InitializeKISSDriver B] (" & strStep & ") " & Err.Description

            If Not objComPort Is Nothing Then
                Try
                    objComPort.Close()
                    Threading.Thread.Sleep(intComCloseTime)
                Catch ex1 As Exception

                End Try
                objComPort = Nothing
            End If

            Return False
        End Try


        strStep = "Initialization part 2 start"
        ' Part 2 runs only after part 1 succeeded, so objComPort is open here.
        Dim strCallsign As String = PacketCallsign()

        Try
            strStep = "Check Port 2"
            ' Contains is case-sensitive, so only a type name holding "Port 2" exactly selects
            ' KISS channel 1; every other type uses channel 0.
            If strPacketTNCType.Contains("Port 2") Then
                objTNCChannel = objComPort.CreateChannel(1)
            Else
                objTNCChannel = objComPort.CreateChannel(0)
            End If

            strStep = "Packet monitor enable"
            'Enable packet monitoring to TNCEvents queue
            objTNCChannel.packetMonitorEnable = TNCChannel.PacketMonitorType.pktMonFull

            ' The provider is registered under the station callsign returned by PacketCallsign,
            ' and the connection created in Open inherits it.
            objDLProvider = objTNCChannel.CreateProvider(strCallsign)

            ' Disables digipeating through this station, so the provider does not relay other
            ' stations' frames.
            objDLProvider.digipeatEnable = False

            strStep = "Set TNC parameters"
            objConnectionParamBuf = New Connection.ConnectionParameterBuf()

            ' Fixed for both rate profiles; every other link timer and limit below comes from the
            ' settings for the chosen air rate.
            objConnectionParamBuf.pollThresh = 30000

            ' Exactly 9600 selects the 9600 settings group; any other rate (1200, for example)
            ' uses the general group.
            If intPacketAirDataRate <> 9600 Then

                'Set parameters for non-9600 baud
                objConnectionParamBuf.ackTimer = intPacketFrack * 1000 'frack is specified in seconds, but native KISS resolution is milliseconds (default 3000).
                objConnectionParamBuf.pendingAckTimer = intPacketRespTime  'Delay before sending ACK - set to a value less than ackTimer
                objConnectionParamBuf.maxRetry = intPacketMaxRetries
                objConnectionParamBuf.maxIFrame = intPacketMaxFrameSize
                objConnectionParamBuf.maxWindowSize = intPacketMaxFrames
                objConnectionParamBuf.useIPoll = bPacketIPoll

                ' Persistence, slot time and TX delay are sent to the TNC per channel, while the
                ' values above apply only to the connection built later from
                ' objConnectionParamBuf.
                objTNCChannel.SetPersistence(intPacketPersistance)
                objTNCChannel.SetSlotTime(intPacketSlotTime)
                ' KISS TX delay is in 10 ms units, so the setting in milliseconds is
                ' integer-divided: 300 ms becomes 30, and 305 ms also becomes 30.
                objTNCChannel.SetTXDelay(intPacketTXDelay \ 10)

            Else
                'Set parameters for 9600 baud
                objConnectionParamBuf.ackTimer = intPacket9600Frack * 1000 'frack is specified in seconds, but native KISS resolution is milliseconds (default 3000).
                objConnectionParamBuf.pendingAckTimer = intPacket9600RespTime  'Delay before sending ACK - set to a value less than ackTimer
                objConnectionParamBuf.maxRetry = intPacket9600MaxRetries
                objConnectionParamBuf.maxIFrame = intPacket9600MaxFrameSize
                objConnectionParamBuf.maxWindowSize = intPacket9600MaxFrames
                objConnectionParamBuf.useIPoll = bPacket9600IPoll

                objTNCChannel.SetPersistence(intPacket9600Persistance)
                objTNCChannel.SetSlotTime(intPacket9600SlotTime)
                objTNCChannel.SetTXDelay(intPacket9600TXDelay \ 10)

            End If


            ' ACKMODE is enabled only for the model named exactly "ACKMODE", ignoring case.
            If strPacketTNCModel = "ACKMODE" Then
                objConnectionParamBuf.useAckMode = True
            End If

            ' A full-duplex value of 0 selects half-duplex in KISS terms.
            objTNCChannel.SetTXFullDuplex(0)

        Catch ex As Exception
            strErrorDescription = "[PacketTNC.InitializeKISSDriver C] (" & strStep & ") " & Err.Description

            If Not objComPort Is Nothing Then
                Try
                    objComPort.Close()
                    Threading.Thread.Sleep(intComCloseTime)
                Catch ex1 As Exception
                    'Do nothing
                End Try
                objComPort = Nothing
            End If

            Return False
        End Try


        Return True
    End Function

    ''' <summary>
    ''' Opens strSerialPort at intSerialBaud with 8-N-1, no handshake and RTS/DTR raised, retrying
    ''' up to intCOMopenTries times. The validity check and diagnostics use the configured
    ''' strPacketTNCSerialPort rather than the argument. Any earlier SerialPort or COMPort is closed
    ''' first.
    ''' </summary>
    Private Function InitializeSerialPort(ByVal strSerialPort As String, ByVal intSerialBaud As Integer) As Boolean
        'General tasks to bring serial port on-line according to defined options
        If Not IsValidPortName(strPacketTNCSerialPort) Then
            queTNCEvents.Enqueue("*** Serial port " & strPacketTNCSerialPort & " is not a valid port name" & vbCr)
            Exceptions("[PacketTNC.InitializeSerialPort] Serial port failed IsValidPortName check...port may have been removed.", True)
            Return False
        Else
            If Not objSerial Is Nothing Then
                Try
                    objSerial.Close()
                Catch ex As Exception
                End Try
                Threading.Thread.Sleep(intComCloseTime)
                Try
                    objSerial.Dispose()
                Catch ex As Exception

                End Try
                objSerial = Nothing
            End If

            If Not objComPort Is Nothing Then
                Try
                    objComPort.Close()
                Catch ex As Exception

                End Try
                Threading.Thread.Sleep(intComCloseTime)
                objComPort = Nothing
            End If

            ' A new SerialPort is built on each call; the old one was disposed above.
            objSerial = New SerialPort
            objSerial.PortName = strSerialPort
            ' A threshold of 1 raises DataReceived as soon as any byte arrives.
            ' ReceivedBytesThreshold stays at its default of 1: Mono's setter throws.
            objSerial.BaudRate = intSerialBaud
            objSerial.DataBits = 8
            objSerial.StopBits = StopBits.One
            objSerial.Parity = Parity.None
            objSerial.Handshake = Handshake.None
            objSerial.RtsEnable = True
            objSerial.DtrEnable = True

            Dim strError As String = ""
            ' Each try records a diagnostic before and after Open. If the port still reports
            ' closed, it is checked once more after 500 ms, and every try ends with a 100 ms
            ' pause.
            For intCount As Integer = 1 To intCOMopenTries

                Try
                    strError = ""
                    RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "?")
                    objSerial.Open()
                    RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "+")
                    If objSerial.IsOpen Then
                        Exit For
                    Else
                        Threading.Thread.Sleep(500)
                        If objSerial.IsOpen Then
                            Exit For
                        End If
                    End If
                Catch ex As Exception
                    strError = Err.Description
                    RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "!X")
                End Try
                Threading.Thread.Sleep(100)
            Next

            ' Clears bytes left from before the open so stale input is not taken as TNC output.
            If objSerial.IsOpen Then
                objSerial.DiscardInBuffer()
                objSerial.DiscardOutBuffer()
            ElseIf Not strError.Contains("ThreadAbortException") Then
                strErrorDescription = "[PacketTNC.InitializeSerialPort] " & strError
                Try
                    objSerial.Dispose()
                Catch ex As Exception

                End Try
                objSerial = Nothing
                Return False
            End If

            Return True

        End If

    End Function

    ''' <summary>
    ''' Chooses escape characters by TNC type and reports readiness; it sends nothing to the TNC and
    ''' always returns True.
    ''' </summary>
    Private Function InitializeTNC(ByVal strTNCType As String) As Boolean
        'Initializes specific TNC and prepares for KISS operation

        strEscapeChars = ""

        ' Contains is case-sensitive, so the type name must hold "Kenwood" with that
        ' capitalization to set the escape list.
        If strTNCType.Contains("Kenwood") Then
            strEscapeChars = "C"

        End If

        queTNCEvents.Enqueue("*** KISS TNC " & strPacketTNCType & " initialized" & vbCr)

        Return True

    End Function

    ''' <summary>
    ''' Runs on the library's thread and only queues the event; OnPoll interprets it on the timer
    ''' thread.
    ''' </summary>
    Private Sub ConnectionEventHandler(ByVal src As Object, ByVal cev As ConnectionEvents)
        queConnection.Enqueue(cev)
    End Sub

    ''' <summary>
    ''' Only error indications are forwarded to the user event queue; all others are dropped.
    ''' </summary>
    Private Sub IndicationEventHandler(ByVal src As Object, ByVal iev As IndicationEvents)
        If iev.GetIndication = Connection.IndicationTypes.indicationError Then
            queTNCEvents.Enqueue("Error: " & iev.GetData.ToString & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Runs on a timer thread every 100 ms. It turns queued connection events into status messages,
    ''' and while the link is up it copies received bytes into queReceivedData and reports byte
    ''' counts. Static locals persist for the object across calls, so the buffer and the last state
    ''' carry from one poll to the next.
    ''' </summary>
    Private Sub OnPoll(s As Object, e As System.Timers.ElapsedEventArgs)

        'Used to read connection events and data, and update session statistics

        Static bytBuffer(10000) As Byte
        ' Holds the state of the most recent event and keeps it when no event arrives, so reading
        ' continues on every poll until a non-connected event is dequeued.
        Static intReadState As Connection.ConnectionState
        Static intLastReadState As Connection.ConnectionState

        SyncLock objPollLock
        If Not blnPollStopped AndAlso Not objConnection Is Nothing Then

            'Check to see if there are any connection events (like Connected or Disconnected)
            While queConnection.Count > 0
                ' Every queued event is drained in one poll; intLastReadState suppresses repeats,
                ' so two Connected events in a row give one message.
                intReadState = CType(queConnection.Dequeue, ConnectionEvents).GetState
                Select Case intReadState
                    Case Connection.ConnectionState.connStateConnected
                        If intLastReadState <> Connection.ConnectionState.connStateConnected Then
                            intLastReadState = Connection.ConnectionState.connStateConnected
                            strRemoteCallsign = objConnection.connectedStation.destinationStation.stationIDString
                            ' Drops an SSID of zero from the displayed callsign, so "ABC-0"
                            ' becomes "ABC".
                            strRemoteCallsign = strRemoteCallsign.Replace("-0", "")
                            queTNCEvents.Enqueue("*** Connected to " & strRemoteCallsign & " at " & TimeStampText(True) & vbCr)
                            ' In script mode the script sees the connection as a received
                            ' "CONNECTED" line in the data stream.
                            If blnInScript Then
                                queReceivedData.Enqueue(GetBytes("CONNECTED" & vbCr))
                            End If
                        End If
                    Case Connection.ConnectionState.connStatePending
                        If intLastReadState <> Connection.ConnectionState.connStatePending Then
                            intLastReadState = Connection.ConnectionState.connStatePending
                            queTNCEvents.Enqueue("*** Connection pending" & vbCr)
                        End If
                    Case Connection.ConnectionState.connStateDisconnected
                        ' Pending followed by Disconnected means the attempt never connected, so a
                        ' failure line comes before the disconnect line.
                        If intLastReadState = Connection.ConnectionState.connStatePending Then
                            queTNCEvents.Enqueue("*** Connection failure" & vbCr)
                            queTNCEvents.Enqueue("*** Disconnected at " & TimeStampText(True) & vbCr)
                        ElseIf intLastReadState <> Connection.ConnectionState.connStateDisconnected Then
                            queTNCEvents.Enqueue("*** Disconnected at " & TimeStampText(True) & vbCr)
                        End If
                        intLastReadState = Connection.ConnectionState.connStateDisconnected
                    Case Connection.ConnectionState.connStateDisconnectPending
                        If intLastReadState <> Connection.ConnectionState.connStateDisconnectPending Then
                            intLastReadState = Connection.ConnectionState.connStateDisconnectPending
                            queTNCEvents.Enqueue("*** Disconnect pending" & vbCr)
                        End If
                End Select
            End While

            ' Recv is called only while the latest event says connected.
            If intReadState = Connection.ConnectionState.connStateConnected Then

                'Read from connection, and put into recvData buffer.
                Dim count As Integer = objConnection.Recv(bytBuffer, False)
                ' Recv returned the number of bytes it placed at the start of the reused
                ' bytBuffer; 0 means nothing arrived.
                If count > 0 Then
                    ' Copied into a right-sized array because bytBuffer is overwritten on the next
                    ' poll. For 37 bytes, bytRecvData has indexes 0 to 36.
                    Dim bytRecvData(count - 1) As Byte
                    For intCount As Integer = 0 To count - 1
                        bytRecvData(intCount) = bytBuffer(intCount)
                    Next

                    ' When TryEnqueueBoundedP2PInput returns False, the input counts as over the
                    ' limit: it is logged, the link is disconnected and the poll ends.
                    If Not TryEnqueueBoundedP2PInput(queReceivedData, bytRecvData) Then
                        EventsLog("*** Packet KISS input queue limit exceeded. Disconnecting.", True)
                        Disconnect(True)
                        tmrPoll.Enabled = True
                        Return
                    End If
                    KeepAlive()
                    RaiseEvent BytesReceived(objConnection.bytesReceived)
                End If

                ' Either counter changing raises BytesSent and a status line; the BytesReceived
                ' event above fires only when data was read.
                If (objConnection.bytesReceived <> intBytesReceived) Or (objConnection.bytesSent <> intBytesSent) Then
                    RaiseEvent BytesSent(objConnection.bytesSent)
                    queTNCStatus.Enqueue("Received: " & objConnection.bytesReceived & "  Sent: " & objConnection.bytesSent)
                    intBytesReceived = objConnection.bytesReceived
                    intBytesSent = objConnection.bytesSent
                End If

            End If

            ' Re-arms the one-shot timer after the work is done, so the next poll starts 100 ms
            ' after this one ends.
            tmrPoll.Enabled = True
        End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Brings the TNC up in a fixed order: serial port (skipped for TCP), TNC type settings, KISS
    ''' driver, then the connection and poll timer. Returns True at once when already initialized.
    ''' The strSerialPort and intSerialBaud arguments are used only for the raw serial port.
    ''' </summary>
    Public Function Open(ByVal strSerialPort As String, ByVal intSerialBaud As Integer) As Boolean Implements IPacketTNC.Open
        Support.pktLogFile = strLogsDirectory & "AX25TNCLog.log"

        If blnInitialized Then
            Return True
        End If


        ' Unlike the "=" tests elsewhere, StartsWith is case-sensitive here, so only a port name
        ' beginning with uppercase "TCP" skips the raw serial open.
        If Not strPacketTNCSerialPort.StartsWith("TCP") Then
            If Not InitializeSerialPort(strSerialPort, intSerialBaud) Then
                Return False
            End If
        End If


        'Initialize TNC
        If Not InitializeTNC(strPacketTNCType) Then
            ' InitializeTNC must run before InitializeKISSDriver because it fills strEscapeChars,
            ' which the driver applies to the COMPort.
            Return False
        End If

        'Initialize KISS driver software
        If Not InitializeKISSDriver() Then
            Return False
        End If

        ' objDLProvider and objConnectionParamBuf exist only after InitializeKISSDriver succeeded,
        ' so this line must follow it.
        objConnection = objDLProvider.CreateConnection(objConnectionParamBuf)

        ' Handlers are attached before the timer starts, so no event is lost before the first
        ' poll.
        AddHandler objConnection.registerStateHandlersFull.ReportConnectionEvents, AddressOf ConnectionEventHandler
        AddHandler objConnection.registerIndicationHandlers.ReportIndicationEvents, AddressOf IndicationEventHandler

        objLastChannelEventTime = Now

        ' Created disabled and one-shot; Start below fires the first poll, and each poll re-arms
        ' the next.
        tmrPoll = New Timers.Timer
        tmrPoll.Interval = 100
        tmrPoll.Enabled = False
        tmrPoll.AutoReset = False
        AddHandler tmrPoll.Elapsed, AddressOf OnPoll

        ' Set before the timer starts so a second Open call returns True without rebuilding the
        ' chain.
        blnInitialized = True

        tmrPoll.Start()

        Return True

    End Function

    ''' <summary>
    ''' Returns one queued byte array per call, in arrival order, or Nothing when the queue is
    ''' empty; a caller must loop to drain all pending data.
    ''' </summary>
    Public Function DataReceived() As Byte() Implements IPacketTNC.DataReceived
        If queReceivedData.Count > 0 Then
            KeepAlive()
            Return CType(queReceivedData.Dequeue, Byte())
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Data is silently dropped when there is no connection or the link is down; no error is
    ''' raised.
    ''' </summary>
    Public Sub DataToSend(bytData() As Byte) Implements IPacketTNC.DataToSend
        If objConnection Is Nothing Then
            Exit Sub
        End If

        If Not objConnection.isConnected Then
            Exit Sub
        End If

        ' Send hands the whole array to the connection, which splits it into frames under the
        ' maxIFrame and window limits set in InitializeKISSDriver.
        objConnection.Send(bytData)
        KeepAlive()

    End Sub


    Public Sub SendStationId() Implements IPacketTNC.SendStationId

    End Sub

    Public Sub SendTest() Implements IPacketTNC.SendTest

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread for each DataReceived event on the raw serial port. It appends
    ''' the bytes as text to a buffer and removes each complete CR-terminated line, keeping a
    ''' trailing partial line for the next event.
    ''' </summary>
    Private Sub SerialPortRead() Handles objSerial.DataReceived
        ' Static, so text after the last CR survives until more bytes complete the line.
        Static strBuffer As String = ""
        Dim Count As Integer, intCount As Integer

        Try
            Count = objSerial.BytesToRead

            If Count > 0 Then
                'We have some bytes to read
                Dim data(Count - 1) As Byte
                objSerial.Read(data, 0, Count)
                ' A count of -1 passed to GetString covers the whole array.
                strBuffer = strBuffer & GetString(data, 0, -1)

                intCount = strBuffer.IndexOf(vbCr)
                Do Until intCount = -1
                    Dim strData As String
                    strData = strBuffer.Substring(0, 1 + intCount)
                    ' For "AB" & vbCr & "C", intCount is 2, so strData is "AB" & vbCr and the
                    ' buffer keeps "C".
                    If strBuffer.Length > 1 + intCount Then
                        strBuffer = strBuffer.Substring(1 + intCount, strBuffer.Length - (intCount + 1))
                    Else
                        strBuffer = ""
                    End If
                    intCount = strBuffer.IndexOf(vbCr)
                Loop
                KeepAlive()
            End If
        Catch ex As Exception
            'Do nothing
            Exceptions("PacketKISS.SerialPortRead exception: " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Stamps objLastChannelEventTime with the current time; called on every receive, dequeue and
    ''' send.
    ''' </summary>
    Public Sub KeepAlive()
        objLastChannelEventTime = Now
    End Sub

    ''' <summary>
    ''' Writes text to the raw serial port, adding a CR unless blnNoCR is True, then waits intDelay
    ''' ms (300 by default) while still pumping UI messages. Write errors go to the Exceptions log.
    ''' </summary>
    Private Sub SerialPortWriteLine(ByVal strText As String,
                            Optional ByVal intDelay As Integer = 300,
                            Optional blnNoCR As Boolean = False)

        Try
            If blnNoCR = False Then
                objSerial.Write(strText & vbCr)
            Else
                objSerial.Write(strText)
            End If
            DoDelay(intDelay)
        Catch ex As Exception
            'Do nothing
            Exceptions("PacketKISS.SerialPortWriteLine exception: " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Waits without freezing the UI by pumping Windows messages every 10 ms until the deadline
    ''' passes; a 300 ms delay takes about 30 rounds.
    ''' </summary>
    Private Sub DoDelay(ByVal intDelay As Integer)
        Dim datDelay As DateTime = Now.AddMilliseconds(intDelay)
        ' The loop ends only once Now is past the deadline, so a zero or negative delay still runs
        ' one round.
        Do Until datDelay < Now
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub


End Class

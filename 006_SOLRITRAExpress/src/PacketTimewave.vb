Option Compare Text

Imports System.Threading
Imports System.Timers
Imports System.IO.Ports

''' <summary>
''' Implements IPacketTNC for the modem's host mode. Callers queue commands and data, and a 333 ms
''' timer does all serial writing and all frame parsing. Blocking waits such as
''' WaitOnHostCommandResponse poll fields that the timer thread fills in.
''' </summary>
Public Class PacketTimewave
    Implements IPacketTNC

    ''' <summary>
    ''' Frame type bytes are the second byte of every host-mode frame after SOH.
    ''' ProcessReceivedFrame switches on the same values written as literals, and the Port2 variants
    ''' carry one extra header byte before the payload.
    ''' </summary>
    Private Const Command As Byte = &H4F
    Private Const DataOut As Byte = &H20
    Private Const DataIn As Byte = &H30
    Private Const Report As Byte = &H50
    Private Const Link As Byte = &H5F
    Private Const Status As Byte = &H40
    ''' <summary>
    ''' SOH opens a frame and ETB closes it. DLE marks the next byte as literal data, so an SOH, DLE
    ''' or ETB inside the payload is not read as framing.
    ''' </summary>
    Private Const SOH As Byte = &H1
    Private Const DLE As Byte = &H10
    Private Const ETB As Byte = &H17
    Private Const Port2DataOut As Byte = &H2E
    Private Const Port2DataIn As Byte = &H3E
    Private Const Port2Status As Byte = &H4E
    Private Const Port2Report As Byte = &H5E

    ''' <summary>
    ''' Set only by Abort. Once set, OnPoll discards queued outgoing blocks on every tick and
    ''' incoming data frames are dropped. Wait loops also return at once.
    ''' </summary>
    Private blnAbort As Boolean
    ''' <summary>
    ''' This is the outgoing flow-control gate. PollOutgoing clears it after writing one data frame,
    ''' and only a link report starting with "XX" sets it again, so at most one data frame is in
    ''' flight. Open sets it first, after the PA and HB commands.
    ''' </summary>
    Private blnClearToSend As Boolean
    Private blnConnected As Boolean
    ''' <summary>
    ''' When false, incoming bytes are appended raw to strCommandResponse. When true, they are
    ''' parsed as SOH/ETB frames. HostCommand and PollOutgoing do nothing while it is false.
    ''' </summary>
    Private blnHostMode As Boolean
    ''' <summary>
    ''' True only for a PK-900 at 9600 air baud. It makes PollOutgoing use the three-byte port-2
    ''' data header.
    ''' </summary>
    Private blnUsePort2 As Boolean
    Private bytCommandHeader() As Byte = {SOH, Command}
    Private bytDataHeader() As Byte = {SOH, DataOut}
    ''' <summary>
    ''' The third byte of the port-2 header matches the offset of 3 that ProcessReceivedFrame uses
    ''' to strip the header from incoming port-2 data frames.
    ''' </summary>
    Private bytExtDataHeader() As Byte = {SOH, Port2DataOut, Asc("A")}
    Private bytETB() As Byte = {ETB}
    Private bytExitHostMode() As Byte = {SOH, SOH, &H4F, &H48, &H4F, &H4E, ETB}
    Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0}
    ''' <summary>
    ''' This is a complete five-byte "CO" command frame. PollOutgoing writes it about every half
    ''' second to draw status reports from the modem.
    ''' </summary>
    Private bytPacketStatusRequest() As Byte = {SOH, Command, Asc("C"), Asc("O"), ETB}
    ''' <summary>
    ''' Overwritten from each status report and incremented for each data frame sent.
    ''' </summary>
    Private intPacketsOutstanding As Integer
    ''' <summary>
    ''' Raw payload byte counts before DLE escaping. They are reported in status lines and through
    ''' the BytesSent and BytesReceived events, and both are reset to zero when a connection report
    ''' arrives.
    ''' </summary>
    Private intPosted As Integer
    Private intReceived As Integer
    ''' <summary>
    ''' Serialises PollOutgoing. Timer ticks can overlap on thread-pool threads, and two ticks
    ''' interleaving writes would corrupt frames on the port.
    ''' </summary>
    Private objPollOutgoingLock As New Object
    Private WithEvents objSerial As SerialPort
    Private WithEvents tmrPoll As Timers.Timer
    ''' <summary>
    ''' These are synchronized queues because they cross threads. The serial event thread fills
    ''' quePortInput and the timer drains it. Callers of DataToSend fill queDataBlockOut, and the
    ''' timer drains it and fills queDataBlocksReceived for DataReceived.
    ''' </summary>
    Private queDataBlockOut As Queue = Queue.Synchronized(New Queue)
    Private queDataBlocksReceived As Queue = Queue.Synchronized(New Queue)
    Private quePortInput As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' Written by the timer thread as responses arrive and polled by the wait functions on the
    ''' caller's thread. Clearing it before sending is what lets a wait tell a new response from an
    ''' old one.
    ''' </summary>
    Private strCommandResponse As String = ""
    ''' <summary>
    ''' Single pending-command slot. A second HostCommand before the next poll replaces the first,
    ''' and PollOutgoing empties it after writing.
    ''' </summary>
    Private strCommandToSend As String = ""
    Private strErrorDescription As String = ""
    Private strRemoteCallsign As String = ""

    Public Event BytesSent As IPacketTNC.TNCBytesSentEventHandler Implements IPacketTNC.TNCBytesSent

    Public Event BytesReceived As IPacketTNC.TNCBytesReceivedEventHandler Implements IPacketTNC.TNCBytesReceived

    ''' <summary>
    ''' Only raises the flag. The timer and the wait loops act on it.
    ''' </summary>
    Public Sub Abort() Implements IPacketTNC.Abort

        blnAbort = True

    End Sub

    ''' <summary>
    ''' Teardown runs in a set order. The poll handler is detached and the timer stopped first, so
    ''' no tick writes to a closing port. Then the exit-host-mode bytes are written while the port
    ''' is still open, and only then is the port closed and disposed. Each step has its own empty
    ''' Catch so one failure does not stop the rest.
    ''' </summary>
    Public Sub Close() Implements IPacketTNC.Close

        If tmrPoll IsNot Nothing Then
            Try
                RemoveHandler tmrPoll.Elapsed, AddressOf OnPoll
            Catch
            End Try
            Try
                tmrPoll.Stop()
            Catch
            End Try
            Try
                tmrPoll.Close()
            Catch
            End Try
            tmrPoll = Nothing
        End If

        If objSerial IsNot Nothing Then
            If objSerial.IsOpen Then
                Try
                    objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
                Catch
                    Exceptions("[PacketTimewave.Close] Error writing exit host mode: " & Err.Description, False)
                End Try
                ' The pauses give the exit bytes time to leave the port before Close and give the
                ' port time to release before Dispose.
                Thread.Sleep(100)
                Try
                    objSerial.Close()
                Catch
                End Try
                Thread.Sleep(100)
            End If
            Try
                RemoveHandler objSerial.DataReceived, AddressOf DataReceivedEvent
            Catch
            End Try
            Try
                objSerial.Dispose()
                RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "-")
            Catch
            End Try
            objSerial = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Builds one CO host command with zero, one or two relays joined by VIA and a comma, then
    ''' blocks up to five seconds for a response starting with "CO" or equal to "OK". The callsign
    ''' loses any "-0", so "N0CALL-0" is stored and called as "N0CALL".
    ''' </summary>
    Public Sub Connect(strRemoteCallsign As String, Optional strRelayOne As String = "", Optional strRelayTwo As String = "", Optional strConnectionType As String = "Direct") Implements IPacketTNC.Connect

        ' Timewave doesn't support resetting the host mode prior to connecting.

        Me.strRemoteCallsign = strRemoteCallsign.Replace("-0", "")

        If strRelayOne = "" And strRelayTwo = "" Then
            HostCommand("CO" & Me.strRemoteCallsign)
        ElseIf strRelayOne <> "" And strRelayTwo = "" Then
            HostCommand("CO" & Me.strRemoteCallsign & " VIA " & strRelayOne)
        ElseIf strRelayOne <> "" And strRelayTwo <> "" Then
            HostCommand("CO" & Me.strRemoteCallsign & " VIA " & strRelayOne & ", " & strRelayTwo)
        End If

        ' The command is only queued. OnPoll writes it on its next tick, and
        ' ProcessCommandResponse sets the response the wait looks for.
        WaitOnHostCommandResponse("CO")

    End Sub

    ''' <summary>
    ''' Always sends the same DI command regardless of blnHardDisconnect. It waits up to five
    ''' seconds for a response starting with "DI" or equal to "OK".
    ''' </summary>
    Public Sub Disconnect(Optional blnHardDisconnect As Boolean = False) Implements IPacketTNC.Disconnect

        ' Timewave ignores the request for a hard disconnect.

        HostCommand("DI")
        WaitOnHostCommandResponse("DI")

    End Sub

    Public Function ErrorDescription() As String Implements IPacketTNC.ErrorDescription

        Return strErrorDescription

    End Function

    ''' <summary>
    ''' Any earlier timer and port are torn down first, so calling Open again starts fresh. The port
    ''' is configured from the shared settings strPacketTNCSerialPort and intPacketSerialPortBaud.
    ''' Returns True only when the modem answers the HO command with a response starting with
    ''' "HO$01".
    ''' </summary>
    Public Function Open(strserialport As String, intserialbaud As Integer) As Boolean Implements IPacketTNC.Open

        If tmrPoll IsNot Nothing Then
            Try
                tmrPoll.Stop()
            Catch
            End Try
            Try
                tmrPoll.Close()
            Catch
            End Try
            tmrPoll = Nothing
        End If

        If objSerial IsNot Nothing Then
            Try
                If objSerial.IsOpen Then
                    objSerial.Close()
                End If
                Try
                    objSerial.Dispose()
                Catch
                End Try
            Catch
            End Try
            objSerial = Nothing
        End If

        ' Open the serial port.
        Try
            objSerial = New SerialPort
            ' The handler is attached before Open so no received byte is missed.
            ' ReceivedBytesThreshold of 1 raises the event for every arriving byte.
            AddHandler objSerial.DataReceived, AddressOf DataReceivedEvent
            objSerial.PortName = strserialport
            ' ReceivedBytesThreshold stays at its default of 1: Mono's setter throws.
            objSerial.BaudRate = intserialbaud
            objSerial.DataBits = 8
            objSerial.StopBits = StopBits.One
            objSerial.Parity = Parity.None
            objSerial.Handshake = Handshake.None
            objSerial.RtsEnable = True
            objSerial.DtrEnable = True
            ' SerialPort.Open throws when the port cannot be opened; the first four failures are
            ' retried, and the fifth ends in the Catch below.
            For intTries As Integer = 1 To 5
                RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "?")
                Try
                    objSerial.Open()
                    RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "+")
                Catch When intTries < 5
                End Try
                If objSerial.IsOpen Then Exit For
                Thread.Sleep(90)
            Next
            ' Both failure paths report to the events queue, dispose the port and return False.
            ' The timer is not started on either path.
            If Not objSerial.IsOpen Then
                queTNCEvents.Enqueue("*** Failed to open serial port on " & strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr)
                Exceptions("[PacketTimewave.Open] Failed to open serial port on " & strPacketTNCSerialPort, True)
                Try
                    objSerial.Dispose()
                Catch
                End Try
                objSerial = Nothing
                Return False
            End If
        Catch
            queTNCEvents.Enqueue("*** Failed to open serial port on " & strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr)
            strErrorDescription = Err.Description
            Exceptions("[PacketTimewave.Open] " & Err.Description, True)
            Try
                objSerial.Dispose()
            Catch
            End Try
            objSerial = Nothing
            Return False
        End Try

        ' Initiate a timer to poll the serial port queue.
        tmrPoll = New Timers.Timer
        tmrPoll.Interval = 333
        tmrPoll.Enabled = False
        tmrPoll.AutoReset = True
        AddHandler tmrPoll.Elapsed, AddressOf OnPoll
        tmrPoll.Start()

        blnUsePort2 = False
        If strPacketTNCModel = "PK-900" And intPacketAirDataRate = 9600 Then
            blnUsePort2 = True
        End If

        ' Go directly to host mode.
        Try
            ' The plain-text command is written directly, since host-mode framing is not active
            ' yet.
            objSerial.Write("HOST ON" & vbCr)
        Catch
            Exceptions("[PacketTimewave.Open] Error writing HOST ON command: " & Err.Description, False)
        End Try
        Thread.Sleep(200)
        ' Set optimistically so HostCommand accepts "HO" and incoming bytes are parsed as frames.
        ' It is reverted below if the check fails.
        blnHostMode = True

        HostCommand("HO")
        ' Passing "--" as the match means only a response starting with "HO$01" yields "HO". A
        ' plain "OK", any other response or a seven-second timeout leaves host mode off.
        Dim strResponse As String = WaitOnHostCommandResponse("--", 7)
        If strResponse <> "HO" Then
            blnHostMode = False
        End If
        If Not blnHostMode Then
            Exceptions("[PacketTimewave.Open] " & strPacketTNCType & "/" & strPacketTNCModel & " failed to enter host mode. Response to HO cmd: " & strResponse, True)
            Close()
            Return False
        End If
        queTNCEvents.Enqueue("*** " & strPacketTNCModel & " TNC opened" & vbCr)

        ' PA and HB are each awaited in turn before data is allowed. Setting blnClearToSend only
        ' after both means no data frame can precede them.
        HostCommand("PA")
        WaitOnHostCommandResponse("PA")
        HostCommand("HB")
        WaitOnHostCommandResponse("HB")
        blnClearToSend = True

        Return True

    End Function

    ''' <summary>
    ''' Returns one received data block per call in arrival order, or Nothing when none is waiting.
    ''' In script mode the blocks include "CONNECTED TO" lines added by ProcessConnectionReports.
    ''' </summary>
    Public Function DataReceived() As Byte() Implements IPacketTNC.DataReceived

        Dim bytData() As Byte

        If queDataBlocksReceived.Count > 0 Then
            bytData = queDataBlocksReceived.Dequeue
        Else
            bytData = Nothing
        End If

        Return bytData

    End Function

    ''' <summary>
    ''' Splits the payload into blocks of at most 128 bytes and DLE-escapes each one. Every escaped
    ''' block goes on queDataBlockOut as its own frame body for PollOutgoing. intPosted counts the
    ''' bytes before escaping. An empty array queues nothing.
    ''' </summary>
    Public Sub DataToSend(bytData() As Byte) Implements IPacketTNC.DataToSend

        intPosted += bytData.Count

        ' Create a queue for data to send.
        Dim queData As New Queue
        ' For example, 300 bytes gives two full 128-byte blocks and a 44-byte remainder, for three
        ' blocks in all.
        Dim intBlocks As Integer = bytData.Length \ 128
        Dim intBytesLeft As Integer = bytData.Length Mod 128
        Dim i As Integer
        If intBlocks > 0 Then
            For i = 0 To intBlocks - 1
                Dim bytNewData(127) As Byte
                Array.Copy(bytData, i * 128, bytNewData, 0, 128)
                queData.Enqueue(bytNewData)
            Next
        End If
        If intBytesLeft > 0 Then
            Dim bytNewData(intBytesLeft - 1) As Byte
            Array.Copy(bytData, intBlocks * 128, bytNewData, 0, intBytesLeft)
            queData.Enqueue(bytNewData)
        End If

        ' Frame the data and copy framed data to the frame queue.  DLE insert any SOH, DLE or ETB byte.
        Do Until queData.Count = 0
            Dim bytData2() As Byte
            Try
                bytData2 = queData.Dequeue
            Catch
                Exit Sub
            End Try
            ' The array has Length * 2 + 1 slots. That is enough even if every byte needs a DLE in
            ' front, and the ReDim below trims it to the bytes actually used. For example, the
            ' block 41 01 42 encodes to 41 10 01 42.
            Dim bytFramedData(bytData2.Length * 2) As Byte
            Dim intIndex As Integer = 0
            For Each bytEncode As Byte In bytData2
                Select Case bytEncode
                Case SOH
                    bytFramedData(intIndex) = DLE
                    intIndex += 1
                    bytFramedData(intIndex) = SOH
                    intIndex += 1
                Case DLE
                    bytFramedData(intIndex) = DLE
                    intIndex += 1
                    bytFramedData(intIndex) = DLE
                    intIndex += 1
                Case ETB
                    bytFramedData(intIndex) = DLE
                    intIndex += 1
                    bytFramedData(intIndex) = ETB
                    intIndex += 1
                Case Else
                    bytFramedData(intIndex) = bytEncode
                    intIndex += 1
                End Select
            Next
            ReDim Preserve bytFramedData(intIndex - 1)
            queDataBlockOut.Enqueue(bytFramedData)
        Loop

    End Sub

    Public Sub SendStationId() Implements IPacketTNC.SendStationId
        ' Not supported by Timewave TNCs.
    End Sub

    Public Sub SendTest() Implements IPacketTNC.SendTest
        ' Not supported by Timewave TNCs.
    End Sub

    '---- Private methods below -------------------------------------------------------------------------------------------------------

    Private Sub DataReceivedEvent(s As Object, e As SerialDataReceivedEventArgs)
        ' The serial port received data event. This is called only when the number of bytes set by ReceivedBytesThreshold
        ' are available (normally 1).
        Try
            ' This runs on the serial port's own thread. It only copies the available bytes into
            ' quePortInput, and all parsing is left to the timer so frame state is touched by one
            ' thread. Any failure drops that read.
            If objSerial Is Nothing Then Exit Sub
            If Not objSerial.IsOpen Then Exit Sub
            Dim intBytes As Integer
            Try
                intBytes = objSerial.BytesToRead
            Catch
                Exceptions("[PacketTimewave.DataReceivedEvent] Error reading serial data: " & Err.Description, False)
                Exit Sub
            End Try
            Dim bytData(intBytes - 1) As Byte
            Dim intBytesRead As Integer
            Try
                intBytesRead = objSerial.Read(bytData, 0, intBytes)
            Catch
                Exceptions("[PacketTimewave.DataReceivedEvent] Error reading serial data: " & Err.Description, False)
                Exit Sub
            End Try
            If intBytesRead <> intBytes Then Exceptions("[PacketHost.DataReceivedEvent] Byte count received does not match byte count expected", True)
            quePortInput.Enqueue(bytData)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing outside host mode. It clears the old response so a later wait cannot match
    ''' stale text.
    ''' </summary>
    Private Sub HostCommand(strCommand As String)

        If Not blnHostMode Then Exit Sub

        ' The serial port write must occur on the serial port thread so we simply queue the commands and the OnPoll
        ' method will write them when it runs as required.

        strCommandResponse = ""
        strCommandToSend = strCommand

    End Sub

    ''' <summary>
    ''' Writes a plain CR-terminated command outside host mode. It returns True without writing when
    ''' aborted, False in host mode or on a write error, and True after about a tenth of a second of
    ''' DoEvents pauses.
    ''' </summary>
    Private Function NonHostCommand(strCommand As String) As Boolean

        If blnAbort Then Return True
        If blnHostMode Then Return False

        strCommandResponse = ""

        Try
            objSerial.Write(strCommand & vbCr)
        Catch
            Exceptions("[PacketTimewave.NonHostCommand] Error writing command: " & Err.Description, False)
            Return False
        End Try

        ' Allow the outgoing data to be written by the OnPoll method.

        For tenth As Integer = 0 To 10
            Application.DoEvents()
            Thread.Sleep(10)
        Next

        Return True

    End Function

    ''' <summary>
    ''' Each tick parses input first and then writes at most one item. A received link report can
    ''' therefore reopen blnClearToSend before the outgoing check in the same tick.
    ''' </summary>
    Private Sub OnPoll(s As Object, e As ElapsedEventArgs)

        If blnAbort Then
            queDataBlockOut.Clear()
        End If

        ' Since we have a timer running, we must run all of the work in a subroutine so that all of the variables are local.

        ' Mono raises no DataReceived event for a serial port; there the port is read on this tick.
        If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso objSerial IsNot Nothing AndAlso objSerial.IsOpen AndAlso objSerial.BytesToRead > 0 Then DataReceivedEvent(objSerial, Nothing)
        SyncLock objPollOutgoingLock
            ProcessDataReceivedQueue()
        End SyncLock
        PollOutgoing()

    End Sub

    ''' <summary>
    ''' Each tick does three things in order. It writes a status request when its half-second
    ''' deadline has passed. It then writes the pending command and stops, or else writes one queued
    ''' data frame if blnClearToSend allows. A data frame is framed as header, escaped body and ETB,
    ''' and it closes the gate and raises BytesSent with the running posted total.
    ''' </summary>
    Private Sub PollOutgoing()

        SyncLock objPollOutgoingLock

            Try

                ' Static, so the deadline persists across ticks. It is initialised once on the
                ' first call.
                Static dtmStatusRequest As DateTime = Now.AddMilliseconds(500)

                ' Every half second, request status.

                If Not blnHostMode Or objSerial Is Nothing Then Exit Sub
                If Not objSerial.IsOpen Then Exit Sub

                If dtmStatusRequest < Now Then
                    dtmStatusRequest = Now.AddMilliseconds(500)
                    objSerial.Write(bytPacketStatusRequest, 0, 5)
                End If

                ' If there is a command to send do so immediately. do not wait for clear to send.  Commands are only sent in
                ' response to an interactive request such as "Connect", "Disconnect" or "Stop Send". Because we are already
                ' in the process of disconnecting or the user wants to interactively stop the send, we don't care about locks
                ' we simply want to send the command.

                If strCommandToSend <> "" Then
                    objSerial.Write(bytCommandHeader, 0, 2)
                    objSerial.Write(strCommandToSend)
                    objSerial.Write(bytETB, 0, 1)
                    strCommandToSend = ""
                    Exit Sub
                End If

                If queDataBlockOut.Count = 0 Then Exit Sub
                If Not blnClearToSend Then Exit Sub

                Dim bytData() As Byte
                Try
                    bytData = queDataBlockOut.Dequeue
                Catch
                    Exit Sub
                End Try

                If blnUsePort2 Then
                    objSerial.Write(bytExtDataHeader, 0, 3)
                Else
                    objSerial.Write(bytDataHeader, 0, 2)
                End If
                objSerial.Write(bytData, 0, bytData.Length)
                objSerial.Write(bytETB, 0, 1)
                RaiseEvent BytesSent(intPosted)
                blnClearToSend = False
                intPacketsOutstanding += 1

            Catch
                Exceptions("PacketHost.PollOutgoing: " & Err.Description, True)
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' A CO frame of eight or more characters carries a status report and goes to
    ''' ProcessStatusReports without setting strCommandResponse. Any other command frame becomes the
    ''' response the wait functions look for.
    ''' </summary>
    Private Sub ProcessCommandResponse(strResponse As String)

        If strResponse.StartsWith("CO") And strResponse.Length >= 8 Then
            ProcessStatusReports(strResponse)
            Exit Sub
        End If

        strCommandResponse = strResponse

        Exit Sub

    End Sub

    ''' <summary>
    ''' The text is matched without regard to case. "CONNECTED TO" resets the byte counters and
    ''' marks the link up, and in script mode it also passes the text from that phrase onward,
    ''' upper-cased with a CR, to the data queue. "DISCONNECTED" marks the link down, resets the
    ''' shared script and relay state and posts final counts.
    ''' </summary>
    Private Sub ProcessConnectionReports(strStatus As String)

        Dim intConnectedIndex As Integer = strStatus.ToUpper.IndexOf("CONNECTED TO")
        If intConnectedIndex <> -1 Then
            queTNCEvents.Enqueue("*** " & strStatus.Trim & vbCr)
            intPosted = 0
            intReceived = 0
            blnConnected = True
            If blnInScript Then
                ' Only update the received queue if we are in script mode.
                queDataBlocksReceived.Enqueue(GetBytes(strStatus.Substring(intConnectedIndex).ToUpper & vbCr))
            End If
        ElseIf strStatus.ToUpper.IndexOf("DISCONNECTED") <> -1 Then
            queTNCEvents.Enqueue("*** Disconnected at " & TimeStampText(True) & vbCr)
            blnConnected = False
            blnInScript = False
            strRelayOne = ""
            strRelayTwo = ""
            intConnectScriptLines = 0
            intConnectScriptPtr = -1
            queTNCStatus.Enqueue("Received: " & intReceived.ToString & "  Posted: " & intPosted.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Frame state lives in Static variables, so a frame split across several serial reads is
    ''' rebuilt over successive ticks. A new SOH restarts the buffer. Bytes arriving outside a
    ''' frame, when the upper bound is 0, are discarded.
    ''' </summary>
    Private Sub ProcessDataReceivedQueue()

        Static bytHostFrame(10000) As Byte
        Static blnDataLinkEscape As Boolean
        Static intHostFrameUpperBound As Integer = 0

        Do Until quePortInput.Count = 0
            Dim bytData() As Byte
            Try
                bytData = quePortInput.Dequeue
            Catch
                Exit Sub
            End Try
            For Each bytValue As Byte In bytData
                If Not blnHostMode Then
                    ' Process in non host mode.  Don't parse frames. Simply process each character.
                    strCommandResponse &= Chr(bytValue)
                Else
                    ' Otherwise process the frames.

                    If bytValue = DLE And Not blnDataLinkEscape Then
                        blnDataLinkEscape = True
                        GoTo AnotherCharacter
                    ElseIf bytValue = SOH And Not blnDataLinkEscape Then
                        intHostFrameUpperBound = 0
                        bytHostFrame(intHostFrameUpperBound) = bytValue
                        intHostFrameUpperBound += 1
                    ElseIf bytValue = ETB And Not blnDataLinkEscape Then
                        ' The ETB is stored at the upper-bound index, and that index is handed on.
                        ' So for the frame SOH 30 41 42 ETB the bound is 4 and the payload spans
                        ' indexes 2 to 3.
                        bytHostFrame(intHostFrameUpperBound) = bytValue
                        If intHostFrameUpperBound <> 0 Then ProcessReceivedFrame(bytHostFrame, intHostFrameUpperBound)
                        intHostFrameUpperBound = 0
                    Else
                        blnDataLinkEscape = False
                        If intHostFrameUpperBound <> 0 Then
                            ' Stopping one slot short of the end leaves room for the ETB that the
                            ' line above stores at the upper-bound index.
                            If intHostFrameUpperBound >= bytHostFrame.Length - 1 Then
                                ' Frame too long for the buffer; drop it and wait for the next SOH.
                                intHostFrameUpperBound = 0
                            Else
                                bytHostFrame(intHostFrameUpperBound) = bytValue
                                intHostFrameUpperBound += 1
                            End If
                        End If
                    End If
                End If
AnotherCharacter:
            Next
        Loop

    End Sub

    ''' <summary>
    ''' The only link report acted on is one starting with "XX", which reopens the outgoing gate
    ''' after a sent data frame.
    ''' </summary>
    Private Sub ProcessLinkReports(strLinkReport As String)

        If strLinkReport.StartsWith("XX") Then
            blnClearToSend = True
        End If

        Exit Sub

    End Sub

    ''' <summary>
    ''' bytHostFrame(1) is the frame type. Text frames pass the bytes from index 2, or from 3 for
    ''' port-2 types, to GetString. Data frames are stripped by RemoveFrame, counted and queued for
    ''' DataReceived. If the bounded enqueue fails, the link is torn down and the frame is dropped.
    ''' </summary>
    Private Sub ProcessReceivedFrame(ByRef bytHostFrame() As Byte, intHostFrameUpperBound As Integer)

        ' The following frames are expected from the TNC.
        ' 01 2E   - Port 2 Data out behaves like 01 20 but is only applicable when 9600 Baud on port 1 and port 2 is not busy.
        ' 01 30   - Data In DataFrames contain up to 128 bytes of data.
        ' 01 4F   - Command Status (Host command).
        ' 01 50   - Connect Status.
        ' 01 5E   - Port 2 Connect Status is only applicable when 9600 Baud on port 1 and port 2 is not busy.
        ' 01 5F   - Link Status (Used to poll connect report and control data outgoing).
        ' 01 4E   - Poll Port 2 Packet Status when 9600 Baud on port 1 and port 2 is not busy.

        Select Case bytHostFrame(1)
        Case &H4F
            ProcessCommandResponse(GetString(bytHostFrame, 2, intHostFrameUpperBound - 1))
        Case &H30
            If blnAbort Then Exit Sub
            ' Offset 2 skips SOH and the type byte. The port-2 case below uses 3 to skip its extra
            ' header byte as well.
            Dim bytData() As Byte = RemoveFrame(bytHostFrame, intHostFrameUpperBound, 2)
            intReceived += bytData.Length
            If Not TryEnqueueBoundedP2PInput(queDataBlocksReceived, bytData) Then
                EventsLog("*** Timewave packet input queue limit exceeded. Disconnecting.", True)
                HostCommand("DI")
                Exit Sub
            End If
            RaiseEvent BytesReceived(intReceived)
        Case &H50
            ProcessConnectionReports(GetString(bytHostFrame, 2, intHostFrameUpperBound - 1))
        Case &H5F
            ProcessLinkReports(GetString(bytHostFrame, 2, intHostFrameUpperBound - 1))
        Case &H40
            ProcessStatusReports(GetString(bytHostFrame, 2, intHostFrameUpperBound - 1))
        Case &H2E
            ' Not implemented. Ignore.
        Case &H3E
            If blnAbort Then Exit Sub
            Dim bytData() As Byte = RemoveFrame(bytHostFrame, intHostFrameUpperBound, 3)
            intReceived += bytData.Length
            If Not TryEnqueueBoundedP2PInput(queDataBlocksReceived, bytData) Then
                EventsLog("*** Timewave packet input queue limit exceeded. Disconnecting.", True)
                HostCommand("DI")
                Exit Sub
            End If
            RaiseEvent BytesReceived(intReceived)
        Case &H5E
            ProcessConnectionReports(GetString(bytHostFrame, 3, intHostFrameUpperBound - 1))
        Case &H4E
            ProcessStatusReports(GetString(bytHostFrame, 3, intHostFrameUpperBound - 1))
        End Select

    End Sub

    ''' <summary>
    ''' The report text must be at least eight characters. Character 4 gives the outstanding packet
    ''' count and character 5 the retry count. Subtracting 48 turns an ASCII digit into its value,
    ''' so "3" becomes 3.
    ''' </summary>
    Private Sub ProcessStatusReports(strStatus As String)

        ' Many of our commands to the TNC cause it to return its complete status.

        If strStatus.Length < 8 Then Exit Sub

        intPacketsOutstanding = Asc(strStatus(4)) - 48
        Dim intRetry As Integer = Asc(strStatus(5)) - 48 '  This retry is unclear as to whether it is for this packet or global for all packets.

        Static strPreviousStatus As String
        Dim strStatus2 As String
        If Not blnConnected Then
            strStatus2 = "Received: " & intReceived.ToString & "  Posted: " & intPosted.ToString
        Else
            ' "Enqueued" counts every queued block as 128 bytes. It is an upper figure, since the
            ' last block of a send may be shorter and escaping adds bytes.
            strStatus2 = "Received: " & intReceived.ToString & "  Posted: " & intPosted.ToString & "  Enqueued: " & (queDataBlockOut.Count * 128).ToString & "  Retries: " & intRetry.ToString
        End If
        ' Status requests go out every half second, so a line is queued only when it differs from
        ' the last one queued.
        If strStatus2 <> strPreviousStatus Then
            strPreviousStatus = strStatus2
            queTNCStatus.Enqueue(strStatus2)
        End If

    End Sub

    ''' <summary>
    ''' Copies the indexes from intOffset up to one before the ETB. For a bound of 4 and offset 2,
    ''' that gives a two-byte array holding indexes 2 and 3.
    ''' </summary>
    Private Function RemoveFrame(ByRef bytHostFrame() As Byte, intHostFrameUpperBound As Integer, intOffset As Integer) As Byte()

        Dim i As Integer
        Dim bytData(intHostFrameUpperBound - intOffset - 1) As Byte '   -1 off end removes ETB.
        For i = intOffset To intHostFrameUpperBound - 1
            bytData(i - intOffset) = bytHostFrame(i)
        Next

        Return bytData

    End Function

    ''' <summary>
    ''' Tries escalating ways to get the modem to its plain command prompt, stopping at the first
    ''' one that WaitOnNonHostCommandResponse accepts. The steps are a single "*", Ctrl-C, the
    ''' exit-host-mode bytes, the bytExitKissMode bytes, eight "*" plus CR attempts, and a final
    ''' Ctrl-C. Any write error ends the attempt with False.
    ''' </summary>
    Private Function RecoverTNC() As Boolean

        ' Try to recover the TNC.
        strCommandResponse = ""


        If objSerial Is Nothing Then Return False

        Try

            ' Try the non-host method.
            Try
                objSerial.Write("*")
            Catch
                Exceptions("[PacketTimewave.RecoverTNC] Error writing recovery command: " & Err.Description, False)
                Return False
            End Try
            If WaitOnNonHostCommandResponse() Then Return True
            strCommandResponse = ""

            ' Try Ctrl-C.
            Try
                objSerial.Write(Chr(3))
            Catch
                Exceptions("[PacketTimewave.RecoverTNC] Error writing recovery command: " & Err.Description, False)
                Return False
            End Try
            If WaitOnNonHostCommandResponse() Then Return True

            ' Try the host exit method.
            Try
                objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
            Catch
                Exceptions("[PacketTimewave.RecoverTNC] Error writing recovery command: " & Err.Description, False)
                Return False
            End Try

            ' These two steps get two seconds each, against the one-second default elsewhere.
            If WaitOnNonHostCommandResponse(2) Then Return True

            Try
                objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
            Catch
                Exceptions("[PacketTimewave.RecoverTNC] Error writing recovery command: " & Err.Description, False)
                Return False
            End Try

            If WaitOnNonHostCommandResponse(2) Then Return True

            ' Try the extract sequence.
            For intAttempt As Integer = 1 To 8
                Try
                    objSerial.Write("*")
                Catch
                    Exceptions("[PacketTimewave.RecoverTNC] Error writing recovery command: " & Err.Description, False)
                    Return False
                End Try
                Thread.Sleep(200)
                Try
                    objSerial.Write(vbCr)
                Catch
                    Exceptions("[PacketTimewave.RecoverTNC] Error writing recovery command: " & Err.Description, False)
                    Return False
                End Try
                If WaitOnNonHostCommandResponse() Then Return True
            Next


            ' Try Cntrl-C.
            Try
                objSerial.Write(Chr(3))
            Catch
                Exceptions("[PacketTimewave.RecoverTNC] Error writing recovery command: " & Err.Description, False)
                Return False
            End Try
            If WaitOnNonHostCommandResponse() Then Return True

            Return False

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Polls the shared response every 10 ms until the timeout, with DoEvents keeping the window
    ''' responsive while the timer thread fills it in. It accepts a response that starts with
    ''' strMatch or is exactly "OK". A response starting with "HO$01" turns host mode on and returns
    ''' "HO". On timeout it logs and returns an empty string.
    ''' </summary>
    Private Function WaitOnHostCommandResponse(strMatch As String, Optional intTimeoutSeconds As Integer = 5) As String

        ' If timeout, return empty string. Otherwise, return received command response.
        ' After receiving a "CO", the TNC responds by "echoing" the command and a "status" report is returned from the
        ' TNC.  "CO" <cr> "*** CONNECTED to " <callsign> <old status>.
        ' After receiving a "DI" command, the TNC responds by "echoing" the command and a "status" report is returned.
        ' "DI" <cr> "*** DISCONNECTED" <status> "xxxx bytes sent" back to the computer running the multiprocessing software.

        Dim dtmTimeout As Date = Now.AddSeconds(intTimeoutSeconds)
        Do Until dtmTimeout < Now
            If strCommandResponse <> "" Then
                If strCommandResponse.StartsWith(strMatch) OrElse strCommandResponse = "OK" Then
                    Return strCommandResponse
                ElseIf strCommandResponse.StartsWith("HO$01") Then
                    blnHostMode = True
                    Return "HO"
                End If
            End If
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Exceptions("[PacketHost.WaitOnHostCommandResponse] " & strMatch & " Timed out", True)
        Return ""

    End Function

    ''' <summary>
    ''' Checks blnHostMode every 50 ms and gives up after five seconds.
    ''' </summary>
    Private Function WaitOnHostMode() As Boolean

        Dim dtmTimeout As Date = Now.AddSeconds(5)
        Do
            If dtmTimeout < Now Then Return False
            If blnHostMode Then Return True
            Thread.Sleep(50)
        Loop

    End Function

    ''' <summary>
    ''' Returns True as soon as the raw response contains "cmd:" in any case, or at once when
    ''' aborted. It returns False on "?WHAT" or "?BAD", which end the wait early, and also at the
    ''' timeout. With the default of 1, it waits one second from its start.
    ''' </summary>
    Private Function WaitOnNonHostCommandResponse(Optional intTimeoutSeconds As Integer = 1) As Boolean

        If blnAbort Then Return True
        Dim dtmTimeout As Date = Now
        Do Until dtmTimeout.AddMilliseconds(intTimeoutSeconds * 1000) <= Now
            If strCommandResponse = "" Then GoTo NextTry
            If strCommandResponse.ToUpper.IndexOf("?WHAT") <> -1 Or strCommandResponse.ToUpper.IndexOf("?BAD") <> -1 Then Exit Do
            If strCommandResponse.ToLower.IndexOf("cmd:") = -1 Then GoTo NextTry
            Return True
NextTry:        Thread.Sleep(50)
        Loop
        Return False

    End Function

End Class

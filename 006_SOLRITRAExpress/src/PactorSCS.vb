Option Compare Text

Imports System.IO.Ports
Imports System.Text
Imports System.Threading

''' <summary>
''' PactorSCS drives one modem over whichever transport OpenModemConnection opened: a serial
''' port or an IP*Works TCP socket. Every write goes through SendText or SendData, which pick
''' that transport. Before host mode, received bytes are scanned as text prompts; after it, they
''' are rebuilt into framed replies. Outgoing frames wait on two queues and leave one at a time
''' through SendNextFrame, normally driven by Poll. Under Option Compare Text, = and &lt;&gt; on
''' strings ignore case, but Contains, EndsWith and IndexOf on modem replies still match case
''' exactly.
''' </summary>
Public Class PactorSCS
    Implements IPactorTNC

    ''' <summary>
    ''' Set True when a reply frame passes its CRC check, and cleared each time a frame is sent
    ''' or repeated. For modems other than P4 types, SendNextFrame will not start a new frame
    ''' until it is True again. Poll resends the last frame if it stays False for more than five
    ''' seconds.
    ''' </summary>
    Private blnAcknowledged As Boolean
    ''' <summary>
    ''' The prompt flags below are set by StartupResponses on the receive thread and polled by
    ''' the waits in NonHostResponse and Startup. Each wait clears its own flag before sending,
    ''' so a prompt that arrived earlier cannot satisfy it.
    ''' </summary>
    Private blnAsteriskSeen As Boolean
    Private blnCmdSeen As Boolean
    ''' <summary>
    ''' blnDoWrapup asks Poll to run Wrapup, but Poll acts on it only once the link status is no
    ''' longer ARQ. blnDoingWrapup then blocks further wrapups until a link status report shows
    ''' ARQ again and clears it.
    ''' </summary>
    Private blnDoWrapup As Boolean
    Private blnDoingWrapup As Boolean
    Private blnErrorFlag As Boolean   ' Set True to raise TNCReadyState event in Poll
    ''' <summary>
    ''' Used as an on/off switch by TestTNC and set by FECCallsign and StartFECID. While it is
    ''' True, Poll sends #DD once dttFECTimer has passed.
    ''' </summary>
    Private blnFECSending As Boolean
    Private blnHold As Boolean
    ''' <summary>
    ''' Decides how both directions behave. When False, received bytes go to StartupResponses as
    ''' text, and Command, CommandImmediate and PostDataPacket queue nothing. When True,
    ''' received bytes are rebuilt into frames and commands are sent as frames.
    ''' </summary>
    Private blnHostMode As Boolean
    ''' <summary>
    ''' Set when the reply to the single SOH byte sent in Startup contains "INVALID"; Startup
    ''' waits up to two seconds for it.
    ''' </summary>
    Private blnHostSync As Boolean
    Private blnNoLicense As Boolean
    Private blnInvalidVersion As Boolean
    Private blnPacSeen As Boolean
    Private blnPeerToPeer As Boolean
    ''' <summary>
    ''' Set by the frame assembler when a reply on channel AA carries control byte 55. Poll
    ''' clears it and resends the last frame.
    ''' </summary>
    Private blnRepeatRequest As Boolean
    ''' <summary>
    ''' Set by StartFECID; on its next pass Poll clears it and runs FECCallsign.
    ''' </summary>
    Private blnStartFECID As Boolean
    Private blnPTCCValid As Boolean

    Private blnLogOutput As Boolean = False
    ''' <summary>
    ''' Per-frame byte counts are logged only when both this flag and blnDebugPactor are set.
    ''' </summary>
    Private blnLogBytesInOut As Boolean = False

    ''' <summary>
    ''' Assigned only by OpenIPconnection. When it is Nothing and the serial port is not open,
    ''' SendText and SendData return False without writing.
    ''' </summary>
    Private objIPsocket As nsoftware.IPWorks.Ipport = Nothing
    Private thrIPread As Thread = Nothing

    ''' <summary>
    ''' Sent alone by Startup when RESTART brought no command prompt, to see how a modem that
    ''' may already be in host mode reacts.
    ''' </summary>
    Private bytSOH() As Byte = {&H1}
    ''' <summary>
    ''' A complete host-mode frame, sent raw by Startup, so no CRC or stuffing is added on the
    ''' way out. ExitHostMode sends an identical array of its own.
    ''' </summary>
    Private bytExitCRCExtendedHostMode() As Byte = {&HAA, &HAA, &H1F, &HC1, &H5, &H4A, &H48, &H4F, &H53, &H54, &H30, &H54, &HFA}
    ''' <summary>
    ''' Queued by StartHostMode as the first host-mode frame. SendNextFrame rewrites its CRC in
    ''' place, and because its control byte already has the high bit set, it restarts the
    ''' alternator sequence.
    ''' </summary>
    Private bytPollCommand() As Byte = {&HAA, &HAA, &HFF, &HC1, &H0, &H47, &HF1, &H5F}

    ''' <summary>
    ''' A date one year ahead means the timer is disarmed. Poll compares each armed timer with
    ''' Now and pushes it a year ahead again after acting on it.
    ''' </summary>
    Private dttDisconnectTNC As Date = Now.AddYears(1)
    Private dttFECTimer As Date = Now
    Private dttLinkEnd As Date = Now.AddYears(1)
    ''' <summary>
    ''' Time of the last send or resend. Poll repeats the last frame when no acknowledgement has
    ''' come and this time is more than five seconds old.
    ''' </summary>
    Private dttReplyTimer As Date = Now.AddYears(1)

    ''' <summary>
    ''' These four fields change only through NewLinkDirection, NewLinkStatus, NewLinkState and
    ''' NewReadyState. Those methods log the change and raise the matching event.
    ''' </summary>
    Private enmLinkDirection As LinkDirection
    Private enmLinkStatus As LinkStatus
    Private enmLinkState As LinkState
    Private enmReadyState As ReadyState

    ''' <summary>
    ''' The Check* events carry no data; handlers read the matching TNCLink* property to get the
    ''' new value.
    ''' </summary>
    Public Event CheckTNCLinkDirection() Implements IPactorTNC.CheckTNCLinkDirection
    Public Event CheckTNCLinkOffset() Implements IPactorTNC.CheckTNCLinkOffset
    Public Event CheckTNCLinkRate() Implements IPactorTNC.CheckTNCLinkRate
    Public Event CheckTNCLinkLevel() Implements IPactorTNC.CheckTNCLinkLevel
    Public Event CheckTNCLinkState() Implements IPactorTNC.CheckTNCLinkState
    Public Event CheckTNCLinkStatus() Implements IPactorTNC.CheckTNCLinkStatus
    Public Event TNCReadyState(enmReadyState As ReadyState) Implements IPactorTNC.TNCReadyState
    Public Event OnConnected(strCallsign As String) Implements IPactorTNC.OnConnected
    Public Event OnDisconnected() Implements IPactorTNC.OnDisconnected
    Public Event OnEncrypted(blnEncrypted As Boolean) Implements IPactorTNC.OnEncrypted
    Public Event RadioDataReceived(bytRadioResponse() As Byte) Implements IPactorTNC.RadioDataReceived
    ''' <summary>
    ''' Both events carry running totals since the last Wrapup that reset them, not the size of
    ''' the latest frame.
    ''' </summary>
    Private Event BytesSent(intTotalBytesSent As Integer) Implements IPactorTNC.TNCBytesSent
    Private Event BytesReceived(intTotalBytesReceived As Integer) Implements IPactorTNC.TNCBytesReceived

    ''' <summary>
    ''' Running byte totals for the current link. Wrapup resets them only if something was
    ''' received.
    ''' </summary>
    Private intBytesSent As Integer
    Private intBytesReceived As Integer
    ''' <summary>
    ''' intLinkLevel comes from byte 4 of a link status report and is raised to at least 1.
    ''' intPactorSpeed comes from byte 5 and is capped at 9. Together they index intPactorBPS in
    ''' TNCLinkRate.
    ''' </summary>
    Private intLinkLevel As Integer
    Private intOffset As Integer
    Private intPactorLevel As Integer
    Private intPactorSpeed As Integer
    ''' <summary>
    ''' Payload bytes handed to the modem that have not yet been echoed back. SendNextFrame adds
    ''' each data frame's payload length, and each code 8 echo subtracts its length.
    ''' </summary>
    Private intPosted As Integer
    ''' <summary>
    ''' When intPactorUnsentCount exceeds this value, SendNextFrame holds back data frames,
    ''' while frames on the command queue still go out. Startup replaces the default of 20 with
    ''' a per-model threshold.
    ''' </summary>
    Private intUnsentThreshold As Integer = 20

    ''' <summary>
    ''' Rows are chosen by link level minus one and columns by speed. For example, level 3 with
    ''' speed 2 gives 1400. A pair with no entry, such as level 1 with speed 5, makes
    ''' TNCLinkRate return 0 through its catch.
    ''' </summary>
    Private ReadOnly intPactorBPS()() As Integer = New Integer()() {
        New Integer() {100, 200},
        New Integer() {200, 400, 600, 800},
        New Integer() {200, 600, 1400, 2800, 3200, 3600},
        New Integer() {47, 85, 150, 300, 450, 1100, 2200, 3300, 4400, 5500}
    }

    ''' <summary>
    ''' DataReceived from this port is handled by OnFrameDataReceived on the port's own event
    ''' thread.
    ''' </summary>
    Private WithEvents objSerialPort As SerialPort

    ''' <summary>
    ''' Both queues hold one byte array per reply frame and are handed to the client as they are
    ''' by DataEchoedAsSent and DataReceived; the client dequeues from them.
    ''' </summary>
    Private queDataEchoedAsSent As Queue = Queue.Synchronized(New Queue)
    Private queDataReceived As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' SendNextFrame always empties queCommands before taking from queOutbound.
    ''' CommandImmediate and StartHostMode fill queCommands. Command, PostDataPacket,
    ''' SendRadioCommand and PollRadioResponse fill queOutbound, so an immediate command can
    ''' overtake data that is already queued.
    ''' </summary>
    Private queOutbound As New Queue(Of Byte())
    Private queCommands As New Queue(Of Byte())

    Private strConnectedCallsign As String
    Private strErrorDescription As String = "OK"
    ''' <summary>
    ''' Startup sends these lines in this order, one per carriage return, only when the command
    ''' prompt was seen. A second MAXE, carrying the clamped call-tries value, is sent after the
    ''' list.
    ''' </summary>
    Private strPTCProperties() As String = {"ARX 0", "CHOB 0", "CM 0", "CONT 3", "CWID 0 0",
                                        "CWSPEED 100", "L 0", "LF 0", "MAXE 35", "PTCH 31",
                                        "REM 0", "ST 2", "TONES 4", "UML 0", "CONIntegrity"}
    Private strTNCCallsign As String = strMyCallsign
    ''' <summary>
    ''' StartupResponses builds text here until a prompt matches. Callers clear it before
    ''' sending so text left over from an earlier reply cannot match.
    ''' </summary>
    Private sbdResponse As New StringBuilder
    ''' <summary>
    ''' Starting at FF means the first status byte that arrives differs from it.
    ''' ParseReceivedHostFrame stores the latest status byte here.
    ''' </summary>
    Private bytLastLinkStatusByte As Byte = &HFF ' Impossible status byte

    ''' <summary>
    ''' In host mode only the command queue is emptied; queued data stays. #DD is then queued
    ''' and SendNextFrame is called directly, so it goes out without waiting for Poll. Outside
    ''' host mode a bare carriage return comes first, then DD as text. Both paths sleep and pump
    ''' window messages so replies can be handled. Afterwards TNCLinkOffset reports 0.
    ''' </summary>
    Public Sub Abort() Implements IPactorTNC.Abort
        DebugLog("Abort called.  HostMode = " & blnHostMode.ToString)
        If blnHostMode Then
            SyncLock queCommands
                queCommands.Clear()
            End SyncLock
            DebugLog("Send abort command #DD to modem")
            CommandImmediate("#DD", 31)
            SendNextFrame()
            Thread.Sleep(200)
            Application.DoEvents()
        Else
            DebugLog("Send abort command DD to modem")
            SendText(vbCr)
            Thread.Sleep(100)
            SendText("DD" & vbCr)
            Thread.Sleep(200)
            Application.DoEvents()
        End If
        intOffset = 0
    End Sub

    ''' <summary>
    ''' The serial port is used if it is open; otherwise the socket is used if connected.
    ''' Returns False when neither is available or the write throws. Serial failures are also
    ''' reported through Exceptions, but socket failures are not.
    ''' </summary>
    Private Function SendText(strValue As String) As Boolean
        ' Send text to the PTC, return True if can send data
        If Not objSerialPort Is Nothing AndAlso objSerialPort.IsOpen Then
            Try
                objSerialPort.Write(strValue)
            Catch
                Exceptions("[PactorSCS.SendText] Error writing to serial port: " & Err.Description, False)
                Return False
            End Try
        ElseIf Not objIPsocket Is Nothing AndAlso objIPsocket.Connected Then
            Try
                objIPsocket.DataToSend = strValue
            Catch
                Return False
            End Try
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same transport choice as SendText. On the network path every 0xFF byte is sent twice,
    ''' the same doubling that OnIPDataIn removes on input. Returns False when no transport is
    ''' open or the write throws.
    ''' </summary>
    Private Function SendData(bytValue() As Byte, intOffset As Integer, intLength As Integer) As Boolean
        ' Send data to the PTC, return True if can send data

        ' serial port output
        If Not objSerialPort Is Nothing AndAlso objSerialPort.IsOpen Then
            Try
                objSerialPort.Write(bytValue, intOffset, intLength)
            Catch
                Exceptions("[PactorSCS.SendData] Error writing to serial port: " & Err.Description, False)
                Return False
            End Try

            ' TCP/IP output
        ElseIf Not objIPsocket Is Nothing AndAlso objIPsocket.Connected Then
            ' Quote any singleton x'FF' bytes for Pactor over IP support in Airmail
            Dim intExtraByteCount As Integer = 0
            ' The first pass only counts 0xFF bytes so the larger array can be sized exactly.
            ' For example, {41, FF, 42} has a count of 1 and is sent as the four bytes {41,
            ' FF, FF, 42}.
            For intIndex As Integer = 0 To intLength - 1
                If bytValue(intIndex) = &HFF Then intExtraByteCount += 1
            Next
            If intExtraByteCount > 0 Then
                Dim bytNewData(intLength + intExtraByteCount - 1) As Byte
                Dim intNewIndex As Integer = 0
                For intIndex As Integer = 0 To intLength - 1
                    If bytValue(intIndex) = &HFF Then
                        bytNewData(intNewIndex) = &HFF
                        intNewIndex += 1
                    End If
                    bytNewData(intNewIndex) = bytValue(intIndex)
                    intNewIndex += 1
                Next

                ' params - data, offset, length
                Try
                    objIPsocket.SetDataToSend(bytNewData, intOffset, intLength + intExtraByteCount)
                Catch
                    Return False
                End Try
            Else
                ' params - data, offset, length
                Try
                    objIPsocket.SetDataToSend(bytValue, intOffset, intLength)
                Catch
                    Return False
                End Try
            End If

            ' Neither serial port nor IP connection
        Else
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Frames have the layout AA AA, channel, control, length, payload, then two CRC slots.
    ''' UpdCrc is folded over indexes 2 to Length-3 starting from FFFF; the result is
    ''' complemented and stored low byte first. For an 8-byte frame with a one-character
    ''' command, bytes 2 to 5 are covered and the CRC fills bytes 6 and 7. SendNextFrame calls
    ''' this before AddStuffingBytes, so the CRC covers unstuffed bytes, just as
    ''' AssembleReceivedHostFrame removes stuffing before CheckCRC.
    ''' </summary>
    Private Sub AddCRC(ByRef bytPendingFrame() As Byte)
        ' CRC the frame
        Try
            Dim intCRC As Integer = &HFFFF
            ' CRC only over Action and Data
            For intCrcIndex As Integer = 2 To bytPendingFrame.Length - 3
                intCRC = UpdCrc(bytPendingFrame(intCrcIndex), intCRC)
            Next
            intCRC = Not intCRC
            bytPendingFrame(bytPendingFrame.Length - 2) = CByte(intCRC And &HFFS)
            bytPendingFrame(bytPendingFrame.Length - 1) = CByte((intCRC And &HFF00) \ &H100)
        Catch
            ' A failure here makes the ready state Failed, which stops SendNextFrame and
            ' PostDataPacket until the modem is restarted.
            DebugLog("[AddCRC] " & Err.Description)
            NewReadyState(ReadyState.Failed, "[AddCRC] " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Every AA from index 2 onward, CRC bytes included, is followed by an inserted 00; the
    ''' leading AA AA marker is left alone. The first loop only checks whether any AA is present
    ''' so frames without one are not copied. For example, AA AA 1F 01 00 AA 12 34 becomes AA AA
    ''' 1F 01 00 AA 00 12 34, nine bytes instead of eight.
    ''' </summary>
    Private Sub AddStuffingBytes(ByRef bytPendingFrame() As Byte)
        Dim intLength As Integer = bytPendingFrame.Length
        Dim blnSomethingToStuff As Boolean = False
        For intIndex As Integer = 2 To intLength - 1
            If bytPendingFrame(intIndex) = &HAA Then
                blnSomethingToStuff = True
                Exit For
            End If
        Next

        If blnSomethingToStuff Then
            Dim bytTemp(1000) As Byte
            Dim intTempIndex As Integer = 2
            For intIndex As Integer = 2 To intLength - 1
                If bytPendingFrame(intIndex) <> &HAA Then
                    bytTemp(intTempIndex) = bytPendingFrame(intIndex)
                    intTempIndex += 1
                Else
                    blnSomethingToStuff = True
                    bytTemp(intTempIndex) = bytPendingFrame(intIndex)
                    bytTemp(intTempIndex + 1) = 0
                    intTempIndex += 2
                End If
            Next
            If blnSomethingToStuff Then
                ' The parameter is ByRef, so this replaces the caller's array. The stuffed
                ' frame is what SendNextFrame sends and later repeats unchanged.
                ReDim bytPendingFrame(intTempIndex - 1)
                bytTemp(0) = &HAA
                bytTemp(1) = &HAA
                Array.Copy(bytTemp, bytPendingFrame, intTempIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called from both the serial and the socket data handlers with chunks that may split a
    ''' frame or hold several, so the progress of the current frame lives in Static locals kept
    ''' between calls. intFrameUpperBound is the index of the last CRC byte once it is known,
    ''' and 0 while it is still unknown. blnFrameLengthSet marks replies whose end is found by a
    ''' 00 terminator instead of a length byte.
    ''' </summary>
    Private Sub AssembleReceivedHostFrame(bytReceivedBytes() As Byte)
        ' Handles Framing issues with input data

        ' State variables for frame reassembly
        Static bytFrame(1000) As Byte
        Static intFrameIndex As Integer
        Static intFrameUpperBound As Integer
        Static blnFrameLengthSet As Boolean
        Static blnFrameLengthMSbSet As Boolean

        ' Until StartHostMode sets blnHostMode, everything received is prompt text for the
        ' startup waits.
        If Not blnHostMode Then
            StartupResponses(bytReceivedBytes)
            Exit Sub
        End If

        For Each byt In bytReceivedBytes
            ' Protect against malformed or illegally long frames
            If intFrameIndex > bytFrame.GetUpperBound(0) Then
                Exceptions("PactorSCS.AssembleReceivedHostFrame frame too large", True)
                DebugLog("[AssembleReceivedHostFrame] Frame too large")
                intFrameIndex = 0
                intFrameUpperBound = 0
                blnFrameLengthSet = False
                blnFrameLengthMSbSet = False
                Continue For
            End If

            ' Handle data stuffing
            If intFrameIndex > 2 Then
                If blnFrameLengthMSbSet And byt = &H0 Then
                    blnFrameLengthMSbSet = False
                    Continue For
                Else
                    blnFrameLengthMSbSet = False
                    If byt = &HAA Then
                        blnFrameLengthMSbSet = True
                    End If
                End If
            End If

            Select Case intFrameIndex
                ' Indexes 0 and 1 look for the AA AA marker. Any other byte at index 1 sends
                ' the search back to index 0, and the length state is reset at the start of
                ' each frame.
                Case 0 ' Frame ID
                    If byt = &HAA Then
                        bytFrame(intFrameIndex) = byt
                        intFrameIndex += 1
                        intFrameUpperBound = 0
                        blnFrameLengthSet = False
                    End If
                    blnFrameLengthMSbSet = False
                Case 1 ' Frame ID
                    If byt = &HAA Then
                        bytFrame(intFrameIndex) = byt
                        intFrameIndex += 1
                    Else
                        intFrameIndex = 0
                    End If
                    blnFrameLengthMSbSet = False
                ' Index 2 holds the channel byte, which ParseReceivedHostFrame later uses to
                ' route the reply.
                Case 2 ' #CH
                    bytFrame(intFrameIndex) = byt
                    intFrameIndex += 1
                ' Index 3 is the control byte. A 0 means no payload, so the frame AA AA ch 00
                ' crc crc ends at index 5. Values 1 to 5 mark text replies ended by a 00,
                ' whose end is found later. Larger values take their length from the byte at
                ' index 4.
                Case 3 ' #AC
                    If byt = 0 Then
                        intFrameUpperBound = 5
                        blnFrameLengthSet = True
                    ElseIf byt <= 5 Then
                        blnFrameLengthSet = True
                    End If

                    ' A reply on channel FF with control byte 0 also ends two bytes further
                    ' on, at index 5.
                    If bytFrame(2) = &HFFS And byt = 0 Then
                        intFrameUpperBound = intFrameIndex + 2
                    End If

                    ' Chew any packet acknowledgements from the PTC
                    If bytFrame(2) = &HAA And byt = &H55 Then
                        blnRepeatRequest = True
                        intFrameIndex = 0
                        intFrameUpperBound = 0
                    Else
                        bytFrame(intFrameIndex) = byt
                        intFrameIndex += 1
                    End If
                ' For frames with a length byte, the bound is length + 7 because the byte
                ' holds payload size minus one. A length of 3 means 4 payload bytes at indexes
                ' 5 to 8 and CRC at 9 and 10, so the bound is 10. For a text reply, a 00 here
                ' is an empty string that ends at index 6.
                Case 4 ' #LN
                    bytFrame(intFrameIndex) = byt
                    If blnFrameLengthSet Then
                        If byt = 0 And intFrameUpperBound = 0 Then
                            intFrameUpperBound = intFrameIndex + 2
                        End If
                    Else
                        intFrameUpperBound = byt + 7
                    End If
                    intFrameIndex += 1
                ' At index 5 a payload-free frame is complete. With a good CRC the
                ' acknowledgement flag is set and the reply is parsed. With a bad CRC the last
                ' frame sent is repeated. Either way the next byte starts a new frame.
                Case 5
                    If blnFrameLengthSet = True Then
                        If byt = 0 And intFrameUpperBound = 0 Then intFrameUpperBound = intFrameIndex + 2
                    End If
                    bytFrame(intFrameIndex) = byt
                    If intFrameIndex >= intFrameUpperBound And intFrameUpperBound <> 0 Then
                        ' Process an echo
                        If CheckCRC(bytFrame, intFrameIndex) Then
                            blnAcknowledged = True
                            ParseReceivedHostFrame(bytFrame, intFrameUpperBound)
                        Else
                            SendNextFrame(True)
                        End If
                        intFrameIndex = 0
                        intFrameUpperBound = 0
                    Else
                        intFrameIndex += 1
                    End If
                ' From index 6 on, a text reply whose end is still unknown gets its bound, two
                ' past its first 00, so both CRC bytes are read before checking.
                Case 6 ' Minimum complete frame
                    If blnFrameLengthSet And intFrameUpperBound = 0 Then
                        If byt = 0 Then intFrameUpperBound = intFrameIndex + 2
                    End If
                    bytFrame(intFrameIndex) = byt
                    If (intFrameIndex >= intFrameUpperBound) And (intFrameUpperBound <> 0) Then
                        ' Process an echo
                        If CheckCRC(bytFrame, intFrameIndex) Then
                            blnAcknowledged = True
                            ParseReceivedHostFrame(bytFrame, intFrameUpperBound)
                        Else
                            SendNextFrame(True)
                        End If
                        intFrameIndex = 0
                        intFrameUpperBound = 0
                    Else
                        intFrameIndex += 1
                    End If
                ' Payload and CRC bytes beyond index 6 land here. Unlike the earlier cases,
                ' this check passes intFrameUpperBound to CheckCRC.
                Case Else
                    If blnFrameLengthSet And intFrameUpperBound = 0 Then
                        If byt = 0 Then intFrameUpperBound = intFrameIndex + 2
                    End If
                    bytFrame(intFrameIndex) = byt
                    If intFrameIndex >= intFrameUpperBound And intFrameUpperBound <> 0 Then
                        ' Process an echo
                        If CheckCRC(bytFrame, intFrameUpperBound) Then
                            blnAcknowledged = True
                            ParseReceivedHostFrame(bytFrame, intFrameUpperBound)
                        Else
                            ' Resetting the reply timer before the resend makes Poll's
                            ' five-second retry count from this resend.
                            dttReplyTimer = Now
                            SendNextFrame(True)
                        End If
                        intFrameIndex = 0
                        intFrameUpperBound = 0
                    Else
                        intFrameIndex += 1
                    End If
            End Select
        Next
    End Sub

    Public Sub Break() Implements IPactorTNC.Break
        DebugLog("ISS command to TNC")
        CommandImmediate("%I", 31)
    End Sub

    ''' <summary>
    ''' Uses the same sum as AddCRC, over indexes 2 to intUpperbound-2, and expects the low CRC
    ''' byte at intUpperbound-1 and the high byte at intUpperbound. The frame is only read.
    ''' </summary>
    Private Function CheckCRC(ByRef bytFrame() As Byte, intUpperbound As Integer) As Boolean
        Dim intCRC As Integer = &HFFFF
        For intCrcHiByteIndex As Integer = 2 To intUpperbound - 2
            intCRC = UpdCrc(bytFrame(intCrcHiByteIndex), intCRC)
        Next
        intCRC = Not intCRC
        If bytFrame(intUpperbound - 1) <> CByte(intCRC And &HFFS) Then
            Return False
        ElseIf bytFrame(intUpperbound) <> CByte((intCRC And &HFF00) \ &H100) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Discards data waiting to be framed and sends #CL ahead of anything else still queued.
    ''' For P4 types the unsent counter is zeroed so SendNextFrame stops holding data back.
    ''' </summary>
    Public Sub ClearOutboundBuffers() Implements IPactorTNC.ClearOutboundBuffers
        DebugLog("Clear output buffers")
        blnLogOutput = False
        queOutbound.Clear()
        CommandImmediate("#CL")
        If P4modem(strPactorTNCType) Then intPactorUnsentCount = 0
    End Sub

    ''' <summary>
    ''' Moving to Closing first makes a second call made during teardown skip it and only report
    ''' Closed. Host mode is left while the transport is still open, because leaving it needs
    ''' writes. If teardown throws, the state stays Failed instead of Closed.
    ''' </summary>
    Public Sub Close() Implements IPactorTNC.Close
        blnLogOutput = False
        If enmReadyState <> ReadyState.Closing Then
            NewReadyState(ReadyState.Closing)
            queOutbound.Clear()

            If P4modem(strPactorTNCType) Then intPactorUnsentCount = 0

            ' ExitHostMode runs Abort and sends the exit frame and text commands, so this
            ' takes at least two seconds of sleeps.
            If blnHostMode Then ExitHostMode()

            Try
                If Not objSerialPort Is Nothing Then
                    CloseSerialPort()
                ElseIf Not objIPsocket Is Nothing Then
                    If objIPsocket.Connected Then
                        DebugLog("Disconnect network connection")
                        objIPsocket.Disconnect()
                    End If
                    Try
                        objIPsocket.Dispose()
                    Catch
                    End Try
                    objIPsocket = Nothing
                End If

            Catch
                DebugLog("[Close] " & Err.Description)
                NewReadyState(ReadyState.Failed, "[Close] " & Err.Description)
                Exit Sub
            End Try
        End If
        NewReadyState(ReadyState.Closed)

    End Sub

    ''' <summary>
    ''' Works on a local copy of the field. The field is cleared at the end only if it still
    ''' holds the same port, so a port opened in the meantime is kept.
    ''' </summary>
    Private Sub CloseSerialPort()
        Dim objSerialPortLocal As SerialPort = objSerialPort

        If objSerialPortLocal Is Nothing Then
            Return
        End If

        ' Removing the handler first stops further data events from reaching the frame
        ' assembler while the port is being torn down.
        Try
            'Remove any installed handler first so shutdown does not recurse.
            RemoveHandler objSerialPortLocal.DataReceived, AddressOf OnFrameDataReceived
            If tmrMonoRead IsNot Nothing Then tmrMonoRead.Dispose()
        Catch ex As Exception
            DebugLog("[CloseSerialPort] Error removing data received handler: " & ex.Message)
        End Try

        Try
            If objSerialPortLocal.IsOpen Then
                DebugLog("Close COM port")
                Thread.Sleep(100)
                Try
                    objSerialPortLocal.DiscardInBuffer()
                    objSerialPortLocal.DiscardOutBuffer()
                Catch ioex As IO.IOException
                    DebugLog("[CloseSerialPort] Error discarding COM buffers: " & ioex.Message)
                End Try
                Try
                    objSerialPortLocal.Close()
                    Thread.Sleep(intComCloseTime)
                Catch ioex As IO.IOException
                    DebugLog("[CloseSerialPort] Error closing COM port: " & ioex.Message)
                    Exceptions("[PactorSCS.CloseSerialPort] Error closing COM port: " & ioex.Message, False)
                End Try
            End If
        Finally
            Try
                objSerialPortLocal.Dispose()
                RecordSerialPortDiagnostic("PAC", strPactorSerialPort, "-")
            Catch ioex As IO.IOException
                DebugLog("[CloseSerialPort] Error disposing COM port: " & ioex.Message)
                Exceptions("[PactorSCS.CloseSerialPort] Error disposing COM port: " & ioex.Message, False)
            Finally
                ' Dispose runs in Finally, so it happens even when closing the port threw.
                If objSerialPort Is objSerialPortLocal Then
                    objSerialPort = Nothing
                End If
            End Try
        End Try
    End Sub

    Public Sub SetCallsignHost(strNewCallsign As String) Implements IPactorTNC.SetCallsignHost
        Dim strNew As String = strNewCallsign

        If blnRadioOnlySession And Not blnPeerToPeer Then
            strNew = GetBaseCallsign(strNewCallsign)
            If strNew.Length = 7 Then
                strNew &= "T"
            Else
                strNew &= "-T"
            End If
        ElseIf blnPostOfficeSession And Not blnPeerToPeer Then
            strNew = GetBaseCallsign(strNewCallsign)
            If strNew.Length = 7 Then
                strNew &= "L"
            Else
                strNew &= "-L"
            End If
        End If

        CommandImmediate("I" & strNew)
    End Sub

    ''' <summary>
    ''' Builds AA AA, channel, control 1 for a command, text length minus one, the ASCII text,
    ''' and two zero CRC slots that SendNextFrame fills. For example, "D" gives an 8-byte frame
    ''' with byte 4 equal to 0. The frame joins queOutbound, so it keeps its order among data
    ''' already queued. Outside host mode nothing is queued and the ready state becomes Failed.
    ''' </summary>
    Private Sub Command(strCommand As String, Optional intChannel As Byte = 31)
        If blnHostMode Then
            ' Sets a framed command as the next packet to send
            If blnLogPactorCommands And Not (strCommand.StartsWith("G") Or strCommand.StartsWith("L")) Then
                EventsLog("PTC cmd: " & strCommand, True)
            End If
            Dim bytPendingFrame(strCommand.Length + 6) As Byte
            bytPendingFrame(0) = &HAA
            bytPendingFrame(1) = &HAA
            bytPendingFrame(2) = intChannel
            bytPendingFrame(3) = 1
            bytPendingFrame(4) = CByte(strCommand.Length - 1)
            For intChPtr As Integer = 5 To bytPendingFrame(4) + 5
                bytPendingFrame(intChPtr) = CByte(Asc(strCommand.Chars(intChPtr - 5)))
            Next
            queOutbound.Enqueue(bytPendingFrame)
        Else
            DebugLog("[Command] " & Err.Description)
            NewReadyState(ReadyState.Failed, "[Command] " & Err.Description)
        End If
    End Sub

    ''' <summary>
    ''' Builds the same frame as Command but queues it on queCommands, which SendNextFrame
    ''' always empties first. Use it for polls and controls that must not wait behind queued
    ''' data.
    ''' </summary>
    Private Sub CommandImmediate(strCommand As String, Optional intChannel As Byte = 31)
        If blnHostMode Then
            ' Sets a framed command as the next packet to send
            If blnLogPactorCommands And Not (strCommand.StartsWith("G") Or strCommand.StartsWith("L")) Then
                EventsLog("PTC cmd: " & strCommand, True)
            End If
            Dim bytPendingFrame(strCommand.Length + 6) As Byte
            bytPendingFrame(0) = &HAA
            bytPendingFrame(1) = &HAA
            bytPendingFrame(2) = intChannel
            bytPendingFrame(3) = 1
            bytPendingFrame(4) = CByte(strCommand.Length - 1)
            For intChPtr As Integer = 5 To bytPendingFrame(4) + 5
                bytPendingFrame(intChPtr) = CByte(Asc(strCommand.Chars(intChPtr - 5)))
            Next
            SyncLock queCommands
                queCommands.Enqueue(bytPendingFrame)
            End SyncLock
        Else
            DebugLog("[CommandImmediate] " & Err.Description)
            strErrorDescription = "[CommandImmediate] " & Err.Description
            NewReadyState(ReadyState.Failed, strErrorDescription)
        End If
    End Sub

    ''' <summary>
    ''' The ! or % prefix is chosen by the long-path setting. The connect goes through Command,
    ''' so it is sent after anything already on the outbound queue.
    ''' </summary>
    Public Sub Connect(strCallsign As String) Implements IPactorTNC.Connect
        DebugLog("Connect to " & strCallsign)
        If blnPactorLongpath Then
            Command("C !" & strCallsign)
        Else
            Command("C %" & strCallsign)
        End If
        If P4modem(strPactorTNCType) Then intPactorUnsentCount = 0
    End Sub

    Public Sub Disconnect(Optional blnHardDisconnect As Boolean = False) Implements IPactorTNC.Disconnect
        DebugLog("Disconnect called")

        ' In host mode the disconnect is queued as a frame. Outside it, text is written only
        ' if the serial port is open; nothing is written to a network connection.
        If blnHostMode Then
            If blnHardDisconnect Then
                DebugLog("Sending Hard Disconnect command to TNC")
                Command("DD")
            Else
                DebugLog("Sending Disconnect command to TNC")
                Command("D")
            End If
        Else

            Try
                If Not objSerialPort Is Nothing Then
                    If objSerialPort.IsOpen Then
                        SendText(vbCr)
                        Thread.Sleep(100)
                        If blnHardDisconnect Then
                            DebugLog("Sending Hard Disconnect command to TNC")
                            SendText("DD" & vbCr)
                        Else
                            DebugLog("Sending Disconnect command to TNC")
                            SendText("D" & vbCr)
                        End If
                        Thread.Sleep(100)
                    End If
                End If
            Catch
                Exceptions("[PactorSCS.Disconnect] " & Err.Description, True)
            End Try
        End If
        ' Setting the link end to now arms Poll's 30-second check, which aborts a link still
        ' in ARQ and forces a wrapup. blnDoWrapup lets Poll wrap up as soon as the link leaves
        ' ARQ.
        dttLinkEnd = Now
        blnDoWrapup = True
        intOffset = 0
    End Sub

    ''' <summary>
    ''' Holds the text from the latest NewReadyState call. Calls without a message set it back
    ''' to "OK".
    ''' </summary>
    Public ReadOnly Property ErrorDescription As String Implements IPactorTNC.ErrorDescription
        Get
            Return strErrorDescription
        End Get
    End Property

    Public Sub FECCallsign() Implements IPactorTNC.FECCallsign
        Command("#CL")
        Command("#U *1")
        Command("#U 1")
        DebugLog("Sending FEC ID for " & strMyCallsign)
        DataToSend("DE " & strMyCallsign & vbCr)
        Command("#D")
        blnFECSending = True
        dttFECTimer = Now.AddSeconds(5)

    End Sub

    ''' <summary>
    ''' Returns the same synchronized queue every time; code 8 echoes fill it.
    ''' </summary>
    Public Function DataEchoedAsSent() As Queue Implements IPactorTNC.DataEchoedAsSent
        Return queDataEchoedAsSent
    End Function

    ''' <summary>
    ''' Returns the same synchronized queue every time. Each item is the payload of one code 7
    ''' frame; an empty array is possible.
    ''' </summary>
    Public Function DataReceived() As Queue Implements IPactorTNC.DataReceived
        Return queDataReceived
    End Function

    Public Sub DataToSend(bytDataToSend() As Byte) Implements IPactorTNC.DataToSend
        ' Input a byte array of unlimited size and send it
        ' Divides it into 128-byte packets on the outbound queue and sets the link direction

        If blnDebugPactor Then DebugLog("PTC DataToSend received " & bytDataToSend.Length.ToString & " bytes.")

        If bytDataToSend.Length < 1 Then Exit Sub ' no data in byte array

        If blnDebugPactor Then DebugLog("PTC DataToSend setting Sending link direction.")
        NewLinkDirection(LinkDirection.Sending, "DataToSend", True) ' Set link direction to output

        ' Add data packet to the outbound queue
        If bytDataToSend.Length <= 128 Then ' Handle small packet as special case
            PostDataPacket(bytDataToSend)
            Exit Sub
        End If

        ' Divide data into 128-byte packets
        Dim intNumberOf128BytePackets As Integer = bytDataToSend.Length \ 128
        Dim intRemainder As Integer = bytDataToSend.Length Mod 128
        For intNextSend As Integer = 0 To intNumberOf128BytePackets - 1
            Dim bytData(127) As Byte
            Array.Copy(bytDataToSend, intNextSend * 128, bytData, 0, 128)
            PostDataPacket(bytData)
        Next
        If intRemainder <> 0 Then ' remainder not 0
            Dim bytData(intRemainder - 1) As Byte
            Array.Copy(bytDataToSend, intNumberOf128BytePackets * 128, bytData, 0, intRemainder)
            PostDataPacket(bytData)
        End If
    End Sub

    ''' <summary>
    ''' Converts the string with GetBytes and sends it through the byte-array overload.
    ''' </summary>
    Public Sub DataToSend(strDataToSend As String) Implements IPactorTNC.DataToSend
        DataToSend(GetBytes(strDataToSend))
    End Sub

    ''' <summary>
    ''' Abort runs while host mode is still on, so #DD goes out as a frame. Clearing blnHostMode
    ''' afterwards sends later input to StartupResponses and stops further framed commands. The
    ''' one-second sleeps surround the raw exit frame, and the text commands that follow need
    ''' the modem back in text mode.
    ''' </summary>
    Private Sub ExitHostMode(Optional strCallsign As String = "")
        DebugLog("Exiting Host mode")
        Abort()
        blnHostMode = False

        'End Host mode (HOST 0 returns to Control Mode)
        Thread.Sleep(1000)
        Dim bytHostExit() As Byte = {&HAA, &HAA, &H1F, &HC1, &H5, &H4A, &H48, &H4F, &H53, &H54, &H30, &H54, &HFA}

        Try
            SendData(bytHostExit, 0, 13)
        Catch
        End Try

        Thread.Sleep(1000)

        Try
            ' The optional callsign defaults to strMyCallsign, which is what Close ends up
            ' using.
            If strCallsign = "" Then
                strCallsign = strMyCallsign
            End If
            SendText("ST 0" & vbCr)
            SendText("MYCALL " & strCallsign & vbCr)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' False only after a version reply on a non-P4 modem showed a major version below 4 while
    ''' old versions were not allowed.
    ''' </summary>
    Public Function IsValidTNCVersion() As Boolean Implements IPactorTNC.IsValidTNCVersion
        Return Not blnInvalidVersion
    End Function

    ''' <summary>
    ''' The peer-to-peer flag stops SetCallsignHost and Startup from adding the T or L suffix.
    ''' </summary>
    Public Sub New(blnPeerToPeer As Boolean)
        Me.blnPeerToPeer = blnPeerToPeer
    End Sub

    ''' <summary>
    ''' Runs the whole startup in order: ready states Starting then Initializing, open the
    ''' transport, reset and configure the modem in text mode, then enter host mode. Only when
    ''' host mode is on does the state become ReadyHost and the two setup commands get queued. A
    ''' failed step stops the sequence, and the step that failed has already set the state.
    ''' </summary>
    Public Sub NewStart() Implements IPactorTNC.NewStart
        ' Starts the Pactor modem

        blnAcknowledged = True ' Initialize Acknowledged flag
        NewReadyState(ReadyState.Starting)

        blnLogOutput = False
        NewReadyState(ReadyState.Initializing)

        If OpenModemConnection() Then ' This code is specific to the modem
            If Startup() Then ' Startup returns false if unsuccessful on Pactor modem

                StartHostMode()
                ' Set up the PTC in basic configuration
                If blnHostMode Then
                    NewReadyState(ReadyState.ReadyHost)
                    Command("M N")
                    Command("%M1")
                    If P4modem(strPactorTNCType) Then intPactorUnsentCount = 0
                End If
            End If
        End If
    End Sub

    Private Sub NewLinkDirection(enmNewLinkDirection As LinkDirection, Optional strCaller As String = "",
                                  Optional blnForce As Boolean = False)
        If enmLinkDirection = enmNewLinkDirection = False Or blnForce Then
            enmLinkDirection = enmNewLinkDirection
            If strCaller <> "" Then
                DebugLog("Link direction --> " & enmLinkDirection.ToString & " from: " & strCaller)
            Else
                DebugLog("Link direction --> " & enmLinkDirection.ToString)
            End If

            If enmLinkDirection = LinkDirection.Sending Then Break()
            RaiseEvent CheckTNCLinkDirection()
        End If
    End Sub

    ''' <summary>
    ''' Logs and raises CheckTNCLinkState only when the state actually changes.
    ''' </summary>
    Private Sub NewLinkState(enmNewLinkState As LinkState)
        If enmLinkState <> enmNewLinkState Then
            DebugLog("Link state change: " & enmLinkState.ToString & " --> " & enmNewLinkState.ToString)
            enmLinkState = enmNewLinkState
            RaiseEvent CheckTNCLinkState()
        End If
    End Sub

    ''' <summary>
    ''' Unlike NewLinkState, this raises CheckTNCLinkStatus on every link status report, changed
    ''' or not. Because reports keep arriving in host mode, an invalid version found in a Q
    ''' reply turns into the Failed state at the next report that reaches here.
    ''' </summary>
    Private Sub NewLinkStatus(enmNewLinkStatus As LinkStatus)
        If enmLinkStatus <> enmNewLinkStatus Then
            DebugLog("Link status change: " & enmLinkStatus.ToString & " --> " & enmNewLinkStatus.ToString)
        End If
        enmLinkStatus = enmNewLinkStatus
        RaiseEvent CheckTNCLinkStatus()

        If blnInvalidVersion Then
            DebugLog("Invalid TNC version")
            NewReadyState(ReadyState.Failed, "Invalid TNC version")
        End If

    End Sub

    ''' <summary>
    ''' The description is replaced on every call, even when the state does not change, but the
    ''' log entry and event happen only on a change. Failed also sets blnErrorFlag, so Poll
    ''' raises TNCReadyState again on the polling thread.
    ''' </summary>
    Private Sub NewReadyState(enmNewReadyState As ReadyState, Optional strNewErrorDescription As String = "OK")
        ' Since Pactor port writes do not result in ErrorEvents, we set the Error flag so that polling code can raise the 
        ' TNCReadyState event for the consumer
        strErrorDescription = strNewErrorDescription
        If enmReadyState <> enmNewReadyState Then
            If strNewErrorDescription <> "OK" Then
                DebugLog("Ready state change: " & enmReadyState.ToString & " --> " & enmNewReadyState.ToString _
                         & ";  Message = " & strErrorDescription)
            Else
                DebugLog("Ready state change: " & enmReadyState.ToString & " --> " & enmNewReadyState.ToString)
            End If


            enmReadyState = enmNewReadyState
            If enmReadyState = ReadyState.Failed Then
                blnErrorFlag = True
            End If
            RaiseEvent TNCReadyState(enmReadyState)

        End If
    End Sub

    ''' <summary>
    ''' Clears all prompt flags and the text buffer, sends one character (a carriage return by
    ''' default), then checks every 100 ms, for up to 12 seconds, for a command, pac or asterisk
    ''' prompt. It returns False on timeout, write failure, Closing, Failed or program shutdown.
    ''' It only works while blnHostMode is False, since prompts are detected only then.
    ''' </summary>
    Private Function NonHostResponse(Optional chrCommand As Char = vbCr) As Boolean
        ' Return received command/pac prompt after sending a command to the TNC
        blnCmdSeen = False
        blnPacSeen = False
        blnNoLicense = False
        blnPTCCValid = False
        blnAsteriskSeen = False
        blnHostSync = False
        sbdResponse.Length = 0

        Try
            SendText(chrCommand)
        Catch ex As Exception
            DebugLog("Exception on write to TNC on port " & strPactorSerialPort & " " & ex.Message)
            NewReadyState(ReadyState.Failed, "No response from the TNC on " & strPactorSerialPort)
            Return False
        End Try

        Dim dttTimeOut As Date = Now.AddMilliseconds(12000)
        Do
            If blnCmdSeen Or blnPacSeen Or blnAsteriskSeen Then Return True
            If dttTimeOut < Now Then
                DebugLog("Timeout in NonHostResponse while waiting for input from modem")
                Return False
            End If
            Thread.Sleep(100)
        Loop Until enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed _
            Or blnProgramClosing
        DebugLog("Error state in NonHostResponse: " & enmReadyState.ToString)
        Return False
    End Function

    ''' <summary>
    ''' Runs on the serial port's event thread. It reads exactly the number of bytes the port
    ''' reports and passes them to the frame assembler; a short read sets Failed and drops the
    ''' bytes.
    ''' </summary>
    Private Sub OnFrameDataReceived(s As Object, e As SerialDataReceivedEventArgs) Handles _
                objSerialPort.DataReceived
        Dim intBytesToRead As Integer = 0

        Try
            intBytesToRead = objSerialPort.BytesToRead
        Catch
            Exceptions("PactorSCS.OnFrameDataReceived exception getting # bytes to read: " & Err.Description,
                       True)

            DebugLog("[OnFrameDataReceived A] " & Err.Description)
            NewReadyState(ReadyState.Failed, "[OnFrameDataReceived A] " & Err.Description)
            Return
        End Try

        ' Bytes that arrive between BytesToRead and Read are left for the next DataReceived
        ' event.
        If intBytesToRead > 0 And Not objSerialPort Is Nothing Then
            Dim bytReadBuffer(intBytesToRead - 1) As Byte
            Dim intCharsRead As Integer = 0

            Try
                intCharsRead = objSerialPort.Read(bytReadBuffer, 0, intBytesToRead)
            Catch ex As Exception
                Exceptions("PactorSCS.OnFrameDataReceived exception reading data: " & Err.Description, True)

                DebugLog("[OnFrameDataReceived B] " & Err.Description)
                NewReadyState(ReadyState.Failed, "[OnFrameDataReceived B] " & Err.Description)
                Exit Sub
            End Try

            If intCharsRead <> intBytesToRead Then
                DebugLog("[OnFrameDataReceived B] Bytes read does not match bytes to read")
                NewReadyState(ReadyState.Failed, "[OnFrameDataReceived B] Bytes read does not match bytes to read")
                Exit Sub
            End If

            If blnDebugPactor And blnLogBytesInOut Then
                DebugLog("Received " & intBytesToRead.ToString & " from the modem.")
            End If

            Try
                AssembleReceivedHostFrame(bytReadBuffer)
            Catch ex As Exception
                Exceptions("PactorSCS.OnFrameDataReceived exception assembling host frame: " & Err.Description, True)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Each pair FF FF in the incoming bytes becomes one FF before the bytes reach the frame
    ''' assembler. For example, FF FF 41 becomes FF 41, while a lone FF, such as FF 41, passes
    ''' through unchanged.
    ''' </summary>
    Private Sub OnIPDataIn(s As Object, e As nsoftware.IPWorks.IpportDataInEventArgs)
        ' Handles 0xFF stuffing on the incoming byte stream
        ' All 0xFF bytes are quoted by a preceding 0xFF byte

        Dim intDataLength As Integer = e.TextB.Length
        If intDataLength > 0 Then
            Dim bytDataIn(intDataLength - 1) As Byte
            Dim intNewIndex As Integer = 0
            Dim intIndex As Integer = 0

            Do While intIndex < intDataLength
                bytDataIn(intNewIndex) = e.TextB(intIndex)
                intIndex += 1
                If bytDataIn(intNewIndex) = &HFF And intIndex < intDataLength AndAlso e.TextB(intIndex) = &HFF Then intIndex += 1
                intNewIndex += 1
            Loop

            ' The array shrinks only when some doubled FF was removed, so its length always
            ' equals the number of bytes kept.
            If intIndex <> intNewIndex Then
                ReDim Preserve bytDataIn(intNewIndex - 1)
            End If
            ' bytDataIn is now stuffing free

            AssembleReceivedHostFrame(bytDataIn)
        End If
    End Sub

    Private Sub OnIPDisconnected(s As Object, e As nsoftware.IPWorks.IpportDisconnectedEventArgs)

    End Sub

    ''' <summary>
    ''' Turns off Linger and disconnects after any socket error. Exceptions are swallowed
    ''' because this runs inside the component's error event.
    ''' </summary>
    Private Sub OnIPError(s As Object, e As nsoftware.IPWorks.IpportErrorEventArgs)
        Try
            If Not objIPsocket Is Nothing Then ' avoids reentry from error generated while exiting close routine
                objIPsocket.Linger = False
                objIPsocket.Disconnect()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The literal port name "(TCP/IP)", compared without regard to case, selects the network
    ''' path; any other name is opened as a serial port.
    ''' </summary>
    Private Function OpenModemConnection() As Boolean
        If strPactorSerialPort = "(TCP/IP)" Then
            Return OpenIPconnection()
        End If

        Return OpenSerialPort()
    End Function

    ''' <summary>
    ''' Makes two attempts nine seconds apart, with a five-second socket timeout each. Failed is
    ''' set only after both attempts fail.
    ''' </summary>
    Private Function OpenIPconnection() As Boolean
        DebugLog("Open TCP/IP: " & strPactorIPaddress & ":" & strPactorIPport)

        Dim intPortNumber As Integer = Convert.ToInt32(strPactorIPport)
        objIPsocket = TryTcpIpConnect(strPactorIPaddress, intPortNumber)
        If Not objIPsocket Is Nothing Then
            Return True
        End If

        DebugLog("Unable to open TCP/IP connection to " & strPactorIPaddress & ":" & strPactorIPport _
                 & "Retrying to connect")
        Thread.Sleep(9000)
        objIPsocket = TryTcpIpConnect(strPactorIPaddress, intPortNumber)
        If Not objIPsocket Is Nothing Then
            Return True
        End If

        DebugLog("Unable to open TCP/IP connection to " & strPactorIPaddress & ":" & strPactorIPport)
        NewReadyState(ReadyState.Failed, "Unable to open TCP/IP connection to " & strPactorIPaddress & ":" & _
                                          strPactorIPport)
        Return False

    End Function

    ''' <summary>
    ''' Data, disconnect and error handlers are attached before Connect, so no early event is
    ''' missed. It then checks Connected every 100 ms for up to about two seconds. A socket that
    ''' never connects is disposed and Nothing is returned; a Connect exception is absorbed
    ''' here.
    ''' </summary>
    Private Function TryTcpIpConnect(strIPaddress As String, intIPport As Integer,
                                      Optional intTimeout As Integer = 5) As nsoftware.IPWorks.Ipport
        Dim objTCPIPsocket As New nsoftware.IPWorks.Ipport()
        Dim intIndex As Integer

        objTCPIPsocket.Timeout = intTimeout
        objTCPIPsocket.Linger = True

        AddHandler objTCPIPsocket.OnDataIn, AddressOf OnIPDataIn
        AddHandler objTCPIPsocket.OnDisconnected, AddressOf OnIPDisconnected
        AddHandler objTCPIPsocket.OnError, AddressOf OnIPError

        Try
            ' params - RemoteHost, RemotePort
            objTCPIPsocket.Connect(strIPaddress, intIPport)
            For intIndex = 1 To 20
                If objTCPIPsocket.Connected Then Exit For
                Thread.Sleep(100)
            Next
        Catch
            Dim strError As String = Err.Description
        End Try

        If objTCPIPsocket Is Nothing Then
            Return Nothing
        End If

        If objTCPIPsocket.Connected Then
            Return objTCPIPsocket
        End If

        Try
            objTCPIPsocket.Dispose()
            objTCPIPsocket = Nothing
        Catch
        End Try

        Return Nothing
    End Function

    Private Sub SendIPtext(strText As String)
        SendIPdata(StringToByteArray(strText))
    End Sub

    Private Sub SendIPdata(bytOutput() As Byte)
        Try
            objIPsocket.DataToSendB = bytOutput
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Configures 8 data bits, no parity, one stop bit, no handshake, with RTS and DTR raised
    ''' and a one-second write timeout. A threshold of 1 raises a DataReceived event for each
    ''' arriving byte or group of bytes.
    ''' </summary>
    Private Function OpenSerialPort() As Boolean
        DebugLog("Open COM: " & strPactorSerialPort)

        blnLogOutput = False

        Try
            objSerialPort = New SerialPort
            AddHandler objSerialPort.DataReceived, AddressOf OnFrameDataReceived

            objSerialPort.PortName = strPactorSerialPort
            objSerialPort.WriteTimeout = 1000
            ' ReceivedBytesThreshold stays at its default of 1: Mono's setter throws.
            objSerialPort.BaudRate = intPactorSerialBaud
            objSerialPort.DataBits = 8
            objSerialPort.StopBits = StopBits.One
            objSerialPort.Parity = Parity.None
            objSerialPort.Handshake = Handshake.None
            objSerialPort.RtsEnable = True
            objSerialPort.DtrEnable = True
            ' DiscardNull stays at its default of False: Mono's setter throws.

            Dim strErrMsg As String = ""

            ' Tries up to intCOMopenTries times, waiting intCOMopenDelay between passes. Each
            ' attempt is recorded with RecordSerialPortDiagnostic, and the last error text is
            ' kept for the Failed message.
            For intI As Integer = 1 To intCOMopenTries
                Try
                    strErrMsg = ""

                    If objSerialPort.IsOpen Then Exit For ' exit if opened by previous pass

                    RecordSerialPortDiagnostic("PAC", strPactorSerialPort, "?")
                    objSerialPort.Open()
                    RecordSerialPortDiagnostic("PAC", strPactorSerialPort, "+")
                    If objSerialPort.IsOpen Then Exit For ' serial port open

                    ' comm port unsuccessfully opened, wait and try again
                    Thread.Sleep(500)

                    ' maybe port was opened by another thread
                    If objSerialPort.IsOpen Then Exit For

                Catch
                    strErrMsg = Err.Description
                    RecordSerialPortDiagnostic("PAC", strPactorSerialPort, "!X")
                End Try

                Thread.Sleep(intCOMopenDelay)
            Next

            ' Drops anything already buffered in either direction before startup begins
            ' sending. Errors are ignored here because the open check follows.
            Try
                objSerialPort.DiscardInBuffer()
                objSerialPort.DiscardOutBuffer()
            Catch

            End Try

            If Not objSerialPort.IsOpen Then
                DebugLog("The modem serial port '" & strPactorSerialPort & "' failed to open: " & Err.Description)
                NewReadyState(ReadyState.Failed,
                              "The modem serial port '" & strPactorSerialPort & "' failed to open: " & strErrMsg)
                Return False
            End If

            ' Mono raises no DataReceived event for a serial port; there the port is read on a timer.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then tmrMonoRead = New Timer(AddressOf MonoRead, New Object, 50, 50)
            ' ReadyCommand means the port is open but the modem has not yet been reset or
            ' switched to host mode.
            NewReadyState(ReadyState.ReadyCommand)
            Return True
        Catch
            DebugLog("The serial modem port '" & strPactorSerialPort & "' failed to open: " & Err.Description)
            NewReadyState(ReadyState.Failed,
                          "The serial modem port '" & strPactorSerialPort & "' failed to open: " & Err.Description)
            Return False
        End Try
    End Function

    Private tmrMonoRead As Timer

    Private Sub MonoRead(objState As Object)
        SyncLock objState
            Try
                If objSerialPort IsNot Nothing AndAlso objSerialPort.IsOpen AndAlso objSerialPort.BytesToRead > 0 Then OnFrameDataReceived(objSerialPort, Nothing)
            Catch
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' %Q goes through Command, so it is sent only after the data already queued.
    ''' </summary>
    Public Sub Over() Implements IPactorTNC.Over
        DebugLog("Send IRR command to TNC")
        Command("%Q") ' Set IRR mode as well
    End Sub

    ''' <summary>
    ''' The frame must have been checked already: its CRC bytes are dropped, and bytes 2 to
    ''' intUpperBound-2 are copied into a local array. Index 0 is the channel and index 1 the
    ''' control code. For length-prefixed replies index 2 is the length byte and the payload
    ''' starts at 3; for text replies the text starts at 2. Nothing is parsed once the state is
    ''' Failed.
    ''' </summary>
    Private Sub ParseReceivedHostFrame(ByRef bytFrame() As Byte, intUpperBound As Integer)
        ' Expects a received frame including the AA AA framing to parse
        ' intUpperBound is the index of the last byte of the frame

        If enmReadyState = ReadyState.Failed Then
            Exit Sub ' exit if previous pass's processing of a received command string generated an error
        End If

        If intUpperBound < 5 Or intUpperBound > bytFrame.GetUpperBound(0) Then
            Exceptions("PactorSCS.ParseReceivedHostFrame invalid frame length: " & intUpperBound.ToString, True)

            DebugLog("[ParseReceivedHostFrame] Invalid frame length: " & intUpperBound.ToString)
            Exit Sub
        End If

        ' For example, intUpperBound 10 gives a 7-byte local array: channel, control, length
        ' byte, and 4 payload bytes.
        Dim bytLocalFrame(intUpperBound - 4) As Byte
        Array.Copy(bytFrame, 2, bytLocalFrame, 0, intUpperBound - 3) ' Command Selector & Data fields
        Dim bytCommandSelector As Byte = bytLocalFrame(0)

        Select Case bytCommandSelector
            ' Channel FD carries radio replies. A code 7 reply with payload raises
            ' RadioDataReceived with the bytes from index 3 on. Logging happens only when
            ' command logging is on, and a bare two-byte reply with code 0 is logged as
            ' accepted.
            Case &HFD
                If bytLocalFrame.Length > 3 Then
                    If bytLocalFrame(1) = &H7 Then
                        Dim bytRadioResponse(bytLocalFrame.Length - 4) As Byte
                        Array.Copy(bytLocalFrame, 3, bytRadioResponse, 0, bytRadioResponse.Length)
                        RaiseEvent RadioDataReceived(bytRadioResponse)
                    End If
                End If
                ' Remove any radio command chatter from the event log
                If Not blnLogPactorCommands Then Exit Sub
                If bytLocalFrame.Length = 2 Then
                    If bytLocalFrame(1) = &H0 Then
                        EventsLog("PTC radio command accepted", True)
                        Exit Sub
                    End If
                End If
                EventsLog("PTC radio channel data: " & ByteArrayToHexString(bytLocalFrame, ",", 0), True)
            ' Channel FE carries link status. The payload starts at index 3: status byte,
            ' level, speed and frequency offset, so at least seven local bytes are needed.
            Case &HFE ' Link status return
                If bytLocalFrame.GetUpperBound(0) < 6 Then ' shortest possible link status frame is 7 (includes &HFE)
                    Exceptions("PactorSCS.ParseReceivedHostFrame short link status frame: " &
                               ByteArrayToHexString(bytLocalFrame, "-", 0), True)

                    DebugLog("[ParseReceivedHostFrame] Short link status frame: " &
                                   ByteArrayToHexString(bytLocalFrame, "-", 0))
                    Exit Sub
                End If

                If bytLocalFrame(3) <> bytLastLinkStatusByte Then
                    bytLastLinkStatusByte = bytLocalFrame(3)

                End If

                ' Bits 4 to 6 of the status byte choose the link status: 00 standby idle, 20
                ' ARQ, 40 or 60 FEC, 70 standby busy. Values 10, 30 and 50 leave the status
                ' unchanged and raise no event.
                Select Case bytLocalFrame(3) And &H70S
                    Case &H0S
                        NewLinkStatus(LinkStatus.StandbyIdle)
                    Case &H20S
                        NewLinkStatus(LinkStatus.ARQ)
                    Case &H40S, &H60S
                        NewLinkStatus(LinkStatus.FEC)
                    Case &H70S
                        NewLinkStatus(LinkStatus.StandbyBusy)
                End Select

                Static intLastLinkStatus As LinkStatus
                Static intLastLinkState As LinkState

                ' Bits 0 to 2 give the ARQ state only while the status is ARQ; otherwise the
                ' state is Standby. For example, a status byte of 22 means ARQ with state
                ' Traffic.
                If enmLinkStatus = LinkStatus.ARQ Then
                    Select Case bytLocalFrame(3) And &H7S
                        Case &H0S, &H1S
                            NewLinkState(LinkState.Repeating)
                        Case &H2S
                            NewLinkState(LinkState.Traffic)
                        Case &H3S
                            NewLinkState(LinkState.Idle)
                        Case &H4S
                            NewLinkState(LinkState.Over)
                        Case &H5S
                            NewLinkState(LinkState.Phasing)
                        Case &H6S
                            NewLinkState(LinkState.Linking)
                        Case &H7S
                            NewLinkState(LinkState.Calling)
                    End Select
                Else
                    NewLinkState(LinkState.Standby)
                End If

                Static intLastLinkLevel As Integer
                If enmLinkStatus <> LinkStatus.ARQ Then
                    intPactorLevel = 0
                End If

                ' A status byte of exactly 8F means Calling. Otherwise Standby means
                ' Disconnected, and bit 3 (value 8) decides between Sending and Receiving. For
                ' example, 2A is ARQ, Sending and Traffic.
                If bytLocalFrame(3) = &H8F Then
                    NewLinkDirection(LinkDirection.Calling, "ParseReceivedHostFrame")
                ElseIf enmLinkState = LinkState.Standby Then
                    NewLinkDirection(LinkDirection.Disconnected, "ParseReceivedHostFrame")
                ElseIf (bytLocalFrame(3) And &H8S) Then
                    NewLinkDirection(LinkDirection.Sending, "ParseReceivedHostFrame")
                Else
                    NewLinkDirection(LinkDirection.Receiving, "ParseReceivedHostFrame")
                End If

                Static intLastlinkSpeedLevel As Integer

                ' The level is kept at 1 or more and the speed at 9 or less, so TNCLinkRate's
                ' lookup stays within its row lengths or falls to 0.
                intLinkLevel = bytLocalFrame(4)
                If intLinkLevel < 1 Then intLinkLevel = 1
                intPactorSpeed = bytLocalFrame(5)
                If intPactorSpeed > 9 Then intPactorSpeed = 9
                ' The offset byte is a signed 7-bit value with 80 meaning no new reading,
                ' which leaves intOffset as it was. For example, 05 gives +5, while FE keeps
                ' 7E and sign-extends to -2.
                If bytLocalFrame(6) <> &H80S Then ' offset correction
                    Dim intSign As Integer
                    If bytLocalFrame(6) >= &H80S Then ' if hi bit set
                        intSign = -1   ' if hi bit set, this is a negative number
                    Else
                        intSign = 1
                    End If
                    intOffset = (CInt(bytLocalFrame(6) And &H7FS))
                    If intSign = -1 Then ' if hi bit set, this is a negative value so extend the sign
                        intOffset = intOffset Or &HFFFFFF80
                    End If
                End If

                ' A move back to ARQ clears blnDoingWrapup, so the next disconnect can trigger
                ' another Wrapup.
                If intLastLinkStatus <> enmLinkStatus Then
                    If enmLinkStatus = LinkStatus.ARQ Then
                        blnDoingWrapup = False
                    End If

                    intLastLinkStatus = enmLinkStatus
                End If

                If intLastLinkState <> enmLinkState Then
                    intLastLinkState = enmLinkState
                End If

                ' The level, rate and offset events are raised only when the value differs
                ' from the one last reported. The last values are Static and survive between
                ' links.
                If intLastLinkLevel <> intLinkLevel Then
                    intLastLinkLevel = intLinkLevel
                    RaiseEvent CheckTNCLinkLevel()
                End If

                If intLastlinkSpeedLevel <> intPactorSpeed Then
                    intLastlinkSpeedLevel = intPactorSpeed
                    RaiseEvent CheckTNCLinkRate()
                End If

                Static intLastOffset As Integer
                If intLastOffset <> intOffset Then
                    intLastOffset = intOffset
                    RaiseEvent CheckTNCLinkOffset()
                End If

            Case Else ' Non-status Host mode return
                ' Frames on other channels need at least a control byte at index 1; text
                ' replies start at index 2.
                If bytLocalFrame.GetUpperBound(0) < 1 Then
                    Exceptions("PactorSCS.ParseReceivedHostFrame short command frame: " & _
                               ByteArrayToHexString(bytLocalFrame, "-", 0), True)

                    DebugLog("[ParseReceivedHostFrame] Short command frame: " & _
                                  ByteArrayToHexString(bytLocalFrame, "-", 0))
                    Exit Sub
                End If

                Select Case bytLocalFrame(1)
                    ' A code 1 reply that contains "." is read as a version; only the first
                    ' valid one sets the major version, taken from the text before the first
                    ' dot. A reply with exactly six space-separated fields is treated as the L
                    ' reply, and its third field becomes intPactorUnsentCount. For example, "a
                    ' b 12 d e f" sets it to 12.
                    Case 1 ' Q status
                        Static intPactorMajorVersion As Integer
                        Dim strResponse As String = GetString(bytLocalFrame, 2, -1) ' mandatory null terminator supplied by PTC
                        If strResponse.Contains(".") Then
                            If intPactorMajorVersion = 0 Then
                                If strResponse <> "" And strResponse <> "(0)" Then
                                    Try
                                        Dim strVersion As String() = strResponse.Split(Chr(&H2E))
                                        intPactorMajorVersion = CInt(strVersion(0)) ' Initialize major version number

                                        ' SET FALSE TO SEND ERROR MESSAGE FOR OLD TNC
                                        If Not P4modem(strPactorTNCType) Then
                                            If intPactorMajorVersion < 4 And Not blnAllowOldPactorVersion Then
                                                blnInvalidVersion = True
                                            End If
                                        End If
                                    Catch
                                    End Try
                                End If ' handles known race condition in application startup
                            End If

                        Else
                            Dim strValues() As String = strResponse.Split(Chr(&H20))

                            If strValues.Length = 6 Then
                                If blnLogPactorCommands Then EventsLog("PTC L status: " & strResponse, True)
                                Try
                                    intPactorUnsentCount = Convert.ToInt32(strValues(2))
                                Catch
                                End Try
                            End If
                        End If
                    ' "(31)" is removed before matching. Only the first matching phrase in
                    ' this order is acted on: connected, encrypted, not encrypted,
                    ' disconnected.
                    Case 3 ' G status
                        Dim strResponse As String = GetString(bytLocalFrame, 2, -1)   ' mandatory null terminator supplied by PTC
                        strResponse = strResponse.Replace("(31)", "").Trim()
                        If blnLogPactorCommands Then EventsLog("PTC G status: " & strResponse, True)

                        If strResponse.IndexOf("CONNECTED to") <> -1 Then
                            dttLinkEnd = Now.AddYears(1)
                            ' The callsign is everything after the 12 characters of "CONNECTED
                            ' to", with nulls removed, trimmed and upper-cased. The connection
                            ' also disarms the link-end timer.
                            strConnectedCallsign = strResponse.Substring(12 + strResponse.IndexOf("CONNECTED to")).Replace(vbNullChar, "").Trim().ToUpper()
                            RaiseEvent OnConnected(strConnectedCallsign)
                        ElseIf strResponse.IndexOf("E_N_C_R_Y_P_T_E_D") <> -1 Then
                            RaiseEvent OnEncrypted(True)
                        ElseIf strResponse.IndexOf("!!!NOT ENCRYPTED!!!") <> -1 Then
                            RaiseEvent OnEncrypted(False)
                        ElseIf strResponse.IndexOf("DISCONNECTED fm") <> -1 Then
                            ' Only a wrapup request; Poll runs it once the link status is no
                            ' longer ARQ.
                            blnDoWrapup = True
                        End If
                    ' Code 7 carries received data: local index 2 is the length byte and the
                    ' payload starts at 3, so the payload is Length-3 bytes long. A frame with
                    ' no payload queues an empty array.
                    Case 7 ' Received data followed by 2-byte block number
                        If bytLocalFrame.GetUpperBound(0) < 2 Then
                            Exceptions("PactorSCS.ParseReceivedHostFrame short received-data frame: " & _
                                       ByteArrayToHexString(bytLocalFrame, "-", 0), True)

                            DebugLog("[ParseReceivedHostFrame] Short received-data frame: " & _
                                          ByteArrayToHexString(bytLocalFrame, "-", 0))
                            Exit Sub
                        End If
                        ' Queue as complete block since we don't need to go byte by byte
                        Dim intBytesToQueue As Integer = bytLocalFrame.Length - 3
                        Dim bytDataToQueue() As Byte
                        If intBytesToQueue > 0 Then
                            ReDim bytDataToQueue(intBytesToQueue - 1)
                            Array.Copy(bytLocalFrame, 3, bytDataToQueue, 0, bytDataToQueue.Length)
                        Else
                            ReDim bytDataToQueue(-1)
                        End If

                        intBytesReceived += bytDataToQueue.Length
                        RaiseEvent BytesReceived(intBytesReceived)
                        ' When TryEnqueueBoundedP2PInput reports that the queue is full, the
                        ' link is hard-disconnected and the frame is not processed further.
                        If Not TryEnqueueBoundedP2PInput(queDataReceived, bytDataToQueue) Then
                            EventsLog("*** Pactor input queue limit exceeded. Disconnecting.", True)
                            Disconnect(True)
                            Exit Sub
                        End If
                        ' Every data frame received, and every echo of sent data, queues an
                        ' immediate G so connection messages are seen promptly.
                        CommandImmediate("G") ' Check connection status and RF power

                    ' Code 8 echoes data the modem has sent. Its payload updates the sent
                    ' total and intPosted, then goes to the echo queue for the client.
                    Case 8 ' Frame block number bytes read echoed
                        If bytLocalFrame.GetUpperBound(0) < 2 Then
                            Exceptions("PactorSCS.ParseReceivedHostFrame short sent-data frame: " & _
                                       ByteArrayToHexString(bytLocalFrame, "-", 0), True)

                            DebugLog("[ParseReceivedHostFrame] Short sent-data frame: " & _
                                          ByteArrayToHexString(bytLocalFrame, "-", 0))
                            Exit Sub
                        End If

                        ' Queue packets as complete block since we don't need to go byte by byte

                        Dim intBytesToQueue As Integer = bytLocalFrame.Length - 3
                        Dim bytDataToQueue() As Byte
                        If intBytesToQueue > 0 Then
                            ReDim bytDataToQueue(intBytesToQueue - 1)
                            Array.Copy(bytLocalFrame, 3, bytDataToQueue, 0, bytDataToQueue.Length)
                        Else
                            ReDim bytDataToQueue(-1)
                        End If

                        intBytesSent += bytDataToQueue.Length
                        RaiseEvent BytesSent(intBytesSent)

                        intPosted -= bytDataToQueue.Length

                        queDataEchoedAsSent.Enqueue(bytDataToQueue)
                        CommandImmediate("G") ' Check connection status and RF power
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Called repeatedly by the client; every timed action depends on it: error re-raise,
    ''' disconnect timer, wrapup, FEC start and stop, frame sending and retries, status polling,
    ''' and the link-end timeout. intProcessStep records how far it got, so the Failed message
    ''' names the step that threw.
    ''' </summary>
    Public Sub Poll() Implements IPactorTNC.Poll
        ' Pump the state machine in the current mode
        Static dttPollTimer As Date = Now.AddYears(1)
        Static dttPositionUpdate As Date = Now
        Static intPositionPollCount As Integer
        Static blnPollLSource As Boolean
        Static intPollCount As Integer
        Static blnFrequencyRADECmdSent As Boolean

        Dim intProcessStep As Integer = 0  ' Flag process step for error message
        Try
            intProcessStep = 1
            ' blnErrorFlag was set by NewReadyState; clearing it first means the Failed state
            ' is raised here only once.
            If blnErrorFlag Then
                blnErrorFlag = False
                RaiseEvent TNCReadyState(enmReadyState)
            End If
            intProcessStep = 2
            If enmReadyState = ReadyState.Failed Or enmReadyState = ReadyState.Closed Then
                DebugLog("[Poll] ReadyState.Failed Or enmReadyState = ReadyState.Closed")
                Exit Sub
            End If

            intProcessStep = 3
            ' dttDisconnectTNC is disarmed before Disconnect runs, so the disconnect is sent
            ' once.
            If dttDisconnectTNC < Now Then
                dttDisconnectTNC = Now.AddYears(1)
                intProcessStep = 4
                Disconnect()
            End If

            '*************************************Wrapup Logic ***************************************************
            intProcessStep = 5
            ' Wrapup waits until the link has left ARQ, and blnDoingWrapup keeps it to once
            ' per link.
            If blnDoWrapup Then
                If Not blnDoingWrapup Then
                    If enmLinkStatus <> LinkStatus.ARQ Then
                        blnDoWrapup = False
                        blnDoingWrapup = True
                        intProcessStep = 6
                        Wrapup()
                        'Update user interface
                        RaiseEvent OnDisconnected()
                    End If
                End If
            End If

            ' FEC CALLSIGN SEND COMMAND HERE
            intProcessStep = 7
            If blnStartFECID Then
                blnStartFECID = False
                intProcessStep = 8
                FECCallsign()
            End If

            'FEC Callsign end logic here
            intProcessStep = 9
            ' Five seconds after an FEC send starts, #DD ends it through the immediate queue.
            If blnFECSending Then
                If dttFECTimer < Now Then
                    blnFECSending = False
                    intProcessStep = 10
                    CommandImmediate("#DD")
                End If
            End If

            intProcessStep = 11
            If enmLinkStatus = LinkStatus.ARQ Then
                Static intOneSecond As Integer ' Debug
                If intOneSecond <> Now.Second Then
                    intOneSecond = Now.Second
                End If
            ElseIf enmLinkStatus = LinkStatus.StandbyBusy Or enmLinkStatus = LinkStatus.StandbyIdle Then
                Static dttPollDirectedAtRadio As Date = Now.AddSeconds(30)
                If dttPollDirectedAtRadio < Now Then
                    blnDoWrapup = True
                ElseIf enmLinkStatus = LinkStatus.ARQ Then
                    dttPollDirectedAtRadio = Now.AddSeconds(20)
                End If
            End If

            intProcessStep = 12
            If blnHostMode Then
                ' A repeat request takes priority; nothing new is sent on that pass.
                If blnRepeatRequest Then
                    blnRepeatRequest = False
                    DebugLog("[Poll] Resending frame as requested by TNC.")
                    intProcessStep = 13
                    SendNextFrame(True)
                Else
                    ' While the last frame is unacknowledged, nothing new is sent, and the
                    ' frame is repeated each time five seconds pass since the last send.
                    ' SendNextFrame makes the state Failed on the tenth repeat.
                    If Not blnAcknowledged Then
                        If dttReplyTimer < (Now.AddSeconds(-5)) Then ' If no acknowledgement, try again after 5 seconds
                            DebugLog("[Poll] Resending frame because no acknowledgement received.")
                            dttReplyTimer = Now
                            intProcessStep = 14
                            SendNextFrame(True)
                        End If
                        Exit Sub    ' Skip new packet send
                    End If

                    intProcessStep = 15
                    dttReplyTimer = Now

                    ' For modems other than P4 types this usually sends one frame per pass,
                    ' because the second call finds it unacknowledged and returns False. P4
                    ' types can send several frames in a row, with data limited by the unsent
                    ' threshold.
                    Do While queOutbound.Count > 0 Or queCommands.Count > 0
                        ' Send the next waiting outbound or command packet to the TNC
                        If Not SendNextFrame() Then
                            Exit Do
                        End If

                    Loop
                End If
            End If

            intProcessStep = 16
            ' Outside ARQ, G3 on channel 254 goes out every second pass. Every tenth of those
            ' passes, %V is sent the first time and G afterwards, so that happens every 20
            ' passes.
            If enmLinkStatus <> LinkStatus.ARQ Then
                blnPollLSource = Not blnPollLSource
                If blnPollLSource Then
                    intProcessStep = 17
                    If blnHostMode Then
                        CommandImmediate("G3", 254)
                    End If
                    intPollCount += 1
                    If intPollCount >= 10 Then
                        intPollCount = 0
                        If blnHostMode Then
                            If Not blnFrequencyRADECmdSent Then
                                blnFrequencyRADECmdSent = True
                                CommandImmediate("%V", 31)
                            Else
                                CommandImmediate("G", 31)
                            End If
                        End If
                    End If
                End If
            Else
                intProcessStep = 18
                ' In ARQ, L goes out every fourth pass to refresh the unsent count. Every
                ' tenth pass alternates between G and G3 on channel 254.
                intPositionPollCount = (intPositionPollCount + 1) Mod 4
                If intPositionPollCount = 0 Then
                    CommandImmediate("L")
                End If

                intPollCount += 1
                ' Poll for connect status and power
                If intPollCount >= 10 Then
                    intPollCount = 0
                    blnPollLSource = Not blnPollLSource
                    If blnPollLSource Then
                        If blnHostMode Then
                            CommandImmediate("G")
                        End If
                    Else
                        If blnHostMode Then
                            CommandImmediate("G3", 254)
                        End If
                    End If
                End If
            End If

            intProcessStep = 19
            ' Runs only when the link-end time is more than 30 seconds old: a link still in
            ' ARQ is aborted, and wrapup is requested in every case.
            If dttLinkEnd < Now.AddSeconds(-30) Then ' We are at least 30 secs. past our estimated end
                dttLinkEnd = Now.AddYears(1)
                If enmLinkStatus = LinkStatus.ARQ Then
                    Abort()
                End If
                blnDoWrapup = True
            End If

        Catch
            ' On an error abort the link
            If Not blnProgramClosing Then
                DebugLog("[PactorLinkThread B] " & Err.Description & " (" & intProcessStep.ToString & ")")
                NewReadyState(ReadyState.Failed, "[PactorLinkThread B] " & Err.Description & " (" & _
                              intProcessStep.ToString & ")")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Frames the data with channel 31 and control 0, with byte 4 holding the data length minus
    ''' one and two zero CRC slots at the end. The frame goes to queOutbound behind earlier data
    ''' and commands. It does nothing once the state is Failed, and outside host mode it sets
    ''' Failed.
    ''' </summary>
    Private Sub PostDataPacket(bytData() As Byte)
        ' Add packet to outbound queue
        If enmReadyState = ReadyState.Failed Then
            DebugLog("[PostDataPacket] ReadyState.Failed")
            Exit Sub
        End If

        If blnHostMode Then
            If blnDebugPactor And bytData.Length = 3 Then
                If bytData(0) = &H46 And bytData(1) = &H46 Then
                    DebugLog("PostDataPacket queuing FF to outbound queue")
                    blnLogOutput = True
                End If
            End If
            Dim bytPendingFrame(bytData.Length + 6) As Byte
            bytPendingFrame(0) = &HAA
            bytPendingFrame(1) = &HAA
            bytPendingFrame(2) = 31
            bytPendingFrame(3) = 0
            bytPendingFrame(4) = CByte(bytData.Length - 1)
            For intI As Integer = 0 To bytPendingFrame(4)
                bytPendingFrame(intI + 5) = bytData(intI)
            Next
            queOutbound.Enqueue(bytPendingFrame)
        Else
            DebugLog("[PostDataPacket] Not in host mode")
            NewReadyState(ReadyState.Failed, "[PostDataPacket] Not in host mode")
        End If
    End Sub

    Public ReadOnly Property ReadyState As ReadyState Implements IPactorTNC.ReadyState
        Get
            Return enmReadyState
        End Get
    End Property

    Public ReadOnly Property RemoteCallsign As String Implements IPactorTNC.RemoteCallsign
        Get
            Return strConnectedCallsign
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when a new frame was sent. Repeats and every refusal return False,
    ''' which ends Poll's send loop. The last frame is kept in a Static so repeats send the same
    ''' stuffed bytes. blnFrameBusy keeps the serial thread and the polling thread from building
    ''' frames at the same time.
    ''' </summary>
    Private Function SendNextFrame(Optional blnRepeatLast As Boolean = False) As Boolean
        ' Send the next frame waiting on the stack
        ' Repeats are handled here so we don't echo them back to the UI event logs

        ' Define the static variables used by this routine
        Static bytPendingFrame() As Byte
        Static intRepeatCount As Integer
        Static blnSentDataAlternator As Boolean = True  ' toggles the send data sequence counter
        Static blnFrameBusy As Boolean = False

        If enmReadyState = ReadyState.Failed Then
            DebugLog("[SendNextFrame] ReadyState.Failed")
            Return False
        End If

        ' Another caller may still be building a frame; this waits up to eight seconds for it,
        ' then goes ahead anyway.
        If blnFrameBusy Then
            Dim dttBusyCheck As Date = Now
            Do Until Not blnFrameBusy
                If Now.Subtract(dttBusyCheck).TotalSeconds > 8 Then
                    Exit Do
                End If
                Thread.Sleep(10)
            Loop
        End If
        blnFrameBusy = True

        ' A new frame resets the repeat count. Modems other than P4 types refuse a new frame
        ' until the previous one is acknowledged.
        If Not blnRepeatLast Then
            If Not P4modem(strPactorTNCType) Then
                If blnAcknowledged = False Then
                    blnFrameBusy = False
                    Return False
                End If
            End If

            intRepeatCount = 0  ' Reset repeat count when start new frame

            Try
                ' Frames on the command queue always go first; outbound frames are taken only
                ' when it is empty.
                If queCommands.Count > 0 Then
                    SyncLock queCommands
                        bytPendingFrame = If(queCommands.Count > 0, queCommands.Dequeue(), Nothing)
                    End SyncLock
                    If bytPendingFrame Is Nothing Then
                        blnFrameBusy = False
                        DebugLog("[SendNextFrame] Output queue count > 0 but no pending frame")
                        Return False
                    End If
                Else
                    ' The throttle applies only to the outbound queue, so immediate commands
                    ' such as G and L still reach the modem, and the replies that lower the
                    ' unsent count keep coming.
                    If intPactorUnsentCount > intUnsentThreshold Then
                        ' Modem or network is not keeping up with the outbound traffic
                        ' throttle this thread until it clears up
                        blnFrameBusy = False
                        Return False
                    End If
                    bytPendingFrame = queOutbound.Dequeue
                    If P4modem(strPactorTNCType) Then
                        intPactorUnsentCount += 1
                    End If
                    ' Only data frames (control 0) add to intPosted: their payload length is
                    ' Length minus the 7 bytes of framing, so a 128-byte packet adds 128.
                    If bytPendingFrame(3) = &H0S Then intPosted += (bytPendingFrame.Length - 7)
                End If
            Catch
                DebugLog("[SendNextFrame A] " & Err.Description)
                NewReadyState(ReadyState.Failed, "[SendNextFrame A] " & Err.Description)
                Return False
            End Try

            ' Clear the Link Status packet received flag to support the Link Status change event
            blnAcknowledged = False

            Try
                ' The high bit of the control byte alternates between new frames. A frame that
                ' already has the bit set, such as the poll frame, restarts the sequence. For
                ' example, the poll frame goes out with the bit, the next command as 01, and
                ' the one after as 81.
                If bytPendingFrame(3) >= &H80S Then
                    blnSentDataAlternator = True
                End If
                If blnSentDataAlternator Then
                    ' set the hi bit for alternator bit
                    bytPendingFrame(3) = bytPendingFrame(3) Or &H80S
                End If

                blnSentDataAlternator = Not blnSentDataAlternator

                ' Calculate the CRC for the frame
                AddCRC(bytPendingFrame)

                ' Add byte stuffing for 0xAA
                AddStuffingBytes(bytPendingFrame)
            Catch
                DebugLog("[SendNextFrame B] " & Err.Description)
                NewReadyState(ReadyState.Failed, "[SendNextFrame B] " & Err.Description)
                Return False
            End Try

            Try
                If blnDebugPactor And blnLogBytesInOut Then
                    DebugLog("Sending " & bytPendingFrame.Length & " byte packet to modem.")
                End If
                SendData(bytPendingFrame, 0, bytPendingFrame.Length)
            Catch
                DebugLog("TNC port error, [SendNextFrame C] " & Err.Description)
                NewReadyState(ReadyState.Failed, "[SendNextFrame C] " & Err.Description)
                Return False
            End Try
            blnFrameBusy = False
            Return True
        End If

        ' Repeat the last frame, give up after 10 unacknowledged repeats
        blnAcknowledged = False
        intRepeatCount += 1
        If intRepeatCount < 10 Then
            Try
                SendData(bytPendingFrame, 0, bytPendingFrame.Length)
            Catch
                DebugLog("[SendNextFrame D] " & Err.Description)
                NewReadyState(ReadyState.Failed, "[SendNextFrame D] " & Err.Description)
                Return False
            End Try
        Else
            DebugLog("[SendNextFrame E] No PTC host mode frame acknowledged after 10 repeats")
            NewReadyState(ReadyState.Failed, "[SendNextFrame E] No PTC host mode frame acknowledged after 10 repeats")
            blnFrameBusy = False
            Return False
        End If
        blnFrameBusy = False
        Return False
    End Function

    ''' <summary>
    ''' Frames the radio bytes on channel FD with control 1 and zero CRC slots. The frame goes
    ''' on the outbound queue, behind queued data, and outside host mode nothing is queued.
    ''' </summary>
    Public Sub SendRadioCommand(bytCommand() As Byte) Implements IPactorTNC.SendRadioCommand
        If blnHostMode Then
            Dim bytPendingFrame(bytCommand.Length + 6) As Byte
            bytPendingFrame(0) = &HAA
            bytPendingFrame(1) = &HAA
            bytPendingFrame(2) = &HFDS
            bytPendingFrame(3) = 1
            bytPendingFrame(4) = CByte(bytCommand.Length - 1)
            For intI As Integer = 5 To bytPendingFrame(4) + 5
                bytPendingFrame(intI) = bytCommand(intI - 5)
            Next
            queOutbound.Enqueue(bytPendingFrame)
        End If
    End Sub

    ''' <summary>
    ''' Queues a one-byte query on channel FD, with zero CRC slots for SendNextFrame to fill. A
    ''' radio reply returns as a code 7 frame on FD and raises RadioDataReceived.
    ''' </summary>
    Public Sub PollRadioResponse() Implements IPactorTNC.PollRadioResponse
        If blnHostMode Then
            Dim bytCommand(7) As Byte
            bytCommand(0) = &HAA
            bytCommand(1) = &HAA
            bytCommand(2) = &HFDS
            bytCommand(3) = 1
            bytCommand(4) = 0
            bytCommand(5) = &H47
            queOutbound.Enqueue(bytCommand)
        End If
    End Sub

    ''' <summary>
    ''' Only sets flags; Poll starts the actual transmission through FECCallsign on its next
    ''' pass.
    ''' </summary>
    Public Sub StartFECID(strCallsign As String) Implements IPactorTNC.StartFECID
        blnFECSending = True
        blnStartFECID = True ' For FEC I.D. Transmission
    End Sub

    ''' <summary>
    ''' The text command is sent while input is still read as text. Setting blnHostMode
    ''' afterwards sends every later received byte to the frame assembler. The prebuilt poll
    ''' frame is queued and sent at once instead of waiting for Poll.
    ''' </summary>
    Private Function StartHostMode() As Boolean
        DebugLog("Enter Host mode")

        Try
            SendText("JHOST4" & vbCr)
        Catch
            DebugLog("[StartHostMode] " & Err.Description)
            NewReadyState(ReadyState.Failed, "[StartHostMode] " & Err.Description)
            Return False
        End Try

        Thread.Sleep(100)

        'ENTER EXTENDED HOST MODE
        blnHostMode = True
        SyncLock queCommands
            queCommands.Enqueue(bytPollCommand)
        End SyncLock
        SendNextFrame()

    End Function

    Private Function Startup() As Boolean
        ' Initializes the modem on the selected port. This routine is called by NewStart.

        ' This version of startup powers the TNC from the ON to Host mode sequence in one continuous series of commands

        strErrorDescription = "OK"
        DebugLog("PactorSCS Startup called to initialize the TNC")

        ' The recovery steps stop at the first one that gets any prompt: a carriage return, an
        ' escape, the exit frame with CRC, a variant without CRC, then a raw byte sequence.
        ' Each frame step waits one second and checks for shutdown or failure before the next
        ' prompt test. If all of them fail, the state becomes Failed.
        Try
            ' Reset to the presumed state the SCS controller
            If NonHostResponse() = False Then
                If NonHostResponse(Chr(&H1B)) = False Then

                    If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or blnProgramClosing Then _
                        Return False

                    ' Try to recover the SCS controller from these various states
                    ' if did not respond to a CR, might be in host mode - try sending exit host mode command
                    ' Exit Host Mode and enable CRC features
                    Try
                        SendData(bytExitCRCExtendedHostMode, 0, bytExitCRCExtendedHostMode.Length)
                    Catch
                        strErrorDescription = "[Startup A] " & Err.Description
                    End Try
                    Thread.Sleep(1000)

                    If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or blnProgramClosing Then _
                        Return False

                    If Not NonHostResponse() Then
                        Dim bytNoCRCExtendedHostMode() As Byte = {&HAA, &HAA, &H1F, &H1, &H5, &H4A, &H48, _
                                                                  &H4F, &H53, &H54, &H30, &H0, &H0}
                        Try
                            SendData(bytNoCRCExtendedHostMode, 0, bytNoCRCExtendedHostMode.Length)
                        Catch
                            strErrorDescription = "[Startup A] " & Err.Description
                        End Try
                        Thread.Sleep(1000)

                        If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or _
                           blnProgramClosing Then Return False

                        If Not NonHostResponse() Then
                            Dim bytResetPactorII() As Byte = {&HC0, &HFF, &HC0}
                            Try
                                SendData(bytResetPactorII, 0, bytResetPactorII.Length)
                            Catch
                                strErrorDescription = "[Startup B] " & Err.Description
                            End Try
                            Thread.Sleep(1000)

                            If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or _
                                blnProgramClosing Then Return False

                            If Not NonHostResponse Then
                                DebugLog("Could not recover the SCS controller - try recycling power.")
                                NewReadyState(ReadyState.Failed, "Could not recover the SCS controller - try recycling power.")
                                Return False

                            End If
                        End If
                    End If
                End If
            End If

            If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or blnProgramClosing Then Return False

            ' Now try to get the COMMAND: prompt
            ' if PAC> prompt found, power up from TNC ON mode

            If blnPacSeen Then  ' Exit Pactor Emulation mode
                ' A pac prompt means a second mode is active; QUIT is sent, and Startup waits
                ' up to one second for a command or asterisk prompt.
                blnCmdSeen = False
                blnAsteriskSeen = False
                Dim dttTimeoutStart As Date = Now
                Try
                    sbdResponse.Length = 0
                    SendText("QUIT" & vbCr)
                Catch
                    DebugLog("[Startup D] " & Err.Description)
                    NewReadyState(ReadyState.Failed, "[Startup D] " & Err.Description)
                    Return False

                End Try

                Do While Now.Subtract(dttTimeoutStart).TotalMilliseconds < 1000
                    Thread.Sleep(100)
                    If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or _
                        blnProgramClosing Then Return False

                    If blnCmdSeen Or blnAsteriskSeen Then Exit Do Else Continue Do
                Loop
            End If

            ' Exit Emulation mode if the PTC had gone into it
            If blnAsteriskSeen Then
                ' An asterisk prompt leads to TNC 0 and a wait of up to one second for the
                ' command prompt; without it, startup fails.
                blnCmdSeen = False
                Dim dttTimeoutStart As Date = Now
                sbdResponse.Length = 0
                Try
                    SendText("TNC 0" & vbCr)
                Catch
                    DebugLog("[Startup E] " & Err.Description)
                    NewReadyState(ReadyState.Failed, "[Startup E] " & Err.Description)
                    Return False
                End Try

                Do While Now.Subtract(dttTimeoutStart).TotalMilliseconds < 1000
                    Thread.Sleep(100)

                    If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or _
                        blnProgramClosing Then Return False

                    If blnCmdSeen Then Exit Do Else Continue Do
                Loop

                If Not blnCmdSeen Then
                    DebugLog("[Startup F] Could not recover the SCS controller from Emulation mode 2")
                    NewReadyState(ReadyState.Failed, "[Startup F] Could not recover the SCS controller from Emulation mode 2")
                    Return False
                End If
            End If

            ' RESTART must bring the command prompt within three seconds. Otherwise the
            ' host-sync test below runs once and ends with NonHostResponse, which can set
            ' blnCmdSeen again.
            blnCmdSeen = False
            Try
                sbdResponse.Length = 0
                SendText("RESTART" & vbCr)
            Catch
                DebugLog("[Startup G] " & Err.Description)
                NewReadyState(ReadyState.Failed, "[Startup G] " & Err.Description)
                Return False
            End Try
            Dim dttTimeoutBegin As Date = Now

            Do While Now.Subtract(dttTimeoutBegin).TotalMilliseconds < 3000
                Thread.Sleep(100)

                If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or blnProgramClosing Then _
                    Return False

                If blnCmdSeen Then Exit Do Else Continue Do
            Loop

            If Not blnCmdSeen Then
                strErrorDescription = "[SCSHostPort.Startup H] No valid response from SCS controller after RESET command"

                ' Test for Host Mode sync
                For intAmpersandCount As Integer = 1 To 1
                    Try
                        sbdResponse.Length = 0
                        SendData(bytSOH, 0, bytSOH.Length)
                    Catch
                        strErrorDescription = "[Startup I] " & Err.Description
                    End Try
                    Dim dttWaitUntil As Date = Now.AddMilliseconds(2000)
                    Do
                        If (dttWaitUntil) < Now Then Exit Do
                        Thread.Sleep(100)

                        If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or _
                            blnProgramClosing Then Return False

                    Loop Until blnHostSync

                    strErrorDescription = "[Startup J] SCS controller host sync: " & blnHostSync.ToString

                    Try
                        sbdResponse.Length = 0
                        SendData(bytExitCRCExtendedHostMode, 0, bytExitCRCExtendedHostMode.Length)
                    Catch
                        strErrorDescription = "[Startup K] " & Err.Description
                    End Try
                    ' The half-second pause gives the modem time to act on the exit frame
                    ' before NonHostResponse sends its carriage return.
                    Thread.Sleep(500)  ' Allow time to execute command and send reply for controller in host mode
                    blnCmdSeen = False
                    NonHostResponse() ' test for response from CRC PTC
                    If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or blnProgramClosing Then _
                        Return False
                Next
            End If

            ' AT THIS POINT, WE SHOULD HAVE EITHER COMMAND MODE OR EXTENDED HOST MODE ENGAGED SO IT IS TIME FOR INITIALIZATION
            ' ***********************************************************************************************

            ' Make sure licensing will allow selected modem level for the call made on
            ' this link.
            If blnCmdSeen Then
                ' Licence checks and property setup run only when the command prompt was seen.
                ' P4 types must answer PTCC 0 with the compatibility-mode text within half a
                ' second, or startup stops with a message box; their unsent threshold comes
                ' from the P4 setting.
                If P4modem(strPactorTNCType) Then

                    blnCmdSeen = False
                    blnPTCCValid = False

                    SendText("PTCC 0" & vbCr)
                    Thread.Sleep(500)

                    If Not blnPTCCValid Then

                        MessageBox.Show("Invalid response from DR-7800, DR-7400, or DR-9400.  Check modem type",
                                        "Invalid", MessageBoxButtons.OK)
                        NewReadyState(ReadyState.Failed, "[Startup L] DR-7800 or DR-9400 invalid response to PTCC command")
                        Return False
                    End If
                    intUnsentThreshold = intP4UnsentThreshold
                Else
                    ' Other models cannot use level 4, so it is lowered to 3, and the level is
                    ' written to the INI file under both the callsign section and the modem
                    ' section.
                    If strMaxPactorLevel = "4" Then ' if pactor IV in PTC 3 change to Pactor III
                        strMaxPactorLevel = "3"
                    End If
                    objINIFile.WriteString(CallsignAndQualifier, "Max Pactor Level", strMaxPactorLevel)
                    objINIFile.WriteString("Pactor TNC", "Max Level", strMaxPactorLevel)
                    intUnsentThreshold = intP3UnsentThreshold
                End If
                blnNoLicense = False
                blnCmdSeen = False
                ' If the licence reply reports no trial connects left while level 3 is
                ' selected, the level drops to 2 and is saved to both INI sections.
                SendText("license" & vbCr)
                Thread.Sleep(500)  ' Allow time to execute command and send reply
                If blnNoLicense And strMaxPactorLevel = "3" Then
                    MessageBox.Show("No Pactor III license, setting level to Pactor II", "No Pactor III", _
                                    MessageBoxButtons.OK)
                    strMaxPactorLevel = "2"
                    objINIFile.WriteString(CallsignAndQualifier, "Max Pactor Level", strMaxPactorLevel)
                    objINIFile.WriteString("Pactor TNC", "Max Level", strMaxPactorLevel)
                End If

                ' Set the modem standard properties
                For Each strOutput As String In strPTCProperties
                    ' Each property line gets 100 ms, and startup stops early if the state
                    ' turns Closing or Failed or the program is closing.
                    blnCmdSeen = False
                    SendText(strOutput & vbCr)
                    Thread.Sleep(100)  ' Allow time to execute command and send reply
                    If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or _
                       blnProgramClosing Then Return False
                Next

                ' Modem settings are not saved in memory so always set the MAXE value
                Dim intValue As Integer = intPactorCallTries
                ' The call-tries value is kept between 30 and 255, so 20 becomes 30 and 300
                ' becomes 255.
                If intValue < 30 Then intValue = 30
                If intValue > 255 Then intValue = 255
                SendText("MAXE " & intValue.ToString & vbCr)
                Thread.Sleep(100)
                If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or blnProgramClosing Then _
                    Return False
            End If

            ' Set compression to specified value here - this is done before LINK STARTUP or data send is turned on 
            ' in case there is a problem that prevents the TNC from execution of host mode commands.
            If blnPactorCompression Then
                ' These text commands and the ones after them are sent whether or not the
                ' command prompt was seen.
                SendText("MO 2" & vbCr)
                Thread.Sleep(100)
            Else
                SendText("MO 0" & vbCr)
                Thread.Sleep(100)
            End If

            ' COMMANDS FOR EXECUTION BEFORE HOST OUTPUT ENABLE COMMAND SEND
            If strPactorTNCType = "PTC-IIpro" Or strPactorTNCType = "PTC-IIusb" Or _
                strPactorTNCType = "PTC-III" Or P4modem(strPactorTNCType) Then
                ' Activate TX and return Data Unit reports in host mode in order to see when the PTC-IIPro is ready
                SendText("TRX S 0" & vbCr)
                Thread.Sleep(40)

                ' DU 1 is chosen only when command logging is on, and the replies that follow
                ' are logged as radio channel data.
                If blnLogPactorCommands Then
                    SendText("TRX DU 1" & vbCr)
                Else
                    SendText("TRX DU 0" & vbCr)
                End If
                Thread.Sleep(40)
                ' On P4 types the busy setting picks the pair of CB and ADEC values.
                If P4modem(strPactorTNCType) Then
                    If blnPactorBusy Then
                        SendText("CB 2" & vbCr)
                        SendText("ADEC ALL 0" & vbCr)
                    Else
                        SendText("CB 0" & vbCr)
                        SendText("ADEC ALL 1" & vbCr)
                    End If
                    Thread.Sleep(40)
                End If
            End If

            If P4modem(strPactorTNCType) Then

                ' FLICENSE is sent at most once while the program runs, because
                ' blnSetPactorLicenseKey stays set after the first send.
                If strPactorAESkey <> "" And blnSetPactorLicenseKey = False Then
                    SendText("FLICENSE " & strPactorAESkey & vbCr)
                    Thread.Sleep(40)
                    blnSetPactorLicenseKey = True
                End If

                ' Turning AES on also sets the maximum level to "4" before MYL is sent below.
                If blnPactorAES = True Then ' it should be turned on
                    SendText("AES " & strPactorAESmode & vbCr)
                    Thread.Sleep(40)
                    strMaxPactorLevel = "4"
                Else ' it SHOULD BE turned off
                    SendText("AES 0" & vbCr)
                    Thread.Sleep(40)
                End If
            End If

            SendText("MYL " & strMaxPactorLevel & vbCr)
            Thread.Sleep(40)
            SendText("FSKA " & intPactorFSKLevel.ToString & vbCr)
            Thread.Sleep(40)
            SendText("PSKA " & intPactorPSKLevel.ToString & vbCr)
            Thread.Sleep(40)
            ' The delays are sent divided by 5 and rounded by CInt, so 50 becomes 10 and 38
            ' becomes 8.
            SendText("TXD " & (CInt(intPactorTxDelay / 5)).ToString & vbCr)
            Thread.Sleep(40)

            SendText("CSD " & (CInt(intPactorCsDelay / 5)).ToString & vbCr)
            Thread.Sleep(40)

            ' For HAM USER Set the PTC CWID so TX will use CW when ID sover HF
            If blnHamUser Then
                ' Only for ham users; P4 types get "CWID 4 4" and other models "CWID 4 2".
                If P4modem(strPactorTNCType) Then
                    SendText("CWID 4 4" & vbCr)
                Else
                    SendText("CWID 4 2" & vbCr)
                End If
                Thread.Sleep(40)
            End If

            ' Set UTC date and time of TNC to host computer UTC
            SendText("DATE " & Format(Date.UtcNow, "dd\.MM\.yy") & vbCr)
            ' Both DATE and TIME use UTC: the date as day.month.two-digit year and the time as
            ' 24-hour hours:minutes:seconds.
            SendText("TIME " & Format(Date.UtcNow, "HH\:mm\:ss") & vbCr)
            Thread.Sleep(40)

            ' Same suffix rule as SetCallsignHost, applied to strMyCallsign and sent as MYCALL
            ' in text mode.
            Dim strCallsign As String = strMyCallsign
            If blnRadioOnlySession And Not blnPeerToPeer Then
                strCallsign = GetBaseCallsign(strMyCallsign)
                If strCallsign.Length = 7 Then
                    strCallsign &= "T"
                Else
                    strCallsign &= "-T"
                End If
            ElseIf blnPostOfficeSession And Not blnPeerToPeer Then
                strCallsign = GetBaseCallsign(strMyCallsign)
                If strCallsign.Length = 7 Then
                    strCallsign &= "L"
                Else
                    strCallsign &= "-L"
                End If
            End If

            SendText("MYCALL " & strCallsign & vbCr)
            Thread.Sleep(40)

            If P4modem(strPactorTNCType) Then
                If blnPactorSysLog Then
                    SendText("SYS LOG DISABLED 0" & vbCr)
                Else
                    SendText("SYS LOG DISABLED 1" & vbCr)
                End If
                Thread.Sleep(40)
            End If

            Return True

        Catch
            DebugLog("[Startup M] " & Err.Description)
            NewReadyState(ReadyState.Failed, "[Startup M] " & Err.Description)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every non-zero byte is added to sbdResponse and the buffer is checked after each byte.
    ''' The first match sets its flag and empties the buffer. "cmd: " and "pac: " must end the
    ''' buffer, while "* " must be the whole buffer, so an asterisk inside other text is not
    ''' mistaken for the prompt.
    ''' </summary>
    Private Sub StartupResponses(bytFromPTC() As Byte)
        ' Accumulate command prompt - note port opens with a RX data interrupt already in progress (hence the startup delay)

        ' Parse system responses in PTCII command and Pactor emulation modem
        For Each byt In bytFromPTC
            If byt <> 0 Then
                sbdResponse.Append(Chr(byt))
            End If
            If sbdResponse.ToString.EndsWith("cmd: ") Then ' Terminating prompt for PTCII command mode
                blnCmdSeen = True
                sbdResponse.Length = 0
            ElseIf sbdResponse.ToString = "* " Then ' Prompt on exit to PTCII command mode
                blnAsteriskSeen = True
                sbdResponse.Length = 0
            ElseIf sbdResponse.ToString.EndsWith("pac: ") Then
                blnPacSeen = True
                sbdResponse.Length = 0
            ElseIf sbdResponse.ToString.Contains("NOT OK, " & Chr(7).ToString & "0 TRIAL CONNECTS REMAINING") Then
                blnNoLicense = True
                sbdResponse.Length = 0
            ElseIf sbdResponse.ToString.Contains("INVALID") Then
                blnHostSync = True
                sbdResponse.Length = 0
            ElseIf sbdResponse.ToString.Contains("PTC-II COMPATIBILITY MODE:") Then
                blnPTCCValid = True  ' Valid response
                sbdResponse.Length = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Works as a toggle. The first call clears the buffer and queues two #U commands, the
    ''' second one set to 1 by default or 6 when blnPSK is True, and arms a five-second timer
    ''' after which Poll sends #DD. A call while already sending queues #DD at once.
    ''' </summary>
    Public Sub TestTNC(Optional blnPSK As Boolean = False) Implements IPactorTNC.TestTNC
        If Not blnFECSending Then
            blnFECSending = True
            Command("#CL")
            If Not blnPSK Then
                Command("#U *1")
                Command("#U 1")
            Else
                Command("#U *1")
                Command("#U 6")
            End If

            dttFECTimer = Now.AddSeconds(5)
        Else
            blnFECSending = False
            Command("#DD")
        End If
    End Sub

    Public ReadOnly Property TNCLinkDirection As LinkDirection Implements IPactorTNC.TNCLinkDirection
        Get
            Return enmLinkDirection
        End Get
    End Property

    Public ReadOnly Property TNCLinkOffset As Integer Implements IPactorTNC.TNCLinkOffset
        Get
            Return intOffset
        End Get
    End Property

    Public ReadOnly Property TNCLinkLevel As Integer Implements IPactorTNC.TNCLinkLevel
        Get
            Return intLinkLevel
        End Get
    End Property

    ''' <summary>
    ''' Looks up the bit rate for level minus one and speed. Any pair outside the table,
    ''' including level 1 with speed 2 or more, returns 0 instead of throwing.
    ''' </summary>
    Public ReadOnly Property TNCLinkRate As Integer Implements IPactorTNC.TNCLinkRate
        Get
            Dim intNewBPS As Integer
            Try
                intNewBPS = intPactorBPS(intLinkLevel - 1)(intPactorSpeed)
            Catch ex As Exception
                intNewBPS = 0
            End Try
            Return intNewBPS
        End Get
    End Property

    Public ReadOnly Property TNCLinkSpeedLevel As Integer Implements IPactorTNC.TNCLinkSpeedLevel
        Get
            ' Reports the speed as 1-based, so speed 0 reads as 1.
            Return intPactorSpeed + 1
        End Get
    End Property

    Public ReadOnly Property TNCLinkState As LinkState Implements IPactorTNC.TNCLinkState
        Get
            Return enmLinkState
        End Get
    End Property

    Public ReadOnly Property TNCLinkStatus As LinkStatus Implements IPactorTNC.TNCLinkStatus
        Get
            Return enmLinkStatus
        End Get
    End Property

    ''' <summary>
    ''' Does nothing once the state is Failed or when nothing was received. Otherwise it clears
    ''' both byte totals and the connected callsign for the next link.
    ''' </summary>
    Private Sub Wrapup()
        Try
            If enmReadyState = ReadyState.Failed Then Exit Sub
            DebugLog("Wrapeup called")

            If intBytesReceived = 0 Then
                Exit Sub
            Else
                intBytesSent = 0
                intBytesReceived = 0
                strConnectedCallsign = ""
            End If
        Catch
        End Try
    End Sub

    ' Procedure used for Pactor and may be used by other applications
    Private Sub DebugBytes(bytFrame() As Byte)
        ' Procedure to add bytes to debug log
        If blnDebugPactor Then
            Dim sbdDebug As New StringBuilder
            sbdDebug.Append("SCS Debug: Send frame,")
            For intIndex As Integer = 0 To bytFrame.Length - 1
                If (bytFrame(intIndex) >= &H21 And bytFrame(intIndex) <= &H7E) Then
                    sbdDebug.Append(" " & Convert.ToChar(bytFrame(intIndex)))
                Else
                    sbdDebug.Append(" " & bytFrame(intIndex).ToString)
                End If

            Next
            EventsLog(sbdDebug.ToString, True)
        End If
    End Sub

End Class

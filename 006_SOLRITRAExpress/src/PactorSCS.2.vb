' Drives a modem attached by serial port or TCP and implements IPactorTNC for the rest of the
' program. NewStart opens the connection and uses plain text to bring the modem back to its
' command prompt and configure it. It then switches the modem into a binary host mode. In host
' mode, commands and data are wrapped as AA AA frames (channel byte, code byte, length byte,
' payload, CRC), queued on queCommands (priority) or queOutbound, and sent one at a time by
' SendNextFrame, mostly from Poll, which the owner must call repeatedly. Bytes arriving on the
' serial or IPWorks event thread are reassembled by AssembleReceivedHostFrame, CRC-checked and
' passed to ParseReceivedHostFrame, which updates link status, fills the received and echoed data
' queues and raises the interface events. Poll also runs the timeouts, the wrap-up after a link
' ends, FEC identification and the periodic status queries.
Option Compare Text

Imports System.IO.Ports
Imports System.Threading
Imports SOLRITRA_Express.Crc
Imports nsoftware.IPWorks

Public Class PactorSCS
    Implements IPactorTNC

    ''' <summary>
    ''' Set whenever a received host frame passes its CRC check, and cleared each time SendNextFrame
    ''' sends or resends a frame. For modems that are not P4modem types, SendNextFrame sends no new
    ''' frame while this is False, and Poll resends the last frame after 5 seconds without it.
    ''' </summary>
    Private blnAcknowledged As Boolean
    Private blnAsteriskSeen As Boolean
    Private blnCmdSeen As Boolean
    ''' <summary>
    ''' Requests a wrap-up; Poll acts on it only once the link status is no longer ARQ.
    ''' </summary>
    Private blnDoWrapup As Boolean
    ''' <summary>
    ''' Blocks a second wrap-up; it is cleared only when ParseReceivedHostFrame sees the link status
    ''' change to ARQ.
    ''' </summary>
    Private blnDoingWrapup As Boolean
    ''' <summary>
    ''' Set by NewReadyState on entering Failed so that the next Poll raises TNCReadyState again,
    ''' from the polling thread.
    ''' </summary>
    Private blnErrorFlag As Boolean
    Private blnFECSending As Boolean
    Private blnHold As Boolean
    ''' <summary>
    ''' Chooses between host framing and plain text in Abort, Disconnect and ExitHostMode, and
    ''' decides whether received bytes go to the frame assembler or to StartupResponses.
    ''' </summary>
    Private blnHostMode As Boolean
    ''' <summary>
    ''' Set by StartupResponses when the modem's reply contains "INVALID"; Startup waits on it after
    ''' sending bytSOH.
    ''' </summary>
    Private blnHostSync As Boolean
    Private blnNoLicense As Boolean
    ''' <summary>
    ''' Set while parsing the version reply; NewLinkStatus turns it into the Failed ready state.
    ''' </summary>
    Private blnInvalidVersion As Boolean
    Private blnPacSeen As Boolean
    Private blnPeerToPeer As Boolean
    ''' <summary>
    ''' Set when the modem sends AA AA AA 55; Poll then resends the last frame.
    ''' </summary>
    Private blnRepeatRequest As Boolean
    ''' <summary>
    ''' Picked up by the next Poll, which clears it and calls FECCallsign.
    ''' </summary>
    Private blnStartFECID As Boolean
    ''' <summary>
    ''' Set by StartupResponses when the reply to "PTCC 0" carries the expected compatibility text.
    ''' </summary>
    Private blnPTCCValid As Boolean
    Private blnLogOutput As Boolean = False
    Private blnLogBytesInOut As Boolean = False

    Private objIPsocket As nsoftware.IPWorks.Ipport = Nothing

    Private thrIPread As System.Threading.Thread = Nothing

    Private bytSOH() As Byte = {1}
    ''' <summary>
    ''' A complete frame that Startup and ExitHostMode send as is through SendData, so it never
    ''' passes through AddCRC or AddStuffingBytes.
    ''' </summary>
    Private bytExitCRCExtendedHostMode() As Byte = {&HAA, &HAA, &H1F, &HC1, &H5, &H4A, &H48, &H4F, &H53, &H54, &H30, &H54, &HFA}
    ''' <summary>
    ''' The first frame StartHostMode queues. Its code byte already has bit 7 set, so SendNextFrame
    ''' restarts the toggle sequence with it.
    ''' </summary>
    Private bytPollCommand() As Byte = {&HAA, &HAA, &HFF, &HC1, &H0, &H47, &HF1, &H5F}

    ''' <summary>
    ''' Timers start a year ahead so that Poll's comparisons with Now stay quiet until code arms
    ''' them.
    ''' </summary>
    Private dttDisconnectTNC As Date = Now.AddYears(1)
    ''' <summary>
    ''' Deadline after which Poll stops an FEC transmission with #DD; FECCallsign and TestTNC set it
    ''' 5 seconds ahead.
    ''' </summary>
    Private dttFECTimer As Date = Now

    ''' <summary>
    ''' Disconnect sets this to Now, and Poll forces an abort and wrap-up once it is more than 30
    ''' seconds old; a CONNECTED message pushes it a year ahead again.
    ''' </summary>
    Private dttLinkEnd As Date = Now.AddYears(1)

    ''' <summary>
    ''' Poll moves this to Now on each pass where the last frame was acknowledged; a frame left
    ''' unacknowledged for more than 5 seconds is resent.
    ''' </summary>
    Private dttReplyTimer As Date = Now.AddYears(1)

    Private enmLinkDirection As LinkDirection
    Private enmLinkStatus As LinkStatus
    Private enmLinkState As LinkState
    Private enmReadyState As ReadyState

    Public Event CheckTNCLinkDirection() Implements IPactorTNC.CheckTNCLinkDirection
    Public Event CheckTNCLinkOffset() Implements IPactorTNC.CheckTNCLinkOffset
    Public Event CheckTNCLinkRate() Implements IPactorTNC.CheckTNCLinkRate
    Public Event CheckTNCLinkLevel() Implements IPactorTNC.CheckTNCLinkLevel
    Public Event CheckTNCLinkState() Implements IPactorTNC.CheckTNCLinkState
    Public Event CheckTNCLinkStatus() Implements IPactorTNC.CheckTNCLinkStatus
    Public Event TNCReadyState(enmNewReadyState As ReadyState) Implements IPactorTNC.TNCReadyState
    Public Event OnConnected(strRemoteCallsign As String) Implements IPactorTNC.OnConnected
    Public Event OnDisconnected() Implements IPactorTNC.OnDisconnected
    Public Event OnEncrypted(blnIsEncrypted As Boolean) Implements IPactorTNC.OnEncrypted
    Private Event BytesSent As IPactorTNC.TNCBytesSentEventHandler Implements IPactorTNC.TNCBytesSent
    Private Event BytesReceived As IPactorTNC.TNCBytesReceivedEventHandler Implements IPactorTNC.TNCBytesReceived

    ''' <summary>
    ''' Running totals passed with the BytesSent and BytesReceived events; Wrapup resets them.
    ''' </summary>
    Private intBytesSent As Integer
    Private intBytesReceived As Integer

    Private intLinkLevel As Integer
    Private intOffset As Integer
    Private intPactorLevel As Integer
    Private intPactorSpeed As Integer
    ''' <summary>
    ''' Payload bytes handed to the modem by SendNextFrame, minus those the modem echoes back as
    ''' sent in code 8 frames.
    ''' </summary>
    Private intPosted As Integer
    ''' <summary>
    ''' Default limit on Globals.intPactorUnsentCount before SendNextFrame holds back outbound data;
    ''' Startup replaces it with the P3 or P4 threshold.
    ''' </summary>
    Private intUnsentThreshold As Integer = 20

    ''' <summary>
    ''' Rate values indexed first by link level minus 1 (rows for levels 1 to 4) and then by the
    ''' speed index from the status frame, for example level 3 and speed 2 give 1400.
    ''' </summary>
    Private intPactorBPS()() As Integer = {New Integer() {100, 200},
                                           New Integer() {200, 400, 600, 800},
                                           New Integer() {200, 600, 1400, 2800, 3200, 3600},
                                           New Integer() {47, 85, 150, 300, 450, 1100, 2200, 3300, 4400, 5500}}

    ''' <summary>
    ''' WithEvents lets OnFrameDataReceived handle the port's DataReceived event; OpenSerialPort
    ''' also attaches the same handler with AddHandler.
    ''' </summary>
    Private WithEvents objSerialPort As System.IO.Ports.SerialPort

    ''' <summary>
    ''' Synchronized because they are filled on the receive event thread and drained elsewhere
    ''' through DataEchoedAsSent and DataReceived.
    ''' </summary>
    Private queDataEchoedAsSent As System.Collections.Queue = System.Collections.Queue.Synchronized(New System.Collections.Queue)
    Private queDataReceived As System.Collections.Queue = System.Collections.Queue.Synchronized(New System.Collections.Queue)
    ''' <summary>
    ''' Data frames and ordinary commands, sent in the order queued; SendNextFrame takes from it
    ''' only when queCommands is empty and the unsent count is within the threshold.
    ''' </summary>
    Private queOutbound As New Queue(Of Byte())
    ''' <summary>
    ''' Priority frames from CommandImmediate, always sent before anything in queOutbound.
    ''' </summary>
    Private queCommands As New Queue(Of Byte())
    Private strConnectedCallsign As String
    ''' <summary>
    ''' Holds "OK" unless a failure or a startup step has recorded a message; read through
    ''' ErrorDescription.
    ''' </summary>
    Private strErrorDescription As String = "OK"
    ''' <summary>
    ''' Startup sends each entry as a separate text command once the command prompt is confirmed.
    ''' </summary>
    Private strPTCProperties() As String = {"ARX 0", "CHOB 0", "CM 0", "CONT 3", "CWID 0 0", "CWSPEED 100",
                                       "L 0", "LF 0", "MAXE 35", "PTCH 31", "REM 0", "ST 2", "TONES 4", "UML 0", "CONIntegrity"}
    Private strTNCCallsign As String = Globals.strMyCallsign
    ''' <summary>
    ''' Text collected in non-host mode by StartupResponses, and cleared whenever a prompt or marker
    ''' is matched or a new command is sent.
    ''' </summary>
    Private sbdResponse As New System.Text.StringBuilder
    Private bytLastLinkStatusByte As Byte = 255
    ''' <summary>
    ''' Serializes queCommands.Enqueue in CommandImmediate with the whole of SendNextFrame, which
    ''' run on different threads.
    ''' </summary>
    Private objFrameLock As New Object

    ''' <summary>
    ''' The peer-to-peer flag stops Startup and SetCallsignHost from adding the T suffix to the
    ''' callsign in radio-only sessions.
    ''' </summary>
    Public Sub New(blnPeerToPeer As Boolean)
        Me.blnPeerToPeer = blnPeerToPeer
    End Sub

    ''' <summary>
    ''' Stops the current link at once, by host frame or by plain text depending on the mode, and
    ''' resets the reported offset.
    ''' </summary>
    Public Sub Abort() Implements IPactorTNC.Abort
        Globals.DebugLog("Abort called.  HostMode = " & blnHostMode.ToString)

        If blnHostMode Then
            ' Dropping the pending immediate commands makes #DD the next priority frame. If
            ' SendNextFrame is blocked waiting for an acknowledgement, the frame stays queued for
            ' Poll.
            queCommands.Clear()

            Globals.DebugLog("Send abort command #DD to modem")
            CommandImmediate("#DD")
            SendNextFrame()

            ' The sleep and DoEvents give the modem time to react and let UI events run before the
            ' caller continues.
            Thread.Sleep(200)
            Application.DoEvents()
        Else
            Globals.DebugLog("Send abort command DD to modem")
            ' A bare carriage return first ends any partly typed line, so "DD" arrives as a fresh
            ' command.
            SendText(vbCr)
            Thread.Sleep(100)

            SendText("DD" & vbCr)
            Thread.Sleep(200)
            Application.DoEvents()
        End If

        intOffset = 0
    End Sub

    ''' <summary>
    ''' Writes the text through whichever transport is open, the serial port first. It returns False
    ''' when neither is open or the write throws, and does not change the ready state.
    ''' </summary>
    Private Function SendText(strValue As String) As Boolean
        ' Send ASCII text directly to the modem as is

        If Not objSerialPort Is Nothing AndAlso objSerialPort.IsOpen = True Then
            Try
                objSerialPort.Write(strValue)
            Catch
                Return False
            End Try
        ElseIf Not objIPsocket Is Nothing AndAlso objIPsocket.Connected = True Then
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
    ''' Writes bytes through whichever transport is open and returns False when neither is open or
    ''' the write throws. On TCP every FF byte is doubled, the counterpart of OnIPDataIn collapsing
    ''' FF FF.
    ''' </summary>
    Private Function SendData(bytValue As Byte(), intOffset As Integer, intLength As Integer) As Boolean
        ' Send data buffer directly to the modem as is

        If Not objSerialPort Is Nothing AndAlso objSerialPort.IsOpen = True Then
            Try
                objSerialPort.Write(bytValue, intOffset, intLength)
            Catch
                Return False
            End Try
        ElseIf Not objIPsocket Is Nothing AndAlso objIPsocket.Connected Then
            ' Counts the FF bytes first so the escaped buffer can be sized exactly, for example 01
            ' FF 02 gives one escape and a 4-byte buffer 01 FF FF 02.
            Dim intEscape As Integer = 0

            For i = 0 To intLength - 1
                If bytValue(i) = &HFF Then intEscape += 1
            Next i

            If intEscape > 0 Then
                Dim bytEscaped(intLength + intEscape - 1) As Byte
                Dim intEscapeOffset As Integer = 0

                For i = 0 To intLength - 1
                    If bytValue(i) = &HFF Then
                        bytEscaped(intEscapeOffset) = &HFF
                        intEscapeOffset += 1
                    End If

                    bytEscaped(intEscapeOffset) = bytValue(i)
                    intEscapeOffset += 1
                Next

                Try
                    objIPsocket.SetDataToSend(bytEscaped, intOffset, intLength + intEscape)
                Catch
                    Return False
                End Try
            Else
                Try
                    objIPsocket.SetDataToSend(bytValue, intOffset, intLength)
                Catch
                    Return False
                End Try
            End If
        Else
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Computes the frame CRC over the bytes from index 2 (channel) up to the end of the payload,
    ''' starting from FFFF and complementing the result. It stores the result low byte first in the
    ''' last two slots, which the frame builders leave free. Because it runs before stuffing, the
    ''' CRC covers the unstuffed bytes, matching CheckCRC on bytes whose stuffing has been removed.
    ''' </summary>
    Private Sub AddCRC(ByRef bytPendingFrame As Byte())
        Try
            Dim intCRC As Integer = &HFFFF

            ' For a frame with a 2-byte payload (9 bytes in all), this covers indices 2 to 6, and
            ' the CRC goes into indices 7 and 8.
            For i = 2 To bytPendingFrame.Length - 3
                intCRC = UpdCrc(bytPendingFrame(i), intCRC)
            Next

            intCRC = Not intCRC

            bytPendingFrame(bytPendingFrame.Length - 2) = intCRC And 255&
            bytPendingFrame(bytPendingFrame.Length - 1) = (intCRC And &HFF00&) \ 256&
        Catch ex As Exception
            Globals.DebugLog("[AddCRC] " & Err.Description)
            NewReadyState(ReadyState.Failed, "[AddCRC] " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a 0 after every AA byte past the two-byte header, so that the receiver can tell
    ''' payload AA bytes from a frame start. For example, AA AA 1F 81 00 AA 12 becomes AA AA 1F 81
    ''' 00 AA 00 12.
    ''' </summary>
    Private Sub AddStuffingBytes(ByRef bytPendingFrame As Byte())
        Dim i As Integer
        Dim intFrameLength As Integer = bytPendingFrame.Length
        Dim blnAA As Boolean = False

        ' A first scan avoids the rebuild when no AA occurs past the header.
        For i = 2 To intFrameLength - 1
            If bytPendingFrame(i) = &HAA Then
                blnAA = True
                Exit For
            End If
        Next i

        If blnAA = True Then
            ' The rebuild goes into a fixed 1001-byte work buffer and is then copied back with its
            ' exact length.
            Dim bytNewFrame(1000) As Byte
            Dim intNewFrameOffset As Integer = 2

            For i = 2 To intFrameLength - 1
                If bytPendingFrame(i) <> &HAA Then
                    bytNewFrame(intNewFrameOffset) = bytPendingFrame(i)
                    intNewFrameOffset += 1
                Else
                    blnAA = True
                    bytNewFrame(intNewFrameOffset) = bytPendingFrame(i)
                    bytNewFrame(intNewFrameOffset + 1) = 0
                    intNewFrameOffset += 2
                End If
            Next i

            If blnAA = True Then
                ReDim bytPendingFrame(intNewFrameOffset - 1)
                ' The header bytes are written back unstuffed, since the receiver expects a plain
                ' AA AA at the start of a frame.
                bytNewFrame(0) = &HAA
                bytNewFrame(1) = &HAA
                Array.Copy(bytNewFrame, bytPendingFrame, intNewFrameOffset)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accumulates bytes into host frames across calls, since a frame may arrive split over several
    ''' reads or several frames may come in one read. intFrameLength holds the index of the last CRC
    ''' byte once it is known, and the frame is checked and parsed when the offset reaches it. In
    ''' non-host mode the bytes go to StartupResponses instead.
    ''' </summary>
    Private Sub AssembleReceivedHostFrame(bytReceivedBytes As Byte())
        ' Static, so the partial frame and its parsing state survive between reads; they are reset
        ' only when a frame completes or a header byte does not match.
        Static bytFrame(1000) As Byte
        Static intFrameOffset As Integer
        Static intFrameLength As Integer

        Static blnExtendedLength As Boolean
        Static blnEscape As Boolean

        If blnHostMode = False Then
            StartupResponses(bytReceivedBytes)
        Else
            For Each bytValue As Byte In bytReceivedBytes
                ' Allow for AA AA escape sequence which represents a single AA
                If intFrameOffset > 2 Then
                    If blnEscape = True And bytValue = 0 Then
                        blnEscape = False
                        Continue For
                    Else
                        blnEscape = False
                        If bytValue = &HAA Then blnEscape = True
                    End If
                End If

                Select Case intFrameOffset
                    ' Waits for the first AA; any other byte outside a frame is discarded.
                    Case 0
                        If bytValue = &HAA Then
                            bytFrame((intFrameOffset)) = bytValue
                            intFrameOffset += 1
                            intFrameLength = 0
                            blnExtendedLength = False
                        End If
                        blnEscape = False

                    Case 1
                        ' A second AA is needed to start a frame; otherwise the search starts
                        ' over.
                        If bytValue = &HAA Then
                            bytFrame((intFrameOffset)) = bytValue
                            intFrameOffset += 1
                        Else
                            intFrameOffset = 0
                        End If
                        blnEscape = False

                    Case 2
                        bytFrame((intFrameOffset)) = bytValue
                        intFrameOffset += 1

                    ' The code byte. Codes 0 to 5 mark a frame whose end is found from a 0
                    ' terminator rather than a length byte; code 0 also sets the end at index 5,
                    ' that is two CRC bytes directly after the code.
                    Case 3
                        If bytValue = 0 Then
                            intFrameLength = 5
                            blnExtendedLength = True
                        ElseIf bytValue <= 5 Then
                            blnExtendedLength = True
                        End If

                        ' Channel FF with code 0 is a frame with no payload, ending with the CRC
                        ' at indices 4 and 5.
                        If bytFrame(2) = &HFF And bytValue = 0 Then
                            intFrameLength = intFrameOffset + 2
                        End If

                        ' AA AA AA 55 is the modem asking for the last frame again; it is flagged
                        ' for Poll and not stored.
                        If bytFrame(2) = &HAA And bytValue = &H55 Then
                            blnRepeatRequest = True
                            intFrameOffset = 0
                            intFrameLength = 0
                        Else
                            bytFrame((intFrameOffset)) = bytValue
                            intFrameOffset += 1
                        End If

                    ' For length-byte frames, byte 4 holds the payload length minus 1, so the last
                    ' CRC byte is at value + 7; for example, 2 means a 3-byte payload at 5 to 7
                    ' and CRC at 8 and 9.
                    Case 4
                        bytFrame((intFrameOffset)) = bytValue
                        If blnExtendedLength Then
                            ' A terminator in the first text position ends the frame with the CRC
                            ' at indices 5 and 6.
                            If bytValue = 0 Then intFrameLength = intFrameOffset + 2
                        Else
                            intFrameLength = bytValue + 7
                        End If
                        intFrameOffset += 1

                    Case 5
                        ' For terminated frames the first 0 byte fixes the end two bytes later,
                        ' where the CRC bytes sit.
                        If blnExtendedLength = True And intFrameLength = 0 And bytValue = 0 Then
                            intFrameLength = intFrameOffset + 2
                        End If

                        bytFrame((intFrameOffset)) = bytValue

                        ' Once the last CRC byte is in, the frame is checked; a good CRC marks the
                        ' link as acknowledged and parses the frame.
                        If intFrameOffset >= intFrameLength And intFrameLength <> 0 Then
                            If CheckCRC(bytFrame, intFrameOffset) = True Then
                                blnAcknowledged = True
                                ParseReceivedHostFrame(bytFrame, intFrameLength)
                            Else
                                ' A bad CRC is answered by resending our last frame, which also
                                ' clears blnAcknowledged until a good frame arrives.
                                SendNextFrame(True)
                            End If

                            intFrameOffset = 0
                            intFrameLength = 0
                        Else
                            intFrameOffset += 1
                        End If

                    Case 6
                        If blnExtendedLength = True And intFrameLength = 0 And bytValue = 0 Then
                            intFrameLength = intFrameOffset + 2
                        End If

                        bytFrame((intFrameOffset)) = bytValue

                        If intFrameOffset >= intFrameLength And intFrameLength <> 0 Then
                            If CheckCRC(bytFrame, intFrameOffset) = True Then
                                blnAcknowledged = True
                                ParseReceivedHostFrame(bytFrame, intFrameLength)
                            Else
                                SendNextFrame(True)
                            End If

                            intFrameOffset = 0
                            intFrameLength = 0
                        Else
                            intFrameOffset += 1
                        End If

                    ' Payload bytes past index 6 use the same end rule as cases 5 and 6, and a bad
                    ' CRC also restarts the reply timer.
                    Case Else
                        If blnExtendedLength = True And intFrameLength = 0 And bytValue = 0 Then intFrameLength = intFrameOffset + 2
                        bytFrame((intFrameOffset)) = bytValue

                        If intFrameOffset >= intFrameLength And intFrameLength <> 0 Then
                            If CheckCRC(bytFrame, intFrameLength) = True Then
                                blnAcknowledged = True
                                ParseReceivedHostFrame(bytFrame, intFrameLength)
                            Else
                                dttReplyTimer = Now
                                SendNextFrame(True)
                            End If

                            intFrameOffset = 0
                            intFrameLength = 0
                        Else
                            intFrameOffset += 1
                        End If
                End Select
            Next
        End If
    End Sub

    Public Sub Break() Implements IPactorTNC.Break
        Globals.DebugLog("ISS command to TNC")
        CommandImmediate("%I")
    End Sub

    ''' <summary>
    ''' intUpperbound is the index of the last CRC byte: the CRC is recomputed over indices 2 to
    ''' intUpperbound - 2 and compared with the low byte at intUpperbound - 1 and the high byte at
    ''' intUpperbound.
    ''' </summary>
    Private Function CheckCRC(ByRef bytFrame() As Byte, intUpperbound As Integer) As Boolean
        Dim intCRC As Integer = &HFFFF

        For i As Integer = 2 To intUpperbound - 2
            intCRC = UpdCrc(bytFrame(i), intCRC)
        Next i

        intCRC = Not intCRC

        If bytFrame(intUpperbound - 1) <> (intCRC And 255&) Then
            Return False
        ElseIf bytFrame(intUpperbound) <> (intCRC And &HFF00&) \ 256& Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Drops queued outbound frames and asks the modem to clear its own buffer ahead of other
    ''' queued traffic; the unsent count is reset for P4modem types.
    ''' </summary>
    Public Sub ClearOutboundBuffers() Implements IPactorTNC.ClearOutboundBuffers
        Globals.DebugLog("Clear output buffers")

        blnLogOutput = False

        queOutbound.Clear()
        CommandImmediate("#CL")

        If Globals.P4modem(Globals.strPactorTNCType) Then
            Globals.intPactorUnsentCount = 0
        End If
    End Sub

    ''' <summary>
    ''' Shuts down the modem link and transport and ends in Closed. A call made while already
    ''' Closing skips the shutdown and only sets Closed.
    ''' </summary>
    Public Sub Close() Implements IPactorTNC.Close
        blnLogOutput = False

        If enmReadyState <> ReadyState.Closing Then
            ' Closing is set first so that loops in Startup and NonHostResponse, which watch for
            ' it, stop waiting.
            NewReadyState(ReadyState.Closing, "OK")

            queOutbound.Clear()

            If Globals.P4modem(Globals.strPactorTNCType) Then
                Globals.intPactorUnsentCount = 0
            End If

            ' Host mode is left while the transport is still open, because ExitHostMode writes
            ' through it.
            If blnHostMode = True Then
                ExitHostMode()
            End If

            Try
                If Not objSerialPort Is Nothing Then
                    If objSerialPort.IsOpen Then
                        Globals.DebugLog("Close COM port")
                        Thread.Sleep(100)

                        ' Pending bytes in both directions are discarded before closing, and
                        ' intComCloseTime gives the port time to be released.
                        objSerialPort.DiscardInBuffer()
                        objSerialPort.DiscardOutBuffer()

                        objSerialPort.Close()
                        Thread.Sleep(Globals.intComCloseTime)
                    End If

                    Try
                        objSerialPort.Dispose()
                    Catch
                    End Try

                    ' The reference is cleared so that SendText and SendData report the transport
                    ' as unavailable afterwards.
                    objSerialPort = Nothing

                ElseIf Not objIPsocket Is Nothing Then
                    If objIPsocket.Connected Then
                        Globals.DebugLog("Disconnect network connection")
                        objIPsocket.Disconnect()
                    End If

                    Try
                        objIPsocket.Dispose()
                    Catch
                    End Try

                    objIPsocket = Nothing
                End If
            Catch ex As Exception
                Globals.DebugLog("[Close] " & Err.Description)
                NewReadyState(ReadyState.Failed, "[Close] " & Err.Description)
                Exit Sub
            End Try
        End If

        NewReadyState(ReadyState.Closed, "OK")
    End Sub

    ''' <summary>
    ''' Sets the modem's callsign with the host command I, adding the same T suffix as Startup for
    ''' radio-only sessions that are not peer-to-peer.
    ''' </summary>
    Public Sub SetCallsignHost(strNewCallsign As String) Implements IPactorTNC.SetCallsignHost
        Dim strCallsign As String = strNewCallsign

        ' A 7-character callsign without a dash gets T appended directly; any other callsign gets
        ' -T.
        If Globals.blnRadioOnlySession And Not blnPeerToPeer Then
            'Establish TNC callsign
            If Globals.strMyCallsign.Length = 7 And Globals.strMyCallsign.Contains("-") = False Then
                strCallsign &= "T"
            Else
                strCallsign &= "-T"
            End If
        End If

        CommandImmediate("I" & strCallsign)
    End Sub

    ''' <summary>
    ''' Builds a command host frame on the given channel (1F by default) with code 1, and queues it
    ''' on queOutbound so that it keeps its order with queued data. Outside host mode nothing is
    ''' sent and the ready state becomes Failed.
    ''' </summary>
    Private Sub Command(strCommand As String, Optional intChannel As Byte = &H1F)
        'Send Pactor command in Host mode
        If blnHostMode = True Then
            ' For a 2-character command such as "%Q": 9 bytes with indices 0 to 8, byte 4 = 1,
            ' command at 5 and 6, and indices 7 and 8 left for AddCRC.
            Dim bytCommand(strCommand.Length + 6) As Byte

            bytCommand(0) = &HAA
            bytCommand(1) = &HAA
            bytCommand(2) = intChannel
            bytCommand(3) = 1
            bytCommand(4) = strCommand.Length - 1

            For i = 5 To bytCommand(4) + 5
                bytCommand(i) = Asc(strCommand(i - 5))
            Next i

            queOutbound.Enqueue(bytCommand)
            Exit Sub
        End If

        Globals.DebugLog("[Command] " & Err.Description)
        NewReadyState(ReadyState.Failed, "[Command] " & Err.Description)
    End Sub

    ''' <summary>
    ''' Same frame as Command, but queued on queCommands under objFrameLock so that SendNextFrame
    ''' sends it before any queued data. This is the form used for polls, aborts and turnaround
    ''' commands.
    ''' </summary>
    Private Sub CommandImmediate(strCommand As String, Optional intChannel As Byte = &H1F)
        'Send Pactor command in Host mode
        If blnHostMode = True Then
            Dim bytCommand(strCommand.Length + 6) As Byte

            bytCommand(0) = &HAA
            bytCommand(1) = &HAA
            bytCommand(2) = intChannel
            bytCommand(3) = 1
            bytCommand(4) = strCommand.Length - 1

            For i = 5 To bytCommand(4) + 5
                bytCommand(i) = Asc(strCommand(i - 5))
            Next i

            SyncLock objFrameLock
                queCommands.Enqueue(bytCommand)
            End SyncLock
            Exit Sub
        End If

        Globals.DebugLog("[CommandImmediate] " & Err.Description)
        ' Unlike Command, it also records the message in strErrorDescription before changing the
        ' ready state.
        strErrorDescription = "[CommandImmediate] " & Err.Description
        NewReadyState(ReadyState.Failed, "[CommandImmediate] " & Err.Description)
    End Sub

    ''' <summary>
    ''' Queues the connect command after outbound data already waiting, with the prefix character
    ''' chosen by the long-path setting.
    ''' </summary>
    Public Sub Connect(strCallsign As String) Implements IPactorTNC.Connect
        Globals.DebugLog("Connect to " & strCallsign)

        ' Set long path
        If Globals.blnPactorLongpath Then
            Command("C !" & strCallsign)
        Else
            Command("C %" & strCallsign)
        End If

        If Globals.P4modem(Globals.strPactorTNCType) Then
            Globals.intPactorUnsentCount = 0
        End If

    End Sub

    ''' <summary>
    ''' Requests a normal or hard disconnect, by host frame or by plain text, and arms the fallback.
    ''' If the link is still up 30 seconds after dttLinkEnd, Poll aborts it; the wrap-up runs once
    ''' the status leaves ARQ.
    ''' </summary>
    Public Sub Disconnect(Optional blnHardDisconnect As Boolean = False) Implements IPactorTNC.Disconnect
        Globals.DebugLog("Disconnect called")

        If blnHostMode = True Then
            If blnHardDisconnect Then
                Globals.DebugLog("Sending Hard Disconnect command to TNC")
                Command("DD")
            Else
                Globals.DebugLog("Sending Disconnect command to TNC")
                Command("D")
            End If
        Else
            Try
                If Not objSerialPort Is Nothing Then
                    If objSerialPort.IsOpen Then
                        SendText(vbCr)
                        Thread.Sleep(100)
                        If blnHardDisconnect Then
                            Globals.DebugLog("Sending Hard Disconnect command to TNC")
                            SendText("DD" & vbCr)
                        Else
                            Globals.DebugLog("Sending Disconnect command to TNC")
                            SendText("D" & vbCr)
                        End If
                        Thread.Sleep(100)
                    End If
                End If
            Catch ex As Exception
                Globals.Exceptions("[PactorSCS.Disconnect] " & Err.Description, True)
            End Try
        End If

        dttLinkEnd = Now
        blnDoWrapup = True
        intOffset = 0
    End Sub

    Public ReadOnly Property ErrorDescription() As String Implements IPactorTNC.ErrorDescription
        Get
            Return strErrorDescription
        End Get
    End Property

    ''' <summary>
    ''' Sends a callsign identification in FEC mode: clear the buffer, select the FEC mode, queue
    ''' the text and the #D command, then let Poll stop it with #DD 5 seconds later.
    ''' </summary>
    Public Sub FECCallsign()

        Command("#CL")
        Command("#U *1") ' Use MODE S 
        Command("#U 1") ' FEC mode 1
        Globals.DebugLog("Sending FEC ID for " & Globals.strMyCallsign)

        DataToSend("DE " & Globals.strMyCallsign & vbCr)
        Command("#D")
        blnFECSending = True

        dttFECTimer = Now.AddSeconds(5)
    End Sub
    Public Function DataEchoedAsSent() As Queue Implements IPactorTNC.DataEchoedAsSent
        Return queDataEchoedAsSent
    End Function

    Public Function DataReceived() As Queue Implements IPactorTNC.DataReceived
        Return queDataReceived
    End Function

    Public Sub DataToSend(bytDataToSend() As Byte) Implements IPactorTNC.DataToSend
        If Globals.blnDebugPactor Then
            Globals.DebugLog("PTC DataToSend received " & bytDataToSend.Length.ToString & " bytes.")
        End If

        If bytDataToSend.Length < 1 Then Exit Sub

        ' Set link direction to send:
        If Globals.blnDebugPactor Then
            Globals.DebugLog("PTC DataToSend setting Sending link direction.")
        End If

        NewLinkDirection(LinkDirection.Sending, "DataToSend", True)

        ' For example, 300 bytes become two 128-byte frames and one 44-byte frame, queued in
        ' order.
        If bytDataToSend.Length <= 128 Then
            PostDataPacket(bytDataToSend)
        Else
            ' Split into chunks of 128
            Dim intChunkCount As Integer = bytDataToSend.Length \ 128
            Dim intResidualCount As Integer = bytDataToSend.Length Mod 128

            For i As Integer = 0 To intChunkCount - 1
                Dim bytNewData(127) As Byte

                Array.Copy(bytDataToSend, i * 128, bytNewData, 0, 128)

                PostDataPacket(bytNewData)
            Next i

            ' The remainder count converts to True when it is non-zero.
            If intResidualCount Then
                Dim bytNewData(intResidualCount - 1) As Byte

                Array.Copy(bytDataToSend, intChunkCount * 128, bytNewData, 0, intResidualCount)
                PostDataPacket(bytNewData)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converts the text with Globals.GetBytes and sends it through the byte overload.
    ''' </summary>
    Public Sub DataToSend(strDataToSend As String) Implements IPactorTNC.DataToSend
        DataToSend(Globals.GetBytes(strDataToSend))
    End Sub

    ''' <summary>
    ''' Leaves host mode: abort the link, send the prepared exit frame as raw bytes, then set
    ''' plain-text parameters and the callsign.
    ''' </summary>
    Private Sub ExitHostMode(Optional strCallsign As String = "")
        Globals.DebugLog("Exiting Host mode")

        ' Abort runs while blnHostMode is still True, so its #DD goes out as a host frame; the
        ' flag is cleared afterwards so that later sends use plain text.
        Abort()
        blnHostMode = False
        Thread.Sleep(1000)

        Dim bytExitHost() As Byte = {&HAA, &HAA, &H1F, &HC1, &H5, &H4A, &H48, &H4F, &H53, &H54, &H30, &H54, &HFA}

        Try
            SendData(bytExitHost, 0, 13)
        Catch
        End Try
        Thread.Sleep(1000)

        Try
            ' An empty callsign argument falls back to the configured callsign.
            If strCallsign = "" Then strCallsign = Globals.strMyCallsign
            SendText("ST 0" & vbCr)
            SendText("MYCALL " & strCallsign & vbCr)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reports False only after a version reply has been judged too old in ParseReceivedHostFrame.
    ''' </summary>
    Public Function IsValidTNCVersion() As Boolean Implements IPactorTNC.IsValidTNCVersion
        Return Not blnInvalidVersion
    End Function

    ''' <summary>
    ''' Full start sequence: open the transport, bring the modem to its prompt and configure it
    ''' (Startup), then enter host mode and queue the monitor settings. Each step that fails leaves
    ''' a Failed ready state and stops the sequence.
    ''' </summary>
    Public Sub NewStart() Implements IPactorTNC.NewStart
        ' Starting acknowledged lets the first SendNextFrame in StartHostMode go out without
        ' waiting for a reply.
        blnAcknowledged = True
        NewReadyState(ReadyState.Starting, "OK")
        blnLogOutput = False
        NewReadyState(ReadyState.Initializing, "OK")

        If OpenModemConnection() Then
            If Startup() Then
                StartHostMode()
                If blnHostMode Then
                    NewReadyState(ReadyState.ReadyHost)

                    ' These go on queOutbound and are sent by later Poll calls.
                    Command("M N") ' Don't monitor other users
                    Command("%M1") ' Monitor self-heard
                    If Globals.P4modem(Globals.strPactorTNCType) Then
                        Globals.intPactorUnsentCount = 0
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub NewLinkDirection(enmNewLinkDirection As LinkDirection, Optional strCaller As String = "", Optional blnForce As Boolean = False)
        If enmLinkDirection <> enmNewLinkDirection Or blnForce = True Then
            enmLinkDirection = enmNewLinkDirection

            If strCaller <> "" Then
                Globals.DebugLog("Link direction --> " & enmLinkDirection.ToString & " from: " & strCaller)
            Else
                Globals.DebugLog("Link direction --> " & enmLinkDirection.ToString)
            End If

            ' Send an ISS command if we are the IRS after a turnaround:
            If enmLinkDirection = LinkDirection.Sending Then
                Break()
            End If
            RaiseEvent CheckTNCLinkDirection()
        End If
    End Sub

    Private Sub NewLinkState(enmNewLinkState As LinkState)
        If enmLinkState <> enmNewLinkState Then
            Globals.DebugLog("Link state change: " & enmLinkState.ToString & " --> " & enmNewLinkState.ToString)
            enmLinkState = enmNewLinkState

            RaiseEvent CheckTNCLinkState()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other setters, this raises CheckTNCLinkStatus on every call, changed or not,
    ''' which means once for each radio status frame. It is also where a detected invalid version
    ''' becomes the Failed state.
    ''' </summary>
    Private Sub NewLinkStatus(enmNewLinkStatus As LinkStatus)
        If enmLinkStatus <> enmNewLinkStatus Then
            Globals.DebugLog("Link status change: " & enmLinkStatus.ToString & " --> " & enmNewLinkStatus.ToString)
        End If

        enmLinkStatus = enmNewLinkStatus
        RaiseEvent CheckTNCLinkStatus()

        If blnInvalidVersion Then
            Globals.DebugLog("Invalid TNC version")
            NewReadyState(ReadyState.Failed, "Invalid TNC version")
        End If
    End Sub

    ''' <summary>
    ''' The description is stored on every call, but the state change, its log entry and the
    ''' TNCReadyState event happen only when the state differs. Entering Failed also sets
    ''' blnErrorFlag for Poll.
    ''' </summary>
    Private Sub NewReadyState(enmNewReadyState As ReadyState, Optional strNewErrorDescription As String = "OK")
        strErrorDescription = strNewErrorDescription

        If enmReadyState = enmNewReadyState Then
            Exit Sub
        Else
            If strNewErrorDescription <> "OK" Then
                Globals.DebugLog("Ready state change: " & enmReadyState.ToString & " --> " &
                                 enmNewReadyState.ToString & ";  Message = " & strErrorDescription)
            Else
                Globals.DebugLog("Ready state change: " & enmReadyState.ToString & " --> " &
                                 enmNewReadyState.ToString)
            End If

            enmReadyState = enmNewReadyState
            If enmReadyState = ReadyState.Failed Then
                blnErrorFlag = True
            End If
            RaiseEvent TNCReadyState(enmReadyState)
        End If
    End Sub

    ''' <summary>
    ''' Sends one character in plain-text mode and waits up to 12 seconds, checking every 100 ms,
    ''' for StartupResponses to report a command, packet or asterisk prompt. It returns False on
    ''' timeout, when the state becomes Closing or Failed, or when the program is closing.
    ''' </summary>
    Private Function NonHostResponse(Optional chrCommand As Char = ControlChars.Cr) As Boolean
        ' Send command and verify or refute that we get SCS prompt back

        blnCmdSeen = False : blnPacSeen = False : blnNoLicense = False : blnPTCCValid = False : blnAsteriskSeen = False
        blnHostSync = False : sbdResponse.Length = 0

        Try
            SendText(chrCommand)
        Catch ex As Exception
            Globals.DebugLog("Exception on write to TNC on port " & Globals.strPactorSerialPort & " " & ex.Message)
            NewReadyState(ReadyState.Failed, "No response from the TNC on " & Globals.strPactorSerialPort)
            Return False
        End Try

        Dim dttTimeout As Date = Now.AddMilliseconds(12000)

        Do
            If blnCmdSeen = True Or blnPacSeen = True Or blnAsteriskSeen = True Then
                Return True
            ElseIf dttTimeout < Now Then
                Globals.DebugLog("Timeout in NonHostResponse while waiting for input from modem")
                Return False
            Else
                Thread.Sleep(100)
            End If

        Loop Until enmReadyState = ReadyState.Closing Or
            enmReadyState = ReadyState.Failed Or Globals.blnProgramClosing

        Globals.DebugLog("Error state in NonHostResponse: " & enmReadyState.ToString)
        Return False
    End Function

    ''' <summary>
    ''' Runs on the serial port's event thread. It reads exactly the bytes reported as available and
    ''' passes them to the frame assembler, and treats a short read as a failure.
    ''' </summary>
    Private Sub OnFrameDataReceived(s As Object, e As SerialDataReceivedEventArgs) Handles objSerialPort.DataReceived
        ' Handle data ready event for serial port begin read
        Dim i As Integer

        Try
            i = objSerialPort.BytesToRead
        Catch ex As Exception
            Globals.DebugLog("[OnFrameDataReceived A] " & Err.Description)
            NewReadyState(ReadyState.Failed, "[OnFrameDataReceived A] " & Err.Description)
            Exit Sub
        End Try

        If i > 0 Then
            Dim bytReadBuffer(i - 1) As Byte

            If objSerialPort.Read(bytReadBuffer, 0, i) <> i Then
                Globals.DebugLog("[OnFrameDataReceived B] Bytes read does not match bytes to read")
                NewReadyState(ReadyState.Failed, "[OnFrameDataReceived B] Bytes read does not match bytes to read")
            Else
                If Globals.blnDebugPactor And blnLogBytesInOut Then
                    Globals.DebugLog("Received " & i.ToString & " from the modem.")
                End If

                AssembleReceivedHostFrame(bytReadBuffer)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collapses each FF FF pair from the network into a single FF before assembling frames, the
    ''' counterpart of the doubling in SendData. For example, 01 FF FF 02 becomes 01 FF 02 and the
    ''' buffer is trimmed to 3 bytes.
    ''' </summary>
    Private Sub OnIPDataIn(s As Object, e As IpportDataInEventArgs)
        Dim intLength = e.TextB.Length

        If intLength > 0 Then
            Dim bytReadBuffer(intLength - 1) As Byte
            Dim intOutOffset As Integer = 0
            Dim intInOffset As Integer = 0

            While intInOffset < intLength
                bytReadBuffer(intOutOffset) = e.TextB(intInOffset)
                intInOffset += 1

                If bytReadBuffer(intOutOffset) = &HFF Then
                    If intInOffset < intLength Then
                        If e.TextB(intInOffset) = 255 Then
                            intInOffset += 1
                        End If
                    End If
                End If
                intOutOffset += 1
            End While

            If intInOffset <> intOutOffset Then
                ReDim Preserve bytReadBuffer(intOutOffset - 1)
            End If

            AssembleReceivedHostFrame(bytReadBuffer)
        End If
    End Sub

    Private Sub OnIPDisconnected(s As Object, e As IpportDisconnectedEventArgs)

    End Sub

    ''' <summary>
    ''' On a socket error the connection is dropped immediately, with lingering turned off, and any
    ''' exception from the socket is ignored.
    ''' </summary>
    Private Sub OnIPError(s As Object, e As IpportErrorEventArgs)
        Try
            If Not (objIPsocket Is Nothing) Then
                objIPsocket.Linger = False
                objIPsocket.Disconnect()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The port setting "(TCP/IP)" selects the network connection; any other value is taken as a
    ''' serial port name.
    ''' </summary>
    Private Function OpenModemConnection() As Boolean
        If Globals.strPactorSerialPort = "(TCP/IP)" Then
            Return OpenIPconnection()
        Else
            Return OpenSerialPort()
        End If
    End Function
    ''' <summary>
    ''' Makes one connection attempt, and after a 9-second pause a second one. Only when both fail
    ''' does it set Failed and return False.
    ''' </summary>
    Private Function OpenIPconnection() As Boolean
        ' Open TCP connection to PTC modem
        Globals.DebugLog("Open TCP/IP: " & Globals.strPactorIPaddress & ":" & Globals.strPactorIPport)

        Dim intPort As Integer = Convert.ToInt32(Globals.strPactorIPport)
        objIPsocket = TryTcpIpConnect(Globals.strPactorIPaddress, intPort)

        If Not objIPsocket Is Nothing Then
            Return True
        Else
            Globals.DebugLog("Unable to open TCP/IP connection to " & Globals.strPactorIPaddress & ":" & Globals.strPactorIPport & "Retrying to connect")
            System.Threading.Thread.Sleep(9000)

            objIPsocket = TryTcpIpConnect(Globals.strPactorIPaddress, intPort)

            If Not objIPsocket Is Nothing Then
                Return True
            Else
                Globals.DebugLog("Unable to open TCP/IP connection to " & Globals.strPactorIPaddress & ":" & Globals.strPactorIPport)
                NewReadyState(ReadyState.Failed, "Unable to open TCP/IP connection to " & Globals.strPactorIPaddress & ":" & Globals.strPactorIPport)
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Creates an IPWorks Ipport with its event handlers attached, connects, and polls Connected
    ''' for up to 2 seconds (20 × 100 ms). A connected port is returned; otherwise the port is
    ''' disposed and Nothing returned, and connection exceptions are swallowed.
    ''' </summary>
    Private Function TryTcpIpConnect(strIPaddress As String, intIPport As Integer, Optional intTimeout As Integer = 5) As Ipport
        Dim ipTemp As New nsoftware.IPWorks.Ipport()

        ipTemp.Timeout = intTimeout
        ipTemp.Linger = True

        AddHandler ipTemp.OnDataIn, AddressOf OnIPDataIn
        AddHandler ipTemp.OnDisconnected, AddressOf OnIPDisconnected
        AddHandler ipTemp.OnError, AddressOf OnIPError

        Try
            ipTemp.Connect(strIPaddress, intIPport)

            For i = 1 To 20
                If ipTemp.Connected Then
                    Exit For
                End If

                Thread.Sleep(100)
            Next

        Catch ex As Exception
            Dim strSocketException As String = Err.Description
        End Try

        If ipTemp Is Nothing Then
            Return Nothing
        Else
            If ipTemp.Connected Then
                Return ipTemp
            Else
                Try
                    ipTemp.Dispose()
                    ipTemp = Nothing
                Catch
                End Try

                Return Nothing
            End If
        End If
    End Function

    Private Sub SendIPtext(strText As String)
        SendIPdata(Globals.StringToByteArray(strText))
    End Sub

    ''' <summary>
    ''' Hands the bytes to the socket as they are, without the FF doubling that SendData applies.
    ''' </summary>
    Private Sub SendIPdata(bytOutput As Byte())
        ' Send bytes to the IP Port.
        objIPsocket.DataToSendB = bytOutput
    End Sub

    ''' <summary>
    ''' Opens the serial port at the configured baud rate with 8 data bits, no parity, one stop bit,
    ''' no handshake and RTS and DTR asserted. Opening is tried up to intCOMopenTries times, with
    ''' intCOMopenDelay between tries.
    ''' </summary>
    Private Function OpenSerialPort() As Boolean
        Globals.DebugLog("Open COM: " & Globals.strPactorSerialPort)
        blnLogOutput = False

        Try
            objSerialPort = New System.IO.Ports.SerialPort
            AddHandler objSerialPort.DataReceived, AddressOf OnFrameDataReceived
            objSerialPort.PortName = Globals.strPactorSerialPort

            objSerialPort.WriteTimeout = 1000
            ' A threshold of 1 raises DataReceived for every incoming byte, so prompts in
            ' StartupResponses are seen without waiting for more data.
            objSerialPort.ReceivedBytesThreshold = 1
            objSerialPort.BaudRate = Globals.intPactorSerialBaud

            'Use 8/None/1
            objSerialPort.DataBits = 8
            objSerialPort.StopBits = StopBits.One       ' StopBits1
            objSerialPort.Parity = Parity.None          ' ParityNone
            objSerialPort.Handshake = Handshake.None    ' HandshakeNone
            objSerialPort.RtsEnable = True
            objSerialPort.DtrEnable = True
            objSerialPort.DiscardNull = False

            Dim strOtherMessage As String = ""

            For i = 1 To Globals.intCOMopenTries

                Try
                    strOtherMessage = ""
                    If objSerialPort.IsOpen = True Then Exit For

                    objSerialPort.Open()
                    If objSerialPort.IsOpen = True Then Exit For

                    Thread.Sleep(500)
                    If objSerialPort.IsOpen = True Then Exit For
                Catch ex As Exception
                    ' Only the last open error is kept, and it is reported if every attempt fails.
                    strOtherMessage = Err.Description
                End Try
                System.Threading.Thread.Sleep(Globals.intCOMopenDelay)
            Next

            ' Stale bytes from before the open are discarded so that Startup sees only replies to
            ' its own commands.
            objSerialPort.DiscardInBuffer()
            objSerialPort.DiscardOutBuffer()

            If objSerialPort.IsOpen = False Then
                Globals.DebugLog("The modem serial port '" & Globals.strPactorSerialPort & "' failed to open: " & Err.Description)
                NewReadyState(ReadyState.Failed, "The modem serial port '" & Globals.strPactorSerialPort & "' failed to open: " & strOtherMessage)
                Return False
            Else
                ' ReadyCommand marks the port as open but the modem not yet in host mode.
                NewReadyState(ReadyState.ReadyCommand)
                Return True
            End If
        Catch
            Globals.DebugLog("The serial modem port '" & Globals.strPactorSerialPort & "' failed to open: " & Err.Description)
            NewReadyState(ReadyState.Failed, "The serial modem port '" & Globals.strPactorSerialPort & "' failed to open: " & Err.Description)
            Return False
        End Try

    End Function

    Public Sub Over() Implements IPactorTNC.Over
        Globals.DebugLog("Send IRR command to TNC")
        Command("%Q")
    End Sub

    ''' <summary>
    ''' Acts on one CRC-checked host frame. intUpperBound is the index of the last CRC byte, and
    ''' frames are ignored once the state is Failed.
    ''' </summary>
    Private Sub ParseReceivedHostFrame(ByRef bytFrame() As Byte, intUpperBound As Integer)
        If enmReadyState = ReadyState.Failed Then Exit Sub

        ' The local copy drops the AA AA header and both CRC bytes. Index 0 is the channel and
        ' index 1 the code, followed by either the length byte and payload or the text.
        Dim bytLocalFrame(intUpperBound - 4) As Byte

        Array.Copy(bytFrame, 2, bytLocalFrame, 0, intUpperBound - 3)

        Select Case bytLocalFrame(0)
            Case &HFD
                ' Waiting to receive response from host
            Case &HFE
                ' Radio frame - we only process status byte here
                Static enmLastLinkStatus As LinkStatus
                Static enmLastLinkState As LinkState
                Static intLastLinkLevel As Integer
                Static intLastPactorSpeed As Integer
                Static intLastOffset As Integer

                If bytLocalFrame(3) <> bytLastLinkStatusByte Then
                    bytLastLinkStatusByte = bytLocalFrame(3)
                End If

                ' Bits 4 to 6 give the mode. For example, &H2A masks to &H20 (ARQ); its low 3
                ' bits, 2, give Traffic, and bit 3 being set gives Sending.
                Select Case bytLocalFrame(3) And &H70
                    Case &H0
                        NewLinkStatus(LinkStatus.StandbyIdle)
                    Case &H20
                        NewLinkStatus(LinkStatus.ARQ)
                    Case &H40, &H60
                        NewLinkStatus(LinkStatus.FEC)
                    Case &H70
                        NewLinkStatus(LinkStatus.StandbyBusy)
                End Select

                If enmLinkStatus = LinkStatus.ARQ Then

                    Select Case bytLocalFrame(3) And 7
                        Case &H0, &H1
                            NewLinkState(LinkState.Repeating)
                        Case &H2
                            NewLinkState(LinkState.Traffic)
                        Case &H3
                            NewLinkState(LinkState.Idle)
                        Case &H4
                            NewLinkState(LinkState.Over)
                        Case &H5
                            NewLinkState(LinkState.Phasing)
                        Case &H6
                            NewLinkState(LinkState.Linking)
                        Case &H7
                            NewLinkState(LinkState.Calling)
                    End Select
                Else
                    NewLinkState(LinkState.Standby)
                End If

                ' The level is cleared whenever the link is not in ARQ.
                If enmLinkStatus <> LinkStatus.ARQ Then intPactorLevel = 0

                ' &H8F, which would otherwise decode as standby, is taken as calling.
                If bytLocalFrame(3) = &H8F Then
                    NewLinkDirection(LinkDirection.Calling, "ParseReceivedHostFrame")
                ElseIf enmLinkState = LinkState.Standby Then
                    NewLinkDirection(LinkDirection.Disconnected, "ParseReceivedHostFrame")
                ElseIf (bytLocalFrame(3) And &H8) <> 0 Then
                    NewLinkDirection(LinkDirection.Sending, "ParseReceivedHostFrame")
                Else
                    NewLinkDirection(LinkDirection.Receiving, "ParseReceivedHostFrame")
                End If

                ' Level is forced to at least 1 and speed to at most 9, so that TNCLinkRate
                ' indexes the table from row 0.
                intLinkLevel = bytLocalFrame(4)
                If intLinkLevel < 1 Then intLinkLevel = 1

                intPactorSpeed = bytLocalFrame(5)
                If intPactorSpeed > 9 Then intPactorSpeed = 9

                ' Near fully received character offset value 80 - 9F
                If bytLocalFrame(6) <> &H80 Then
                    Dim intSign As Integer

                    If bytLocalFrame(6) >= &H80 Then
                        intSign = -1
                    Else
                        intSign = 1
                    End If

                    intOffset = bytLocalFrame(6) And &H7F
                    If intSign = -1 Then intOffset = intOffset Or &HFFFFFF80
                End If

                ' The static copies make each level, rate and offset event fire only on a change;
                ' a change of status into ARQ re-enables wrap-up.
                If enmLastLinkStatus <> enmLinkStatus Then
                    If enmLinkStatus = LinkStatus.ARQ Then blnDoingWrapup = False
                    enmLastLinkStatus = enmLinkStatus
                End If

                If enmLastLinkState <> enmLinkState Then
                    enmLastLinkState = enmLinkState
                End If

                If intLastLinkLevel <> intLinkLevel Then
                    intLastLinkLevel = intLinkLevel
                    RaiseEvent CheckTNCLinkLevel()
                End If

                If intLastPactorSpeed <> intPactorSpeed Then
                    intLastPactorSpeed = intPactorSpeed
                    RaiseEvent CheckTNCLinkRate()
                End If

                If intLastOffset <> intOffset Then
                    intLastOffset = intOffset
                    RaiseEvent CheckTNCLinkOffset()
                End If

            Case Else
                ' Non-radio frame
                Select Case bytLocalFrame(1)
                    ' A code 1 reply containing a dot is the version text, and any other code 1
                    ' reply is the buffer status.
                    Case &H1
                        Static intTNCVersion As Integer
                        Dim strReply As String = Globals.GetString(bytLocalFrame, 2, -1)

                        If strReply.Contains(".") Then
                            ' PTC name and version information

                            If intTNCVersion = 0 Then
                                ' The version is parsed only until a non-zero value is stored. The
                                ' major number before the first dot marks the version invalid when
                                ' it is below 4, the modem is not a P4modem type and old versions
                                ' are not allowed.
                                If strReply <> "" And strReply <> "(0)" Then
                                    Try
                                        Dim strParams() As String = strReply.Split(".")
                                        intTNCVersion = CInt(strParams(0))

                                        If Not Globals.P4modem(Globals.strPactorTNCType) Then
                                            If intTNCVersion < 4 Then
                                                If Not Globals.blnAllowOldPactorVersion Then
                                                    blnInvalidVersion = True
                                                End If
                                            End If
                                        End If
                                    Catch
                                    End Try
                                End If
                            End If

                        Else
                            ' Buffer status function
                            Dim strParams() As String = strReply.Split(" ")

                            ' Only a six-field reply is used; its third field is taken as the
                            ' count of unsent data, which SendNextFrame compares with the
                            ' threshold.
                            If strParams.Length = 6 Then
                                Try
                                    Globals.intPactorUnsentCount = Convert.ToInt32(strParams(2))
                                Catch
                                End Try
                            End If
                        End If
                    Case &H3
                        ' PTC response
                        Dim strReply As String = Globals.GetString(bytLocalFrame, 2, -1)
                        ' The "(31)" text, matching the default channel 1F, is removed before the
                        ' messages are matched.
                        strReply = strReply.Replace("(31)", "").Trim

                        If strReply.IndexOf("CONNECTED to") <> -1 Then
                            dttLinkEnd = Now.AddYears(1)

                            ' Everything after the 12 characters of "CONNECTED to" is taken as the
                            ' remote callsign, with nulls removed, trimmed and upper-cased. The
                            ' link-end fallback is disarmed first.
                            strConnectedCallsign = strReply.Substring(12 + strReply.IndexOf("CONNECTED to")).Replace(Chr(0), "").Trim.ToUpper
                            RaiseEvent OnConnected(strConnectedCallsign)

                        ElseIf strReply.IndexOf("E_N_C_R_Y_P_T_E_D") <> -1 Then
                            RaiseEvent OnEncrypted(True)

                        ElseIf strReply.IndexOf("!!!NOT ENCRYPTED!!!") <> -1 Then
                            RaiseEvent OnEncrypted(False)

                        ElseIf strReply.IndexOf("DISCONNECTED fm") <> -1 Then
                            ' A disconnect message only requests the wrap-up; Poll runs it once
                            ' the status leaves ARQ.
                            blnDoWrapup = True
                        End If

                    Case &H7
                        ' DL text from link partner
                        Dim bytText(bytLocalFrame.Length - 4) As Byte
                        Array.Copy(bytLocalFrame, 3, bytText, 0, bytText.Length)

                        intBytesReceived += bytText.Length

                        RaiseEvent BytesReceived(intBytesReceived)

                        queDataReceived.Enqueue(bytText)

                        ' Each data frame is followed by a G request, queued ahead of outbound
                        ' data, asking the modem for more.
                        CommandImmediate("G")
                    Case &H8
                        ' DL text data in progress.

                        Dim bytText(bytLocalFrame.Length - 4) As Byte
                        Array.Copy(bytLocalFrame, 3, bytText, 0, bytText.Length)

                        intBytesSent += bytText.Length
                        RaiseEvent BytesSent(intBytesSent)

                        intPosted -= bytText.Length
                        queDataEchoedAsSent.Enqueue(bytText)
                        CommandImmediate("G")
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Periodic driver, to be called repeatedly by the owner. It re-raises a failure once, then
    ''' stops while Failed or Closed. Otherwise it runs the timers and wrap-up, resends or drains
    ''' queued frames in host mode, and queues status queries at a rate that depends on whether the
    ''' link is in ARQ.
    ''' </summary>
    Public Sub Poll() Implements IPactorTNC.Poll
        Static dttRXpoll As Date = Now.AddYears(1)

        ' Records how far the pass got, so that an exception message can name the step.
        Dim intStage As Integer = 0

        Static dttLast As Date = Now
        Static intLastSecond As Integer
        Static intBufferPollCount As Integer
        Static blnPollToggle As Boolean
        Static intPollCount As Integer
        Static blnVersionRequested As Boolean

        Try
            intStage = 1
            If blnErrorFlag = True Then
                blnErrorFlag = False
                RaiseEvent TNCReadyState(enmReadyState)
            End If

            intStage = 2
            If enmReadyState = ReadyState.Failed Or enmReadyState = ReadyState.Closed Then
                Globals.DebugLog("[Poll] ReadyState.Failed Or enmReadyState = ReadyState.Closed")
                Exit Sub
            End If

            ' Check for REMOTE disconnect.
            intStage = 3
            ' The timer is disarmed before Disconnect so that it fires only once.
            If dttDisconnectTNC < Now Then
                dttDisconnectTNC = Now.AddYears(1)
                intStage = 4
                Disconnect()
            End If

            intStage = 5
            ' Wrap-up waits until the link has left ARQ, then resets the session counters and
            ' raises OnDisconnected once.
            If blnDoWrapup = True And blnDoingWrapup = False Then
                If enmLinkStatus <> LinkStatus.ARQ Then
                    blnDoWrapup = False
                    blnDoingWrapup = True
                    intStage = 6
                    Wrapup()
                    RaiseEvent OnDisconnected()
                End If
            End If

            intStage = 7
            If blnStartFECID Then
                blnStartFECID = False
                intStage = 8
                FECCallsign()
            End If

            intStage = 9
            ' FEC transmissions started by FECCallsign or TestTNC are stopped with an immediate
            ' #DD once their timer has passed.
            If blnFECSending = True Then
                If dttFECTimer < Now Then
                    blnFECSending = False
                    intStage = 10
                    CommandImmediate("#DD")
                End If
            End If

            intStage = 11

            If enmLinkStatus = LinkStatus.ARQ Then
                If intLastSecond <> Now.Second Then
                    intLastSecond = Now.Second
                End If

            ElseIf enmLinkStatus = LinkStatus.StandbyBusy Or enmLinkStatus = LinkStatus.StandbyIdle Then
                ' Here for links that get stuck in FEC rcv or whatever
                ' and cannot time out for some reason.

                Static dttFECreceive As Date = Now.AddSeconds(30)

                ' The deadline is set the first time this branch runs, 30 seconds ahead; once it
                ' has passed, each poll that finds the link in standby requests a wrap-up.
                If dttFECreceive < Now Then
                    blnDoWrapup = True
                Else
                    If enmLinkStatus = LinkStatus.ARQ Then dttFECreceive = Now.AddSeconds(20)
                End If
            End If

            intStage = 12
            If blnHostMode = True Then
                If blnRepeatRequest = True Then
                    ' Here as a result of the TNC setting AA 55 query to repeat last command in response to 
                    ' a request for a received status byte.  
                    ' This works just like the checksum error logic
                    blnRepeatRequest = False
                    Globals.DebugLog("[Poll] Resending frame as requested by TNC.")
                    intStage = 13
                    SendNextFrame(True)
                Else
                    ' Until the last frame is acknowledged nothing new is sent. After more than 5
                    ' seconds it is resent and the timer restarts, and SendNextFrame gives up with
                    ' Failed after 10 repeats.
                    If blnAcknowledged = False Then
                        ' We cleared all the dependencies with the previous command. 
                        ' Wait for the acknowledge.

                        If dttReplyTimer < Now.AddSeconds(-5) Then
                            Globals.DebugLog("[Poll] Resending frame because no acknowledgement received.")
                            dttReplyTimer = Now
                            intStage = 14
                            SendNextFrame(True)
                        End If
                        Exit Sub
                    End If

                    intStage = 15
                    dttReplyTimer = Now

                    ' Frames are sent until SendNextFrame refuses. For modems that are not P4modem
                    ' types this ends after one frame, because each send waits for an
                    ' acknowledgement; P4modem types continue until the queues empty or the unsent
                    ' threshold is reached.
                    Do While (queOutbound.Count > 0 Or queCommands.Count > 0)
                        ' Start sending the next frame:
                        If SendNextFrame() = False Then Exit Do
                    Loop
                End If
            End If

            intStage = 16
            ' -------------------------------- POLL ONCE PER SECOND WHEN NOT ARQ:
            If enmLinkStatus <> LinkStatus.ARQ Then
                blnPollToggle = Not blnPollToggle ' Toggle semaphore.
                ' -------------------------------- POLL ONCE PER ~ 1 SECOND:
                If blnPollToggle = True Then
                    intStage = 17
                    If blnHostMode = True Then CommandImmediate("G3", &HFE) ' Query radio
                    intPollCount += 1

                    If intPollCount >= 10 Then
                        intPollCount = 0
                        If blnHostMode = True Then
                            If blnVersionRequested = False Then
                                blnVersionRequested = True
                                CommandImmediate("%V")
                            Else
                                CommandImmediate("G")
                            End If
                        End If
                    End If
                End If
            Else    ' Poll twice per second during ARQ and all other time:
                ' In ARQ, buffer usage is requested every fourth poll, and every tenth poll
                ' alternates between G and a radio query.
                intStage = 18
                intBufferPollCount = (intBufferPollCount + 1) Mod 4

                If intBufferPollCount = 0 Then CommandImmediate("L") ' Get buffer usage.

                intPollCount += 1
                If intPollCount >= 10 Then
                    intPollCount = 0

                    blnPollToggle = Not blnPollToggle ' Toggle semaphore.
                    If blnPollToggle = True Then
                        If blnHostMode = True Then CommandImmediate("G")
                    Else
                        If blnHostMode = True Then CommandImmediate("G3", &HFE) ' Query radio
                    End If
                End If
            End If

            ' Check for local disconnect.
            intStage = 19
            ' The fallback armed by Disconnect: 30 seconds later an ARQ link is aborted and a
            ' wrap-up requested.
            If dttLinkEnd < Now.AddSeconds(-30) Then
                dttLinkEnd = Now.AddYears(1)
                If enmLinkStatus = LinkStatus.ARQ Then Abort()
                blnDoWrapup = True
            End If
        Catch ex As Exception
            ' Exceptions during program shutdown are ignored; otherwise they set Failed with the
            ' stage number.
            If Globals.blnProgramClosing = False Then
                Globals.DebugLog("[PactorLinkThread B] " & Err.Description & " (" & intStage.ToString & ")")
                NewReadyState(ReadyState.Failed, "[PactorLinkThread B] " & Err.Description & " (" & intStage.ToString & ")")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Wraps one data block of up to 128 bytes as a host data frame (channel 1F, code 0) and queues
    ''' it on queOutbound. Outside host mode the state becomes Failed instead.
    ''' </summary>
    Private Sub PostDataPacket(bytData As Byte())
        If enmReadyState = ReadyState.Failed Then
            Globals.DebugLog("[PostDataPacket] ReadyState.Failed")
            Exit Sub
        End If

        If blnHostMode = True Then
            ' A 3-byte block starting with two &H46 bytes is logged when Pactor debugging is on.
            If Globals.blnDebugPactor And bytData.Length = 3 Then
                If bytData(0) = &H46 And bytData(1) = &H46 Then
                    Globals.DebugLog("PostDataPacket queuing FF to outbound queue")
                    blnLogOutput = True
                End If
            End If
            ' For a 3-byte block: 10 bytes, byte 4 = 2, data at 5 to 7, and 8 and 9 left for
            ' AddCRC.
            Dim bytPendingFrame(bytData.Length + 6) As Byte

            bytPendingFrame(0) = &HAA
            bytPendingFrame(1) = &HAA
            bytPendingFrame(2) = &H1F
            bytPendingFrame(3) = &H0
            bytPendingFrame(4) = bytData.Length - 1

            For i = 0 To bytPendingFrame(4)
                bytPendingFrame(i + 5) = bytData(i)
            Next i

            queOutbound.Enqueue(bytPendingFrame)
        Else
            Globals.DebugLog("[PostDataPacket] Not in host mode")
            NewReadyState(ReadyState.Failed, "[PostDataPacket] Not in host mode")
        End If
    End Sub

    Public ReadOnly Property ReadyState As ReadyState Implements IPactorTNC.ReadyState
        Get
            Return enmReadyState
        End Get
    End Property

    Public ReadOnly Property RemoteCallsign() As String Implements IPactorTNC.RemoteCallsign
        Get
            Return strConnectedCallsign
        End Get
    End Property


    ''' <summary>
    ''' Sends the next queued frame, or with blnRepeatLast resends the last one exactly as it was
    ''' sent. A new frame returns True when it has gone out; a repeat always returns False, which
    ''' stops Poll's sending loop. The static frame lets AssembleReceivedHostFrame and Poll ask for
    ''' repeats without knowing the frame.
    ''' </summary>
    Private Function SendNextFrame(Optional blnRepeatLast As Boolean = False) As Boolean
        Static bytPendingFrame As Byte()
        Static intRepeatCount As Integer
        Static blnToggle As Boolean = True
        Static blnSendNextFrameInProgress As Boolean = False

        SyncLock objFrameLock

        If enmReadyState = ReadyState.Failed Then
            Globals.DebugLog("[SendNextFrame] ReadyState.Failed")
            Return False
        End If

        ' Waits up to 8 seconds for another send to clear its in-progress flag, then continues
        ' regardless.
        If blnSendNextFrameInProgress = True Then
            Dim dttStart As Date = Now

            While blnSendNextFrameInProgress
                If Now.Subtract(dttStart).TotalSeconds > 8 Then
                    Exit While
                Else
                    Thread.Sleep(10)
                End If
            End While
        End If

        blnSendNextFrameInProgress = True

        If blnRepeatLast = False Then
            ' Modems that are not P4modem types allow only one unacknowledged frame; P4modem types
            ' may stream frames until the unsent threshold is reached.
            If Not Globals.P4modem(Globals.strPactorTNCType) Then
                If blnAcknowledged = False Then
                    blnSendNextFrameInProgress = False
                    Return False
                End If
            End If

            intRepeatCount = 0

            Try
                ' Priority commands are taken first, and data frames only when the modem's unsent
                ' count is within the threshold.
                If queCommands.Count > 0 Then
                    bytPendingFrame = queCommands.Dequeue

                    If bytPendingFrame Is Nothing Then
                        blnSendNextFrameInProgress = False
                        Globals.DebugLog("[SendNextFrame] Output queue count > 0 but no pending frame")
                        Return False
                    End If
                Else
                    If Globals.intPactorUnsentCount > intUnsentThreshold Then
                        blnSendNextFrameInProgress = False
                        Return False
                    End If

                    bytPendingFrame = queOutbound.Dequeue()

                    If Globals.P4modem(Globals.strPactorTNCType) Then
                        Globals.intPactorUnsentCount += 1
                    End If

                    ' Only data frames (code 0) count toward intPosted: the unstuffed frame minus
                    ' its 7 framing bytes, for example 128 for a full chunk.
                    If bytPendingFrame(3) = 0 Then
                        intPosted += (bytPendingFrame.Length - 7)
                    End If
                End If
            Catch ex As Exception
                Globals.DebugLog("[SendNextFrame A] " & Err.Description)
                NewReadyState(ReadyState.Failed, "[SendNextFrame A] " & Err.Description)
                Return False
            End Try

            blnAcknowledged = False

            Try
                ' Bit 7 of the code byte alternates between frames. A frame that already has it
                ' set restarts the sequence; for example, the poll frame goes out with the bit
                ' set, and the next frame goes out without it.
                If bytPendingFrame(3) >= &H80 Then blnToggle = True

                If blnToggle = True Then bytPendingFrame(3) = bytPendingFrame(3) Or &H80 'Set toggle bit of drop-back counter
                blnToggle = Not blnToggle
                ' The toggle bit must be set before the CRC is computed, and the CRC before
                ' stuffing, so that the receiver checks the same bytes after removing the
                ' stuffing.
                AddCRC(bytPendingFrame)
                AddStuffingBytes(bytPendingFrame)
            Catch ex As Exception
                Globals.DebugLog("[SendNextFrame B] " & Err.Description)
                NewReadyState(ReadyState.Failed, "[SendNextFrame B] " & Err.Description)
                Return False
            End Try

            Try
                If Globals.blnDebugPactor And blnLogBytesInOut Then
                    Globals.DebugLog("Sending " & CStr(bytPendingFrame.Length) & " byte packet to modem.")
                End If
                SendData(bytPendingFrame, 0, bytPendingFrame.Length)
            Catch ex As Exception
                Globals.DebugLog("TNC port error, [SendNextFrame C] " & Err.Description)
                NewReadyState(ReadyState.Failed, "[SendNextFrame C] " & Err.Description)
                Return False
            End Try

            blnSendNextFrameInProgress = False
            Return True
        Else
            ' A repeat resends the stored, already stuffed bytes unchanged, so the toggle bit and
            ' CRC stay as they were.
            blnAcknowledged = False

            intRepeatCount += 1

            ' Ten repeats without a good reply put the state into Failed.
            If intRepeatCount < 10 Then
                Try
                    SendData(bytPendingFrame, 0, bytPendingFrame.Length)
                Catch ex As Exception
                    Globals.DebugLog("[SendNextFrame D] " & Err.Description)
                    NewReadyState(ReadyState.Failed, "[SendNextFrame D] " & Err.Description)
                    Return False
                End Try
            Else
                Globals.DebugLog("[SendNextFrame E] No PTC host mode frame acknowledged after 10 repeats")

                NewReadyState(ReadyState.Failed, "[SendNextFrame E] No PTC host mode frame acknowledged after 10 repeats")
                Return False
            End If

            blnSendNextFrameInProgress = False
            Return False
        End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Queues raw radio command bytes as a channel FD, code 1 host frame behind outbound data; it
    ''' does nothing outside host mode.
    ''' </summary>
    Public Sub SendRadioCommand(bytCommand() As Byte) Implements IPactorTNC.SendRadioCommand
        If blnHostMode = True Then
            Dim bytPendingRadioFrame(bytCommand.Length + 6) As Byte

            bytPendingRadioFrame(0) = &HAA
            bytPendingRadioFrame(1) = &HAA
            bytPendingRadioFrame(2) = &HFD
            bytPendingRadioFrame(3) = &H1
            bytPendingRadioFrame(4) = bytCommand.Length - 1

            For i = 5 To bytPendingRadioFrame(4) + 5
                bytPendingRadioFrame(i) = bytCommand(i - 5)
            Next i

            queOutbound.Enqueue(bytPendingRadioFrame)
        End If
    End Sub

    ''' <summary>
    ''' Only sets flags; the next Poll sends the identification through FECCallsign.
    ''' </summary>
    Public Sub StartFECID(strCallsign As String) Implements IPactorTNC.StartFECID
        blnFECSending = True
        blnStartFECID = True
    End Sub

    ''' <summary>
    ''' Sends the plain-text command that switches the modem to host mode, then sets the host flag
    ''' and sends the poll frame as the first host frame.
    ''' </summary>
    Private Function StartHostMode() As Boolean
        Globals.DebugLog("Enter Host mode")

        Try
            SendText("JHOST4" & vbCr)
        Catch
            Globals.DebugLog("[StartHostMode] " & Err.Description)
            NewReadyState(ReadyState.Failed, "[StartHostMode] " & Err.Description)
            Return False
        End Try

        Thread.Sleep(100)
        ' The flag is set only after the switch command has gone out as text, because from here on
        ' replies are parsed as frames.
        blnHostMode = True

        queCommands.Enqueue(bytPollCommand)
        SendNextFrame()
    End Function

    ''' <summary>
    ''' Brings the modem from an unknown state to its command prompt, then configures it with
    ''' plain-text commands. Each recovery step is tried only when the previous one got no prompt.
    ''' Any step can stop early when the state becomes Closing or Failed or the program is closing.
    ''' It returns True only after the full configuration has been sent.
    ''' </summary>
    Private Function Startup() As Boolean
        strErrorDescription = "OK"
        Globals.DebugLog("PactorSCS Startup called to initialize the TNC")
        Try
            Dim tmeStart As Date

            ' First a carriage return, then ESC. If neither brings a prompt the modem may be in
            ' host mode, so the exit frames and a NAK sequence are tried, each followed by a new
            ' prompt check.
            If NonHostResponse(vbCr) = False Then
                If NonHostResponse(Chr(27)) = False Then
                    If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or Globals.blnProgramClosing Then
                        Return False
                    End If

                    'Try being in host mode and sending exit frames
                    Try
                        SendData(bytExitCRCExtendedHostMode, 0, bytExitCRCExtendedHostMode.Length)
                    Catch
                        strErrorDescription = "[Startup A] " & Err.Description
                    End Try

                    Thread.Sleep(1000)

                    If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or Globals.blnProgramClosing Then
                        Return False
                    End If

                    If NonHostResponse(vbCr) = False Then
                        ' A second, differently formed exit packet, used when the first brings no
                        ' prompt.
                        Dim bytExitPacket() As Byte = {&HAA, &HAA, &H1F, &H1, &H5, &H4A, &H48, &H4F, &H53, &H54, &H30, &H0, &H0}

                        Try
                            SendData(bytExitPacket, 0, bytExitPacket.Length)
                        Catch
                            strErrorDescription = "[Startup A] " & Err.Description
                        End Try

                        Thread.Sleep(1000)

                        If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or Globals.blnProgramClosing Then
                            Return False
                        End If

                        If NonHostResponse(vbCr) = False Then
                            ' Send NAKs just to clear the port oddball framing error condition at the SCS
                            Dim bytNAK() As Byte = {&HC0, &HFF, &HC0}

                            Try
                                SendData(bytNAK, 0, bytNAK.Length)
                            Catch
                                strErrorDescription = "[Startup B] " & Err.Description
                            End Try

                            Thread.Sleep(1000)

                            If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or Globals.blnProgramClosing Then
                                Return False
                            End If

                            If NonHostResponse(vbCr) = False Then
                                Globals.DebugLog("Could not recover the SCS controller - try recycling power.")
                                NewReadyState(ReadyState.Failed, "Could not recover the SCS controller - try recycling power.")
                                Return False
                            End If
                        End If
                    End If
                End If
            End If

            If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or Globals.blnProgramClosing Then
                Return False
            End If

            ' A packet prompt is left with QUIT, waiting up to 1 second for the command or
            ' asterisk prompt.
            If blnPacSeen = True Then ' We are in packet mode - escape out of it:
                blnCmdSeen = False : blnAsteriskSeen = False
                tmeStart = Now

                Try
                    sbdResponse.Length = 0
                    SendText("QUIT" & vbCr)
                Catch ex As Exception
                    Globals.DebugLog("[Startup D] " & Err.Description)
                    NewReadyState(ReadyState.Failed, "[Startup D] " & Err.Description)
                    Return False
                End Try

                Do While Now.Subtract(tmeStart).TotalMilliseconds < 1000
                    Thread.Sleep(100)

                    If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or Globals.blnProgramClosing Then
                        Return False
                    ElseIf blnCmdSeen = True Or blnAsteriskSeen = True Then
                        Exit Do
                    End If
                Loop
            End If

            ' An asterisk prompt is left with "TNC 0"; without a command prompt within 1 second
            ' Startup fails.
            If blnAsteriskSeen = True Then ' We are in SCSMode 2 - escape out of it:
                blnCmdSeen = False : tmeStart = Now

                sbdResponse.Length = 0

                Try
                    SendText("TNC 0" & vbCr)
                Catch ex As Exception
                    Globals.DebugLog("[Startup E] " & Err.Description)
                    NewReadyState(ReadyState.Failed, "[Startup E] " & Err.Description)
                    Return False
                End Try

                Do While Now.Subtract(tmeStart).TotalMilliseconds < 1000
                    Thread.Sleep(100)

                    If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or Globals.blnProgramClosing Then
                        Return False
                    ElseIf blnCmdSeen = True Then
                        Exit Do
                    End If
                Loop

                If blnCmdSeen = False Then
                    Globals.DebugLog("[Startup F] Could not recover the SCS controller from Emulation mode 2")
                    NewReadyState(ReadyState.Failed, "[Startup F] Could not recover the SCS controller from Emulation mode 2")
                    Return False
                End If
            End If

            blnCmdSeen = False
            Try
                sbdResponse.Length = 0
                ' RESTART must bring the command prompt within 3 seconds; otherwise the host-sync
                ' recovery below is tried once.
                SendText("RESTART" & vbCr)
            Catch ex As Exception
                Globals.DebugLog("[Startup G] " & Err.Description)
                NewReadyState(ReadyState.Failed, "[Startup G] " & Err.Description)
                Return False
            End Try

            tmeStart = Now

            Do While Now.Subtract(tmeStart).TotalMilliseconds < 3000
                Thread.Sleep(100)

                If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or Globals.blnProgramClosing Then
                    Return False
                ElseIf blnCmdSeen = True Then
                    Exit Do
                End If
            Loop

            If blnCmdSeen = False Then
                strErrorDescription = "[SCSHostPort.Startup H] No valid response from SCS controller after RESET command"
                Dim intCount As Integer = 1

                Try
                    sbdResponse.Length = 0
                    ' A single byte 1 is sent, and the code waits up to 2 seconds for the INVALID
                    ' reply that sets blnHostSync. The exit frame is sent either way, followed by
                    ' another prompt check.
                    SendData(bytSOH, 0, bytSOH.Length)
                Catch ex As Exception
                    strErrorDescription = "[Startup I] " & Err.Description
                End Try

                Dim tmeStart1 As Date = Now.AddMilliseconds(2000)
                Do
                    If tmeStart1 < Now Then
                        Exit Do
                    Else
                        Thread.Sleep(100)
                    End If

                    If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or Globals.blnProgramClosing Then
                        Return False
                    End If
                Loop Until blnHostSync

                strErrorDescription = "[Startup J] SCS controller host sync: " & blnHostSync.ToString
                Try
                    sbdResponse.Length = 0
                    SendData(bytExitCRCExtendedHostMode, 0, bytExitCRCExtendedHostMode.Length)
                Catch ex As Exception
                    strErrorDescription = "[Startup K] " & Err.Description
                End Try

                Thread.Sleep(500)
                blnCmdSeen = False
                NonHostResponse()

                If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or Globals.blnProgramClosing Then
                    Return False
                End If
            End If

            ' Configuration is sent only when a command prompt has been confirmed; the later
            ' settings are sent in any case.
            If blnCmdSeen = True Then
                If Globals.P4modem(Globals.strPactorTNCType) Then
                    'Check for correct port on DR-7800, DR-7400, or DR-9400
                    blnCmdSeen = False
                    blnPTCCValid = False

                    ' P4modem types must answer "PTCC 0" with the compatibility text within 500
                    ' ms, otherwise Startup shows a message and stops.
                    SendText("PTCC 0" & vbCr)
                    Thread.Sleep(500)

                    If Not blnPTCCValid Then
                        MessageBox.Show("Invalid response from DR-7800, DR-7400, or DR-9400.  Check modem type",
                                        "Invalid", MessageBoxButtons.OK)
                        strErrorDescription = "[Startup L] DR-7800 or DR-9400 invalid response to PTCC command"
                        Return False
                    End If
                    intUnsentThreshold = Globals.intP4UnsentThreshold
                Else
                    ' Other modems are capped at level 3, and the cap is written to both INI
                    ' entries.
                    If Globals.strMaxPactorLevel = "4" Then Globals.strMaxPactorLevel = "3"

                    Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "Max Pactor Level", Globals.strMaxPactorLevel)
                    Globals.objINIFile.WriteString("Pactor TNC", "Max Level", Globals.strMaxPactorLevel)
                    intUnsentThreshold = Globals.intP3UnsentThreshold
                End If

                blnNoLicense = False
                blnCmdSeen = False

                ' If the license reply reports no trial connects left while level 3 is configured,
                ' the level drops to 2 and is saved.
                SendText("license" & vbCr)
                Thread.Sleep(500)

                If blnNoLicense And Globals.strMaxPactorLevel = "3" Then
                    MessageBox.Show("No Pactor III license, setting level to Pactor II",
                                    "No Pactor III", MessageBoxButtons.OK)
                    Globals.strMaxPactorLevel = "2"
                    Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "Max Pactor Level", Globals.strMaxPactorLevel)
                    Globals.objINIFile.WriteString("Pactor TNC", "Max Level", Globals.strMaxPactorLevel)
                End If

                For Each strPTCProperty As String In strPTCProperties
                    blnCmdSeen = False
                    SendText(strPTCProperty & vbCr)

                    Thread.Sleep(100)
                    If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or Globals.blnProgramClosing Then
                        Return False
                    End If
                Next

                ' Sent after the property list, so this MAXE value replaces the one in
                ' strPTCProperties.
                SendText("MAXE " & Globals.intPactorCallTries.ToString & vbCr)
                Thread.Sleep(100)

                If enmReadyState = ReadyState.Closing Or enmReadyState = ReadyState.Failed Or Globals.blnProgramClosing Then
                    Return False
                End If
            End If

            'Send mailbox string for compression
            If Globals.blnPactorCompression Then
                SendText("MO 2" & vbCr)
                Thread.Sleep(100)
            Else
                SendText("MO 0" & vbCr)
                Thread.Sleep(100)
            End If

            'TRX and ADEC to dis-allow decoding of other mode (cellular) data by the PTC IIpro
            If Globals.strPactorTNCType = "PTC-IIpro" Or Globals.strPactorTNCType = "PTC-IIusb" Or Globals.strPactorTNCType = "PTC-III" Or Globals.P4modem(Globals.strPactorTNCType) Then
                SendText("TRX S 0" & vbCr)
                Thread.Sleep(40)

                SendText("TRX DU 0" & vbCr)
                Thread.Sleep(40)

                ' The busy setting chooses between CB 2 with ADEC ALL 0 and CB 0 with ADEC ALL 1.
                If Globals.P4modem(Globals.strPactorTNCType) Then 'Only allow P4 data decoding on DR-7800
                    If Globals.blnPactorBusy Then
                        SendText("CB 2" & vbCr)
                        SendText("ADEC ALL 0" & vbCr)
                    Else
                        SendText("CB 0" & vbCr)
                        SendText("ADEC ALL 1" & vbCr)
                    End If
                    Thread.Sleep(40)
                End If
            End If

            If Globals.P4modem(Globals.strPactorTNCType) Then
                'Send P4 ARQ License key to modem if applicable
                If Globals.strPactorAESkey <> "" And Not Globals.blnSetPactorLicenseKey Then
                    SendText("FLICENSE " & Globals.strPactorAESkey & vbCr)
                    Thread.Sleep(40)
                    Globals.blnSetPactorLicenseKey = True
                End If

                'Set the Pactor-IV AES settings
                If Globals.blnPactorAES Then
                    SendText("AES " & Globals.strPactorAESmode & vbCr)
                    Thread.Sleep(40)
                    ' Level 4 is set before MYL below, so MYL uses 4 whenever AES is on.
                    Globals.strMaxPactorLevel = "4" ' Pactor-IV is required for AES ARQ traffic
                Else
                    SendText("AES 0" & vbCr)
                    Thread.Sleep(40)
                End If
            End If

            SendText("MYL " & Globals.strMaxPactorLevel & vbCr)
            Thread.Sleep(40)

            SendText("FSKA " & Globals.intPactorFSKLevel.ToString & vbCr)
            Thread.Sleep(40)

            SendText("PSKA " & Globals.intPactorPSKLevel.ToString & vbCr)
            Thread.Sleep(40)

            ' The delays are divided by 5 and rounded by CInt, for example 103 gives 21.
            SendText("TXD " & CInt(Globals.intPactorTxDelay / 5).ToString & vbCr)
            Thread.Sleep(40)

            SendText("CSD " & CInt(Globals.intPactorCsDelay / 5).ToString & vbCr)
            Thread.Sleep(40)

            If Globals.blnHamUser Then
                If Globals.P4modem(Globals.strPactorTNCType) Then
                    SendText("CWID 4 4" & vbCr)
                Else
                    SendText("CWID 4 2" & vbCr)
                End If
                Thread.Sleep(40)
            End If

            ' The backslashes make the dot and colon literal, so the modem gets UTC in dd.MM.yy
            ' and HH:mm:ss form.
            SendText("DATE " & Format(Date.UtcNow, "dd\.MM\.yy") & vbCr)
            SendText("TIME " & Format(Date.UtcNow, "HH\:mm\:ss") & vbCr)
            Thread.Sleep(40)

            'Establish TNC callsign
            Dim strCallsign As String = Globals.strMyCallsign

            If Globals.blnRadioOnlySession And Not blnPeerToPeer Then
                If Globals.strMyCallsign.Length = 7 And Globals.strMyCallsign.Contains("-") = False Then
                    strCallsign &= "T"
                Else
                    strCallsign &= "-T"
                End If
            End If
            SendText("MYCALL " & strCallsign & vbCr)
            Thread.Sleep(40)

            If (Globals.P4modem(Globals.strPactorTNCType)) Then
                If (Globals.blnPactorSysLog) Then
                    SendText("SYS LOG DISABLED 0" & vbCr)
                Else
                    SendText("SYS LOG DISABLED 1" & vbCr)
                End If
                Thread.Sleep(40)
            End If


            Return True
        Catch
            Globals.DebugLog("[Startup M] " & Err.Description)
            NewReadyState(ReadyState.Failed, "[Startup M] " & Err.Description)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on the receive thread in non-host mode. It appends each non-zero byte as a character
    ''' and sets the flag for the first prompt or marker found, then clears the text. The text is
    ''' checked after every byte, so a prompt is seen as soon as it completes.
    ''' </summary>
    Private Sub StartupResponses(bytFromPTC() As Byte)
        Dim strByte As String

        For Each bytValue As Byte In bytFromPTC
            If bytValue <> 0 Then
                strByte = Chr(bytValue)
                sbdResponse.Append(strByte)
            End If

            If sbdResponse.ToString.EndsWith("cmd: ") Then
                blnCmdSeen = True
                sbdResponse.Length = 0
            ElseIf sbdResponse.ToString = "* " Then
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
                blnPTCCValid = True
                sbdResponse.Length = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' The first call starts an FEC test transmission, in mode 1 or, for PSK, mode 6. A second call
    ''' while sending stops it with #DD; otherwise Poll stops it once the 5-second timer has passed.
    ''' </summary>
    Public Sub TestTNC(Optional blnPSK As Boolean = False) Implements IPactorTNC.TestTNC
        If blnFECSending = False Then
            blnFECSending = True
            Command("#CL")
            If Not blnPSK Then
                Command("#U *1") ' Use MODE S 
                Command("#U 1") ' FEC mode 1
            Else
                Command("#U *1") ' PACTOR-1 PSK FEC mode 6
                Command("#U 6")
            End If
            dttFECTimer = Now.AddSeconds(5)
        Else
            blnFECSending = False
            Command("#DD")
        End If
    End Sub

    Public ReadOnly Property TNCLinkDirection() As LinkDirection Implements IPactorTNC.TNCLinkDirection
        Get
            Return enmLinkDirection
        End Get
    End Property

    Public ReadOnly Property TNCLinkOffset() As Integer Implements IPactorTNC.TNCLinkOffset
        Get
            Return intOffset
        End Get
    End Property

    Public ReadOnly Property TNCLinkLevel() As Integer Implements IPactorTNC.TNCLinkLevel
        Get
            Return intLinkLevel
        End Get
    End Property

    ''' <summary>
    ''' Looks the rate up by level and speed index. Indices outside the table, such as speed 5 at
    ''' level 2, return 0 through the exception handler.
    ''' </summary>
    Public ReadOnly Property TNCLinkRate() As Integer Implements IPactorTNC.TNCLinkRate
        Get
            Try
                Return intPactorBPS(intLinkLevel - 1)(intPactorSpeed)
            Catch
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property TNCLinkState() As LinkState Implements IPactorTNC.TNCLinkState
        Get
            Return enmLinkState
        End Get
    End Property


    Public ReadOnly Property TNCLinkStatus() As LinkStatus Implements IPactorTNC.TNCLinkStatus
        Get
            Return enmLinkStatus
        End Get
    End Property

    ''' <summary>
    ''' Resets the session counters and the remote callsign, but only when some data was received;
    ''' the state is left alone when Failed.
    ''' </summary>
    Private Sub Wrapup()
        Try
            If enmReadyState = ReadyState.Failed Then Exit Sub
            Globals.DebugLog("Wrapeup called")
            If intBytesReceived <> 0 Then
                intBytesSent = 0
                intBytesReceived = 0
                strConnectedCallsign = ""
            End If
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Writes a frame to the events log when Pactor debugging is on: bytes &amp;H21 to &amp;H7E as
    ''' characters, others as decimal values.
    ''' </summary>
    Private Sub DebugBytes(bytFrame As Byte())
        If Globals.blnDebugPactor Then
            Dim sbdBytes As New System.Text.StringBuilder
            sbdBytes.Append("SCS Debug: Send frame,")
            For i As Integer = 0 To bytFrame.Length - 1
                If bytFrame(i) >= &H21 And bytFrame(i) <= &H7E Then
                    sbdBytes.Append(" " & Convert.ToChar(bytFrame(i)))
                Else
                    sbdBytes.Append(" " & bytFrame(i).ToString)
                End If
            Next
            Globals.EventsLog(sbdBytes.ToString, True)
        End If
    End Sub

End Class

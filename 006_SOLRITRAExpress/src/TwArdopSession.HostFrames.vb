Option Compare Text

Imports System.Threading
Imports System.Threading.Thread
Imports System.IO.Ports

Partial Public Class TwArdopSession
    Inherits System.Windows.Forms.Form
    Implements Session

#Region "TNC State Assessment"

    ''' <summary>
    ''' Maps a link-state word from the modem to the text shown in lblStatus. The disconnect states
    ''' also close out the session: they log throughput, notify the B2 protocol, clear the
    ''' connection flags and reset the progress bar. A state that is not listed is shown as
    ''' received.
    ''' </summary>
    Private Sub OnNewLinkStatus(strStatus As String)
        Dim strStatusText As String = ""

        Select Case strStatus
            Case "ConnectPending"
                strStatusText = "Connection pending - Connection frame not yet accepted"
            Case "OFFLINE"
                strStatusText = "Off line"
            Case "Disconnected", "DISC"
                ' Input still buffered at disconnect is only logged here; the buffer itself is
                ' left as it is.
                If intInputDataLen > 0 Then
                    Globals.ArdopLog("Disconnected.  Input data buffer = " & intInputDataLen.ToString, True)
                End If
                Try
                    ' The start controls come back only when the TNC is not being initialized; an
                    ' exception while enabling them is written to the session log rather than
                    ' raised.
                    If Not blnInitializingTNC Then EnableStart(True)
                Catch
                    Log("*** Exception enabling menu bar items" & vbCr)
                End Try
                If blnPeerToPeer = False Then
                    strStatusText = "Disconnected"
                Else
                    strStatusText = "Disconnected/Listening"
                End If
                ' The duration uses dttEndSession, which the "Disconnecting" case stamps. When the
                ' two stamps are equal, the current time is used instead so the divisions below
                ' get a nonzero span. Example: start 10:00 and end 10:05 give 5.0 minutes.
                Dim dblMins As Double = dttEndSession.Subtract(dttStartSession).TotalMinutes
                If dblMins = 0 Then dblMins = Now.Subtract(dttStartSession).TotalMinutes
                If blnConnected Then
                    If blnPeerToPeer Then
                        Log("*** Disconnected from Peer: " & strRemoteCallsign & " @ " & Globals.TimestampEx & vbCr)
                    Else
                        Log("*** Disconnected from Tortatra SOLRITRA: " & strRemoteCallsign & " @ " & Globals.TimestampEx() & vbCr)
                    End If
                    ' The peak becomes the larger of the running one-minute peak and the session
                    ' average. Example: 12000 bytes over 5.0 minutes gives 2400 bytes/min, which
                    ' replaces any smaller peak; CInt rounds the average printed below.
                    intPeakBPM = Math.Max(intPeakBPM, intTotalSessionBytes / dblMins)
                    Log("*** Session: " & Globals.ConvertDoubleToString(dblMins, "##0.0") _
                        & " min;  Avg Thruput: " & CInt(intTotalSessionBytes / dblMins).ToString & " Bytes/min;   1 Min Peak Thruput: " _
                        & intPeakBPM.ToString & " Bytes/min" & vbCr)
                    ' Only a session that reached the connected state notifies the B2 protocol
                    ' object; a failed connect attempt just logs the callsign and clears
                    ' blnConnecting.
                    If objB2Protocol IsNot Nothing Then objB2Protocol.B2OnDisconnected()
                ElseIf blnConnecting Then
                    Log("*** Failure connecting to " & txtRemoteCallsign.Text.Trim & vbCr)
                    blnConnecting = False
                End If
                blnConnected = False
                ' Every disconnect returns the session to not connected, inbound, with an empty
                ' transfer bar.
                blnInbound = True
                pbTransfer.Value = 0
            Case "Connecting"
                strStatusText = "Connecting - Sending repeated connect requests"
            Case "ISS"
                strStatusText = "Connected - In sending state"
            Case "ISSModeShift"
                strStatusText = "Connected - Shifting to receive state"
            Case "IRS"
                strStatusText = "Connected - In receiving state"
            Case "IRSModeShift"
                strStatusText = "Connected - Shifting to transmit state"
            Case "IRStoISS"
                strStatusText = "Connected - In state transition"
            Case "IDLE"
                strStatusText = "Idle"
            Case "Disconnecting"
                strStatusText = "Disconnecting from the remote station"
                ' This stamp supplies the end time that the disconnect case later uses to compute
                ' session length and throughput.
                dttEndSession = Now
            Case Else
                strStatusText = strStatus
        End Select

        lblStatus.Text = strStatusText

    End Sub

    ''' <summary>
    ''' Handles the serial port's DataReceived event, which SerialPort raises on a worker thread
    ''' rather than the form's UI thread. All bytes pending at that moment are read in one call. In
    ''' host mode they go to AssembleReceivedHostFrame; otherwise they are treated as a plain-text
    ''' command reply, and FAULT replies are logged.
    ''' </summary>
    Private Sub OnFrameDataReceived(s As Object, e As System.IO.Ports.SerialDataReceivedEventArgs) Handles objSerialPort.DataReceived

        ' intReadOffset is a byte count used as the read offset and starts at zero on every event, so
        ' each chunk is handled alone. A frame split across events is carried over by
        ' AssembleReceivedHostFrame's static state, not here.
        Dim intReadOffset As Integer = 0

        Dim intLen As Integer
        Dim intBytesRead As Integer
        Dim bytInbound(-1) As Byte

        Try
            intLen = objSerialPort.BytesToRead
        Catch
            Globals.DebugLog("[OnFrameDataReceived A] " & Err.Description)
            Globals.ArdopLog("[OnFrameDataReceived A] " & Err.Description, True)
            Exit Sub
        End Try

        'resize array to acommodate new bytes
        ReDim Preserve bytInbound(intReadOffset + intLen - 1)

        ' Read may return fewer bytes than BytesToRead reported; the check below drops the whole
        ' chunk in that case.
        Try
            'read odd bytes there
            intBytesRead = objSerialPort.Read(bytInbound, intReadOffset, intLen)
        Catch
            Globals.Exceptions("[TwArdopSession.OnFrameDataReceived] Error reading serial data: " & Err.Description, False)
            Globals.ArdopLog("[OnFrameDataReceived B] " & Err.Description, True)
            Exit Sub
        End Try

        If intBytesRead <> intLen Then
            Globals.DebugLog("[OnFrameDataReceived B] Bytes read does not match bytes to read")
            Exit Sub
        End If

        intReadOffset = intReadOffset + intBytesRead

        ' An event that produced no bytes ends here, before blnInputReceived is set.
        If intReadOffset <= 0 Then Exit Sub

        ' The string form is used only by the FAULT check on the non-host path.
        Dim strInput As String = Globals.ByteArrayToString(bytInbound)
        blnInputReceived = True

        If blnHostMode Then
            AssembleReceivedHostFrame(bytInbound)
            Exit Sub 'while in Host mode, all input is via the host interface
        End If

        blnCmd = True

        ' A FAULT reply is reported only when some command has been sent before (strLastCommand is
        ' not empty).
        If strInput.StartsWith("FAULT") And strLastCommand <> "" Then
            Globals.DebugLog("[OnFrameDataReceived A] Fault: " & strInput)
            Log("*** Bad command response: " & strInput)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds host frames from serial chunks of any size with a byte-by-byte state machine. The
    ''' layout is AA AA, channel, opcode, then payload and two CRC bytes. Static locals keep a
    ''' partial frame between calls, so a frame split over several DataReceived events is finished
    ''' later; for the same reason the method must not run on two threads at once. A complete frame
    ''' with a good CRC goes to ParseReceivedHostFrame; a bad one triggers SendNextFrame.
    ''' </summary>
    Private Sub AssembleReceivedHostFrame(bytReceivedBytes() As Byte)

        Dim crc_on_every_packet As Boolean = True

        ' The buffer holds indexes 0 to 1000. A longer frame is dropped by the size check at the
        ' top of the loop.
        Static bytBuffer(1000) As Byte
        Static intReceivedFrameLen As Integer = 0
        Static intExpectedFrameLen As Integer = 0
        ' blnStatus0 marks opcode 0, which has no payload. blnStatus1 marks opcodes 1 and 2, whose
        ' end is found by a zero terminator rather than a length byte.
        Static blnStatus1 As Boolean = False
        Static blnStatus0 As Boolean = False
        ' blnDLE is set after an AA inside the frame body. A following 00 is an escape byte and is
        ' skipped, so AA 00 in the body stores only AA and never counts as a terminator.
        Static blnDLE As Boolean

        Dim intCmdType As Integer 'Message (0), or data (1 or 2)
        Dim strHexData As String

        strHexData = Globals.ByteArrayToHexString(bytReceivedBytes, "-", 0)
        Globals.ArdopLog("Received bytes:  (" & strHexData & ")", True)

        For Each bytByte As Byte In bytReceivedBytes
            ' On overflow all state is reset and the current byte is dropped; assembly restarts at
            ' the next AA.
            If intReceivedFrameLen > bytBuffer.GetUpperBound(0) Then
                Globals.Exceptions("TwArdopSession.AssembleReceivedHostFrame frame too large", True)
                Globals.DebugLog("[AssembleReceivedHostFrame] Frame too large")
                Globals.ArdopLog("*** Host frame too large", True)
                intReceivedFrameLen = 0
                intExpectedFrameLen = 0
                blnStatus1 = False
                blnStatus0 = False
                blnDLE = False
                Continue For
            End If

            ' Unescaping starts at the opcode byte (index 3), so the AA AA sync pair and the
            ' channel byte are never treated as escapes.
            If intReceivedFrameLen > 2 Then 'check for control byte escape 
                If blnDLE And bytByte = 0 Then
                    blnDLE = False
                    Continue For
                Else
                    blnDLE = False
                    If bytByte = &HAA Then blnDLE = True
                End If
            End If

            ' intReceivedFrameLen is both the number of bytes stored so far and the index where
            ' the current byte goes.
            Select Case intReceivedFrameLen
                ' While hunting for a frame start, any byte other than AA is discarded. The
                ' per-frame flags are cleared once a new start is found.
                Case 0
                    If bytByte = &HAA Then
                        bytBuffer(intReceivedFrameLen) = bytByte
                        intReceivedFrameLen += 1
                        intExpectedFrameLen = 0
                        blnStatus1 = False
                        blnStatus0 = False
                    End If
                    blnDLE = False
                    Continue For
                Case 1
                    ' The second AA must follow immediately. Otherwise hunting restarts, and the
                    ' byte that broke the pair is discarded rather than tested as a new start.
                    If bytByte = &HAA Then
                        bytBuffer(intReceivedFrameLen) = bytByte
                        intReceivedFrameLen += 1
                    Else
                        intReceivedFrameLen = 0
                    End If
                    blnDLE = False
                    Continue For
                Case 2
                    bytBuffer(intReceivedFrameLen) = bytByte
                    intReceivedFrameLen += 1
                    Continue For
                Case 3
                    bytBuffer(intReceivedFrameLen) = bytByte
                    intReceivedFrameLen += 1
                    ' With the top bit masked off, opcode 0 sets blnStatus0 and opcodes 1 and 2
                    ' set blnStatus1. Opcode 7 sets neither, so its end comes from the length
                    ' byte. Any other value is logged, then assembled the same way as opcode 7.
                    intCmdType = bytByte And &H7Fs 'mask off the most significant bit to isolate the message id
                    If intCmdType = 0 Then
                        blnStatus0 = True
                    ElseIf intCmdType = 1 Then
                        blnStatus1 = True
                    ElseIf intCmdType = 2 Then
                        blnStatus1 = True
                    ElseIf intCmdType = 7 Then
                    Else
                        Log("*** Invalid packet received from TNC")
                        Globals.ArdopLog("*** Invalid packet received from TNC", True)
                    End If
                    Continue For
                Case 4
                    ' For opcode 0, the byte at index 4 is already the first CRC byte. The frame
                    ' therefore ends at index 5: AA AA ch op CRC CRC.
                    If blnStatus0 Then
                        bytBuffer(intReceivedFrameLen) = bytByte
                        intReceivedFrameLen += 1
                        intExpectedFrameLen = intReceivedFrameLen
                        Continue For
                    End If

                    bytBuffer(intReceivedFrameLen) = bytByte
                    If blnStatus1 Then
                        ' For opcodes 1 and 2, a zero at this index ends the text, and the two CRC
                        ' bytes follow. Example: AA AA ch op 00 CRC CRC ends at index 6.
                        If bytByte = 0 Then
                            intExpectedFrameLen = intReceivedFrameLen + 2 'Dont bother with CRC test with V2.25 of DRLCK or earlier
                        End If
                    Else
                        ' A length byte n announces n+1 payload bytes, so the last index is n+7.
                        ' Example: n=3 puts the length at 4, data at 5 to 8 and CRC at 9 and 10,
                        ' giving an expected last index of 10.
                        intExpectedFrameLen = bytByte + 7
                    End If
                    intReceivedFrameLen += 1
                    Continue For
                Case 5
                    If Not blnStatus0 Then
                        If blnStatus1 And intExpectedFrameLen = 0 Then
                            If bytByte = 0 Then
                                intExpectedFrameLen = intReceivedFrameLen + 2 'Dont bother with CRC test with V2.25 of DRLCK or earlier
                            End If
                        End If
                        bytBuffer(intReceivedFrameLen) = bytByte 'going 5 long at this point
                    End If
                    ' A frame is complete once the current index reaches the expected last index;
                    ' an expected value of 0 means the end is not yet known. After the frame is
                    ' handled, both counters return to 0, so the next byte hunts for AA again.
                    If intReceivedFrameLen >= intExpectedFrameLen And intExpectedFrameLen <> 0 Then
                        bytBuffer(intReceivedFrameLen) = bytByte
                        ' CheckCRC is given the last index of the frame, not its length.
                        If CheckCRC(bytBuffer, intReceivedFrameLen) Then
                            blnAcknowledged = True
                            ParseReceivedHostFrame(bytBuffer, intExpectedFrameLen)
                        Else
                            Globals.ArdopLog("Invalid CRC on reply 1", True)
                            ' On a bad CRC the reply timer restarts and SendNextFrame is called
                            ' with True as its first argument, the value Poll also passes when it
                            ' resends. Restarting the timer keeps Poll's five-second timeout from
                            ' firing right behind it.
                            dttReplyTimer = Now
                            SendNextFrame(True, False)
                        End If
                        intReceivedFrameLen = 0
                        intExpectedFrameLen = 0
                    Else
                        intReceivedFrameLen += 1
                    End If
                    Continue For
                Case 6
                    If blnStatus1 And intExpectedFrameLen = 0 Then
                        If bytByte = 0 Then
                            intExpectedFrameLen = intReceivedFrameLen + 2 'Dont bother with CRC test with V2.25 of DRLCK or earlier
                        End If
                    End If
                    bytBuffer(intReceivedFrameLen) = bytByte
                    If intReceivedFrameLen >= intExpectedFrameLen And intExpectedFrameLen <> 0 Then
                        'going 6 long for IRS at this point
                        If CheckCRC(bytBuffer, intReceivedFrameLen) Then
                            blnAcknowledged = True
                            ParseReceivedHostFrame(bytBuffer, intExpectedFrameLen)
                        Else
                            Globals.ArdopLog("Invalid CRC on reply 2", True)
                            dttReplyTimer = Now
                            SendNextFrame(True, False)
                        End If
                        intReceivedFrameLen = 0
                        intExpectedFrameLen = 0
                    Else
                        intReceivedFrameLen += 1
                    End If
                    Continue For
                Case Else
                    If blnStatus1 And intExpectedFrameLen = 0 Then
                        If bytByte = 0 Then
                            intExpectedFrameLen = intReceivedFrameLen + 2 'Dont bother with CRC test with V2.25 of DRLCK or earlier
                        End If
                    End If
                    bytBuffer(intReceivedFrameLen) = bytByte
                    If intReceivedFrameLen >= intExpectedFrameLen And intExpectedFrameLen <> 0 Then
                        ' This branch completes every frame whose last index is 7 or more.
                        If Not crc_on_every_packet OrElse CheckCRC(bytBuffer, intExpectedFrameLen) Then
                            blnAcknowledged = True
                            ParseReceivedHostFrame(bytBuffer, intExpectedFrameLen)
                        Else
                            Globals.ArdopLog("Invalid CRC on reply 3", True)
                            dttReplyTimer = Now
                            SendNextFrame(True, False)
                        End If
                        intReceivedFrameLen = 0
                        intExpectedFrameLen = 0
                    Else
                        intReceivedFrameLen += 1
                    End If
                    Continue For
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Runs Crc.UpdCrc over bytes 2 to intUpperbound-2 (channel through the last payload byte),
    ''' starting from 65535 and complementing at the end. The low byte is compared with
    ''' bytFrame(intUpperbound-1) and the high byte with bytFrame(intUpperbound). Example:
    ''' intUpperbound 5 covers bytes 2 and 3 and checks bytes 4 and 5.
    ''' </summary>
    Private Function CheckCRC(ByRef bytFrame() As Byte, intUpperbound As Integer) As Boolean

        Dim intCRC As Integer

        intCRC = 65535

        For i As Integer = 2 To intUpperbound - 2
            intCRC = Crc.UpdCrc(bytFrame(i), intCRC)
        Next

        ' Not flips all 32 bits of the Integer; only the low 16 are used, through the masks below.
        intCRC = Not intCRC

        If bytFrame(intUpperbound - 1) = CByte(intCRC And &HFFs) Then
            If bytFrame(intUpperbound) = CByte((intCRC And &HFF00) \ 256) Then
                Return True
            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' Computes the same value as CheckCRC and returns it as low byte, then high byte, the order
    ''' CheckCRC expects. The two loops must stay in step.
    ''' </summary>
    Private Function ComputeCRC(ByRef bytFrame() As Byte, intUpperbound As Integer) As Byte()

        Dim bytResult(1) As Byte
        Dim intCRC As Integer

        intCRC = 65535

        For i As Integer = 2 To intUpperbound - 2
            intCRC = Crc.UpdCrc(bytFrame(i), intCRC)
        Next

        intCRC = Not intCRC
        bytResult(0) = CByte(intCRC And &HFFs)
        bytResult(1) = CByte((intCRC And &HFF00) \ 256)

        Return bytResult

    End Function

    ''' <summary>
    ''' Removes the sync bytes and the CRC, splits out channel, opcode and payload, decodes the
    ''' payload by opcode, and routes it by channel. intUpperBound is the index of the frame's last
    ''' CRC byte.
    ''' </summary>
    Private Sub ParseReceivedHostFrame(ByRef bytFrame() As Byte, intUpperBound As Integer)

        ' The last index must be at least 5, the shortest frame AA AA ch op CRC CRC, and must lie
        ' inside the buffer.
        If intUpperBound < 5 Or intUpperBound > bytFrame.GetUpperBound(0) Then
            Globals.Exceptions("TwArdopSession.ParseReceivedHostFrame invalid frame length: " & intUpperBound.ToString, True)
            Globals.DebugLog("[ParseReceivedHostFrame] Invalid frame length: " & intUpperBound.ToString)
            Globals.ArdopLog("*** Invalid host frame length: " & intUpperBound.ToString, True)
            Exit Sub
        End If

        ' bytHFrame holds indexes 2 to intUpperBound-2 of the frame, which is channel, opcode and
        ' payload without the CRC. Example: intUpperBound 10 gives 7 bytes: ch op len d d d d.
        Dim bytHFrame((intUpperBound - 4)) As Byte 'Given Two Starting AA's 
        System.Array.Copy(bytFrame, 2, bytHFrame, 0, intUpperBound - 3)

        If bytHFrame.GetUpperBound(0) < 1 Then
            Globals.Exceptions("TwArdopSession.ParseReceivedHostFrame short host frame: " & Globals.ByteArrayToHexString(bytHFrame, "-", 0), True)
            Globals.DebugLog("[ParseReceivedHostFrame] Short host frame: " & Globals.ByteArrayToHexString(bytHFrame, "-", 0))
            Globals.ArdopLog("*** Short host frame: " & Globals.ByteArrayToHexString(bytHFrame, "-", 0), True)
            Exit Sub
        End If

        ' intToStrip is the payload size after channel and opcode. Example: intUpperBound 10 gives
        ' 5, a length byte plus four data bytes.
        Dim intToStrip As Integer = intUpperBound - 5
        Dim bytCollector(intToStrip - 1) As Byte

        '  AA AA CHANEL OPCODE REMAINING CRC CRC
        System.Array.Copy(bytHFrame, 2, bytCollector, 0, intToStrip)

        Dim chan As Integer = CInt(bytHFrame(0))
        Dim opcode As Integer = CInt(bytHFrame(1))

        opcode = opcode And &H7F 'strip most significant bit to consolidate data responses

        Dim strLogHFrame As String = Globals.ByteArrayToHexString(bytHFrame, "-", 0)

        Globals.ArdopLog("Parse host frame. Channel " & chan & " Opcode " & opcode & " (" & strLogHFrame & ")", True)
        Dim len As Integer = bytHFrame.Length
        ' This copy holds the same payload bytes as bytCollector and is used only for the
        ' printable log line.
        Dim bytPayloadAndCrc((len - 3)) As Byte
        System.Array.Copy(bytHFrame, 2, bytPayloadAndCrc, 0, len - 2)
        Dim strPayloadPrintable As String = Globals.ByteArrayToStringPrintable(bytPayloadAndCrc, "_"c)
        If strPayloadPrintable <> "" Then Globals.ArdopLog("-- Payload: " & strPayloadPrintable, True)

        ' For an opcode not listed below, bytData stays a single zero byte and intLen stays 0.
        Dim bytData(0) As Byte 'len<0 error catch
        Dim intLen As Integer = 0
        Dim blnSuccess As Boolean = True

        ' Opcode 0 yields no data. Opcodes 1 and 2 pass the whole payload, and opcode 2 also marks
        ' failure so ProcessControlPacket logs the last command as failed. Opcode 7 reads a count
        ' byte first.
        Select Case opcode
            Case 0   'Command, no data
                intLen = 0
                bytData = New Byte(-1) {}
            Case 1   'Command, data, test for CRC
                intLen = intToStrip
                bytData = New Byte(intToStrip - 1) {}
                Array.Copy(bytCollector, 0, bytData, 0, intToStrip)
            Case 2   'Command, Different data, test for CRC
                blnSuccess = False
                intLen = intToStrip
                bytData = New Byte(intToStrip - 1) {}
                Array.Copy(bytCollector, 0, bytData, 0, intToStrip)
            Case 7   'Data, No CRC
                If intToStrip < 1 Then
                    Globals.Exceptions("TwArdopSession.ParseReceivedHostFrame short data frame: " & Globals.ByteArrayToHexString(bytHFrame, "-", 0), True)
                    Globals.DebugLog("[ParseReceivedHostFrame] Short data frame: " & Globals.ByteArrayToHexString(bytHFrame, "-", 0))
                    Globals.ArdopLog("*** Short data frame: " & Globals.ByteArrayToHexString(bytHFrame, "-", 0), True)
                    Exit Sub
                End If

                ' In data, first byte of payload denotes number of
                ' bytes, the bytes follow.  No CRC.
                intLen = bytCollector(0) + 1

                ' Example: intToStrip 5 with a length byte of 3 gives intLen 4, and 4 is not above
                ' 4, so the frame is accepted. A length byte of 4 gives 5 and is rejected.
                If intLen > intToStrip - 1 Then
                    Globals.Exceptions("TwArdopSession.ParseReceivedHostFrame invalid data length: " & intLen.ToString & " available: " & (intToStrip - 1).ToString, True)
                    Globals.DebugLog("[ParseReceivedHostFrame] Invalid data length: " & intLen.ToString & " available: " & (intToStrip - 1).ToString)
                    Globals.ArdopLog("*** Invalid data length: " & intLen.ToString & " available: " & (intToStrip - 1).ToString, True)
                    Exit Sub
                End If

                ReDim bytData(intLen - 1)
                Array.Copy(bytCollector, 1, bytData, 0, intLen)
        End Select

        'Log host frame data received 
        Select Case chan
            ' Channels other than 32 to 34 and 255 are ignored.
            Case 32 'Control Channel
                If bytData.Length > 1 Then
                    If bytData(0) <> CByte(0) Then
                        Dim strHFrameDataTextArea As String = Globals.ByteArrayToStringNullTerminated(bytData)
                    End If
                End If
                ProcessControlPacket(bytData, intLen, blnSuccess)
            Case 33 'Data Channel
                ProcessDataPacket(bytData, intLen)
            Case 34 'Debug data
                ProcessDebugPacket(bytData, intLen)
            Case 255 ' polling list
                ProcessPollingList(bytData, intLen)

        End Select

    End Sub

    ''' <summary>
    ''' Each entry is a channel number plus one, and a zero byte ends the list. Entries naming
    ''' channels 33 and 34 set flags that Poll consumes when it picks its next G command; other
    ''' channels are ignored.
    ''' </summary>
    Private Sub ProcessPollingList(bytData() As Byte, intDataLen As Integer)

        Dim index As Integer
        Dim channel As Integer

        For index = 0 To intDataLen - 1
            channel = Convert.ToInt32(bytData(index))
            If channel = 0 Then Exit For
            channel -= 1

            Select Case channel
                Case 33
                    blnPollData = True
                Case 34
                    blnPollDebug = True
            End Select
        Next index

    End Sub

    ''' <summary>
    ''' Any control reply marks the outstanding frame as acknowledged, which lets Poll resume
    ''' sending queued frames. The reply text is split on CR, and each nonblank line is passed on.
    ''' </summary>
    Private Sub ProcessControlPacket(bytData() As Byte, intDataLen As Integer, blnSuccss As Boolean)
        '  Because ACKs from the TNC may be lost, we should periodically poll
        blnAcknowledged = True
        blnCmd = True

        If blnSuccss Then
            Dim strResponse As String = ""

            ' Text is taken only when the payload is longer than one byte and does not start with
            ' a zero; otherwise the response is empty.
            If bytData.Length > 1 Then
                If bytData(0) <> CByte(0) Then
                    strResponse = Globals.ByteArrayToStringNullTerminated(bytData)
                End If
            End If

            Globals.ArdopLog("Host control response: " & strResponse, True)

            Dim straResponse() As String = strResponse.Split(Convert.ToChar(13))

            ' Lines are dispatched only when the text contains at least one CR. A reply without CR
            ' is logged above but not passed on.
            If straResponse.Length > 1 Then
                For Each strLine As String In straResponse
                    strLine = strLine.Trim
                    If strLine <> "" Then
                        ProcessCommandResponse(strLine)
                    End If
                Next
            End If
        Else
            Log("*** Failure on command " & strLastCommand)
        End If

    End Sub

    Private Sub ProcessCommandResponse(strLine As String)

        ' BUFFER, INPUTPEAKS and BUSY lines are kept out of the log, but every line still reaches
        ' TNCCommandResponse.
        If Not strLine.Contains("BUFFER") And Not strLine.Contains("INPUTPEAKS") And Not strLine.Contains("BUSY") Then
            Globals.ArdopLog("--    " & strLine, True)
        End If
        TNCCommandResponse(strLine)

    End Sub

    ''' <summary>
    ''' The data-channel payload is a two-byte little-endian length, a three-byte tag, then the
    ''' data. An empty payload only acknowledges a sent frame. Only ARQ data is queued; FEC packets
    ''' pass the tag check and are then ignored.
    ''' </summary>
    Private Sub ProcessDataPacket(bytData() As Byte, intDataLen As Integer)

        If bytData.Length = 0 Then
            Globals.ArdopLog("Data frame acknowledged", True)
            Exit Sub 'nothing more to do
        ElseIf bytData.Length < 6 Then 'reject packet
            Globals.ArdopLog("Received data packet is too short " & bytData.Length.ToString, True)
            Exit Sub
        End If

        Dim bytLen(2) As Byte
        Dim bytTest(3) As Byte
        Dim strDataType As String
        Dim intLen As Integer
        Dim intDataLength As Integer

        ' <xx><yy><tag "ARQ" or "FEC"><DataFrame>

        Array.Copy(bytData, 0, bytLen, 0, 2)
        Array.Copy(bytData, 2, bytTest, 0, 3)
        strDataType = Globals.ByteArrayToString(bytTest)

        Dim bytDataPacket() As Byte

        If strDataType <> "FEC" Then
            If strDataType <> "ARQ" Then
                Globals.ArdopLog("Data packet tag isn't ARQ (" & strDataType & ")", True)
                Exit Sub
            End If

            ' The length counts the tag as well as the data. Example: 08 00 "ARQ" followed by five
            ' bytes gives intLen 8 and five data bytes.
            intLen = (bytLen(1) << 8) Or bytLen(0)

            ' Lengths under 3, or lengths claiming more data than the packet holds, are rejected
            ' and the link is told to disconnect. Example: a 10-byte packet allows at most 5 data
            ' bytes, so intLen may be at most 8.
            If intLen < 3 OrElse intLen - 3 > bytData.Length - 5 Then
                Globals.ArdopLog("Rejected invalid PK-Link data packet length " & intLen.ToString, True)
                TNCCommandToSend("DISCONNECT")
                Exit Sub
            End If

            ' Strip off the XX YY ARQ header
            intDataLength = intLen - 3
            ReDim bytDataPacket(intDataLength - 1)
            Array.Copy(bytData, 5, bytDataPacket, 0, intDataLength)

            Globals.ArdopLog("Passing in " & bytDataPacket.Length.ToString & " bytes: " & Globals.ByteArrayToString(bytDataPacket), True)
            Dim strData As String = Globals.ByteArrayToString(bytDataPacket)

            OnTNCBytesReceived(intDataLength)

            ' The queue is bounded. When it is full the packet is dropped and the link is
            ' disconnected.
            If Not Globals.TryEnqueueBoundedP2PInput(queTNCData, bytDataPacket) Then
                Log("*** TNC input queue limit exceeded.  Disconnecting." & vbCr)
                TNCCommandToSend("DISCONNECT")
            End If
        End If

    End Sub

    Private Sub ProcessDebugPacket(bytData() As Byte, intDataLen As Integer)

        ' Bytes that cannot be printed appear as "_" in the log.
        Dim strTextArea As String = Globals.ByteArrayToStringPrintable(bytData, "_"c)
        Globals.ArdopLog("Debug data: " & strTextArea, True)

    End Sub

#End Region

#Region "TNC Control"

    ''' <summary>
    ''' Basic polling routine.  All polling components are in this routine.
    ''' </summary>
    Private Function Poll() As Boolean

        Static dttNextPTTCheck As Date = Now.AddYears(1)
        ' lngLastSecond counts Poll calls, and blnToggle alternates between status rounds.
        Static lngLastSecond As Long
        Static blnToggle As Boolean
        Static dttLastSentenceSentToOutlook As Date = Now

        ' Outside host mode, polling does nothing and reports success.
        If Not blnHostMode Then
            Return True
        End If

        ' Host mode polling
        Try
            If blnHostMode Then
                ' A missing or closed port stops the poll timer and restarts the session; False
                ' tells the caller this happened.
                If objSerialPort Is Nothing OrElse objSerialPort.IsOpen = False Then
                    blnRestarting = True
                    tmrPoll.Enabled = False
                    Globals.RestartSession(True)
                    Return False
                End If
                If blnRepeatRequest Then
                    blnRepeatRequest = False
                    Globals.DebugLog("[Poll] Resending frame as requested by TNC.")
                    SendNextFrame(True, True)
                Else
                    ' While a frame is unacknowledged, nothing new is sent. After five seconds
                    ' without a reply the frame is resent and the timer restarted. The early
                    ' return also skips the status polling below.
                    If blnAcknowledged = False Then
                        If dttReplyTimer < Now.AddSeconds(-5) Then '5 sec without reply
                            Globals.DebugLog("[Poll] Resending frame because no acknowledgement received.")
                            dttReplyTimer = Now 'Even though reply may not yet have arrived
                            SendNextFrame(True, True)
                        End If
                        Return True
                    End If
                    dttReplyTimer = Now
                    ' Both queues are drained until they are empty or SendNextFrame returns False.
                    While queOutbound.Count > 0 Or queCommands.Count > 0 'outbound frame queue has at lease one frame, or even more
                        If Not SendNextFrame(False, False) Then
                            Exit While
                        End If
                    End While
                End If
            End If

            ' Every 10 loops, poll the TNC for status
            lngLastSecond += 1

            ' A status poll goes out every eleventh call, because the counter must exceed 10
            ' before it resets.
            If lngLastSecond > 10 Then
                lngLastSecond = 0
                blnToggle = Not blnToggle 'toggle value
                ' The rounds alternate. One round asks for the polling list on channel 255. The
                ' next polls data if flagged, else debug if flagged, else control. Example: a list
                ' naming channel 33 makes the next such round send G on 33 and clear the flag.
                If blnToggle Then 'pending full status from Host
                    Command("G", &HFFS, 1)
                Else
                    If blnPollData Then
                        blnPollData = False
                        Command("G", 33, 1)
                    ElseIf blnPollDebug Then
                        blnPollDebug = False
                        Command("G", 34, 1)
                    Else
                        Command("G", 32, 1)
                    End If
                End If
            End If
        Catch
            If Not Globals.blnProgramClosing Then Globals.DebugLog("[PactorLinkThread B] " & Err.Description)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' In host mode, D or DD is queued through Command on channel 0x20 with opcode 0 and goes out
    ''' on a later Poll. Otherwise the command is written straight to the port as text, with short
    ''' pauses. In both cases the link end is stamped and wrap-up is flagged.
    ''' </summary>
    Public Sub Disconnect(Optional blnHardDisconnect As Boolean = False)

        Globals.DebugLog("Disconnect called")

        ' Disconnect procedure depends on whether we're in Control Link Host mode or not.
        If blnHostMode Then
            If blnHardDisconnect Then
                Globals.DebugLog("Sending Hard Disconnect command to TNC")
                Command("DD", &H20, 0) ' Send hard DISCONNECT NOW command
            Else
                Globals.DebugLog("Sending Disconnect command to TNC")
                Command("D", &H20, 0) 'send DISCONNECT [Gracefully] command
            End If
        Else
            Try
                If objSerialPort IsNot Nothing AndAlso objSerialPort.IsOpen = True Then
                    ' A bare CR is sent first, and the 100 ms pauses space the writes apart.
                    objSerialPort.Write(vbCr) 'just in case
                    Thread.Sleep(100)
                    If blnHardDisconnect Then
                        Globals.DebugLog("Sending Hard Disconnect command to TNC")
                        objSerialPort.Write("DD" & vbCr) ' Send hard DISCONNECT NOW command
                    Else
                        Globals.DebugLog("Sending Disconnect command to TNC")
                        objSerialPort.Write("D" & vbCr) ' Send DISCONNECT [Gracefully] command
                    End If
                    Thread.Sleep(100)
                End If
            Catch
                Globals.Exceptions("[PactorSCS.Disconnect] " & Err.Description, True)
            End Try
        End If

        dttLinkEnd = Now
        blnDoWrapup = True
        intOffset = 0

    End Sub


    Private Sub Wrapup()

        ' Logs only when the ready state is not Failed.
        If enmReadyState <> ReadyState.Failed Then Globals.DebugLog("Wrapeup called")

    End Sub

    ''' <summary>
    ''' The plain-text JHOST4 command switches the TNC to host mode. blnHostMode is set only after
    ''' the write succeeds, so from then on DataReceived routes all input to the frame assembler.
    ''' The poll command is then queued and sent at once.
    ''' </summary>
    Private Function StartHostMode() As Boolean

        Globals.DebugLog("Enter Host mode")

        Try
            objSerialPort.Write("JHOST4" & vbCr)
        Catch
            Globals.Exceptions("[TwArdopSession.StartHostMode] Error writing host mode command: " & Err.Description, False)
            Globals.DebugLog("[StartHostMode] " & Err.Description)
            Return False
        End Try
        Thread.Sleep(100)
        blnHostMode = True
        queCommands.Enqueue(bytPollCommand) 'poll command
        SendNextFrame(False, False)

        Return True

    End Function

    ''' <summary>
    ''' Builds an outbound host frame: AA AA, channel, opcode, length minus one, then the ASCII
    ''' characters. The array has two more slots, left zero here. Example: "D" on 0x20 gives AA AA
    ''' 20 00 00 44 00 00.
    ''' </summary>
    Private Sub Command(strCommand As String, Optional intChannel As Byte = &H20, Optional bytOpcode As Byte = &H0)

        If blnHostMode Then
            Dim bytCmd((strCommand.Length + 6)) As Byte 'Two starting AA's
            bytCmd(0) = &HAA
            bytCmd(1) = &HAA
            bytCmd(2) = intChannel
            bytCmd(3) = bytOpcode
            ' The length byte is the count minus one, matching the n+1 rule used on receive. An
            ' empty command string makes CByte(-1) throw OverflowException.
            bytCmd(4) = CByte(strCommand.Length - 1) 'length byte 
            For i As Integer = 5 To bytCmd(4) + 5
                bytCmd(i) = CByte(Asc(strCommand.Chars(i - 5)))
            Next
            ' G polls go out many times a minute, so only other commands are logged.
            If strCommand <> "G" Then 'Only log the commands that are not polling
                Dim strCmdln As String = Globals.ByteArrayToHexString(bytCmd, "-", 0)
                Globals.ArdopLog("Out host: " & strCommand & " (" & strCmdln & ")", True)
            End If
            ' The frame is only queued here; Poll sends it once earlier frames are acknowledged.
            queOutbound.Enqueue(bytCmd)
        Else
            ' Outside host mode nothing is sent, and the logged text is whatever Err holds at that
            ' moment.
            Globals.DebugLog("[Command] " & Err.Description)
        End If

    End Sub

#End Region

End Class

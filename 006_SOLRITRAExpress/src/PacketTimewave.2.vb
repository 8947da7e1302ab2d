' Drives a packet TNC in host mode over a serial port. Open configures the port, switches the TNC
' into host mode and starts a 333 ms poll timer, and after that all traffic goes through that
' timer. Serial bytes arrive on the port's event thread and are queued raw. Each tick parses them
' into SOH...ETB frames, dispatches each frame by its second byte to the command, data,
' connection, link or status handlers, then writes at most one outbound item. Commands are staged
' in one string field by HostCommand and their replies are awaited by polling strCommandResponse,
' so the timer must be running while a caller waits.
Option Compare Text

Imports System.IO.Ports
Imports System.Threading
Imports System.Timers

Public Class PacketTimewave
    Implements IPacketTNC

    Private ReadOnly bytCommandHeader() As Byte = {1, 79}   ' SOH "O"
    Private ReadOnly bytDataHeader() As Byte = {1, 32}      ' SOH " "
    Private ReadOnly bytExtDataHeader() As Byte = {1, 46, 65} ' SOH "." "A" used for outbound use of port 2.
    Private ReadOnly bytETB() As Byte = {23}                ' ETB
    Private ReadOnly bytExitHostMode() As Byte = {1, 1, 79, 72, 79, 78, 23}   ' SOH SOH "OHON" ETB  See: TNC2 Programmers Manual pg 21
    Private ReadOnly bytExitKissMode() As Byte = {192, 255, 192}
    Private ReadOnly bytPacketStatusRequest() As Byte = {1, 79, 67, 79, 23}   ' SOH "OCO" ETB IOW request status report " CONNECTED"

    Private Const Command As Byte = 79
    Private Const DataOut As Byte = 32
    Private Const DataIn As Byte = 48
    Private Const Report As Byte = 80
    Private Const Link As Byte = 95
    Private Const Status As Byte = 64
    Private Const SOH As Byte = &H1
    Private Const DLE As Byte = &H10
    Private Const ETB As Byte = &H17

    Private Const Port2DataOut As Byte = 46         ' outgoing data (.)
    Private Const Port2DataIn As Byte = 62          ' incoming data (>)
    Private Const Port2Status As Byte = 78          ' status (N)
    Private Const Port2Report As Byte = 94          ' connection (^)

    ''' <summary>
    ''' Once set, no method here clears it. Each poll then empties the outgoing queue, and incoming
    ''' data frames are dropped.
    ''' </summary>
    Private blnAbort As Boolean
    Private blnClearToSend As Boolean
    Private blnConnected As Boolean
    Private blnHostMode As Boolean
    Private blnUsePort2 As Boolean

    Private intPacketsOutstanding As Integer
    Private intPosted As Integer
    Private intReceived As Integer

    Private ReadOnly objPollOutgoingLock As New Object

    Private WithEvents objSerial As SerialPort
    Private WithEvents tmrPoll As Timers.Timer

    ''' <summary>
    ''' These queues are synchronized because three threads touch them: the serial event thread
    ''' fills quePortInput, the timer thread drains it and fills queDataBlocksReceived, and callers
    ''' fill queDataBlockOut. queDataBlockOut holds already-escaped blocks.
    ''' </summary>
    Private queDataBlockOut As Queue = Queue.Synchronized(New Queue)
    Private queDataBlocksReceived As Queue = Queue.Synchronized(New Queue)
    Private quePortInput As Queue = Queue.Synchronized(New Queue)

    ''' <summary>
    ''' In host mode this holds the latest command reply. Outside host mode it accumulates every raw
    ''' received character, and the non-host wait methods scan it for prompts.
    ''' </summary>
    Private strCommandResponse As String = ""
    Private strCommandToSend As String = ""
    Private strErrorDescription As String = ""
    Private strRemoteCallsign As String = ""

    Private Event BytesSent As IPacketTNC.TNCBytesSentEventHandler Implements IPacketTNC.TNCBytesSent
    Private Event BytesReceived As IPacketTNC.TNCBytesReceivedEventHandler Implements IPacketTNC.TNCBytesReceived

    Public Sub Abort() Implements IPacketTNC.Abort

        blnAbort = True

    End Sub

    ''' <summary>
    ''' The timer is stopped first so that no poll writes a frame while the exit-host-mode sequence
    ''' is going out. The sleeps give the TNC time to take that sequence before the port closes.
    ''' </summary>
    Public Sub Close() Implements IPacketTNC.Close

        If tmrPoll IsNot Nothing Then
            tmrPoll.Stop()
            tmrPoll.Close()
            tmrPoll = Nothing
        End If
        If Not objSerial Is Nothing AndAlso objSerial.IsOpen Then
            objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
            Thread.Sleep(100)
            objSerial.Close()
            Thread.Sleep(100)
            objSerial = Nothing
        End If

    End Sub

    Public Sub Connect(strRemoteCallsign As String, Optional strRelayOne As String = "", Optional strRelayTwo As String = "", Optional strConnectionType As String = "Direct") Implements IPacketTNC.Connect

        ' For example, "ABC-0" becomes "ABC".
        Me.strRemoteCallsign = strRemoteCallsign.Replace("-0", "")  ' lose any appended zeroes
        ' If only the second relay is given, no branch matches, no CO command is staged, and the
        ' wait below runs until its timeout.
        If strRelayOne = "" And strRelayTwo = "" Then
            HostCommand("CO" & Me.strRemoteCallsign)
        ElseIf strRelayOne <> "" And strRelayTwo = "" Then
            HostCommand("CO" & Me.strRemoteCallsign & " VIA " & strRelayOne)
        ElseIf strRelayOne <> "" And strRelayTwo <> "" Then
            HostCommand("CO" & Me.strRemoteCallsign & " VIA " & strRelayOne & ", " & strRelayTwo)
        End If
        ' CO replies of 8 or more characters are diverted to status processing in
        ' ProcessCommandResponse. This wait therefore ends on a shorter CO reply, on "OK", or
        ' after 5 seconds.
        WaitOnHostCommandResponse("CO", 5)

    End Sub

    Public Sub Disconnect(Optional blnHardDisconnect As Boolean = False) Implements IPacketTNC.Disconnect

        HostCommand("DI")
        WaitOnHostCommandResponse("DI", 5)

    End Sub

    Public Function ErrorDescription() As String Implements IPacketTNC.ErrorDescription

        Return strErrorDescription

    End Function

    Public Function Open(ByVal strserialport As String, ByVal intserialbaud As Integer) As Boolean Implements IPacketTNC.Open

        Dim strResponse As String

        ' Any previous timer and port are torn down so that a reopen does not leave a second poll
        ' handler or a held port behind.
        If Not tmrPoll Is Nothing Then
            tmrPoll.Stop()
            tmrPoll.Close()
            tmrPoll = Nothing
        End If

        If Not objSerial Is Nothing Then
            If objSerial.IsOpen Then
                objSerial.Close()
            End If
            objSerial.Dispose()
            objSerial = Nothing
        End If

        Try

            '
            ' Note: Because the modem reset directive is asynchronous to the XP connection of de-allocating control of the serial port, if we
            '  make this call too quickly, XP sometimes reports that the Packet TNC's serial port is in use already by another application
            '  perhaps (as in our case) by the same application. We'll retry several times with a slight delay.
            '
            objSerial = New SerialPort

            AddHandler objSerial.DataReceived, AddressOf DataReceivedEvent
            objSerial.PortName = strserialport
            objSerial.ReceivedBytesThreshold = 1
            objSerial.BaudRate = intserialbaud
            objSerial.DataBits = 8
            objSerial.StopBits = IO.Ports.StopBits.One
            objSerial.Parity = IO.Ports.Parity.None
            objSerial.Handshake = IO.Ports.Handshake.None
            objSerial.RtsEnable = True
            objSerial.DtrEnable = True
            ' The filtered Catch swallows the exception on attempts 1 to 4 only. A fifth failure
            ' propagates to the outer Catch. Between attempts the loop sleeps 90 ms.
            For intRetry = 1 To 5
                Try
                    objSerial.Open()
                Catch When intRetry < 5
                End Try
                If objSerial.IsOpen Then Exit For
                Thread.Sleep(90)
            Next
            If objSerial.IsOpen = False Then
                queTNCEvents.Enqueue("*** Failed to open serial port on " & strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr)
                Exceptions("[PacketTimewave.Open] Failed to open serial port on " & strPacketTNCSerialPort, True)
                objSerial.Dispose()
                objSerial = Nothing
                Return False
            End If
        Catch
            queTNCEvents.Enqueue("*** Failed to open serial port on " & strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr)
            strErrorDescription = Err.Description
            Exceptions("[PacketTimewave.Open] " & Err.Description, True)
            objSerial.Dispose()
            objSerial = Nothing
            Return False
        End Try

        ' The timer must be running before any HostCommand, because HostCommand only stages the
        ' text and OnPoll is what writes it to the port.
        tmrPoll = New Timers.Timer
        tmrPoll.Interval = 333
        tmrPoll.Enabled = False
        tmrPoll.AutoReset = True
        AddHandler tmrPoll.Elapsed, AddressOf OnPoll
        tmrPoll.Start()
        blnUsePort2 = False
        ' Under Option Compare Text this model comparison ignores case. When it is true, outbound
        ' data uses the three-byte port-2 header.
        If strPacketTNCModel = "PK-900" And intPacketAirDataRate = 9600 Then
            blnUsePort2 = True
        End If

        ' This is sent as plain text, before host framing is in effect.
        objSerial.Write("HOST ON" & vbCr)
        System.Threading.Thread.Sleep(200)
        blnHostMode = True      ' assume we are in host mode. Note that WaitOnNonHostCommandResponse may already have set it true.
        HostCommand("HO")
        ' No reply starts with "--", so this wait only ends on "OK", on a reply starting "HO$01"
        ' (which returns "HO" and sets host mode), or on timeout. Only "HO" is treated as success.
        strResponse = WaitOnHostCommandResponse("--", 7)    ' meaning any response to this query
        If strResponse <> "HO" Then
            blnHostMode = False     ' we actually are not in host mode
        End If
        If Not blnHostMode Then
            Exceptions("[PacketTimewave.Open] " & strPacketTNCType & "/" & strPacketTNCModel & " failed to enter host mode. Response to HO cmd: " & strResponse, True)
            Close()
            Return False
        End If

        queTNCEvents.Enqueue("*** " & strPacketTNCModel & " TNC opened" & vbCr)
        ' These go through the same staged path. A timeout here is only logged, and Open still
        ' returns True.
        HostCommand("PA")
        WaitOnHostCommandResponse("PA", 5)
        HostCommand("HB")
        WaitOnHostCommandResponse("HB", 5)

        '
        ' Set the logic flag to "clear to send".
        '
        blnClearToSend = True

        Return True

    End Function

    ''' <summary>
    ''' Returns one unescaped data block per call, oldest first, or Nothing when none is waiting.
    ''' </summary>
    Public Function DataReceived() As Byte() Implements IPacketTNC.DataReceived

        If queDataBlocksReceived.Count > 0 Then
            Return CType(queDataBlocksReceived.Dequeue(), Byte())
        End If

        Return Nothing

    End Function

    Public Sub DataToSend(bytData() As Byte) Implements IPacketTNC.DataToSend

        ' This is a running total of payload bytes, reset to zero when a connection report
        ' arrives.
        intPosted += bytData.Count()

        ' Now break up into 128-byte packets that the TNC can handle. 
        Dim queDataBlocks = New Queue

        Dim bytDataBlock() As Byte
        ' Example: 300 bytes gives 300 \ 128 = 2 full blocks and 300 Mod 128 = 44 bytes left, so
        ' blocks of 128, 128 and 44 are produced. An empty array yields no blocks.
        Dim intCount As Integer = bytData.Length \ 128
        Dim intMod As Integer = bytData.Length Mod 128
        For intIndex As Integer = 0 To intCount - 1
            ReDim bytDataBlock(127)
            Array.Copy(bytData, intIndex * 128, bytDataBlock, 0, 128)
            queDataBlocks.Enqueue(bytDataBlock)
        Next
        If intMod > 0 Then
            Dim bytRemainingData(intMod - 1) As Byte
            Array.Copy(bytData, intCount * 128, bytRemainingData, 0, intMod)
            queDataBlocks.Enqueue(bytRemainingData)
        End If

        Do While queDataBlocks.Count > 0
            Dim bytDataBlock0() As Byte
            Try
                bytDataBlock0 = CType(queDataBlocks.Dequeue(), Byte())
            Catch
                Exit Do
            End Try
            ' The upper bound Length*2 gives Length*2+1 elements, enough even if every byte needs
            ' a DLE prefix.
            Dim bytDataEsc(bytDataBlock0.Length * 2) As Byte ' Room for a DLE before every character
            Dim intEscLen As Integer = 0

            ' Example: {&H41, &H01, &H42} becomes {&H41, &H10, &H01, &H42}. The receive side
            ' strips the same DLE prefixes.
            For Each b In bytDataBlock0

                '
                ' Encode blocks of data to ensure that the Packet TNC will treat these as data rather than control characters.
                '
                If b = SOH Then     ' Never, ever, under any circumstances, send 0x01 to the Packet TNC
                    bytDataEsc(intEscLen) = DLE
                    intEscLen += 1
                    bytDataEsc(intEscLen) = SOH
                    intEscLen += 1
                ElseIf b = DLE Then
                    bytDataEsc(intEscLen) = DLE
                    intEscLen += 1
                    bytDataEsc(intEscLen) = DLE
                    intEscLen += 1
                ElseIf b = ETB Then
                    bytDataEsc(intEscLen) = DLE
                    intEscLen += 1
                    bytDataEsc(intEscLen) = ETB
                    intEscLen += 1
                Else
                    bytDataEsc(intEscLen) = b
                    intEscLen += 1
                End If

            Next
            ' Trims the buffer to the bytes actually written, so the frame carries no trailing
            ' zeros.
            ReDim Preserve bytDataEsc(intEscLen - 1)
            queDataBlockOut.Enqueue(bytDataEsc)
        Loop

    End Sub

    Public Sub SendStationId() Implements IPacketTNC.SendStationId
    End Sub

    Public Sub SendTest() Implements IPacketTNC.SendTest
    End Sub

    ''' <summary>
    ''' Runs on the serial port's event thread and only copies the available bytes into
    ''' quePortInput. Parsing is left to the timer thread so that frame state is touched by one
    ''' thread at a time.
    ''' </summary>
    Private Sub DataReceivedEvent(s As Object, e As SerialDataReceivedEventArgs)

        Dim intNumberBytes As Integer
        Dim intNumberBytesRead As Integer

        If objSerial Is Nothing Then
            Exit Sub   ' Something odd like program closure is happening. This prevents a possible exception.
        End If
        If objSerial.IsOpen Then
            intNumberBytes = objSerial.BytesToRead
            Dim bytBufferIn(intNumberBytes - 1) As Byte
            intNumberBytesRead = objSerial.Read(bytBufferIn, 0, intNumberBytes)
            If intNumberBytesRead <> intNumberBytes Then
                Exceptions("[PacketHost.DataReceivedEvent] Byte count received does not match byte count expected", True)
            End If
            quePortInput.Enqueue(bytBufferIn)
        End If

    End Sub

    ''' <summary>
    ''' Only one command can be pending. A second call before the next poll replaces the first, and
    ''' outside host mode the command is silently dropped. Clearing the response first keeps a stale
    ''' reply from satisfying the next wait.
    ''' </summary>
    Private Sub HostCommand(strCommand As String)

        If Not blnHostMode Then
            Exit Sub   ' Ignore commands if we're not in host mode.
        End If
        strCommandResponse = ""
        strCommandToSend = strCommand

    End Sub

    ''' <summary>
    ''' Writes the command with a CR, then pumps messages for about 110 ms (11 passes of 10 ms). It
    ''' returns True without checking any reply.
    ''' </summary>
    Private Function NonHostCommand(strCommand As String) As Boolean

        If blnAbort Then
            Return True
        ElseIf blnHostMode Then     ' can't issue non-host commands while in host mode
            Return False
        End If
        strCommandResponse = ""
        objSerial.Write(strCommand & vbCr)
        For n = 0 To 10
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Next
        Return True

    End Function

    Private Sub OnPoll(s As Object, e As ElapsedEventArgs)

        If blnAbort Then
            queDataBlockOut.Clear()
        End If

        ' Timers.Timer can raise Elapsed on overlapping pool threads. The lock keeps two ticks
        ' from parsing into the shared static frame buffer at once.
        SyncLock objPollOutgoingLock
            ProcessDataReceivedQueue()
        End SyncLock

        PollOutgoing()

    End Sub

    Private Sub PollOutgoing()

        SyncLock objPollOutgoingLock

            Try
                ' The Static initializer runs once, on the first call, so the first status request
                ' goes out at least 500 ms after that.
                Static dteWaitForStatusEnd As Date = Now.AddMilliseconds(500)

                If Not blnHostMode Or objSerial Is Nothing OrElse Not objSerial.IsOpen Then
                    Return
                End If

                ' With a 333 ms tick, a 500 ms gap means a status request goes out roughly every
                ' second tick.
                If dteWaitForStatusEnd < Now() Then  ' is it time for the next status report?
                    dteWaitForStatusEnd = Now.AddMilliseconds(500)
                    objSerial.Write(bytPacketStatusRequest, 0, 5)
                    ' As suggested by the application code supplied with the TNC2, we request status every 500 ms.
                End If

                ' A staged command takes priority over data, and each tick writes at most one
                ' command or one data block.
                If strCommandToSend <> "" Then
                    objSerial.Write(bytCommandHeader, 0, 2)
                    objSerial.Write(strCommandToSend)
                    objSerial.Write(bytETB, 0, 1)
                    strCommandToSend = ""
                ElseIf queDataBlockOut.Count > 0 Then
                    ' After each data frame the flag is cleared, and only a link report starting
                    ' "XX" sets it again. This keeps one block in flight at a time.
                    If blnClearToSend Then
                        Dim bytDataBlockOut() As Byte
                        Try
                            bytDataBlockOut = CType(queDataBlockOut.Dequeue(), Byte())
                        Catch
                            Return
                        End Try
                        If blnUsePort2 Then
                            objSerial.Write(bytExtDataHeader, 0, 3)
                        Else
                            objSerial.Write(bytDataHeader, 0, 2)
                        End If
                        objSerial.Write(bytDataBlockOut, 0, bytDataBlockOut.Length)
                        objSerial.Write(bytETB, 0, 1)
                        ' The event carries the cumulative posted byte count, not the size of this
                        ' block.
                        RaiseEvent BytesSent(intPosted)
                        blnClearToSend = False
                        intPacketsOutstanding += 1
                    End If
                End If
            Catch
                Exceptions("PacketHost.PollOutgoing: " & Err.Description, True)
            End Try
        End SyncLock

    End Sub

    Private Sub ProcessCommandResponse(strResponse As String)

        ' Long CO replies are treated as status text and never reach strCommandResponse.
        If strResponse.StartsWith("CO") And strResponse.Length >= 8 Then
            ProcessStatusReports(strResponse)   ' Direwolf appends ConnType + SerialPort + BaudRate + strStatus to Connect response. We'll ignore 'em.
        Else
            strCommandResponse = strResponse
        End If

    End Sub

    Private Sub ProcessConnectionReports(strStatus As String)

        ' "CONNECTED TO" is checked before "DISCONNECTED"; the latter does not contain the former,
        ' so the two branches cannot both match.
        Dim intConnectedIndex As Integer = strStatus.ToUpper.IndexOf("CONNECTED TO")
        If intConnectedIndex <> -1 Then
            queTNCEvents.Enqueue("*** " & strStatus.Trim & vbCr)    ' Unlike the Kantronics doesn't report the transmission speed here.
            intPosted = 0
            intReceived = 0
            blnConnected = True
            If blnInScript Then
                ' During a script, the report text from "CONNECTED TO" onward is fed to the data
                ' consumer as if it were received data.
                queDataBlocksReceived.Enqueue(GetBytes(strStatus.Substring(intConnectedIndex).ToUpper & vbCr)) ' Send this to whatever app requests the data
            End If
        ElseIf strStatus.ToUpper.IndexOf("DISCONNECTED") <> -1 Then
            queTNCEvents.Enqueue("*** Disconnected at " & TimeStampText(True) & vbCr)
            blnConnected = False   ' no connection
            blnInScript = False
            strRelayOne = ""
            strRelayTwo = ""
            intConnectScriptLines = 0
            intConnectScriptPtr = -1
            queTNCStatus.Enqueue("Received: " & intReceived.ToString & "  Posted: " & intPosted.ToString)
        End If

    End Sub

    Private Sub ProcessDataReceivedQueue()

        ' Accumulate the incoming serial data in this array until we detect completion of a frame
        Static bytHostFrame(10000) As Byte

        Static blnEsc As Boolean
        Static intHostFrameUpperBound As Integer = 0

        While quePortInput.Count > 0

            Dim bytEvenByteBuffer() As Byte
            Try
                bytEvenByteBuffer = CType(quePortInput.Dequeue(), Byte())
            Catch
                Exit Sub
            End Try

            For Each b As Byte In bytEvenByteBuffer

                ' Before host mode is confirmed, no framing is applied and every byte goes to the
                ' response text.
                If Not blnHostMode Then
                    strCommandResponse &= Chr(b)

                ElseIf b = DLE And blnEsc = False Then
                    blnEsc = True

                ElseIf b = SOH And blnEsc = False Then
                    ' An unescaped SOH always restarts the frame, discarding any partial frame.
                    intHostFrameUpperBound = 0 ' prepare for capturing the start of a new frame
                    bytHostFrame(intHostFrameUpperBound) = b
                    intHostFrameUpperBound += 1

                ElseIf b = ETB And blnEsc = False Then
                    ' An ETB with no SOH seen before it is ignored.
                    If intHostFrameUpperBound <> 0 Then
                        bytHostFrame(intHostFrameUpperBound) = b ' Got the rest of the frame
                        ProcessReceivedFrame(bytHostFrame, intHostFrameUpperBound) ' Do something with it
                    End If
                    intHostFrameUpperBound = 0 ' prepare for capturing the start of a new frame
                Else

                    blnEsc = False
                    ' capture the current non-ETB byte if we are capturing a (partial) frame
                    If intHostFrameUpperBound <> 0 Then
                        ' Stopping one short of the last index leaves room for the ETB at index
                        ' 10000. An overlong frame is dropped, and later bytes are ignored until
                        ' the next SOH.
                        If intHostFrameUpperBound < bytHostFrame.Length - 1 Then
                            bytHostFrame(intHostFrameUpperBound) = b
                            intHostFrameUpperBound += 1
                        Else
                            intHostFrameUpperBound = 0 ' frame too long for the buffer; discard it and wait for the next SOH
                        End If
                    End If
                End If

            Next

        End While

    End Sub

    Private Sub ProcessLinkReports(strLinkReport As String)
        ' A link report starting "XX" is the only thing that re-enables sending after a data
        ' frame.
        If strLinkReport.StartsWith("XX") Then
            blnClearToSend = True
        End If

    End Sub

    Private Sub ProcessReceivedFrame(ByRef bytHostFrame() As Byte, intHostFrameUpperBound As Integer)

        ' Port-1 frames carry their text from index 2. Port-2 frames have one more header byte, so
        ' their text starts at index 3.
        Select Case bytHostFrame(1)

            Case Command
                ProcessCommandResponse(GetString(bytHostFrame, 2, intHostFrameUpperBound - 1))

            Case DataIn
                If blnAbort Then Exit Sub
                ' Example: SOH, type, "h", "i", ETB gives an upper bound of 4. Offset 2 copies
                ' indexes 2 and 3, so "hi" is kept and the ETB is dropped.
                Dim bytDataBlock = RemoveFrame(bytHostFrame, intHostFrameUpperBound, 2)
                intReceived += bytDataBlock.Length
                queDataBlocksReceived.Enqueue(bytDataBlock)
                RaiseEvent BytesReceived(intReceived)

            Case Report
                ProcessConnectionReports(GetString(bytHostFrame, 2, intHostFrameUpperBound - 1))

            Case Link
                ProcessLinkReports(GetString(bytHostFrame, 2, intHostFrameUpperBound - 1))

            Case Status
                ProcessStatusReports(GetString(bytHostFrame, 2, intHostFrameUpperBound - 1))

            Case Port2DataIn
                If blnAbort Then Exit Sub
                ' Note that JNOS will join data received from both ports, if we joined the ports via the stty command at startup.
                Dim bytDataBlock = RemoveFrame(bytHostFrame, intHostFrameUpperBound, 3)
                intReceived += bytDataBlock.Length
                queDataBlocksReceived.Enqueue(bytDataBlock)
                RaiseEvent BytesReceived(intReceived)

            Case Port2Report
                ProcessConnectionReports(GetString(bytHostFrame, 3, intHostFrameUpperBound - 1))

            Case Port2Status
                ProcessStatusReports(GetString(bytHostFrame, 3, intHostFrameUpperBound - 1))

        End Select

    End Sub

    Private Sub ProcessStatusReports(strStatus As String)

        Static strPriorStatus As String

        If strStatus.Length < 8 Then
            Exit Sub
        End If

        ' Characters 4 and 5 are read as single ASCII digits, so "3" (code 51) gives 51 - 48 = 3.
        ' Reports shorter than 8 characters are skipped above.
        intPacketsOutstanding = Asc(strStatus(4)) - 48

        Dim intPacketCountRetrys As Integer = Asc(strStatus(5)) - 48

        Dim strStatus0 As String
        If Not blnConnected Then
            strStatus0 = "Received: " & intReceived.ToString & "  Posted: " & intPosted.ToString
        Else
            ' The enqueued figure counts every waiting block as a full 128 bytes.
            strStatus0 = "Received: " & intReceived.ToString & "  Posted: " & intPosted.ToString & "  Enqueued: " & (queDataBlockOut.Count * 128).ToString & "  Retrys: " & intPacketCountRetrys.ToString
        End If
        ' A status line is queued only when it differs from the previous one, so repeated
        ' identical reports every 500 ms do not flood queTNCStatus.
        If strPriorStatus <> strStatus0 Then
            strPriorStatus = strStatus0
            queTNCStatus.Enqueue(strStatus0)
        End If

    End Sub

    Private Function RemoveFrame(ByRef bytHostFrame() As Byte, intHostFrameUpperBound As Integer, intOffset As Integer) As Byte()

        ' The size is intHostFrameUpperBound - intOffset elements, covering the bytes from
        ' intOffset up to but not including the ETB.
        Dim bytDataBlock(intHostFrameUpperBound - intOffset - 1) As Byte
        For n = intOffset To intHostFrameUpperBound - 1
            bytDataBlock(n - intOffset) = bytHostFrame(n)
        Next
        Return bytDataBlock

    End Function

    ''' <summary>
    ''' Escalates through "*", Ctrl-C, the exit-host-mode sequence, the exit-KISS sequence, eight
    ''' "*" plus CR attempts, and a final Ctrl-C. It returns True at the first "cmd:" prompt.
    ''' Replies are only visible while blnHostMode is False, because only then are raw bytes
    ''' appended to strCommandResponse.
    ''' </summary>
    Private Function RecoverTNC() As Boolean

        strCommandResponse = ""
        objSerial.Write("*") ' reset the terminal node controller
        If WaitOnNonHostCommandResponse() Then
            Return True
        End If

        strCommandResponse = ""
        objSerial.Write(Chr(3)) ' reset the terminal node controller
        If WaitOnNonHostCommandResponse() Then
            Return True
        End If

        objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
        If WaitOnNonHostCommandResponse(2) Then
            Return True
        End If

        objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
        If WaitOnNonHostCommandResponse(2) Then
            Return True
        End If

        For n = 1 To 8
            objSerial.Write("*") ' reset the terminal node controller
            Thread.Sleep(200)
            objSerial.Write(vbCr)
            If WaitOnNonHostCommandResponse() Then
                Return True
            End If

        Next

        objSerial.Write(Chr(3)) ' reset the terminal node controller
        If WaitOnNonHostCommandResponse() Then
            Return True
        End If
        Return False

    End Function

    Private Function WaitOnHostCommandResponse(strMatch As String, Optional intTimeoutSeconds As Integer = 5) As String

        ' Polls every 10 ms while pumping messages. A reply of exactly "OK" satisfies any match.
        ' On timeout it logs an error and returns an empty string.
        Dim dteTimeout As Date = Now().AddSeconds(intTimeoutSeconds)
        Do
            If dteTimeout < Now() Then
                Exceptions("[PacketHost.WaitOnHostCommandResponse] " & strMatch & " Timed out", True)
                Return ""
            End If
            If strCommandResponse <> "" Then
                If strCommandResponse.StartsWith(strMatch) OrElse (strCommandResponse = "OK") Then
                    Return strCommandResponse
                ElseIf strCommandResponse.StartsWith("HO$01") Then
                    blnHostMode = True

                    Return "HO"

                End If
            End If
            Application.DoEvents()
            Thread.Sleep(10)
        Loop

    End Function

    ''' <summary>
    ''' Polls the host-mode flag every 50 ms for up to 5 seconds.
    ''' </summary>
    Private Function WaitOnHostMode() As Boolean

        Dim dteTimeout As Date = Now().AddSeconds(5)

        Do
            If dteTimeout < Now() Then Return False
            If blnHostMode Then Return True
            Thread.Sleep(50)
        Loop

    End Function

    ''' <summary>
    ''' An abort makes this return True at once, so recovery loops stop early.
    ''' </summary>
    Private Function WaitOnNonHostCommandResponse(Optional intTimeoutSeconds As Integer = 1) As Boolean   ' return true if the Packet TNC answers with a cmd: prompt

        If blnAbort Then Return True

        Dim dteStartTime As Date = Now()
        Do
            If dteStartTime.AddMilliseconds(intTimeoutSeconds * 1000) <= Now() Then
                Return False
            End If

            If strCommandResponse = "" Then
                Thread.Sleep(50)
                Continue Do
            End If

            ' A "?WHAT" or "?BAD" reply means the TNC rejected the input, so the wait ends with
            ' False instead of running to its timeout.
            If strCommandResponse.ToUpper.IndexOf("?WHAT") <> -1 Or strCommandResponse.ToUpper.IndexOf("?BAD") <> -1 Then
                Exit Do
            End If

            If strCommandResponse.ToLower.IndexOf("cmd:") = -1 Then Thread.Sleep(50) : Continue Do


            Return True
        Loop
        Return False

    End Function

End Class

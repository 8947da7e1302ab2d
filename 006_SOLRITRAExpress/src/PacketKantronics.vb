Option Compare Text

''' <summary>
''' Drives the modem through flags, counters and synchronized queues shared by three threads: the
''' serial port's receive event, a 333 ms polling timer and the caller. Open configures the port and
''' starts the timer. It then sends the host-mode setup text and waits until the receive path sees
''' two adjacent FEND bytes. DataReceivedEvent queues incoming bytes raw, and PollIncoming parses
''' them on each tick into frames that update status, link state or the received-data queue.
''' DataToSend splits and escapes outgoing data, and PollOutgoing writes it, with one pending
''' command at a time, only while the estimated TNC buffer space allows.
''' </summary>
Public Class PacketKantronics
    Implements IPacketTNC

    Private Const Command As Byte = &H43 ' ascii C
    Private Const Data As Byte = &H44 ' ascii D
    Private Const Echo As Byte = &H45 ' ascii E
    Private Const Report As Byte = &H53 ' ascii S
    Private Const Link As Byte = &H49 ' ascii I (dummy header for link commands)
    ''' <summary>
    ''' FEND delimits frames. Inside a payload, FEND is sent as FESC TFEND and FESC as FESC TFESC,
    ''' so a bare FEND never appears between delimiters.
    ''' </summary>
    Private Const FEND As Byte = &HC0
    Private Const FESC As Byte = &HDB
    Private Const TFEND As Byte = &HDC
    Private Const TFESC As Byte = &HDD

    ''' <summary>
    ''' Set by Abort and not cleared in this class. Once set, OnPoll empties the outgoing data queue
    ''' on every tick, and the wait loops and NonHostCommand return early.
    ''' </summary>
    Private blnAbort As Boolean
    Private blnClearToSend As Boolean
    Private blnConnected As Boolean
    ''' <summary>
    ''' Set by PollIncoming on the first two consecutive FEND bytes. It gates HostCommand and
    ''' PollOutgoing, and selects text or frame parsing of input.
    ''' </summary>
    Private blnHostMode As Boolean
    Private blnUnconfirmedPackets As Boolean
    ''' <summary>
    ''' The six-byte status request and the two four-byte headers are filled by Open from
    ''' intTNCPort, so they hold valid bytes only after Open.
    ''' </summary>
    Private bytStatusRequest(5) As Byte
    Private bytCommandHeader(3) As Byte
    Private bytDataHeader(3) As Byte
    Private bytFEND() As Byte = {&HC0}
    Private bytExitHostMode() As Byte = {&HC0, &H71, &HC0}
    Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0}
    ''' <summary>
    ''' Estimate of TNC transmit buffer space. Each FREE BYTES report sets it to the reported value
    ''' minus 600, and PollOutgoing subtracts its own writes between reports. It starts at zero, so
    ''' nothing but status requests is written until a report arrives.
    ''' </summary>
    Private intAvailableBufferOut As Integer
    Private intPacketsOutstanding As Integer
    ''' <summary>
    ''' Radio port number, written as an ASCII digit in byte 2 of every header. Open changes it to 2
    ''' for a KPC-9612 at a 9600 air data rate.
    ''' </summary>
    Private intTNCPort As Integer = 1
    ''' <summary>
    ''' intPosted counts raw bytes handed to DataToSend, and intReceived counts unescaped bytes
    ''' received. Both reset to zero on each CONNECTED TO report.
    ''' </summary>
    Private intPosted As Integer
    Private intReceived As Integer
    ''' <summary>
    ''' Serializes PollOutgoing, because ticks of a Timers.Timer can overlap when one runs long.
    ''' </summary>
    Private ReadOnly objPollOutgoingLock As New Object
    ''' <summary>
    ''' Lets only one tick at a time parse input in PollIncoming.
    ''' </summary>
    Private ReadOnly objPollIncomingLock As New Object

    Private WithEvents objSerial As IO.Ports.SerialPort
    Private WithEvents tmrPoll As Timers.Timer

    ''' <summary>
    ''' These queues are synchronized because the serial receive thread, the timer thread and
    ''' callers use them concurrently. queDataBlockOut holds escaped payloads of at most 128
    ''' unescaped bytes, and quePortInput holds raw received chunks. queDataBlocksReceived holds
    ''' unescaped data for DataReceived.
    ''' </summary>
    Private queDataBlockOut As Queue = Queue.Synchronized(New Queue)
    Private queDataBlocksReceived As Queue = Queue.Synchronized(New Queue)
    Private queLinkCommand As Queue = Queue.Synchronized(New Queue)
    Private quePortInput As Queue = Queue.Synchronized(New Queue)

    ''' <summary>
    ''' strCommandResponse collects raw text received before host mode, and in host mode holds the
    ''' text of the last command frame. strCommandToSend is a one-command slot, which a later
    ''' HostCommand overwrites if PollOutgoing has not yet sent it.
    ''' </summary>
    Private strCommandResponse As String = ""
    Private strCommandToSend As String = ""
    Private strErrorDescription As String = ""
    ''' <summary>
    ''' Holds the text found between parentheses in the latest command status, shown in the periodic
    ''' status line.
    ''' </summary>
    Private strPacketsOutstanding As String = "0"
    Private strRemoteCallsign As String = ""


    Private Event BytesSent As IPacketTNC.TNCBytesSentEventHandler Implements IPacketTNC.TNCBytesSent
    Private Event BytesReceived As IPacketTNC.TNCBytesReceivedEventHandler Implements IPacketTNC.TNCBytesReceived

    Public Sub Abort() Implements IPacketTNC.Abort
        blnAbort = True
    End Sub

    ''' <summary>
    ''' Stops the timer first so no poll writes to the port while it is being closed. Each teardown
    ''' step is wrapped separately, so one failure does not skip the rest.
    ''' </summary>
    Public Sub Close() Implements IPacketTNC.Close

        ' Record link status values for the session log
        Globals.queTNCStatus.Enqueue("Last Link Received: " & intReceived.ToString & _
                                     "  Sent: " & intPosted.ToString)

        ' Disable and close the polling timer
        If Not tmrPoll Is Nothing Then
            Try
                RemoveHandler tmrPoll.Elapsed, AddressOf OnPoll
            Catch ex As Exception
            End Try
            Try
                tmrPoll.Stop()
            Catch ex As Exception
            End Try
            Try
                tmrPoll.Close()
            Catch ex As Exception
            End Try
            tmrPoll = Nothing
        End If
        ' Return the TNC to KISS mode if it was left in Host mode
        If objSerial IsNot Nothing Then
            If objSerial.IsOpen Then
                ' Set TNC back to Kiss mode
                Try
                    ' Written while the port is still open. The 100 ms pause gives the bytes time
                    ' to leave the port before Close.
                    objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
                Catch
                    Globals.Exceptions("[PacketKantronics.Close] Error writing exit host mode: " & Err.Description, False)
                End Try
                Threading.Thread.Sleep(100)
                ' Close the serial port
                Try
                    objSerial.Close()
                Catch
                End Try
                Threading.Thread.Sleep(Globals.intComCloseTime)
            End If
            Try
                RemoveHandler objSerial.DataReceived, AddressOf DataReceivedEvent
            Catch
            End Try
            Try
                objSerial.Dispose()
                ' Records a '-' diagnostic for the port after disposal, alongside the '?' and '+'
                ' entries Open records around each open attempt.
                Globals.RecordSerialPortDiagnostic("PK", Globals.strPacketTNCSerialPort, "-")
            Catch
            End Try
            objSerial = Nothing
        End If
    End Sub

    Public Sub Connect(ByVal strRemoteCallsign As String, Optional ByVal strRelayOne As String = "", Optional ByVal strRelayTwo As String = "", Optional ByVal strConnectionType As String = "Direct") Implements IPacketTNC.Connect

        ' The field keeps the callsign with any "-0" removed, e.g. N0CALL-0 is stored and called as N0CALL.
        Me.strRemoteCallsign = strRemoteCallsign.Replace("-0", "")

        ' Builds C <call>, C <call> VIA <relay1>, or C <call> VIA <relay1>, <relay2>. The command
        ' is only queued here, and PollOutgoing sends it on a later tick.
        If strRelayOne = "" And strRelayTwo = "" Then
            HostCommand("C " & Me.strRemoteCallsign)
        ElseIf strRelayOne <> "" And strRelayTwo = "" Then
            HostCommand("C " & Me.strRemoteCallsign & " VIA " & strRelayOne)
        ElseIf strRelayOne <> "" And strRelayTwo <> "" Then
            HostCommand("C " & Me.strRemoteCallsign & " VIA " & strRelayOne & ", " & strRelayTwo)
        End If

        ' Blocks the caller for up to the default two seconds while the timer thread handles
        ' traffic. The returned text is not used here.
        WaitOnHostCommandResponse("C")

    End Sub

    Public Sub Disconnect(Optional blnHardDisconnect As Boolean = False) Implements IPacketTNC.Disconnect

        ' Queued like any host command, so it goes out only in host mode and once the buffer
        ' estimate exceeds 300.
        HostCommand("D")
        WaitOnHostCommandResponse("D")

    End Sub

    Public Function ErrorDescription() As String Implements IPacketTNC.ErrorDescription
        Return strErrorDescription
    End Function

    Public Function Open(ByVal strSerialPort As String, ByVal intSerialBaud As Integer) As Boolean Implements IPacketTNC.Open

        ' Open and initialize the serial port and TNC

        If Globals.strPacketTNCModel.StartsWith("KPC-9612") AndAlso Globals.intPacketAirDataRate = 9600 Then
            ' Must be set before the headers below are built, since they encode the port number.
            intTNCPort = 2
        End If

        ' Setup the config/status report request
        bytStatusRequest(0) = &HC0
        ' The frame reads FEND, 'C', port digit, '0', 'S', FEND. PollOutgoing sends it every 1.5
        ' seconds to obtain the status text that ProcessStatusReports parses.
        bytStatusRequest(1) = &H43
        ' Maps port 0, 1 or 2 to its ASCII digit. Any other value leaves the byte at zero.
        Select Case intTNCPort
            Case 0
                bytStatusRequest(2) = &H30
            Case 1
                bytStatusRequest(2) = &H31
            Case 2
                bytStatusRequest(2) = &H32
        End Select

        bytStatusRequest(3) = &H30
        bytStatusRequest(4) = &H53
        bytStatusRequest(5) = &HC0

        ' A timer left from an earlier Open is stopped so two timers never poll the same port.
        If Not tmrPoll Is Nothing Then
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

        ' Setup the command header
        bytCommandHeader(0) = &HC0
        bytCommandHeader(1) = Command
        Select Case intTNCPort
            Case 0
                bytCommandHeader(2) = &H30
            Case 1
                bytCommandHeader(2) = &H31
            Case 2
                bytCommandHeader(2) = &H32
        End Select
        bytCommandHeader(3) = &H30

        ' Setup the incoming and outgoing data headers
        bytDataHeader(0) = &HC0
        ' Outgoing data frames start with FEND, 'D', port digit, 'A'. Received frames carry the
        ' same four-byte prefix, which RemoveEscapes skips.
        bytDataHeader(1) = Data
        Select Case intTNCPort
            Case 0
                bytDataHeader(2) = &H30
            Case 1
                bytDataHeader(2) = &H31
            Case 2
                bytDataHeader(2) = &H32
        End Select
        bytDataHeader(3) = &H41 ' AX.25

        ' Close the serial port if it already exists and is open
        If objSerial IsNot Nothing Then
            ' Any earlier port is closed and disposed so the new SerialPort can claim the same
            ' name.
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

        ' Open the comm port
        Try
            objSerial = New System.IO.Ports.SerialPort
            AddHandler objSerial.DataReceived, AddressOf DataReceivedEvent
            objSerial.PortName = strSerialPort
            ' Raises DataReceived as soon as any byte arrives, so input reaches quePortInput with
            ' little delay.
            ' ReceivedBytesThreshold stays at its default of 1: Mono's setter throws.
            objSerial.BaudRate = intSerialBaud
            objSerial.DataBits = 8
            objSerial.StopBits = IO.Ports.StopBits.One
            objSerial.Parity = IO.Ports.Parity.None
            objSerial.Handshake = IO.Ports.Handshake.None
            objSerial.RtsEnable = True
            objSerial.DtrEnable = True

            ' Tries up to Globals.intCOMopenTries times, logging '?' before and '+' after each
            ' Open call. It waits intCOMopenDelay after each failed attempt and exits as soon as
            ' the port reports open.
            For i As Integer = 1 To Globals.intCOMopenTries
                Try
                    Globals.RecordSerialPortDiagnostic("PK", Globals.strPacketTNCSerialPort, "?")
                    objSerial.Open()
                    Globals.RecordSerialPortDiagnostic("PK", Globals.strPacketTNCSerialPort, "+")
                    If objSerial.IsOpen Then Exit For
                    Threading.Thread.Sleep(500)
                    If objSerial.IsOpen Then Exit For
                Catch
                End Try
                Threading.Thread.Sleep(Globals.intCOMopenDelay)
            Next i

            ' Reached both when every attempt threw and when Open returned without the port
            ' reporting open.
            If Not objSerial.IsOpen Then
                Globals.queTNCEvents.Enqueue("*** Failed to open modem serial port on " & _
                                             Globals.strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr)
                Globals.Exceptions("[PacketKantronics.New] Failed to open modem serial port on " & Globals.strPacketTNCSerialPort, True)

                Try
                    objSerial.Dispose()
                Catch
                End Try
                objSerial = Nothing

                Return False

            End If

        Catch
            ' Covers exceptions from creating or configuring the port. Only this path sets
            ' strErrorDescription.
            Globals.queTNCEvents.Enqueue("*** Failed to modem open serial port on " & Globals.strPacketTNCSerialPort & _
                                         ". Port may be in use by another application." & vbCr)
            strErrorDescription = Err.Description
            Globals.Exceptions("[PacketKantronics.OpenSerialPortHostMode] " & Err.Description, True)

            Try
                objSerial.Dispose()
            Catch
            End Try
            objSerial = Nothing
            Return False

        End Try

        ' Start polling
        Try

            ' The timer starts before the setup text is written because host mode is detected in
            ' PollIncoming on its ticks, and WaitOnHostMode below depends on that.
            blnHostMode = False
            tmrPoll = New Timers.Timer
            tmrPoll.Interval = 333 ' milliseconds
            tmrPoll.Enabled = False
            tmrPoll.AutoReset = True
            AddHandler tmrPoll.Elapsed, AddressOf OnPoll
            tmrPoll.Start()

            ' Initialize the TNC

            Try
                Try
                    ' The setup order is the exit-KISS frame, a bare carriage return, then IN HOST
                    ' and RESET as plain text, 100 ms apart. A failed write is logged and rethrown
                    ' to the enclosing handler, which swallows it and skips the remaining writes,
                    ' so the host-mode wait still decides success.
                    objSerial.Write(bytExitKissMode, 0, 3)
                Catch
                    Globals.Exceptions("[PacketKantronics.ConfigureTNC] Error writing host setup command: " & Err.Description, False)
                    Throw
                End Try

                Threading.Thread.Sleep(100)

                Try
                    objSerial.Write(vbCr)
                Catch
                    Globals.Exceptions("[PacketKantronics.ConfigureTNC] Error writing host setup command: " & Err.Description, False)
                    Throw
                End Try

                Threading.Thread.Sleep(100)

                Try
                    objSerial.Write("IN HOST" & vbCr)
                Catch
                    Globals.Exceptions("[PacketKantronics.ConfigureTNC] Error writing host setup command: " & Err.Description, False)
                    Throw
                End Try

                Threading.Thread.Sleep(100)

                Try
                    objSerial.Write("RESET" & vbCr)
                Catch
                    Globals.Exceptions("[PacketKantronics.ConfigureTNC] Error writing host setup command: " & Err.Description, False)
                    Throw
                End Try
            Catch
            End Try

            ' Fails if five seconds pass without two consecutive FEND bytes on input.
            If Not WaitOnHostMode() Then
                Globals.Exceptions("[PacketKantronics.ConfigureTNC] " & Globals.strPacketTNCType & "/" & Globals.strPacketTNCModel & " failed to enter host mode.", True)
                Close()
                Return False
            End If

            Globals.queTNCEvents.Enqueue("*** " & Globals.strPacketTNCModel & " TNC opened" & vbCr)

            ' Returns False if shutdown or Abort happened during initialization, even though the
            ' TNC opened.
            If Globals.blnClosing Or Globals.blnProgramClosing Or blnAbort Then
                Return False
            End If

            ' Option Compare Text makes these model comparisons case-insensitive. Only KAM+ and
            ' KAM-XL get a PORT command; the other listed models fall through with nothing sent.
            If Globals.strPacketTNCModel = "KPC-3" Or Globals.strPacketTNCType = "KPC-3+" Then ' Need to determine port parameter
            ElseIf Globals.strPacketTNCModel = "KAM-9612" Or Globals.strPacketTNCType = "KAM-9612+" Then ' Not needed
            ElseIf Globals.strPacketTNCModel = "KAM+" Then
                HostCommand("PORT VHF")
                WaitOnHostCommandResponse("PORT")
            ElseIf Globals.strPacketTNCModel = "KAM-XL" Then
                HostCommand("PORT 2")
                WaitOnHostCommandResponse("PORT")
            ElseIf Globals.strPacketTNCModel = "KAM-98" Then
            End If


        Catch
            Globals.Exceptions("[PacketKantronics.InitializeDevice] " & Globals.strPacketTNCType & "/" & Globals.strPacketTNCModel & " Error initializing device: " & Err.Description, True)
            Close()
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns one queued block per call in arrival order, or Nothing when none is waiting, so
    ''' callers poll it repeatedly.
    ''' </summary>
    Public Function DataReceived() As Byte() Implements IPacketTNC.DataReceived

        If queDataBlocksReceived.Count > 0 Then
            Return CType(queDataBlocksReceived.Dequeue(), Byte())
        Else
            Return Nothing
        End If

    End Function

    Public Sub DataToSend(ByVal bytData() As Byte) Implements IPacketTNC.DataToSend

        Dim intBlock As Integer
        Dim intBlockRemainder As Integer
        Dim intBlockIndex As Integer
        Dim queDataBlocks As Queue
        Dim bytDataReassembled() As Byte

        ' Counts raw payload bytes before escaping. PollOutgoing reports this total through
        ' BytesSent.
        intPosted += bytData.Length

        queDataBlocks = New Queue
        ' Splits the data into 128-byte blocks plus a remainder, e.g. 300 bytes gives blocks of
        ' 128, 128 and 44. An empty array queues nothing.
        intBlock = bytData.Length \ 128
        intBlockRemainder = (bytData.Length Mod 128)

        Do While intBlock > 0
            ReDim bytDataReassembled(127)
            Array.Copy(bytData, intBlockIndex * 128, bytDataReassembled, 0, 128)
            queDataBlocks.Enqueue(bytDataReassembled)
            intBlockIndex += 1
            intBlock -= 1
        Loop

        If intBlockRemainder > 0 Then
            ReDim bytDataReassembled(intBlockRemainder - 1)
            Array.Copy(bytData, intBlockIndex * 128, bytDataReassembled, 0, intBlockRemainder)
            queDataBlocks.Enqueue(bytDataReassembled)
        End If

        Do While queDataBlocks.Count > 0

            Dim bytEscapedFrame() As Byte
            Dim bytUnescapedFrame() As Byte
            Dim intUnescapedFrameLen As Integer = 0

            Try
                bytUnescapedFrame = CType(queDataBlocks.Dequeue(), Byte())
            Catch
                Return
            End Try

            ' In the worst case every byte doubles, so 2n+1 bytes always suffice. For example, a
            ' 3-byte block C0 41 DB escapes to DB DC 41 DB DD.
            ReDim bytEscapedFrame((bytUnescapedFrame.Length * 2)) ' first make array large enough to hold fully escaped frame

            For Each bytOne As Byte In bytUnescapedFrame
                If bytOne = FEND Then
                    bytEscapedFrame(intUnescapedFrameLen) = FESC
                    intUnescapedFrameLen += 1
                    bytEscapedFrame(intUnescapedFrameLen) = TFEND
                    intUnescapedFrameLen += 1
                ElseIf bytOne = FESC Then
                    bytEscapedFrame(intUnescapedFrameLen) = FESC
                    intUnescapedFrameLen += 1
                    bytEscapedFrame(intUnescapedFrameLen) = TFESC
                    intUnescapedFrameLen += 1
                Else
                    bytEscapedFrame(intUnescapedFrameLen) = bytOne
                    intUnescapedFrameLen += 1
                End If
            Next bytOne

            ' Only non-empty blocks reach here, so the escaped length is at least one and the
            ' bound is never negative.
            ReDim Preserve bytEscapedFrame(intUnescapedFrameLen - 1) ' shrink to proper size

            ' Queued without a header or FEND. PollOutgoing wraps each block in bytDataHeader and
            ' a closing FEND.
            queDataBlockOut.Enqueue(bytEscapedFrame)

        Loop

    End Sub

    ''' <summary>
    ''' Runs on the serial port's event thread and only copies bytes; all parsing waits for
    ''' PollIncoming on the timer thread.
    ''' </summary>
    Private Sub DataReceivedEvent(ByVal s As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)

        Dim bytInputBuffer() As Byte
        Dim intBytesRead As Integer

        Try

            If objSerial IsNot Nothing Then
                If objSerial.IsOpen Then

                    intBytesRead = objSerial.BytesToRead
                    ' Reads exactly the bytes reported available and queues them as one chunk.
                    ' Chunks can split frames anywhere, which PollIncoming's static state absorbs.
                    ReDim bytInputBuffer(intBytesRead - 1)
                    If objSerial.Read(bytInputBuffer, 0, intBytesRead) <> intBytesRead Then
                        Globals.Exceptions("[PacketKantronics.DataReceivedEvent] Byte count received does not match byte count expected", True)
                    End If
                    quePortInput.Enqueue(bytInputBuffer)

                End If
            End If

        Catch
            Globals.Exceptions("PacketKantronics.DataReceivedEvent exception: " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Places a command in the single send slot and clears the previous response. Outside host mode
    ''' the command is dropped.
    ''' </summary>
    Private Sub HostCommand(ByVal strCommand As String)

        If blnHostMode Then
            strCommandResponse = ""
            strCommandToSend = strCommand
        End If

    End Sub

    ''' <summary>
    ''' Writes plain text directly, bypassing the poll loop, and only when host mode is off. After
    ''' writing it pumps the message loop for about 110 ms. It returns True when written or aborted,
    ''' and False in host mode.
    ''' </summary>
    Private Function NonHostCommand(ByVal strCommand As String) As Boolean

        If blnAbort Then Return True

        If Not blnHostMode Then
            strCommandResponse = ""
            Try
                objSerial.Write(strCommand & vbCr)
            Catch
                Globals.Exceptions("[PacketKantronics.NonHostCommand] Error writing command: " & Err.Description, False)

            End Try
            For i As Integer = 0 To 10
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Next
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Runs on each 333 ms tick. Incoming data is parsed first, so a fresh FREE BYTES report
    ''' updates the buffer estimate before PollOutgoing decides what to write.
    ''' </summary>
    Private Sub OnPoll(ByVal s As Object, ByVal e As System.Timers.ElapsedEventArgs)

        If blnAbort Then
            ' After Abort, pending data blocks are discarded on every tick, while the command slot
            ' and link commands are kept.
            queDataBlockOut.Clear()
        End If

        ' Mono raises no DataReceived event for a serial port; there the port is read on this tick.
        If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso objSerial IsNot Nothing AndAlso objSerial.IsOpen AndAlso objSerial.BytesToRead > 0 Then DataReceivedEvent(objSerial, Nothing)
        PollIncoming()
        PollOutgoing()

        Globals.queTNCStatus.Enqueue("Received: " & intReceived.ToString & _
                                     "  Posted: " & intPosted.ToString & _
                                     "  Packets Outstanding: " & strPacketsOutstanding)

    End Sub

    Private Sub PollIncoming()

        ' Process incoming data from the TNC

        Static bytHostFrame(10000) As Byte
        ' The frame buffer, its fill count and the previous byte are static, so a frame split
        ' across serial chunks or ticks resumes on the next call.
        Static intHostFrameSize As Integer = 0
        Static bytLastByte As Byte = 0

        ' A tick that finds another still parsing leaves the input for a later tick.
        If Not Threading.Monitor.TryEnter(objPollIncomingLock) Then Return
        Try
        Do While quePortInput.Count > 0
            Dim bytInputBuffer() As Byte
            Try
                bytInputBuffer = CType(quePortInput.Dequeue(), Byte())
            Catch
                ' This situation of the queue being empty should be very rare
                Return
            End Try
            For Each bytNext As Byte In bytInputBuffer
                ' Before host mode, input is collected as command-line text. The first pair of
                ' adjacent FEND bytes switches to frame parsing, even when the pair spans two
                ' chunks, since bytLastByte persists between calls.
                If Not blnHostMode Then
                    strCommandResponse &= Chr(bytNext)
                    If bytNext = &HC0 And bytLastByte = &HC0 Then
                        blnHostMode = True
                    End If
                Else ' Build a frame
                    ' intHostFrameSize is the index of the next byte to store.
                    If intHostFrameSize > bytHostFrame.GetUpperBound(0) Then
                        ' Frame too long for the buffer: drop it and resynchronize on the next FEND
                        intHostFrameSize = 0
                    End If
                    bytHostFrame(intHostFrameSize) = bytNext
                    ' A FEND at index 0 opens a frame. At index 1 it means two FENDs in a row, so
                    ' the frame restarts. At index 2 or 3 it is stored as zero inside the header.
                    ' Anywhere later it closes the frame, which is processed with its closing FEND
                    ' as upper bound, and the count returns to 0. For example, C0 44 31 41 48 49
                    ' C0 is handed over with upper bound 6.
                    If bytNext = &HC0 Then
                        Select Case intHostFrameSize
                            Case 0
                                GoTo AddByteToFrame
                            Case 1
                                intHostFrameSize = 0
                                GoTo AddByteToFrame
                            Case 2
                                bytHostFrame(intHostFrameSize) = 0
                                GoTo AddByteToFrame
                            Case 3
                                bytHostFrame(intHostFrameSize) = 0
                                GoTo AddByteToFrame
                            Case Else
                                bytHostFrame(intHostFrameSize) = bytNext
                                ProcessReceivedFrame(bytHostFrame, intHostFrameSize)
                                intHostFrameSize = -1
                                GoTo AddByteToFrame
                        End Select
                    End If
                    ' While no frame is open, bytes before the next FEND are discarded.
                    If intHostFrameSize = 0 Then Continue For
                    bytHostFrame(intHostFrameSize) = bytNext
AddByteToFrame:     intHostFrameSize += 1
                End If
                bytLastByte = bytNext
            Next bytNext
        Loop
        Finally
            Threading.Monitor.Exit(objPollIncomingLock)
        End Try

    End Sub

    Private Sub PollOutgoing()

        ' Process outgoing data into the TNC

        SyncLock objPollOutgoingLock

            ' Static, so the 1.5-second status schedule persists across ticks.
            Static tmrStatusInterval As Date = Now

            Try

                If blnHostMode And objSerial IsNot Nothing Then

                    ' Check on the TNC status
                    If objSerial.IsOpen Then

                        If tmrStatusInterval < Now Then
                            ' Request for detailed TNC status every 1.5 seconds
                            tmrStatusInterval = Now.AddMilliseconds(1500)
                            Try
                                objSerial.Write(bytStatusRequest, 0, 6)
                            Catch
                                Globals.Exceptions("[PacketKantronics.PollOutgoing] Error writing status request: " & Err.Description, False)
                            End Try
                        End If

                        ' Nothing but status requests is written while the estimate is 300 or
                        ' less. Each tick sends one link command, otherwise one host command,
                        ' otherwise data blocks.
                        If intAvailableBufferOut > 300 Then

                            ' Send any Link commands that have been queued
                            If queLinkCommand.Count > 0 Then

                                Dim chrLinkCommand As Char = " "
                                Try
                                    chrLinkCommand = CType(queLinkCommand.Dequeue(), Char)
                                Catch
                                    Globals.Exceptions("[PacketKantronics.PollOutgoing A] " & Err.Description, True)
                                End Try

                                ' A link command is a single character between two FENDs, with no
                                ' header, and it does not reduce the buffer estimate.
                                objSerial.Write(bytFEND, 0, 1)
                                objSerial.Write(chrLinkCommand)
                                objSerial.Write(bytFEND, 0, 1)

                            ElseIf strCommandToSend <> "" Then ' Send the waiting command
                                blnUnconfirmedPackets = True
                                objSerial.Write(bytCommandHeader, 0, 4)
                                objSerial.Write(strCommandToSend)
                                objSerial.Write(bytFEND, 0, 1)
                                ' Subtracts the command length plus five framing bytes (four for
                                ' the header, one FEND), so 'C N0CALL' costs 13. Exit Sub leaves
                                ' data for the next tick.
                                intAvailableBufferOut -= (strCommandToSend.Length + 5) ' from the TNC
                                strCommandToSend = ""

                                Exit Sub

                            Else

                                ' Each block deducts a flat 128 whatever its escaped size, and
                                ' blocks stop once the estimate is 200 or less. Starting from 900,
                                ' this sends six blocks and leaves 132.
                                Do While queDataBlockOut.Count > 0 And intAvailableBufferOut > 200

                                    Dim bytUnescapedFrame() As Byte

                                    blnUnconfirmedPackets = True
                                    Try
                                        bytUnescapedFrame = CType(queDataBlockOut.Dequeue(), Byte())
                                    Catch
                                        Exit Sub
                                    End Try

                                    objSerial.Write(bytDataHeader, 0, 4)
                                    objSerial.Write(bytUnescapedFrame, 0, bytUnescapedFrame.Length)
                                    objSerial.Write(bytFEND, 0, 1)

                                    intAvailableBufferOut -= 128 ' from the TNC

                                    ' Reports the running intPosted total, not the size of this
                                    ' block.
                                    RaiseEvent BytesSent(intPosted)
                                Loop

                            End If

                        End If

                    End If

                End If

            Catch
                Globals.Exceptions("[PacketKantronics.PollOutgoing B] " & Err.Description, True)
            End Try

        End SyncLock

    End Sub

    Private Sub ProcessConnectionReports(ByVal strStatus As String)

        ' Check if "connected to" appears in the status report. If so, process the connection.

        ' Removes BEL characters before the phrase is looked for and logged.
        strStatus = strStatus.Replace(Chr(7), "")
        Dim intConnectedTo As Integer = strStatus.ToUpper.IndexOf("CONNECTED TO")

        ' CONNECTED TO is checked first, so a report containing both phrases counts as a
        ' connection.
        If intConnectedTo <> -1 Then
            Globals.queTNCEvents.Enqueue(strStatus.ToUpper.Trim & vbCr)
            ' A new connection restarts the byte counters and the outstanding count.
            intPosted = 0
            intReceived = 0
            strPacketsOutstanding = "0"
            blnConnected = True
            ' During a connect script, the text from CONNECTED TO onward is fed into the received
            ' data, so the script reads it like remote output.
            If Globals.blnInScript Then
                ' Enqueue "CONNECTED TO" in the input stream.
                queDataBlocksReceived.Enqueue(Globals.GetBytes(strStatus.Substring(intConnectedTo).ToUpper & vbCr))
            End If
        ElseIf strStatus.ToUpper.IndexOf("DISCONNECTED") <> -1 Then
            ' A disconnect clears the connect-script and relay state held in Globals.
            Globals.queTNCEvents.Enqueue("*** Disconnected at " & Globals.TimeStampText(True) & vbCr)
            blnConnected = False
            Globals.blnInScript = False
            Globals.intConnectScriptLines = 0
            Globals.intConnectScriptPtr = -1
            Globals.strRelayOne = ""
            Globals.strRelayTwo = ""
            Globals.lstUserScriptAbortWords = New List(Of String)
        End If

    End Sub

    Private Sub ProcessReceivedFrame(ByRef bytHostFrame() As Byte, ByVal intHostFrameUpperBound As Integer)

        ' Byte 1 is the frame type. intHostFrameUpperBound is the index of the closing FEND, and
        ' the text for status parsing is taken from offset 4 up to it.
        Select Case bytHostFrame(1)
            Case &H43 ' Command
                strCommandResponse = Globals.GetString(bytHostFrame, 4, intHostFrameUpperBound - 1)
                ProcessStatusReports(strCommandResponse)
            Case &H44 ' Data
                ' RemoveEscapes runs twice, once for the count and once for the queued copy. Both
                ' calls produce the same bytes.
                intReceived += RemoveEscapes(bytHostFrame, intHostFrameUpperBound).Length
                Dim bytData() As Byte = RemoveEscapes(bytHostFrame, intHostFrameUpperBound)
                ' Globals.TryEnqueueBoundedP2PInput bounds the queue. When it refuses, the link is
                ' disconnected and BytesReceived is not raised.
                If Not Globals.TryEnqueueBoundedP2PInput(queDataBlocksReceived, bytData) Then
                    Globals.EventsLog("*** Kantronics packet input queue limit exceeded. Disconnecting.", True)
                    Disconnect(True)
                    Return
                End If
                RaiseEvent BytesReceived(intReceived)

            ' Echo frames are ignored.
            Case &H45 ' Echo
            Case &H53 ' Report
                ProcessConnectionReports(Globals.GetString(bytHostFrame, 4, intHostFrameUpperBound - 1))
        End Select

    End Sub

    Private Sub ProcessStatusReports(ByVal strStatus As String)

        ' Process status packets from the TNC

        If blnConnected Then
            ' Check if link closed
            If strStatus.IndexOf("DISCONNECTED") <> -1 Then
                ' Only script and relay state is reset here; blnConnected changes only in
                ' ProcessConnectionReports.
                Globals.blnInScript = False
                Globals.strRelayOne = ""
                Globals.strRelayTwo = ""
                Globals.intConnectScriptLines = 0
                Globals.intConnectScriptPtr = -1
                Globals.lstUserScriptAbortWords = New List(Of String)
            End If
        End If

        ' Get the TNC's transmit buffer capacity information.
        If strStatus.IndexOf("#") = -1 Then
            ' A '#' anywhere in the text marks data still pending in the TNC.
            blnUnconfirmedPackets = False
        Else ' data pending
            blnUnconfirmedPackets = True
        End If

        Dim intBytesOutstandingStart As Integer = strStatus.IndexOf("(")
        If intBytesOutstandingStart <> -1 Then
            Dim intBytesOutstandingEnd As Integer = strStatus.IndexOf(")")
            If intBytesOutstandingEnd <> -1 Then
                ' Takes the text between the first '(' and the first ')', e.g. '... (3)' yields
                ' '3'.
                strPacketsOutstanding = strStatus.Substring(intBytesOutstandingStart + 1, intBytesOutstandingEnd - intBytesOutstandingStart - 1)
            End If
        End If

        If strStatus.StartsWith("FREE BYTES") Then
            ' The first number after splitting on space, slash, tab, CR and LF is the free bytes.
            ' For example, 'FREE BYTES 1500/...' and 'FREE BYTES / TOTAL BYTES<tab>1500 / ...'
            ' give 1500, stored as 900 after the 600-byte margin.
            For Each strField As String In strStatus.Split((" /" & vbTab & vbCrLf).ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                If IsNumeric(strField) Then
                    intAvailableBufferOut = CInt(strField) - 600
                    Exit For
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Copies the payload between the four-byte header and the closing FEND, undoing escapes in
    ''' place. The FESC is copied first; a following TFEND then overwrites it with FEND, and a
    ''' following TFESC is dropped, leaving the FESC. For example, payload DB DC 41 DB DD becomes C0
    ''' 41 DB.
    ''' </summary>
    Private Function RemoveEscapes(ByRef bytHostFrame() As Byte, ByVal intHostFrameUpperBound As Integer) As Byte()

        Dim intIndex As Integer = 0
        ' Sized to the upper bound, which is larger than any payload, and trimmed at the end.
        Dim bytOutputStream(intHostFrameUpperBound) As Byte

        For i As Integer = 4 To intHostFrameUpperBound - 1 ' Skip the first four bytes, they just show the port and frame type
            Dim b As Byte = bytHostFrame(i)
            If bytHostFrame(i - 1) = &HDB Then ' FESC
                If b = &HDC Then ' TFEND
                    bytOutputStream(intIndex - 1) = &HC0
                ElseIf b = &HDD Then ' TFESC
                Else
                    bytOutputStream(intIndex) = b
                    intIndex += 1
                End If
            Else
                bytOutputStream(intIndex) = b
                intIndex += 1
            End If
        Next

        ' An empty payload makes this ReDim to -1, returning a zero-length array.
        ReDim Preserve bytOutputStream(intIndex - 1)

        Return bytOutputStream

    End Function

    Public Sub SendStationId() Implements IPacketTNC.SendStationId

    End Sub

    Public Sub SendTest() Implements IPacketTNC.SendTest

    End Sub

    ''' <summary>
    ''' Polls every 50 ms for a response that contains strMatch or equals OK, and returns it. After
    ''' the timeout (two seconds by default) it returns an empty string, and it returns OK if
    ''' shutdown or Abort ends the wait. strCommandResponse is filled by PollIncoming, in host mode
    ''' from command frames.
    ''' </summary>
    Private Function WaitOnHostCommandResponse(ByVal strMatch As String, Optional ByVal intTimeoutSeconds As Integer = 2) As String

        Dim dtmWaitToTimeout As Date = Now

        Do
            If dtmWaitToTimeout.AddSeconds(intTimeoutSeconds) > Now Then
                If strCommandResponse <> "" Then
                    ' Under Option Compare Text, 'OK' matches in any letter case.
                    If strCommandResponse.IndexOf(strMatch) <> -1 Or strCommandResponse = "OK" Then
                        Return strCommandResponse
                    End If
                End If
            Else
                Return ""
            End If
            Threading.Thread.Sleep(50)
        Loop Until Globals.blnClosing Or Globals.blnProgramClosing Or blnAbort

        Return "OK"

    End Function

    ''' <summary>
    ''' Polls every 50 ms for up to five seconds for the timer thread to set blnHostMode, so it can
    ''' succeed only while tmrPoll is running.
    ''' </summary>
    Private Function WaitOnHostMode() As Boolean

        Dim dteWait As Date = Now.AddSeconds(5)
        Do
            If dteWait < Now Then Return False
            If blnHostMode Then Return True
            Threading.Thread.Sleep(50)
        Loop

    End Function

End Class

' Drives a Kantronics TNC in host mode over a serial port for packet radio links. Open sets up the
' port and starts a 333 ms poll timer. It then sends the commands that switch the TNC into host
' mode and waits for PollIncoming to see two adjacent FEND bytes. The serial DataReceived handler
' only queues raw byte chunks; each timer tick parses them into frames in PollIncoming and writes
' queued commands and data in PollOutgoing, throttled by a free-buffer estimate that status
' replies refresh. Callers post data through DataToSend and collect received blocks from
' DataReceived, while Connect and Disconnect hand a command string to the poll thread and block
' until a reply arrives or two seconds pass.
Option Compare Text

Imports System.IO.Ports
Imports System.Threading

Public Class PacketKantronics
    Implements IPacketTNC

    ''' <summary>
    ''' Frame type bytes and escape bytes; the type byte sits at index 1 of each host frame, and
    ''' FESC followed by TFEND or TFESC stands for a literal FEND or FESC inside frame data.
    ''' </summary>
    Private Const Command As Byte = &H43
    Private Const Data As Byte = &H44
    Private Const Echo As Byte = &H45
    Private Const Report As Byte = &H53
    Private Const Link As Byte = &H49
    Private Const FEND As Byte = &HC0
    Private Const FESC As Byte = &HDB
    Private Const TFEND As Byte = &HDC
    Private Const TFESC As Byte = &HDD

    Private blnAbort As Boolean
    Private blnClearToSend As Boolean
    Private blnConnected As Boolean
    Private blnHostMode As Boolean
    Private blnUnconfirmedPackets As Boolean
    ''' <summary>
    ''' Six-byte frame that PollOutgoing sends every 1.5 seconds; Open fills it in once the TNC port
    ''' number is known.
    ''' </summary>
    Private bytStatusRequest(5) As Byte
    ''' <summary>
    ''' Four-byte prefixes Open builds for host commands and data blocks: FEND, type byte, port
    ''' digit and a fourth byte; PollOutgoing writes one before the payload and a single FEND after
    ''' it.
    ''' </summary>
    Private bytCommandHeader(3) As Byte
    Private bytDataHeader(3) As Byte
    Private bytFEND As Byte() = {&HC0}
    ''' <summary>
    ''' Frames written raw to the port: the first by Close, the second at the start of the Open
    ''' startup sequence before the text commands.
    ''' </summary>
    Private bytExitHostMode As Byte() = {&HC0, &H71, &HC0}
    Private bytExitKissMode As Byte() = {&HC0, &HFF, &HC0}
    ''' <summary>
    ''' Estimate of free TNC buffer space in bytes. It starts at 0, so PollOutgoing sends nothing
    ''' but status polls until ProcessStatusReports reads a FREE BYTES reply; each sent command or
    ''' data block subtracts from it.
    ''' </summary>
    Private intAvailableBufferOut As Integer
    Private intPacketsOutstanding As Integer
    ''' <summary>
    ''' Port digit placed in the frame headers; Open raises it to 2 for a KPC-9612 at 9600 air speed
    ''' and never lowers it again.
    ''' </summary>
    Private intTNCPort As Integer = 1
    ''' <summary>
    ''' Cumulative byte counts since the last CONNECTED TO report; intPosted counts what callers
    ''' handed to DataToSend, not what has reached the serial port.
    ''' </summary>
    Private intPosted As Integer
    Private intReceived As Integer
    ''' <summary>
    ''' Serializes PollOutgoing writes, since Timers.Timer ticks run on pool threads and can overlap
    ''' when one runs long.
    ''' </summary>
    Private objPollOutgoingLock As Object = New Object
    Private ReadOnly objPollIncomingLock As New Object 'Lets only one tick at a time parse input in PollIncoming
    Private WithEvents objSerial As SerialPort
    Private WithEvents tmrPoll As Timers.Timer
    ''' <summary>
    ''' Synchronized queues carry data between threads: port input goes from the serial event to the
    ''' poll tick, escaped blocks from DataToSend to PollOutgoing, and unescaped blocks from
    ''' PollIncoming to DataReceived.
    ''' </summary>
    Private queDataBlockOut As Queue = Queue.Synchronized(New Queue)
    Private queDataBlocksReceived As Queue = Queue.Synchronized(New Queue)
    Private queLinkCommand As Queue = Queue.Synchronized(New Queue)
    Private quePortInput As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' Shared between the poll thread and callers waiting in WaitOnHostCommandResponse: HostCommand
    ''' clears it and ProcessReceivedFrame fills it. Before host mode it also gathers the raw text
    ''' PollIncoming reads.
    ''' </summary>
    Private strCommandResponse As String = ""
    ''' <summary>
    ''' Single pending host command; a nonempty value is sent and cleared on the next tick with
    ''' enough buffer budget, and a newer HostCommand overwrites one not yet sent.
    ''' </summary>
    Private strCommandToSend As String = ""
    Private strErrorDescription As String = ""
    Private strPacketsOutstanding As String = "0"
    Private strRemoteCallsign As String = ""

    ''' <summary>
    ''' Both events report running totals (intPosted or intReceived), not the size of the block just
    ''' handled.
    ''' </summary>
    Private Event BytesSent As IPacketTNC.TNCBytesSentEventHandler Implements IPacketTNC.TNCBytesSent
    Private Event BytesReceived As IPacketTNC.TNCBytesReceivedEventHandler Implements IPacketTNC.TNCBytesReceived

    ''' <summary>
    ''' Sets a flag that later calls honour: OnPoll drops queued outgoing data each tick, the wait
    ''' loops end, and Open returns False after host mode. Nothing here resets it.
    ''' </summary>
    Public Sub Abort() Implements IPacketTNC.Abort
        blnAbort = True
    End Sub

    ''' <summary>
    ''' Logs the session counts and stops polling so no new tick writes to the port. It then sends
    ''' the exit-host-mode frame and closes the port; errors during shutdown are swallowed, so Close
    ''' can also run after a failed Open.
    ''' </summary>
    Public Sub Close() Implements IPacketTNC.Close
        queTNCStatus.Enqueue("Last Link Received: " & intReceived.ToString & "  Sent: " & intPosted.ToString)

        ' close port
        If Not tmrPoll Is Nothing Then
            tmrPoll.Stop()
            tmrPoll.Close()
            tmrPoll = Nothing
        End If
        If Not objSerial Is Nothing Then
            Try
                If objSerial.IsOpen = True Then
                    ' take the TNC out of host mode
                    objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
                    ' Gives the TNC time to receive the exit frame before the port closes.
                    Thread.Sleep(100)
                    objSerial.Close()
                    Thread.Sleep(intComCloseTime)
                End If
            Catch
            End Try
            objSerial = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The callsign has "-0" removed, both where it is stored and in the connect command below.
    ''' </summary>
    Public Sub Connect(ByVal strRemoteCallsign As String, Optional ByVal strRelayOne As String = "", Optional ByVal strRelayTwo As String = "", Optional ByVal strConnectionType As String = "Direct") Implements IPacketTNC.Connect
        Me.strRemoteCallsign = strRemoteCallsign.Replace("-0", "")
        ' Picks the connect form from the relays given: none, one, or both joined by a comma; if
        ' only strRelayTwo is set no branch matches and no command is queued.
        If strRelayOne = "" And strRelayTwo = "" Then
            HostCommand("C " & Me.strRemoteCallsign)
        ElseIf strRelayOne <> "" And strRelayTwo = "" Then
            HostCommand("C " & Me.strRemoteCallsign & " VIA " & strRelayOne)
        ElseIf strRelayOne <> "" And strRelayTwo <> "" Then
            HostCommand("C " & Me.strRemoteCallsign & " VIA " & strRelayOne & ", " & strRelayTwo)
        End If
        ' Blocks until the reply contains C, equals OK, or two seconds pass; the returned text is
        ' not checked.
        WaitOnHostCommandResponse("C")
    End Sub

    ''' <summary>
    ''' Queues a plain D command and waits the same way Connect does; blnHardDisconnect does not
    ''' change what is sent.
    ''' </summary>
    Public Sub Disconnect(Optional ByVal blnHardDisconnect As Boolean = False) Implements IPacketTNC.Disconnect
        HostCommand("D")
        WaitOnHostCommandResponse("D")
    End Sub

    Public Function ErrorDescription() As String Implements IPacketTNC.ErrorDescription
        Return strErrorDescription
    End Function

    ''' <summary>
    ''' Returns True only once the port is open and host mode has been seen within five seconds. A
    ''' failure on the way logs and releases the port, then returns False.
    ''' </summary>
    Public Function Open(ByVal strSerialPort As String, ByVal intSerialBaud As Integer) As Boolean Implements IPacketTNC.Open
        Dim intCount As Integer

        ' If it is a 9612 TNC running at 9600 air speed use port 2.
        If Globals.strPacketTNCModel.StartsWith("KPC-9612") AndAlso Globals.intPacketAirDataRate = 9600 Then
            intTNCPort = 2
        End If

        ' build status request command
        bytStatusRequest(0) = &HC0 ' KISS FEND
        bytStatusRequest(1) = &H43 ' command
        ' 48, 49 and 50 are the character codes of 0, 1 and 2, the same digits the command and
        ' data headers get from Asc.
        Select Case intTNCPort
            Case 0
                bytStatusRequest(2) = 48
            Case 1
                bytStatusRequest(2) = 49
            Case 2
                bytStatusRequest(2) = 50
        End Select
        bytStatusRequest(3) = &H30
        bytStatusRequest(4) = &H53
        bytStatusRequest(5) = &HC0 ' KISS FEND

        If Not tmrPoll Is Nothing Then
            tmrPoll.Stop()
            tmrPoll.Close()
            tmrPoll = Nothing
        End If

        bytCommandHeader(0) = &HC0
        bytCommandHeader(1) = Command
        Select Case intTNCPort
            Case 0
                bytCommandHeader(2) = Asc("0")
            Case 1
                bytCommandHeader(2) = Asc("1")
            Case 2
                bytCommandHeader(2) = Asc("2")
        End Select
        bytCommandHeader(3) = Asc("0")

        bytDataHeader(0) = &HC0
        bytDataHeader(1) = Data
        Select Case intTNCPort
            Case 0
                bytDataHeader(2) = Asc("0")
            Case 1
                bytDataHeader(2) = Asc("1")
            Case 2
                bytDataHeader(2) = Asc("2")
        End Select
        ' Data frames carry A as the fourth byte where commands carry 0; received frames are
        ' likewise read from index 4 onward.
        bytDataHeader(3) = Asc("A")

        ' open serial port
        If Not objSerial Is Nothing Then
            Try
                If objSerial.IsOpen = True Then
                    objSerial.Close()
                End If
                objSerial.Dispose()
            Catch
            End Try
            objSerial = Nothing
        End If
        Try ' to open serial port
            objSerial = New SerialPort
            AddHandler objSerial.DataReceived, AddressOf DataReceivedEvent
            objSerial.PortName = strSerialPort
            ' A threshold of 1 raises DataReceived as soon as any byte arrives, so input reaches
            ' quePortInput without waiting for a fill level.
            objSerial.ReceivedBytesThreshold = 1
            objSerial.BaudRate = intSerialBaud
            objSerial.DataBits = 8
            objSerial.StopBits = StopBits.One
            objSerial.Parity = Parity.None
            objSerial.Handshake = Handshake.None
            objSerial.RtsEnable = True
            objSerial.DtrEnable = True
            ' Tries intCOMopenTries times, checking again after 500 ms and waiting intCOMopenDelay
            ' between attempts; an exception from Open counts as a failed try.
            For intCount = 1 To intCOMopenTries
                Try
                    objSerial.Open()
                    If objSerial.IsOpen Then Exit For
                    System.Threading.Thread.Sleep(500)
                    If objSerial.IsOpen Then Exit For
                Catch
                End Try
                System.Threading.Thread.Sleep(intCOMopenDelay)
            Next
            If objSerial.IsOpen = False Then
                queTNCEvents.Enqueue("*** Failed to open modem serial port on " & strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr)
                Exceptions("[PacketKantronics.New] Failed to open modem serial port on " & strPacketTNCSerialPort, True)
                Try
                    objSerial.Dispose()
                Catch
                End Try
                objSerial = Nothing
                Return False
            End If
        Catch
            queTNCEvents.Enqueue("*** Failed to modem open serial port on " & strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr)
            strErrorDescription = Err.Description
            Exceptions("[PacketKantronics.OpenSerialPortHostMode] " & Err.Description, True)
            Try
                objSerial.Dispose()
            Catch
            End Try
            objSerial = Nothing
            Return False
        End Try

        Try

            ' set up poll timer
            blnHostMode = False
            tmrPoll = New Timers.Timer
            tmrPoll.Interval = 333
            tmrPoll.Enabled = False
            tmrPoll.AutoReset = True
            AddHandler tmrPoll.Elapsed, AddressOf OnPoll
            tmrPoll.Start()

            ' Leaves KISS mode, sends a blank line, then asks for host mode and a reset, 100 ms
            ' apart; entering host mode shows up as two adjacent FEND bytes in the input.
            objSerial.Write(bytExitKissMode, 0, 3)
            Thread.Sleep(100)
            objSerial.Write(vbCr)
            Thread.Sleep(100)
            objSerial.Write("IN HOST" & vbCr)
            Thread.Sleep(100)
            objSerial.Write("RESET" & vbCr)
            If WaitOnHostMode() = False Then
                Exceptions("[PacketKantronics.ConfigureTNC] " & strPacketTNCType & "/" & strPacketTNCModel & " failed to enter host mode.", True)
                Close()
                Return False
            Else
                queTNCEvents.Enqueue("*** " & strPacketTNCModel & " TNC opened" & vbCr)
            End If
            ' A shutdown or Abort during the wait returns False even though the TNC opened.
            If blnClosing Or blnProgramClosing Or blnAbort Then Return False

            ' KPC-3 does not have the PORT command.
            If strPacketTNCModel = "KPC-3" Or strPacketTNCType = "KPC-3+" Then
            ElseIf strPacketTNCModel = "KAM-9612" Or strPacketTNCType = "KAM-9612+" Then
                ' There is no need to set the port on the 9612 TNC.
            ElseIf strPacketTNCModel = "KAM+" Then
                ' These go through the host-command path, so the next poll tick with enough buffer
                ' budget sends them; a slow or missing reply still lets Open return True after two
                ' seconds.
                HostCommand("PORT VHF")
                WaitOnHostCommandResponse("PORT")
            ElseIf strPacketTNCModel = "KAM-XL" Then
                HostCommand("PORT 2")
                WaitOnHostCommandResponse("PORT")
            ElseIf strPacketTNCModel = "KAM-98" Then
            End If
        Catch
            Exceptions("[PacketKantronics.InitializeDevice] " & strPacketTNCType & "/" & strPacketTNCModel & " Error initializing device: " & Err.Description, True)
            Close()
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Non-blocking: returns the oldest received block or Nothing; each block is one data frame
    ''' with escapes removed.
    ''' </summary>
    Public Function DataReceived() As Byte() Implements IPacketTNC.DataReceived
        ' return data if any is present. Otherwise return nothing.
        If queDataBlocksReceived.Count > 0 Then
            Return queDataBlocksReceived.Dequeue
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Splits the data into 128-byte blocks plus a remainder, escapes each block and queues it for
    ''' PollOutgoing. For example, 300 bytes become blocks of 128, 128 and 44, and an empty array
    ''' queues nothing; intPosted counts the unescaped length.
    ''' </summary>
    Public Sub DataToSend(ByVal bytData As Byte()) Implements IPacketTNC.DataToSend
        Dim queOutput As Queue
        Dim bytDataBlock As Byte()
        Dim bytOutput As Byte()
        Dim intBlock As Integer
        Dim intBlockCount As Integer
        Dim intOffset As Integer

        ' count the data posted for sending
        intPosted += bytData.Length

        ' break data into 128-byte blocks
        queOutput = New Queue
        intBlockCount = bytData.Length \ 128
        intOffset = bytData.Length - (intBlockCount * 128)
        If intBlockCount > 0 Then
            For intBlock = 0 To intBlockCount - 1
                bytDataBlock = New Byte(127) {}
                Array.Copy(bytData, intBlock * 128, bytDataBlock, 0, 128)
                queOutput.Enqueue(bytDataBlock)
            Next intBlock
        End If
        If intOffset > 0 Then
            bytDataBlock = New Byte(intOffset - 1) {}
            Array.Copy(bytData, intBlockCount * 128, bytDataBlock, 0, intOffset)
            queOutput.Enqueue(bytDataBlock)
        End If

        '
        ' escape each block and enqueue it for output
        '
        Do While queOutput.Count > 0
            Try
                bytData = queOutput.Dequeue
            Catch
                Exit Sub
            End Try

            ' An upper bound of twice the length covers the worst case, where every byte is FEND
            ' or FESC and doubles. The array is trimmed to the used length afterwards; a block A,
            ' FEND, B becomes A, FESC, TFEND, B.
            ReDim bytOutput(bytData.Length * 2)
            intOffset = 0
            For Each bytByte As Byte In bytData
                Select Case bytByte
                    Case FEND
                        bytOutput(intOffset) = FESC
                        intOffset += 1
                        bytOutput(intOffset) = TFEND
                        intOffset += 1
                    Case FESC
                        bytOutput(intOffset) = FESC
                        intOffset += 1
                        bytOutput(intOffset) = TFESC
                        intOffset += 1
                    Case Else
                        bytOutput(intOffset) = bytByte
                        intOffset += 1
                End Select
            Next bytByte
            ReDim Preserve bytOutput(intOffset - 1)
            queDataBlockOut.Enqueue(bytOutput)
        Loop
    End Sub

    ''' <summary>
    ''' Runs on the serial port's event thread and only copies the waiting bytes into quePortInput;
    ''' all parsing happens later on a poll tick, so this thread never touches frame state.
    ''' </summary>
    Private Sub DataReceivedEvent(ByVal s As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)
        Dim bytInput() As Byte
        Dim intCount As Integer
        Dim intBytesToRead As Integer

        ' enqueue all of the data received from the serial port.
        If Not objSerial Is Nothing Then
            If objSerial.IsOpen = True Then
                intBytesToRead = objSerial.BytesToRead
                ReDim bytInput(intBytesToRead - 1)
                intCount = objSerial.Read(bytInput, 0, intBytesToRead)
                If intCount <> intBytesToRead Then Exceptions("[PacketKantronics.DataReceivedEvent] Byte count received does not match byte count expected", True)
                quePortInput.Enqueue(bytInput)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes effect only in host mode; outside it the command is dropped. Clearing
    ''' strCommandResponse first keeps a stale reply from satisfying the next wait.
    ''' </summary>
    Private Sub HostCommand(ByVal strCommand As String)
        ' set a command to be send by the serial I/O thread
        If blnHostMode = True Then
            strCommandResponse = ""
            strCommandToSend = strCommand
        End If
    End Sub

    ''' <summary>
    ''' Writes a command line straight to the port, bypassing the poll thread, then pumps Windows
    ''' Forms messages for about 110 ms. Returns True when sent or when aborting, and False in host
    ''' mode.
    ''' </summary>
    Private Function NonHostCommand(ByVal strCommand As String) As Boolean
        If blnAbort = True Then Return True

        If blnHostMode = False Then
            strCommandResponse = ""
            objSerial.Write(strCommand & vbCr)
            For intCount As Integer = 0 To 10
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(10)
            Next
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Each tick parses input before writing output, so a FREE BYTES reply read on this tick can
    ''' already release queued blocks; a status line is queued every tick.
    ''' </summary>
    Private Sub OnPoll(ByVal s As Object, ByVal e As System.Timers.ElapsedEventArgs)
        If blnAbort = True Then
            queDataBlockOut.Clear()
        End If

        ' poll incoming data and process protocol messages
        PollIncoming()

        ' poll outbound port I/O system
        PollOutgoing()

        queTNCStatus.Enqueue("Received: " & intReceived.ToString & "  Posted: " & intPosted.ToString & "  Packets Outstanding: " & strPacketsOutstanding)
    End Sub

    ''' <summary>
    ''' Before host mode this gathers text and watches for FEND FEND. In host mode it assembles
    ''' FEND-delimited frames in a static buffer and hands each complete one to
    ''' ProcessReceivedFrame. Static locals keep partial frames across ticks and across Close and
    ''' Open on the same instance.
    ''' </summary>
    Private Sub PollIncoming()
        Static bytHostFrame(10000) As Byte
        Static intHostFrameActualLength As Integer = 0
        Static bytPreviousByteRead As Byte = 0
        Dim bytInput() As Byte

        ' A tick that finds another still parsing leaves the input for a later tick.
        If Not Threading.Monitor.TryEnter(objPollIncomingLock) Then Return
        Try
        ' Exit Sub inside this Try still runs the Finally, so the lock is released.
        While quePortInput.Count > 0

            Try
                bytInput = quePortInput.Dequeue
            Catch
                Exit Sub
            End Try

            For Each bytByte As Byte In bytInput
                If blnHostMode = False Then
                    strCommandResponse &= Chr(bytByte)        ' collecting the characters
                    ' The second FEND of the pair only switches modes and is not parsed as a frame
                    ' byte, so the first host frame needs its own opening FEND.
                    If bytByte = &HC0 And bytPreviousByteRead = &HC0 Then
                        blnHostMode = True
                    End If


                Else     ' in host mode
                    ' drop a frame that would not fit the frame buffer and wait for the next frame start
                    If intHostFrameActualLength > bytHostFrame.GetUpperBound(0) Then
                        intHostFrameActualLength = 0
                    End If
                    bytHostFrame(intHostFrameActualLength) = bytByte
                    ' Trace for FEND, type, port, fourth byte, x, FEND: indexes 0 to 4 fill, and
                    ' the closing FEND lands at index 5. Case Else passes 5 as the upper bound,
                    ' and the count goes to -1 then 0, so the next frame must again begin with
                    ' FEND.
                    If bytByte = &HC0 Then
                        Select Case intHostFrameActualLength
                            Case 0
                                ' ignore the start frame character
                            Case 1
                                ' reset on contiguous frame start characters
                                intHostFrameActualLength = 0
                            ' A FEND at index 2 or 3 is stored as 0 and counting goes on, so it
                            ' ends no frame.
                            Case 2
                                ' make sure that frames smaller than 4 characters do not
                                ' confuse our logic when we access bytes 2 & 3
                                bytHostFrame(intHostFrameActualLength) = 0
                            Case 3
                                ' make sure that frames smaller than 4 characters do not
                                ' confuse our logic when we access bytes 2 & 3
                                bytHostFrame(intHostFrameActualLength) = 0
                            Case Else
                                ' process the complete frames
                                bytHostFrame(intHostFrameActualLength) = bytByte  ' fixes bug of ignoring last byte of end-of-frame
                                ProcessReceivedFrame(bytHostFrame, intHostFrameActualLength)
                                intHostFrameActualLength = -1
                        End Select
                    Else
                        ' ignore bytes received before a frame start
                        If intHostFrameActualLength <> 0 Then
                            bytHostFrame(intHostFrameActualLength) = bytByte
                        Else
                            ' Skipping here also skips updating bytPreviousByteRead, which only
                            ' the pre-host branch reads.
                            Continue For
                        End If
                    End If

                    intHostFrameActualLength += 1
                End If

                bytPreviousByteRead = bytByte
            Next bytByte
        End While
        Finally
            Threading.Monitor.Exit(objPollIncomingLock)
        End Try
    End Sub

    ''' <summary>
    ''' Writes at most one link or host command per tick, link bytes first, and only above 300 bytes
    ''' of estimated buffer; data blocks then go out while the estimate stays above 200. Status
    ''' polls go out every 1.5 seconds whatever the estimate.
    ''' </summary>
    Private Sub PollOutgoing()
        ' only one thread should access the serial port for writing
        SyncLock objPollOutgoingLock
            Try
                Static dtmNextStatusPoll As Date = Now

                If blnHostMode = True And Not objSerial Is Nothing Then
                    If objSerial.IsOpen = True Then
                        ' send status polls
                        If dtmNextStatusPoll < Now Then
                            ' The next poll time is set before writing, so a write that throws is
                            ' retried only after the interval, not on every tick.
                            dtmNextStatusPoll = Now.AddMilliseconds(1500)
                            objSerial.Write(bytStatusRequest, 0, 6)
                        End If

                        ' send link command bytes
                        If intAvailableBufferOut > 300 Then
                            If queLinkCommand.Count > 0 Then
                                Dim bytLinkCommand As Char = " "
                                Try
                                    ' The queue holds single characters; each is sent alone
                                    ' between two FEND bytes and does not change the buffer
                                    ' estimate.
                                    bytLinkCommand = queLinkCommand.Dequeue
                                Catch
                                    Exceptions("[PacketKantronics.PollOutgoing A] " & Err.Description, True)
                                End Try

                                objSerial.Write(bytFEND, 0, 1)
                                objSerial.Write(bytLinkCommand)
                                objSerial.Write(bytFEND, 0, 1)
                            ElseIf strCommandToSend <> "" Then
                                ' send host commands
                                blnUnconfirmedPackets = True
                                objSerial.Write(bytCommandHeader, 0, 4)
                                objSerial.Write(strCommandToSend)
                                objSerial.Write(bytFEND, 0, 1)
                                ' The 4 header bytes plus the closing FEND make 5, so PORT 2 costs
                                ' 6 + 5 = 11.
                                intAvailableBufferOut -= (strCommandToSend.Length + 5)
                                strCommandToSend = ""
                            End If
                        End If

                        ' send data
                        Do While queDataBlockOut.Count > 0 And intAvailableBufferOut > 200
                            blnUnconfirmedPackets = True
                            Dim bytToSend As Byte()
                            Try
                                bytToSend = queDataBlockOut.Dequeue
                            Catch
                                ' Exit Sub here leaves the SyncLock block, which releases the
                                ' lock.
                                Exit Sub
                            End Try
                            objSerial.Write(bytDataHeader, 0, 4)
                            objSerial.Write(bytToSend, 0, bytToSend.Length)
                            objSerial.Write(bytFEND, 0, 1)
                            ' A flat 128 is subtracted per block whatever its escaped length; only
                            ' the next FREE BYTES reply corrects the estimate.
                            intAvailableBufferOut -= 128
                            RaiseEvent BytesSent(intPosted)
                        Loop

                    End If
                End If

            Catch
                Exceptions("[PacketKantronics.PollOutgoing B] " & Err.Description, True)
            End Try
        End SyncLock
    End Sub

    Private Sub ProcessConnectionReports(ByVal strStatus As String)
        ' process status reports from the modem that mark connect/disconnect

        Dim intStartPtr As Integer

        ' Example: ### CONNECTED TO W12ABC, via DIGI-1 VIA DIGI-2
        ' Chr(7) is the bell character; it is stripped before the text is shown.
        strStatus = strStatus.Replace(Chr(7), "")
        ' CONNECTED TO is tested first, and it needs the TO: DISCONNECTED also contains CONNECTED,
        ' so a plain disconnect line falls through to the second test.
        intStartPtr = strStatus.ToUpper.IndexOf("CONNECTED TO")
        If intStartPtr <> -1 Then
            queTNCEvents.Enqueue(strStatus.ToUpper.Trim & vbCr)
            ' Counters restart at each new connection, so status lines and the BytesSent and
            ' BytesReceived events show per-link totals.
            intPosted = 0
            intReceived = 0
            strPacketsOutstanding = "0"
            blnConnected = True
            ' If we are in an autoconnect we inject a 'connected to' packet to trigger the next line of the script.
            If blnInScript = True Then
                ' The injected block is the upper-cased text from CONNECTED TO onward plus CR, so
                ' a script reading DataReceived sees it as it would data from the remote station.
                queDataBlocksReceived.Enqueue(GetBytes((strStatus.Substring(intStartPtr).ToUpper & vbCr)))
            End If
        ElseIf strStatus.ToUpper.IndexOf("DISCONNECTED") <> -1 Then
            queTNCEvents.Enqueue("*** Disconnected at " & TimeStampText(True) & vbCr)
            blnConnected = False
            blnInScript = False
            intConnectScriptLines = 0
            intConnectScriptPtr = -1
            strRelayOne = ""
            strRelayTwo = ""
            lstUserScriptAbortWords = New List(Of String)
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the type byte at index 1; intHostFrameUpperBound is the index of the closing
    ''' FEND. Command replies become strCommandResponse and feed ProcessStatusReports, data frames
    ''' are unescaped and queued, and reports go to ProcessConnectionReports; a frame of any other
    ''' type is ignored.
    ''' </summary>
    Private Sub ProcessReceivedFrame(ByRef bytHostFrame() As Byte, ByVal intHostFrameUpperBound As Integer)
        ' process modem data frames
        Select Case bytHostFrame(1)
            Case Command ' ASC("C")
                strCommandResponse = GetString(bytHostFrame, 4, intHostFrameUpperBound - 1)
                ProcessStatusReports(strCommandResponse)
            Case Data ' ASC("D")
                ' RemoveEscapes runs twice on the same frame and builds a new array each time, so
                ' the length counted matches the block queued.
                intReceived += RemoveEscapes(bytHostFrame, intHostFrameUpperBound).Length
                queDataBlocksReceived.Enqueue(RemoveEscapes(bytHostFrame, intHostFrameUpperBound))
                RaiseEvent BytesReceived(intReceived)
            Case Report ' ASC("S")
                ProcessConnectionReports(GetString(bytHostFrame, 4, intHostFrameUpperBound - 1))
        End Select
    End Sub

    ''' <summary>
    ''' Runs on every command reply. The # test sets blnUnconfirmedPackets anew each time, so a
    ''' reply without # clears it.
    ''' </summary>
    Private Sub ProcessStatusReports(ByVal strStatus As String)
        ' process TNC status updates

        Dim intPtr As Integer
        Dim intStartPtr As Integer

        '
        ' Disconnect automatically
        '
        If blnConnected = True Then
            ' Example: ### DISCONNECTED
            If strStatus.IndexOf("DISCONNECTED") <> -1 Then
                blnInScript = False
                strRelayOne = ""
                strRelayTwo = ""
                intConnectScriptLines = 0
                intConnectScriptPtr = -1
                lstUserScriptAbortWords = New List(Of String)
            End If
        End If

        '
        ' Packets outstanding indication 1
        '
        ' Example: ## (nn) #  ?:
        Select Case strStatus.IndexOf("#")
            Case -1
                blnUnconfirmedPackets = False
            Case Else
                blnUnconfirmedPackets = True
        End Select

        '
        ' Packets outstanding indication
        '
        ' Example: ## (nn) W12ABC-D1-2
        intStartPtr = strStatus.IndexOf("(")
        ' For ## (3) W12ABC, the text between the parentheses, 3, becomes strPacketsOutstanding;
        ' it is kept as text and shown as is.
        If intStartPtr <> -1 Then
            intPtr = strStatus.IndexOf(")")
            If intPtr <> -1 Then
                strPacketsOutstanding = strStatus.Substring(intStartPtr + 1, intPtr - intStartPtr - 1)
            End If
        End If

        '
        ' Output buffer space available
        '
        ' Example: FREE BYTES / TOTAL BYTES	56612 / 56612
        '          FREE BYTES / TOTAL BYTES	36264 / 37180
        If strStatus.StartsWith("FREE BYTES") Then
            ' The first number is the free bytes, in this form and in FREE BYTES 1500/1500.
            For Each strField As String In strStatus.Split((" /" & vbTab & vbCrLf).ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                ' Worked case: FREE BYTES / TOTAL BYTES, tab, 36264 / 37180 splits into FREE,
                ' BYTES, TOTAL, BYTES, 36264, 37180, and the first numeric field gives 36264 - 600
                ' = 35664.
                If IsNumeric(strField) Then
                    ' Only a numeric free bytes field updates the estimate. 600 bytes are held back from
                    ' the reported free space, so 1000 free gives an estimate of 400.
                    intAvailableBufferOut = CInt(strField) - 600
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies frame bytes 4 to intHostFrameUpperBound - 1, dropping the header and the closing
    ''' FEND. A FESC is copied as is; a following TFEND overwrites it with FEND, while a following
    ''' TFESC is dropped and the FESC kept. FEND, type, port, fourth byte, 61, FESC, TFEND, 62, FEND
    ''' with upper bound 8 yields 61, C0, 62.
    ''' </summary>
    Private Function RemoveEscapes(ByRef bytHostFrame() As Byte, ByVal intHostFrameUpperBound As Integer) As Byte()
        Dim bytBuilder As Byte()
        Dim bytByte As Byte
        Dim intFrameIndex As Integer
        Dim intIndex As Integer

        ' allocate a byte array equivalent to frame size
        ReDim bytBuilder(intHostFrameUpperBound)

        '
        ' remove escapes and copy into bytBuilder
        '
        intIndex = 0

        For intFrameIndex = 4 To intHostFrameUpperBound - 1
            bytByte = bytHostFrame(intFrameIndex)
            ' The test looks at the raw previous byte, so a TFEND right after the pair FESC, TFESC
            ' is copied as data.
            If bytHostFrame(intFrameIndex - 1) = &HDB Then
                Select Case bytByte
                    Case &HDC
                        bytBuilder(intIndex - 1) = &HC0
                    Case &HDD
                    Case Else
                        bytBuilder(intIndex) = bytByte
                        intIndex += 1
                End Select
            Else
                bytBuilder(intIndex) = bytByte
                intIndex += 1
            End If
        Next intFrameIndex

        '
        ' resize if necessary
        '
        ReDim Preserve bytBuilder(intIndex - 1)

        Return bytBuilder
    End Function

    Public Sub SendStationId() Implements IPacketTNC.SendStationId

    End Sub

    Public Sub SendTest() Implements IPacketTNC.SendTest

    End Sub

    ''' <summary>
    ''' Polls every 50 ms. Returns strCommandResponse once it contains strMatch or is exactly OK, an
    ''' empty string once intTimeoutSeconds pass, and OK when closing or Abort ends the loop.
    ''' </summary>
    Private Function WaitOnHostCommandResponse(ByVal strMatch As String, Optional ByVal intTimeoutSeconds As Integer = 2) As String
        Dim dtmTimeoutAt As Date = Now
        Do
            If dtmTimeoutAt.AddSeconds(intTimeoutSeconds) > Now Then
                ' Under Option Compare Text the = test against OK ignores case; IndexOf is an
                ' ordinary String call that Option Compare does not affect.
                If strCommandResponse <> "" AndAlso (strCommandResponse.IndexOf(strMatch) <> -1 OrElse strCommandResponse = "OK") Then Return strCommandResponse
            Else
                Return ""
            End If
            Thread.Sleep(50)
        Loop Until blnClosing Or blnProgramClosing Or blnAbort
        Return "OK"
    End Function

    ''' <summary>
    ''' Waits up to five seconds for a poll tick to set blnHostMode; unlike
    ''' WaitOnHostCommandResponse it does not check Abort or the closing flags.
    ''' </summary>
    Private Function WaitOnHostMode() As Boolean
        Dim dtmTimeoutAt As Date = Now.AddSeconds(5)
        Do
            If dtmTimeoutAt < Now Then
                Return False
            ElseIf blnHostMode = True Then
                Return True
            End If
            Thread.Sleep(50)
        Loop
    End Function
End Class

' Drives a packet TNC over a serial port using its HOST1 framed mode: callers queue commands and
' data, and one background host thread sends one framed command at a time, then waits for that
' command's reply. HostCommand builds each command as a byte array of channel, type,
' length-minus-one and data, and queues it on queTNCCommands. DataReceivedEvent runs on the serial
' port's thread and appends incoming bytes to lstTNCFrame, which HostThread reads under a lock
' until a complete reply is there. A 200 ms poll timer queues status requests and releases one
' 128-byte chunk from queDataToSend per pass, held back while outstanding frames reach
' intPacketMaxFrames. Open must run first, because it creates the port, the host thread and the
' timer.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports System.Timers

Public Class PacketSCSTracker
    Implements IPacketTNC

    Private Const ESC As Char = Chr(27)
    ''' <summary>
    ''' CMD and DATA serve both as channel numbers (1 and 0) and as frame type bytes.
    ''' </summary>
    Private Const CMD As Byte = 1
    Private Const DATA As Byte = 0

    Private blnCloseMe As Boolean = False
    Private blnHostThreadRunning As Boolean = False
    Private blnConnected As Boolean = False
    Private blnHostMode As Boolean = True
    Private blnInitialized As Boolean = False

    ''' <summary>
    ''' Reply buffer shared by the serial receive event, which appends to it, and HostThread, which
    ''' clears it, seeds it and reads it, always under SyncLock on the list. Index 0 holds a marker
    ''' byte placed before each write, so the TNC's reply starts at index 1.
    ''' </summary>
    Private lstTNCFrame As New List(Of Byte)

    ''' <summary>
    ''' Parsed from the "L" status reply and compared with intPacketMaxFrames in OnPoll before any
    ''' data chunk is released.
    ''' </summary>
    Private intOutstandingFrames As Integer
    Private intPosted As Integer
    ''' <summary>
    ''' Counts payload bytes from data frames of type 7. DataReceivedEvent declares a local of the
    ''' same name that hides this field.
    ''' </summary>
    Private intReceived As Integer
    Private intRetries As Integer

    Private intBytesSent As Integer
    Private intBytesReceived As Integer

    Private WithEvents objSerialPort As SerialPort
    ''' <summary>
    ''' Declared WithEvents, so OnPoll's Handles clause attaches to whichever timer Open assigns
    ''' here.
    ''' </summary>
    Private WithEvents tmrPoll As Timers.Timer

    ''' <summary>
    ''' Synchronized because callers, the timer thread and the host thread all enqueue and dequeue
    ''' concurrently.
    ''' </summary>
    Private queDataReceived As Queue = Queue.Synchronized(New Queue)
    Private queDataToSend As Queue = Queue.Synchronized(New Queue)
    Private queTNCCommands As Queue = Queue.Synchronized(New Queue)
    Private strErrorDescription As String = ""

    Private Event BytesSent As IPacketTNC.TNCBytesSentEventHandler Implements IPacketTNC.TNCBytesSent
    Private Event BytesReceived As IPacketTNC.TNCBytesReceivedEventHandler Implements IPacketTNC.TNCBytesReceived

    Public Sub Abort() Implements IPacketTNC.Abort

        HostCommand(CMD, CMD, "D")
        HostCommand(CMD, CMD, "D")

    End Sub

    Public Function Open(strSerialPort As String, intSerialBaud As Integer) As Boolean Implements IPacketTNC.Open

        blnConnected = False
        blnCloseMe = False

        'Attempt to open serial port
        If objSerialPort IsNot Nothing Then
            ' Any earlier port is closed and given intComCloseTime before a new one is created on
            ' the same name.
            If objSerialPort.IsOpen Then
                objSerialPort.Close()
                Threading.Thread.Sleep(intComCloseTime)
            End If
            Try
                objSerialPort.Dispose()
            Catch
            End Try
            objSerialPort = Nothing
        End If
        Try
            objSerialPort = New SerialPort

            AddHandler objSerialPort.DataReceived, AddressOf DataReceivedEvent

            objSerialPort.PortName = strSerialPort
            ' A threshold of 1 raises DataReceived as soon as any byte arrives, so replies are
            ' buffered promptly.
            objSerialPort.ReceivedBytesThreshold = 1
            objSerialPort.BaudRate = intSerialBaud
            objSerialPort.DataBits = 8
            objSerialPort.StopBits = StopBits.One
            objSerialPort.Parity = Parity.None
            objSerialPort.Handshake = Handshake.None
            objSerialPort.RtsEnable = True
            objSerialPort.DtrEnable = True
            objSerialPort.Open()
            Threading.Thread.Sleep(500)
            If objSerialPort.IsOpen = False Then
                ' On failure the port is disposed and cleared so later calls and the host thread
                ' see Nothing.
                queTNCEvents.Enqueue("*** Failed to open serial port on " & strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr)
                Exceptions("[PacketDED.Open A] Failed to open serial port on " & strPacketTNCSerialPort, True)
                Try
                    objSerialPort.Dispose()
                Catch
                End Try
                objSerialPort = Nothing
                Return False
            End If
        Catch
            queTNCEvents.Enqueue("*** Failed to open serial port on " & strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr)
            strErrorDescription = Err.Description
            Exceptions("[PacketDED.Open B] " & Err.Description, True)
            Try
                objSerialPort.Dispose()
            Catch
            End Try
            objSerialPort = Nothing
            Return False
        End Try

        'Prime the SCS
        objSerialPort.Write(ESC & "K1" & vbCr)
        ' These two lines go out raw, outside host framing, to switch the TNC into HOST1 mode.
        ' Framed commands queued afterwards depend on this switch.
        objSerialPort.Write(ESC & "JHOST1" & vbCr)

        System.Threading.Thread.Sleep(20)

        'Start in Host Mode
        blnHostMode = True
        'Start in command mode
        HostCommand(CMD, CMD, "G")
        'Start the host thread
        thrHostThread = New Threading.Thread(AddressOf HostThread)
        thrHostThread.Name = "DED Host Thread"
        ' Set before Start so that Close's wait loop sees a running thread even if Close is called
        ' immediately.
        blnHostThreadRunning = True
        thrHostThread.Start()

        System.Threading.Thread.Sleep(100)

        blnInitialized = True

        'Start the poll timer
        If blnHostMode Then
            ' Assigning the WithEvents field here wires OnPoll; AutoReset makes it fire every 200
            ' ms until stopped.
            tmrPoll = New Timers.Timer(200)
            tmrPoll.AutoReset = True
            tmrPoll.Start()
        End If

        If blnHostMode Then
            HostCommand(CMD, CMD, "V")
        End If
        ' HostThread overwrites blnHostMode after each exchange, so this is its value at the
        ' moment Open returns.
        Return blnHostMode

    End Function

    Public Sub Close() Implements IPacketTNC.Close

        If tmrPoll IsNot Nothing Then tmrPoll.Stop()
        ' Pending commands are dropped so that JHOST0 is the next frame the host thread sends.
        queTNCCommands.Clear()

        'Kill Host Mode
        HostCommand(DATA, CMD, "JHOST0")

        ' JHOST0 has to be queued before blnCloseMe is set, because HostCommand silently drops
        ' everything after that. The pause gives the thread time to take it.
        System.Threading.Thread.Sleep(100)

        'Kill the host thread
        blnCloseMe = True
        Dim dtmStart As DateTime = Now
        ' The host thread exits once blnCloseMe is set and the queue is empty; it is allowed up to
        ' 15 s, with DoEvents keeping the UI responsive meanwhile.
        While blnHostThreadRunning And Now.Subtract(dtmStart).TotalSeconds < 15
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        End While
        If thrHostThread IsNot Nothing Then
            ' The thread is aborted only when it has not finished within the wait.
            If thrHostThread.IsAlive Then thrHostThread.Abort()
            thrHostThread = Nothing
        End If

        blnConnected = False
        blnInScript = False
        strRelayOne = ""
        strRelayTwo = ""
        intConnectScriptLines = 0
        intConnectScriptPtr = -1
        lstUserScriptAbortWords = New List(Of String)

    End Sub

    Public Sub Connect(strRemoteCallsign As String, Optional strRelayOne As String = "", Optional strRelayTwo As String = "", Optional strConnectionType As String = "Direct") Implements IPacketTNC.Connect

        intBytesSent = 0
        intBytesReceived = 0

        ' Unused relays leave trailing spaces, and Trim removes them: Connect("ABC") queues "C
        ' ABC".
        HostCommand(CMD, CMD, ("C " & strRemoteCallsign & " " & strRelayOne & " " & strRelayTwo).Trim)

    End Sub

    Private Sub DataReceivedEvent(s As Object, e As SerialDataReceivedEventArgs)

        If objSerialPort Is Nothing Then Exit Sub
        If objSerialPort.IsOpen = False Then Exit Sub

        ' This local shadows the field of the same name, so only intBytesReceived tracks raw
        ' serial bytes here.
        Dim intReceived As Integer = objSerialPort.BytesToRead

        If intReceived > 0 Then
            Dim bytTemp(intReceived - 1) As Byte
            objSerialPort.Read(bytTemp, 0, intReceived)
            ' The lock keeps HostThread from clearing or copying the list while bytes are being
            ' appended.
            SyncLock lstTNCFrame
                For Each bytTempByte In bytTemp
                    lstTNCFrame.Add(bytTempByte)
                Next
            End SyncLock
            intBytesReceived += intReceived
        End If

    End Sub

    Public Sub Disconnect(Optional blnHardDisconnect As Boolean = False) Implements IPacketTNC.Disconnect

        ' Queued data and commands are discarded so the disconnect is sent without waiting behind
        ' them.
        queDataToSend.Clear()
        queTNCCommands.Clear()
        HostCommand(CMD, CMD, "D")
        HostCommand(CMD, CMD, "D")

    End Sub

    Public Function ErrorDescription() As String Implements IPacketTNC.ErrorDescription

        Return strErrorDescription

    End Function

    ''' <summary>
    ''' Frame layout is channel, type, data length minus one, then the data. One data byte gives a
    ''' length byte of 0, so data must hold 1 to 256 bytes for that value to fit in a Byte.
    ''' </summary>
    Private Sub HostCommand(bytChannel As Byte, bytType As Byte, bytData() As Byte)

        ' Once Close has set blnCloseMe, new commands are ignored so the host thread can drain its
        ' queue and exit.
        If blnCloseMe Then Exit Sub

        Dim bytOut(bytData.Length + 2) As Byte
        bytOut(0) = bytChannel
        bytOut(1) = bytType
        bytOut(2) = bytData.Length - 1
        For intPtr As Integer = 3 To bytOut.Length - 1
            bytOut(intPtr) = bytData(intPtr - 3)
        Next
        queTNCCommands.Enqueue(bytOut)

    End Sub

    Private Sub HostCommand(bytChannel As Byte, bytType As Byte, strData As String)

        HostCommand(bytChannel, bytType, GetBytes(strData))

    End Sub

    Private Sub HostThread()
        '
        'Type: 1-byte
        '01 = Command to TNC
        '02 = Abort
        '03 = Connected
        '04 = Disconnected
        '05 = Connection request (incoming connect – not initiated by you)
        '06 = Monitored connect packet with a connected LINK status line
        '07 = Data to be displayed, printed, or downloaded
        '08 = Send Acknowledgment
        '09 = Ping Request
        '0A = Cancel Request
        '20 = Interlayer Control Frame (valid only with Packet-100 option)
        '

        'Byte 0 (channel)
        'Channels 00 through 0F are valid and must be attached as the first byte of the header part of the HOST1 frame.
        'Byte 1 (type)
        'Frame Header Type (1 to 20 hex) must be set as the second byte of the header part of the HOST1 frame.
        'Byte 2 (length)
        'Length byte indicating number of data bytes in the data (frame) part of the HOST1 frame. It is always one less than the actual number of bytes.
        Dim bytFrame() As Byte
        Dim blnNowInHostMode As Boolean

        ' The loop ends only after close is requested and every queued command has been sent, or
        ' when the port has gone away.
        Do Until (blnCloseMe = True And queTNCCommands.Count = 0) Or objSerialPort Is Nothing

            If queTNCCommands.Count > 0 Then

                'Try to get a command to send
                Dim bytCommand() As Byte
                Try
                    ' A dequeue that fails, for example because the queue emptied after the Count
                    ' check, simply restarts the loop.
                    bytCommand = queTNCCommands.Dequeue
                Catch
                    Continue Do
                End Try

                'Send the command

                SyncLock lstTNCFrame
                ' Marker at index 0: for a one-byte command its command character (so an "L"
                ' command leaves 76), otherwise 0. bytFrame(0) later tells which command a reply
                ' belongs to.
                lstTNCFrame.Clear()
                If bytCommand(2) = DATA Then
                    lstTNCFrame.Add(bytCommand(3))
                Else
                    lstTNCFrame.Add(DATA)
                End If
                End SyncLock
                Try
                    objSerialPort.Write(bytCommand, 0, bytCommand.Length)
                Catch
                    Exceptions("Error writing to serial port: " & Err.Description, False)
                End Try

                ' Up to 5 s is allowed for a complete reply; when none arrives in time, bytFrame
                ' stays Nothing and the command is treated as answered.
                Dim dtmWait As DateTime = Now.AddSeconds(5)
                While dtmWait >= Now
                    Threading.Thread.Sleep(10)
                    SyncLock lstTNCFrame
                    ' More than two bytes means marker, channel and reply code are all present.
                    ' lstTNCFrame(2) is the reply code.
                    If lstTNCFrame.Count > 2 Then
                        Select Case lstTNCFrame(2)
                            ' Code 0 is a bare acknowledgment with no text, so nothing is copied.
                            Case DATA
                                blnNowInHostMode = True
                                Exit While
                            ' Codes 1 to 5 carry null-terminated text; the reply counts as
                            ' complete once the last byte received is 0.
                            Case 1 To 5
                                If lstTNCFrame(lstTNCFrame.Count - 1) = 0 Then
                                    ReDim bytFrame(lstTNCFrame.Count - 1)
                                    lstTNCFrame.CopyTo(bytFrame)
                                    blnNowInHostMode = True
                                    Exit While
                                End If
                            Case 6 To 7
                                If lstTNCFrame.Count > 3 Then
                                    Dim intLength As Integer = lstTNCFrame(3)
                                    ' Codes 6 and 7 carry a length byte equal to the data count
                                    ' minus one: a length byte of 9 means 10 data bytes, so 1
                                    ' marker + 3 header + 10 = 14 = 9 + 5.
                                    If lstTNCFrame.Count = intLength + 5 Then
                                        ReDim bytFrame(lstTNCFrame.Count - 1)
                                        lstTNCFrame.CopyTo(bytFrame)
                                        blnNowInHostMode = True
                                        Exit While
                                    End If
                                End If
                        End Select
                    End If
                    End SyncLock
                End While

                If bytFrame IsNot Nothing Then

                    Select Case bytFrame(2)

                        Case 1          '7.3.2 reply to Command 
                            Select Case bytFrame(0)
                                ' 76 is the marker left by the single-byte "L" status command, so
                                ' only its replies update these counters.
                                Case 76
                                    'Byte 7 = Outstanding Frames, Byte 11 = Retries
                                    intOutstandingFrames = bytFrame(7) - 48
                                    intRetries = bytFrame(11)
                            End Select

                        Case 2          '7.3.3 display a message
                            strErrorDescription = GetString(bytFrame, 3, -1)

                        Case 3          '7.3.5 respond to a connection request
                            GetString(bytFrame, 3, -1).Trim()
                            ' The status text is split on spaces; the second token is expected to
                            ' be the link state word, e.g. "(1) CONNECTED to ABC" yields four
                            ' tokens with the station in strIn(3).
                            Dim strIn() As String = GetString(bytFrame, 3, -1).Trim.ToUpper.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                            If strIn(1) = "CONNECTED" Then
                                If strIn.Length >= 4 Then
                                    queTNCEvents.Enqueue("*** Connected to " & strIn(3) & " at " & TimeStampText(True) & vbCr)
                                Else
                                    queTNCEvents.Enqueue("*** Connected to " & strIn(strIn.GetUpperBound(0)) & " at " & TimeStampText(True) & vbCr)
                                End If
                                intPosted = 0
                                intReceived = 0
                                blnConnected = True
                                If blnInScript Then
                                    ' A running connect script is told of the connection through
                                    ' the received-data stream.
                                    queDataReceived.Enqueue(GetBytes("CONNECTED" & vbCr))
                                End If
                            ElseIf strIn(1) = "DISCONNECTED" Then
                                blnInScript = False
                                strRelayOne = ""
                                strRelayTwo = ""
                                intConnectScriptLines = 0
                                intConnectScriptPtr = -1
                                lstUserScriptAbortWords = New List(Of String)
                                If blnConnected Then
                                    blnConnected = False
                                    If strIn.Length >= 4 Then
                                        queTNCEvents.Enqueue("*** Disconnected from " & strIn(3) & " at " & TimeStampText(True) & vbCr)
                                    Else
                                        queTNCEvents.Enqueue("*** Disconnected from " & strIn(strIn.GetUpperBound(0)) & " at " & TimeStampText(True) & vbCr)
                                    End If
                                    ' Final byte counts are reported only when the link had been
                                    ' marked connected.
                                    queTNCStatus.Enqueue("Received: " & intReceived.ToString & "  Posted: " & intPosted.ToString & vbCr)
                                End If
                            ElseIf strIn(1).IndexOf("NOT") <> -1 Then
                                blnInScript = False
                                strRelayOne = ""
                                strRelayTwo = ""
                                intConnectScriptLines = 0
                                intConnectScriptPtr = -1
                                blnConnected = False
                                lstUserScriptAbortWords = New List(Of String)
                                queTNCEvents.Enqueue("*** Disconnected at " & TimeStampText(True) & vbCr)
                            End If

                        Case 7          '7.7 Transfer data to or receive data from Host
                            '7.7.1 A data frame will contain both: 1) In the header part (HOST1 frames) a data type (whose value is 7), and 2) In the data part of the frame, the data to be sent or received by the control device. 
                            '7.7.2 At the receiving end, when the TNC receives data over the channel, it takes the incoming data stream from the channel, places the data in the Data part (data frame) of the host input frame embedded into a data frame, and then sends the "data" frame to the host.

                            Dim bytData(bytFrame(3)) As Byte
                            ' The data part runs from index 4, and its size is the length byte
                            ' plus one.
                            intReceived += bytData.Count
                            For intPtr As Integer = 0 To bytFrame(3)
                                bytData(intPtr) = bytFrame(intPtr + 4)
                            Next
                            queDataReceived.Enqueue(bytData)

                    End Select
                    ' The frame is cleared so the next command does not reprocess this reply.
                    bytFrame = Nothing

                End If

                blnHostMode = blnNowInHostMode

            End If

            ' A short pause between commands keeps the loop from spinning while the queue is
            ' empty.
            Threading.Thread.Sleep(40)

        Loop

        ' The host thread owns the port at shutdown: it closes and disposes the port after the
        ' last queued command, including JHOST0, has been sent.
        If objSerialPort IsNot Nothing Then
            objSerialPort.Close()
            System.Threading.Thread.Sleep(1000)
            Try
                objSerialPort.Dispose()
            Catch
            End Try
            objSerialPort = Nothing
        End If
        thrVersionRecord = Nothing
        ' Clearing this flag ends Close's wait loop.
        blnHostThreadRunning = False

    End Sub

    Private Sub OnPoll(s As Object, e As ElapsedEventArgs) Handles tmrPoll.Elapsed

        ' Polls are skipped while commands are still waiting, so status requests do not pile up
        ' behind a slow TNC.
        If queTNCCommands.Count > 0 Then Exit Sub

        HostCommand(CMD, CMD, "G")                          'Get outstanding and retries status

        ' Static, so the count survives across timer ticks. "G" is queued on every tick that finds no commands waiting, while
        ' sending data and queuing "L" happen on every second tick after the first two. With the
        ' 200 ms timer that is about every 400 ms.
        Static intPick As Integer
        If intPick >= 2 Then
            intPick = 0

            If queDataToSend.Count > 0 Then
                'Send Data
                If intOutstandingFrames < intPacketMaxFrames Then
                    Dim bytData() As Byte = queDataToSend.Dequeue
                    HostCommand(CMD, DATA, bytData)
                    intBytesSent += bytData.Count
                    RaiseEvent BytesSent(intBytesSent)
                End If
            End If

            HostCommand(CMD, CMD, "L")                          'Get realtime status

            If blnConnected Then
                queTNCStatus.Enqueue("Received: " & intReceived.ToString & "  Posted: " & intPosted.ToString & _
                                     "  Pending Frames: " & queDataToSend.Count.ToString & _
                                     "  Outstanding Frames: " & intOutstandingFrames.ToString)
            End If
        End If
        intPick += 1

    End Sub

    Public Function DataReceived() As Byte() Implements IPacketTNC.DataReceived

        ' With nothing queued, the function falls through and returns Nothing.
        If queDataReceived.Count > 0 Then
            RaiseEvent BytesReceived(intReceived)
            Return queDataReceived.Dequeue
        End If

    End Function

    Public Sub DataToSend(bytData() As Byte) Implements IPacketTNC.DataToSend

        Dim intCtr As Integer

        intPosted += bytData.Count

        ' Data is split into 128-byte chunks for OnPoll to release one at a time: 300 bytes give
        ' two full chunks and a 44-byte remainder.
        Dim intIterations As Integer = bytData.Length \ 128 'Integer division
        Dim intRemainder As Integer = bytData.Length Mod 128

        If intIterations > 0 Then
            For intCtr = 0 To intIterations - 1
                Dim bytBuffer(127) As Byte
                Array.Copy(bytData, intCtr * 128, bytBuffer, 0, 128)
                queDataToSend.Enqueue(bytBuffer)
            Next
        End If

        If intRemainder > 0 Then
            Dim bytBuffer(intRemainder - 1) As Byte
            Array.Copy(bytData, intIterations * 128, bytBuffer, 0, intRemainder)
            queDataToSend.Enqueue(bytBuffer)
        End If

    End Sub

    Public Sub SendStationId() Implements IPacketTNC.SendStationId

        ' Queued straight as a framed command on channel 0, bypassing queDataToSend and the
        ' outstanding-frame limit.
        HostCommand(DATA, DATA, vbNewLine & "QRA " & strMyCallsign & " " & strMyCallsign & vbNewLine)

    End Sub

    Public Sub SendTest() Implements IPacketTNC.SendTest

        ' Each test frame is 127 characters, so its length byte is 126. Four of them are queued,
        ' then a station ID.
        Dim strLongFrame As String = New String("-"c, 127)

        HostCommand(DATA, DATA, strLongFrame)
        HostCommand(DATA, DATA, strLongFrame)
        HostCommand(DATA, DATA, strLongFrame)
        HostCommand(DATA, DATA, strLongFrame)
        SendStationId()

    End Sub

End Class

Option Compare Text

Imports System.IO.Ports
Imports System.Threading

Public Class PacketSCSTracker
    Implements IPacketTNC

    ''' <summary>
    ''' Byte values passed as the first (channel) argument of HostCommand: CMD puts a frame on
    ''' channel 1 and DATA puts it on channel 0. They are not the type byte, which is given
    ''' separately as 1 or 0.
    ''' </summary>
    Private Const ESC As Char = Chr(27)
    Private Const CMD As Byte = 1
    Private Const DATA As Byte = 0

    ''' <summary>
    ''' Once set by Close, HostCommand drops every new request, and HostThread leaves its loop as
    ''' soon as the command queue has drained.
    ''' </summary>
    Private blnCloseMe As Boolean = False
    Private blnHostThreadRunning As Boolean = False
    Private blnConnected As Boolean = False

    Private blnHostMode As Boolean = True
    Private blnInitialized As Boolean = False
    ''' <summary>
    ''' Buffer for the reply to the command in progress. HostThread clears it and seeds index 0
    ''' before each write; DataReceivedEvent appends incoming bytes. Index 1 then holds the reply
    ''' channel and index 2 the reply code. Every access goes through objTNCFrameLock.
    ''' </summary>
    Private lstTNCFrame As New List(Of Byte)
    Private ReadOnly objTNCFrameLock As New Object
    Private intOutstandingFrames As Integer
    Private intPosted As Integer
    Private intReceived As Integer
    Private intRetries As Integer
    Private intBytesSent As Integer
    Private intBytesReceived As Integer
    ''' <summary>
    ''' Set to 1 by Close and read through Interlocked, so a poll tick already running, or Open,
    ''' will not queue commands or create a timer once shutdown has begun.
    ''' </summary>
    Private intPollTimerClosing As Integer
    Private ReadOnly objPollTimerLock As New Object

    Private WithEvents objSerialPort As SerialPort
    Private WithEvents tmrPoll As Timers.Timer

    ''' <summary>
    ''' Synchronized queues shared by the caller, the poll timer thread, the serial event thread and
    ''' HostThread. queTNCCommands holds complete host frames that HostThread writes one at a time.
    ''' </summary>
    Private queDataReceived As Queue = Queue.Synchronized(New Queue)
    Private queDataToSend As Queue = Queue.Synchronized(New Queue)
    Private queTNCCommands As Queue = Queue.Synchronized(New Queue)

    Private strErrorDescription As String = ""

    Private Event BytesSent As IPacketTNC.TNCBytesSentEventHandler Implements IPacketTNC.TNCBytesSent
    Private Event BytesReceived As IPacketTNC.TNCBytesReceivedEventHandler Implements IPacketTNC.TNCBytesReceived

    ''' <summary>
    ''' Queues "D" twice on channel 1. Unlike Disconnect, it leaves queued data and commands in
    ''' place ahead of it.
    ''' </summary>
    Public Sub Abort() Implements IPacketTNC.Abort

        HostCommand(CMD, 1, "D")
        HostCommand(CMD, 1, "D")

    End Sub


    ''' <summary>
    ''' Any earlier port is closed and disposed first. The new port is opened at 8N1 with no
    ''' handshake and the modem is switched into host mode. A single "G" is queued, then HostThread
    ''' and the 200 ms poll timer are started. Returns False on any open or write failure.
    ''' </summary>
    Public Function Open(strSerialPort As String, intSerialBaud As Integer) As Boolean Implements IPacketTNC.Open

        blnConnected = False
        blnCloseMe = False
        Interlocked.Exchange(intPollTimerClosing, 0)

        If Not objSerialPort Is Nothing Then
            If objSerialPort.IsOpen Then
                objSerialPort.Close()
                Thread.Sleep(intComCloseTime)

            End If

            Try
                objSerialPort.Dispose()
                RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "-")
            Catch
            End Try

            objSerialPort = Nothing

        End If

        Try
            objSerialPort = New SerialPort

            ' Fires on a serial port worker thread for every byte (threshold 1). It feeds
            ' lstTNCFrame, which HostThread scans for the end of a reply.
            AddHandler objSerialPort.DataReceived, AddressOf Me.DataReceivedEvent

            objSerialPort.PortName = strSerialPort
            ' ReceivedBytesThreshold stays at its default of 1: Mono's setter throws.
            objSerialPort.BaudRate = intSerialBaud
            objSerialPort.DataBits = 8
            objSerialPort.StopBits = StopBits.One
            objSerialPort.Parity = Parity.None
            objSerialPort.Handshake = Handshake.None
            objSerialPort.RtsEnable = True
            objSerialPort.DtrEnable = True

            RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "?")
            objSerialPort.Open()
            RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "+")

            Thread.Sleep(500)

            If objSerialPort.IsOpen = False Then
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

        Try
            ' Plain text commands sent before host framing begins; JHOST1 asks the modem to enter
            ' host mode, and Close queues JHOST0 to leave it.
            objSerialPort.Write(ESC & "K1" & vbCr)
            objSerialPort.Write(ESC & "JHOST1" & vbCr)

        Catch
            Exceptions("[PacketDED.Open] Error writing host setup command: " & Err.Description, False)
            Try
                objSerialPort.Dispose()
            Catch
            End Try

            objSerialPort = Nothing
            Return False
        End Try

        Thread.Sleep(20)

        blnHostMode = True

        HostCommand(CMD, 1, "G")

        thrHostThread = New Thread(AddressOf HostThread)
        thrHostThread.Name = "DED Host Thread"
        thrHostThread.IsBackground = True

        blnHostThreadRunning = True
        thrHostThread.Start()

        Thread.Sleep(100)

        blnInitialized = True

        ' blnHostMode is still True here, because HostThread only changes it after a command has
        ' been processed. The timer is created only if Close has not already started.
        If blnHostMode Then
            SyncLock objPollTimerLock
                If Interlocked.CompareExchange(intPollTimerClosing, 0, 0) = 0 Then
                    tmrPoll = New Timers.Timer(200)
                    tmrPoll.AutoReset = True
                    tmrPoll.Start()
                End If
            End SyncLock

        End If

        If blnHostMode Then
            HostCommand(CMD, 1, "V")
        End If

        Return blnHostMode

    End Function

    ''' <summary>
    ''' Shutdown order matters. The timer is detached under the lock first so OnPoll cannot queue
    ''' more commands. JHOST0 is queued while HostCommand still accepts input. blnCloseMe is set so
    ''' HostThread drains the queue and exits, and it closes the port itself.
    ''' </summary>
    Public Sub Close() Implements IPacketTNC.Close

        Interlocked.Exchange(intPollTimerClosing, 1)

        Dim pollTimer As Timers.Timer = Nothing
        SyncLock objPollTimerLock
            pollTimer = tmrPoll
            tmrPoll = Nothing
        End SyncLock

        If Not pollTimer Is Nothing Then
            Try
                pollTimer.Stop()
            Catch
            End Try

            pollTimer.Dispose()
        End If

        ' Commands still waiting are dropped, so JHOST0 and the port cleanup are not held up by
        ' their five-second waits. Channel 0, type 1, so the modem receives JHOST0 as a host
        ' command frame.
        queTNCCommands.Clear()
        HostCommand(0, 1, "JHOST0")
        Thread.Sleep(100)

        blnCloseMe = True

        Dim datEnd As DateTime = Now

        ' Waits up to 15 seconds for HostThread to clear blnHostThreadRunning, pumping the UI
        ' message loop meanwhile. If the thread is still alive afterwards it is aborted.
        Do While blnHostThreadRunning And Now.Subtract(datEnd).TotalSeconds < 15
            Application.DoEvents()
            Thread.Sleep(100)
        Loop

        If Not thrHostThread Is Nothing Then
            Try
                If thrHostThread.IsAlive Then thrHostThread.Abort()
            Catch
            End Try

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

    ''' <summary>
    ''' Resets the byte counters and queues one connect command. Trim drops the trailing spaces left
    ''' by empty relays, so "C X1Y  " becomes "C X1Y".
    ''' </summary>
    Public Sub Connect(strRemoteCallsign As String, Optional strRelayOne As String = "", Optional strRelayTwo As String = "", Optional strConnectionType As String = "Direct") Implements IPacketTNC.Connect

        intBytesSent = 0
        intBytesReceived = 0

        HostCommand(CMD, 1, ("C " & strRemoteCallsign & " " & strRelayOne & " " & strRelayTwo).Trim)

    End Sub

    Private Sub DataReceivedEvent(s As Object, e As SerialDataReceivedEventArgs)

        Dim intBytesToRead As Integer
        Dim bytData() As Byte

        Try

            ' The port may be disposed by Open, Close or HostThread while an event is still
            ' pending, so a missing or closed port is ignored.
            If objSerialPort Is Nothing Then Exit Sub
            If objSerialPort.IsOpen = False Then Exit Sub

            intBytesToRead = objSerialPort.BytesToRead

            If intBytesToRead > 0 Then
                ReDim bytData(intBytesToRead - 1)
                objSerialPort.Read(bytData, 0, intBytesToRead)

                SyncLock objTNCFrameLock
                    For Each bytByte As Byte In bytData
                        lstTNCFrame.Add(bytByte)
                    Next
                End SyncLock

                ' Counts raw serial bytes, host framing included. intReceived, by contrast, counts
                ' only payload bytes from data replies.
                intBytesReceived += intBytesToRead
            End If

        Catch
            Exceptions("PacketSCSTracket.DataReceivedEvent exception: " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Both queues are emptied first so the "D" commands go out next and no queued data follows
    ''' them.
    ''' </summary>
    Public Sub Disconnect(Optional blnHardDisconnect As Boolean = False) Implements IPacketTNC.Disconnect

        queDataToSend.Clear()
        queTNCCommands.Clear()

        HostCommand(CMD, 1, "D")
        HostCommand(CMD, 1, "D")

    End Sub

    Public Function ErrorDescription() As String Implements IPacketTNC.ErrorDescription

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds a host frame of channel, type and length minus one, followed by the payload. The
    ''' array has Length + 3 elements. For example, "G" on channel 1 becomes {1, 1, 0, 71}.
    ''' </summary>
    Private Sub HostCommand(bytChannel As Byte, bytType As Byte, bytData() As Byte)

        Dim bytToSend() As Byte

        If blnCloseMe Then Exit Sub

        ReDim bytToSend(bytData.Length + 2)

        bytToSend(0) = bytChannel
        bytToSend(1) = bytType
        bytToSend(2) = bytData.Length - 1

        For intIndex As Integer = 3 To bytToSend.Length - 1

            bytToSend(intIndex) = bytData(intIndex - 3)

        Next

        queTNCCommands.Enqueue(bytToSend)

    End Sub

    Private Sub HostCommand(bytChannel As Byte, bytType As Byte, strData As String)

        HostCommand(bytChannel, bytType, GetBytes(strData))

    End Sub

    ''' <summary>
    ''' Single worker that owns all writes of host frames. For each queued command it seeds the
    ''' reply buffer and writes the frame. It then waits up to 5 seconds for a complete reply and
    ''' decodes status, info and data replies. After the loop ends it closes and disposes the port.
    ''' </summary>
    Private Sub HostThread()

        Dim bytTNCCommand() As Byte
        Dim dteEnd As Date
        Dim bytTNCResponse() As Byte
        Dim blnHostResponse As Boolean

        ' Keeps running after blnCloseMe is set until the queue is empty, so the JHOST0 frame
        ' queued by Close is still written.
        Do While (Not blnCloseMe Or queTNCCommands.Count <> 0) And Not objSerialPort Is Nothing

            If queTNCCommands.Count > 0 Then

                Try
                    bytTNCCommand = queTNCCommands.Dequeue()
                Catch
                    Continue Do
                End Try

                SyncLock objTNCFrameLock
                    lstTNCFrame.Clear()

                    ' With a one-byte payload, that byte (such as "L" or "G") becomes index 0 of
                    ' the reply buffer. This lets the decoder tell which command a reply belongs
                    ' to.
                    If bytTNCCommand.Length >= 4 AndAlso bytTNCCommand(2) = 0 Then
                        lstTNCFrame.Add(bytTNCCommand(3))
                    Else
                        lstTNCFrame.Add(0)
                    End If
                End SyncLock

                Try
                    objSerialPort.Write(bytTNCCommand, 0, bytTNCCommand.Length)
                Catch
                    Exceptions("Error writing to serial port: " & Err.Description, False)
                End Try

                dteEnd = Now.AddSeconds(5)

                Try
                    Do While dteEnd >= Now

                        Thread.Sleep(10)
                        ' Mono raises no DataReceived event for a serial port; there the port is read here.
                        If Type.GetType("Mono.Runtime") IsNot Nothing Then DataReceivedEvent(objSerialPort, Nothing)
                        Dim blnExitDataWait As Boolean = False
                        SyncLock objTNCFrameLock
                            ' Only index 2 (the reply code) is needed to decide when the reply is
                            ' complete. Code 0 carries no data. Codes 1 to 5 end at a zero byte.
                            ' Codes 6 and 7 carry a length byte.
                            If lstTNCFrame.Count > 2 Then
                                Select Case lstTNCFrame(2)
                                    Case 0
                                        blnHostResponse = True
                                        blnExitDataWait = True

                                    Case 1, 2, 3, 4, 5

                                        If lstTNCFrame(lstTNCFrame.Count - 1) = 0 Then
                                            ReDim bytTNCResponse(lstTNCFrame.Count - 1)
                                            lstTNCFrame.CopyTo(bytTNCResponse)
                                            blnHostResponse = True
                                            blnExitDataWait = True
                                        End If

                                    Case 6, 7

                                        If lstTNCFrame.Count > 3 Then

                                            Dim intLength As Integer = lstTNCFrame(3)

                                            ' The length byte is the payload count minus one, so
                                            ' the buffer holds seed, channel, code, length, then
                                            ' intLength + 1 bytes. For example, a length byte of 9
                                            ' means 10 payload bytes and a complete buffer of 14 =
                                            ' 9 + 5.
                                            If lstTNCFrame.Count = intLength + 5 Then
                                                ReDim bytTNCResponse(lstTNCFrame.Count - 1)
                                                lstTNCFrame.CopyTo(bytTNCResponse)
                                                blnHostResponse = True
                                                blnExitDataWait = True

                                            End If
                                        End If

                                End Select
                            End If
                        End SyncLock

                        If blnExitDataWait Then Exit Do

                    Loop

                Catch
                    Exceptions("PacketSCSTracker.HostThread (1) exception: " & Err.Description, True)
                End Try

                ' bytTNCResponse stays Nothing after a timeout or a code 0 reply, so only replies
                ' that carry data are decoded.
                If Not bytTNCResponse Is Nothing Then
                    Try
                        Select Case bytTNCResponse(2)

                            Case 1  ' line state packet
                                ' Decoded only when the reply answers an "L" command. The byte at
                                ' offset 7 is an ASCII digit, so "3" (51) minus 48 gives 3. The
                                ' byte at offset 11 is stored as it is.
                                If bytTNCResponse(0) = Asc("L") Then
                                    intOutstandingFrames = bytTNCResponse(7) - 48
                                    intRetries = bytTNCResponse(11)
                                End If

                            Case 2  ' command response

                                strErrorDescription = GetString(bytTNCResponse, 3, -1)

                            Case 3  ' info message

                                Dim strInfo As String = GetString(bytTNCResponse, 3, -1).Trim
                                ' The text is uppercased and split on spaces, and the second word
                                ' decides the event. For "(1) CONNECTED to X1Y", ZZ(1) is
                                ' "CONNECTED" and ZZ(3) is "X1Y". With fewer than four words the
                                ' last word is used instead.
                                Dim ZZ() As String = GetString(bytTNCResponse, 3, -1).Trim.ToUpper.Split(New Char() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)

                                If ZZ(1) = "CONNECTED" Then
                                    If ZZ.Length >= 4 Then
                                        queTNCEvents.Enqueue("*** Connected to " & ZZ(3) & " at " & TimeStampText(True) & vbCr)
                                    Else
                                        queTNCEvents.Enqueue("*** Connected to " & ZZ(ZZ.GetUpperBound(0)) & " at " & TimeStampText(True) & vbCr)
                                    End If

                                    intPosted = 0
                                    intReceived = 0
                                    blnConnected = True

                                    ' While a connect script runs, the connection is also reported
                                    ' through the data queue so the script sees "CONNECTED" as
                                    ' received text.
                                    If blnInScript Then queDataReceived.Enqueue(GetBytes("CONNECTED" & vbCr))

                                ElseIf ZZ(1) = "DISCONNECTED" Then
                                    blnInScript = False
                                    strRelayOne = ""
                                    strRelayTwo = ""
                                    intConnectScriptLines = 0
                                    intConnectScriptPtr = -1
                                    lstUserScriptAbortWords = New List(Of String)

                                    ' The disconnect event and the final counters are only
                                    ' reported if a connection was recorded. A repeated
                                    ' DISCONNECTED line therefore adds nothing.
                                    If blnConnected Then
                                        blnConnected = False
                                        If ZZ.Length >= 4 Then
                                            queTNCEvents.Enqueue("*** Disconnected from " & ZZ(3) & " at " & TimeStampText(True) & vbCr)
                                        Else
                                            queTNCEvents.Enqueue("*** Disconnected from " & ZZ(ZZ.GetUpperBound(0)) & " at " & TimeStampText(True) & vbCr)
                                        End If
                                        queTNCStatus.Enqueue("Received: " & intReceived.ToString & "  Posted: " & intPosted.ToString & vbCr)
                                    End If

                                ElseIf ZZ(1).IndexOf("NOT") <> -1 Then

                                    blnInScript = False
                                    strRelayOne = ""
                                    strRelayTwo = ""
                                    intConnectScriptLines = 0
                                    intConnectScriptPtr = -1
                                    blnConnected = False
                                    lstUserScriptAbortWords = New List(Of String)
                                    queTNCEvents.Enqueue("*** Disconnected at " & TimeStampText(True) & vbCr)

                                End If

                            Case 7  ' Data response

                                Dim bytData() As Byte
                                Dim intIndex As Integer

                                ' ReDim with the length byte as the upper bound gives length + 1
                                ' elements. A length byte of 127 yields 128 bytes, matching the
                                ' chunk size used by DataToSend.
                                ReDim bytData(bytTNCResponse(3))

                                intReceived += bytData.Count

                                For intIndex = 0 To bytTNCResponse(3)
                                    bytData(intIndex) = bytTNCResponse(intIndex + 4)
                                Next

                                If Not TryEnqueueBoundedP2PInput(queDataReceived, bytData) Then
                                    EventsLog("*** SCS Tracker input queue limit exceeded. Disconnecting.", True)
                                    Disconnect(True)
                                    ' The thread keeps running, so the queued disconnect commands
                                    ' are written and the port cleanup after the loop still runs.
                                End If

                        End Select
                    Catch
                        Exceptions("PacketSCSTracker.HostThread (2) exception: " & Err.Description, True)
                    End Try

                    bytTNCResponse = Nothing

                End If

                ' Updated after every command. blnHostResponse is only ever assigned True in this
                ' method.
                blnHostMode = blnHostResponse

            End If

            Thread.Sleep(40)

        Loop

        If Not objSerialPort Is Nothing Then
            Try
                objSerialPort.Close()
                Thread.Sleep(1000)

                Try
                    objSerialPort.Dispose()
                Catch
                End Try

            Catch
            End Try

            objSerialPort = Nothing
        End If

        thrVersionRecord = Nothing

        blnHostThreadRunning = False

    End Sub

    ''' <summary>
    ''' Runs on a timer thread every 200 ms and queues a "G" poll on every tick that finds no
    ''' commands waiting. The static counter lets data and the "L" status request go out on the
    ''' third such tick and then on every second one: the counter runs 0 to 1 to 2, resets, and
    ''' does the work.
    ''' </summary>
    Private Sub OnPoll(s As Object, e As Timers.ElapsedEventArgs) Handles tmrPoll.Elapsed

        SyncLock objPollTimerLock
            If Interlocked.CompareExchange(intPollTimerClosing, 0, 0) <> 0 Then Exit Sub
            ' A tick that finds commands still waiting queues nothing, so a slow modem does not
            ' make the queue grow.
            If queTNCCommands.Count > 0 Then Exit Sub
            HostCommand(CMD, 1, "G")
            If Interlocked.CompareExchange(intPollTimerClosing, 0, 0) <> 0 Then Exit Sub

            Static intIndex As Integer

            If intIndex >= 2 Then

                intIndex = 0

                ' At most one 128-byte chunk is queued per cycle, and only while the
                ' outstanding-frame count from the last "L" reply is below intPacketMaxFrames.
                If queDataToSend.Count > 0 AndAlso intOutstandingFrames < intPacketMaxFrames Then

                    Dim bytData() As Byte
                    bytData = queDataToSend.Dequeue

                    HostCommand(CMD, 0, bytData)

                    intBytesSent += bytData.Count
                    RaiseEvent BytesSent(intBytesSent)

                    If Interlocked.CompareExchange(intPollTimerClosing, 0, 0) <> 0 Then Exit Sub

                End If

                HostCommand(CMD, 1, "L")

                If blnConnected Then
                    queTNCStatus.Enqueue("Received: " & intReceived.ToString & "  Posted: " & intPosted.ToString & "  Pending Frames: " & queDataToSend.Count.ToString & "  Outstanding Frames: " & intOutstandingFrames.ToString)
                End If

            End If
            intIndex += 1
        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns one queued chunk per call, or Nothing when the queue is empty. The event carries
    ''' intReceived, the running payload total, not the size of this chunk.
    ''' </summary>
    Public Function DataReceived() As Byte() Implements IPacketTNC.DataReceived

        If queDataReceived.Count > 0 Then
            RaiseEvent BytesReceived(intReceived)
            Return queDataReceived.Dequeue
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Splits the data into 128-byte chunks and a final partial chunk for OnPoll to send. For
    ''' example, 300 bytes give two full chunks and one of 44 bytes. Empty input queues nothing.
    ''' </summary>
    Public Sub DataToSend(bytData() As Byte) Implements IPacketTNC.DataToSend

        Dim intIndex As Integer
        Dim intFullChunks As Integer
        Dim intPartChunk As Integer

        intPosted += bytData.Count

        intFullChunks = bytData.Length \ 128
        intPartChunk = bytData.Length Mod 128

        If intFullChunks > 0 Then
            For intIndex = 0 To intFullChunks - 1
                Dim bytSend(127) As Byte

                Array.Copy(bytData, intIndex * 128, bytSend, 0, 128)
                queDataToSend.Enqueue(bytSend)
            Next
        End If

        If intPartChunk > 0 Then
            Dim bytSend(intPartChunk - 1) As Byte

            Array.Copy(bytData, intFullChunks * 128, bytSend, 0, intPartChunk)
            queDataToSend.Enqueue(bytSend)
        End If

    End Sub

    Public Sub SendStationId() Implements IPacketTNC.SendStationId
        ' Sent on channel 0 as a data frame, ahead of anything waiting in queDataToSend.
        HostCommand(DATA, 0, vbCrLf & "QRA " & strMyCallsign & " " & strMyCallsign & vbCrLf)
    End Sub

    ''' <summary>
    ''' Queues four 127-character dash lines as data frames on channel 0, then the station
    ''' identification.
    ''' </summary>
    Public Sub SendTest() Implements IPacketTNC.SendTest

        Dim strCommand As String = New String("-"c, 127)
        HostCommand(DATA, 0, strCommand)
        HostCommand(DATA, 0, strCommand)
        HostCommand(DATA, 0, strCommand)
        HostCommand(DATA, 0, strCommand)
        SendStationId()

    End Sub

End Class

' Drives a packet TNC in host mode over a serial port, framing commands and data as SOH, type
' byte, payload and ETB, with DLE escaping. Open configures the port, starts a 333 ms timer and
' switches the TNC into host mode. After that, public calls only queue work, and the timer's
' OnPoll does all writing and all parsing of input. Received bytes go from DataReceivedEvent into
' quePortInput, are rebuilt into frames by ProcessDataReceivedQueue and are dispatched by type.
' Callers waiting for a reply spin on strCommandResponse, which is set on the timer thread, so the
' timer must be running before any HostCommand is issued.
Option Compare Text

Imports System.IO.Ports
Imports System.Threading
Imports System.Timers

Public Class PacketHost

    ''' <summary>
    ''' Type codes carried in the second byte of each host-mode frame; Command and DataOut head
    ''' outgoing frames, while Command, DataIn, Report, Link and Status select the handler in
    ''' ProcessReceivedFrame.
    ''' </summary>
    Private Const Command As Byte = Asc("O")
    Private Const DataOut As Byte = CByte(32)
    Private Const DataIn As Byte = Asc("0")
    Private Const Report As Byte = Asc("P")
    Private Const Link As Byte = Asc("_")
    Private Const Status As Byte = Asc("@")

    ''' <summary>
    ''' SOH starts a frame, ETB ends it, and DLE makes the following byte literal, so payload bytes
    ''' equal to any of these three travel as DLE plus the byte.
    ''' </summary>
    Private Const SOH As Byte = 1
    Private Const DLE As Byte = 16
    Private Const ETB As Byte = 23

    Private WithEvents objSerial As SerialPort
    ''' <summary>
    ''' Byte counters for the current link, zeroed when a connected report arrives and shown in the
    ''' status text.
    ''' </summary>
    Private intPosted As Integer
    Private intReceived As Integer
    Private bytCommandHeader() As Byte = {SOH, Command}
    Private bytDataHeader() As Byte = {SOH, DataOut}
    Private bytETB() As Byte = {ETB}
    ''' <summary>
    ''' Written straight to the port, bypassing the poll queue, when closing or recovering the TNC.
    ''' </summary>
    Private bytExitHostMode() As Byte = {SOH, SOH, Asc("O"), Asc("H"), Asc("O"), Asc("N"), ETB}
    Private bytExitKissMode() As Byte = {192, 255, 192}
    Private bytPacketStatusRequest() As Byte = {SOH, Asc("O"), Asc("C"), Asc("O"), ETB}
    ''' <summary>
    ''' Allows one data frame in flight: OnPoll clears it after sending a block, and
    ''' ProcessLinkReports sets it again when a link report starting with XX arrives.
    ''' </summary>
    Private blnClearToSend As Boolean
    ''' <summary>
    ''' Serializes the receive and send halves of OnPoll, because ticks of an AutoReset timer can
    ''' overlap on different threads.
    ''' </summary>
    Private objPollOutgoingLock As New Object()
    Private WithEvents tmrPoll As Timers.Timer
    ''' <summary>
    ''' Outgoing blocks are already escaped, received blocks are bare payloads, and port input holds
    ''' raw reads; all three are synchronized because the serial event thread, the timer thread and
    ''' the caller all touch them.
    ''' </summary>
    Private queDataBlockOut As Queue = Queue.Synchronized(New Queue)
    Private queDataBlocksReceived As Queue = Queue.Synchronized(New Queue)
    Private quePortInput As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' Reply text read by the wait functions; in host mode it is set from Command frames, otherwise
    ''' every received character is appended to it.
    ''' </summary>
    Private strCommandResponse As String = ""
    Private intPacketsOutstanding As Integer
    Private blnConnected As Boolean
    ''' <summary>
    ''' Holds only one pending command, so a second HostCommand before the next poll tick replaces
    ''' the first.
    ''' </summary>
    Private strCommandToSend As String = ""
    Private blnHostMode As Boolean
    Private blnAbort As Boolean
    Private strErrorDescription As String = ""
    Private strRemoteCallsign As String = ""

    Public Sub New()
    End Sub

    ''' <summary>
    ''' OnPoll then empties the outgoing queue on every tick, incoming data frames are dropped, and
    ''' the non-host helpers return True at once.
    ''' </summary>
    Public Sub Abort()
        blnAbort = True
    End Sub

    Public Sub Close()

        ' The timer is stopped first so no poll tick writes to the port while the exit sequence is
        ' sent and the port is closed.
        If Not tmrPoll Is Nothing Then
            tmrPoll.Stop()
            tmrPoll.Close()
            tmrPoll = Nothing
        End If

        If Not objSerial Is Nothing AndAlso objSerial.IsOpen Then
            objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
            Threading.Thread.Sleep(100)
            objSerial.Close()
            Threading.Thread.Sleep(100)
            objSerial = Nothing
        End If

    End Sub

    Public Sub Connect(ByVal strRemoteCallsign As String, ByVal strRelayOne As String, ByVal strRelayTwo As String)

        ' Every "-0" is removed, so "ABC-0" becomes "ABC"; the trimmed callsign is also used in
        ' the connected message.
        Me.strRemoteCallsign = strRemoteCallsign.Replace("-0", "")

        ' With relay one empty but relay two set, no branch matches, no CO command is queued and
        ' the wait below runs its full five seconds.
        If (strRelayOne = "") And (strRelayTwo = "") Then

            ' No Relays

            HostCommand("CO" & Me.strRemoteCallsign)

        ElseIf (strRelayOne <> "") And (strRelayTwo = "") Then

            ' One Relay

            HostCommand("CO" & Me.strRemoteCallsign & " VIA " & strRelayOne)

        ElseIf (strRelayOne <> "") And (strRelayTwo <> "") Then

            ' Two Relays

            HostCommand("CO" & Me.strRemoteCallsign & " VIA " & strRelayOne & ", " & strRelayTwo)

        End If

        ' Blocks the caller, pumping messages, until a reply starting with CO or equal to OK
        ' arrives or five seconds pass; the result is not checked.
        WaitOnHostCommandResponse("CO", 5)

    End Sub

    Public Sub Disconnect()

        HostCommand("DI")
        WaitOnHostCommandResponse("DI", 5)

    End Sub

    Public Function ErrorDescription() As String
        Return strErrorDescription
    End Function

    Public Function Open() As Boolean

        ' Any earlier timer and port are torn down first, so Open can be called again on the same
        ' instance.
        If Not tmrPoll Is Nothing Then
            tmrPoll.Stop()
            tmrPoll.Close()
            tmrPoll = Nothing
        End If

        If Not objSerial Is Nothing Then
            If objSerial.IsOpen Then objSerial.Close()
            objSerial.Dispose()
            objSerial = Nothing
        End If

        Try

            objSerial = New SerialPort
            AddHandler objSerial.DataReceived, AddressOf DataReceivedEvent
            objSerial.PortName = strPacketTNCSerialPort
            ' A threshold of 1 raises DataReceived as soon as any byte arrives, so input is queued
            ' without delay.
            objSerial.ReceivedBytesThreshold = 1
            objSerial.BaudRate = intPacketSerialPortBaud
            objSerial.DataBits = 8
            objSerial.StopBits = StopBits.One
            objSerial.Parity = Parity.None
            objSerial.Handshake = Handshake.None
            objSerial.RtsEnable = True
            objSerial.DtrEnable = True
            objSerial.Open()

            If objSerial.IsOpen = False Then
                quePacketTNCEvents.Enqueue("*** Failed to open serial port on " & strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr)
                Exceptions("[PacketHost.New] Failed to open serial port on " & strPacketTNCSerialPort)
                objSerial.Dispose()
                objSerial = Nothing
                Return False
            End If

        Catch

            quePacketTNCEvents.Enqueue("*** Failed to open serial port on " & strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr)
            strErrorDescription = Err.Description
            Exceptions("[PacketHost.OpenSerialPortHostMode] " & Err.Description)
            objSerial.Dispose()
            objSerial = Nothing
            Return False

        End Try

        ' Must start before the HostCommand calls below, since queued commands are written only by
        ' OnPoll.
        tmrPoll = New Timers.Timer
        tmrPoll.Interval = 333
        tmrPoll.Enabled = False
        tmrPoll.AutoReset = True
        AddHandler tmrPoll.Elapsed, AddressOf OnPoll
        tmrPoll.Start()

        ' For the TNC2, do this:
        objSerial.Write("HOST ON" & vbCr)
        ' Plain-text command sent before framing is on; the pause lets the TNC switch before
        ' framed traffic starts.
        Threading.Thread.Sleep(200)

        ' Set before HO is queued because HostCommand ignores calls while host mode is off; it is
        ' cleared below if the test fails.
        blnHostMode = True

        ' Test for host mode:

        HostCommand("HO")
        ' Matching "--" means success comes only through the HO$01 branch, which returns "HO"; an
        ' OK reply, another reply starting with "--", or a timeout gives something else, and host
        ' mode is abandoned.
        Dim strResponse As String = WaitOnHostCommandResponse("--", 7)
        If Not strResponse = "HO" Then
            blnHostMode = False
        End If

        ' On failure Close also stops the timer before False is returned.
        If blnHostMode = False Then Exceptions("[PacketHost.ConfigureTNC] " & strPacketTNCType & "/" & strPacketTNCModel & " failed to enter host mode. Response to HO cmd: " & strResponse) : Close() : Return False

        quePacketTNCEvents.Enqueue("*** " & strPacketTNCModel & " TNC opened" & vbCr)

        ' Request APRS Monitoring:
        HostCommand("PA")
        WaitOnHostCommandResponse("PA", 5)

        ' Request back to back frames in an ETB transmission
        HostCommand("HB")
        WaitOnHostCommandResponse("HB", 5)

        ' Set CTS to True - initializes process:
        blnClearToSend = True

        Return True

    End Function

    Public Function PacketDataReceived() As Byte()
        ' Returns one received block per call, oldest first, or Nothing when none is waiting, so
        ' callers must poll.
        If Me.queDataBlocksReceived.Count > 0 Then
            Return DirectCast(Me.queDataBlocksReceived.Dequeue, Byte())
        Else
            Return Nothing
        End If
    End Function

    Public Sub PacketDataToSend(ByVal bytData As Byte())

        ' Counts the caller's bytes before escaping, so the total reflects payload size, not bytes
        ' on the wire.
        intPosted += bytData.Count

        Dim i, j, k As Integer
        Dim intByteCount As Integer
        Dim queConcurrentFrames As New Queue
        Dim intFrameCount As Integer

        ' Large data blocks get put on the queue in buffers of 128 bytes, escapes handled here:

        intFrameCount = bytData.Length \ 128
        ' For 300 bytes, intFrameCount is 2 and intByteCount is 44, so blocks of 128, 128 and 44
        ' bytes are queued; empty input queues nothing.
        intByteCount = bytData.Length Mod 128

        Dim bytWork As Byte()
        Dim bytDouble As Byte()
        Dim bytRaw As Byte

        ' Breakup into 128-byte blocks to gain responsiveness
        If intFrameCount > 0 Then
            For i = 0 To intFrameCount - 1
                bytWork = New Byte(127) {}
                Array.Copy(bytData, i * 128, bytWork, 0, 128)
                queConcurrentFrames.Enqueue(bytWork)
            Next
        End If

        If intByteCount > 0 Then
            bytWork = New Byte(intByteCount - 1) {}
            Array.Copy(bytData, intFrameCount * 128, bytWork, 0, intByteCount)
            queConcurrentFrames.Enqueue(bytWork)
        End If

        ' Escape prohibited values:
        Do While queConcurrentFrames.Count > 0

            Try
                bytWork = DirectCast(queConcurrentFrames.Dequeue, Byte())
            Catch
                Return
            End Try
            ' VB array bounds are inclusive, so this holds Length * 2 + 1 bytes, enough even if
            ' every byte needs a DLE.
            bytDouble = New Byte(bytWork.Length * 2) {}

            j = 0

            For Each bytRaw In bytWork
                ' The block {1, 65} becomes {16, 1, 65}; ReDim Preserve below trims the buffer to
                ' the j bytes written.
                If bytRaw = SOH Then
                    bytDouble(j) = DLE : j += 1
                    bytDouble(j) = SOH : j += 1
                ElseIf bytRaw = DLE Then
                    bytDouble(j) = DLE : j += 1
                    bytDouble(j) = DLE : j += 1
                ElseIf bytRaw = ETB Then
                    bytDouble(j) = DLE : j += 1
                    bytDouble(j) = ETB : j += 1
                Else
                    bytDouble(j) = bytRaw
                    j += 1
                End If
            Next

            ReDim Preserve bytDouble(j - 1)

            ' Blocks keep their order and are sent one per poll tick, only while clear-to-send is
            ' set.
            queDataBlockOut.Enqueue(bytDouble)

        Loop

    End Sub

    ''' <summary>
    ''' Runs on the serial port's event thread and only copies bytes into quePortInput, so parsing
    ''' stays on the timer thread.
    ''' </summary>
    Private Sub DataReceivedEvent(ByVal s As Object, ByVal e As SerialDataReceivedEventArgs)

        If Not objSerial Is Nothing AndAlso objSerial.IsOpen Then
            Dim intBytesToRead As Integer = objSerial.BytesToRead
            Dim bytSerialInput As Byte() = New Byte(intBytesToRead - 1) {}
            Dim intBytesRead As Integer = objSerial.Read(bytSerialInput, 0, intBytesToRead)
            If intBytesRead <> intBytesToRead Then
                Exceptions("[PacketHost.DataReceivedEvent] Byte count received does not match byte count expected")
            End If
            Me.quePortInput.Enqueue(bytSerialInput)
        End If

    End Sub

    Private Sub HostCommand(ByVal strCommand As String)

        If blnHostMode = False Then Exit Sub

        ' Clearing the old reply first keeps a wait from matching text left over from an earlier
        ' command.
        strCommandResponse = ""
        strCommandToSend = strCommand

    End Sub

    Private Function NonHostCommand(ByVal strCommand As String) As Boolean

        Dim i As Integer

        ' Returns True without writing when aborting, and False in host mode because this path
        ' writes unframed text lines.
        If blnAbort Then Return True

        If blnHostMode = True Then
            Return False
        End If

        strCommandResponse = ""

        objSerial.Write(strCommand & vbCr)

        ' Eleven passes of 10 ms let replies arrive; the True result does not depend on what
        ' arrived.
        For i = 0 To 10
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next

        Return True

    End Function

    Private Sub OnPoll(ByVal s As Object, ByVal e As ElapsedEventArgs)

        ' While aborting, each tick discards queued outgoing blocks before anything is sent.
        If blnAbort Then
            queDataBlockOut.Clear()
        End If

        ' First dispose of what's already been received
        SyncLock objPollOutgoingLock
            ' The receive side runs first, so a link report in this batch that restores
            ' clear-to-send takes effect on this same tick.
            ProcessDataReceivedQueue()
        End SyncLock

        SyncLock objPollOutgoingLock

            Try

                ' Static, so it survives between ticks: a status request goes out at most once
                ' every 500 ms.
                Static t As DateTime = Now.AddMilliseconds(500)

                If blnHostMode = True And Not objSerial Is Nothing AndAlso objSerial.IsOpen Then

                    If Now > t Then
                        t = Now.AddMilliseconds(500)
                        objSerial.Write(bytPacketStatusRequest, 0, 5)
                    End If

                    ' A pending command takes priority, so one tick sends either a single command
                    ' or a single data block, never both.
                    If Not strCommandToSend = "" Then
                        ' Command text is written without DLE escaping, between the SOH header and
                        ' ETB.
                        objSerial.Write(bytCommandHeader, 0, 2)
                        objSerial.Write(strCommandToSend)
                        objSerial.Write(bytETB, 0, 1)
                        strCommandToSend = ""
                    ElseIf queDataBlockOut.Count > 0 AndAlso blnClearToSend Then
                        Dim bytData() As Byte
                        Try
                            bytData = DirectCast(queDataBlockOut.Dequeue, Byte())
                        Catch
                            Exit Sub
                        End Try
                        objSerial.Write(bytDataHeader, 0, 2)
                        objSerial.Write(bytData, 0, bytData.Length)
                        objSerial.Write(bytETB, 0, 1)
                        ' No further block goes out until a link report sets clear-to-send again.
                        blnClearToSend = False
                        intPacketsOutstanding += 1
                    End If
                End If

            Catch

                Exceptions("PacketHost.PollOutgoing: " & Err.Description)

            End Try

        End SyncLock

    End Sub

    Private Sub ProcessCommandResponse(ByVal strResponse As String)

        ' CO replies of eight or more characters go to the status parser instead of being stored
        ' as the command reply.
        If strResponse.StartsWith("CO") And strResponse.Length >= 8 Then
            ProcessStatusReports(strResponse)
            Exit Sub
        End If

        strCommandResponse = strResponse

    End Sub

    Private Sub ProcessConnectionReports(ByVal strStatus As String)

        ' A connect resets both byte counters; a disconnect posts the final counts to the status
        ' queue.
        If strStatus.ToUpper.IndexOf("CONNECTED TO") <> -1 Then
            quePacketTNCEvents.Enqueue("*** Connected to " & strRemoteCallsign & vbCr)
            intPosted = 0
            intReceived = 0
            blnConnected = True

        ElseIf strStatus.ToUpper.IndexOf("DISCONNECTED") <> -1 Then
            quePacketTNCEvents.Enqueue("*** Disconnected" & vbCr)
            blnConnected = False
            quePacketTNCStatus.Enqueue("Received: " & intReceived.ToString _
                                       & "  Posted: " & intPosted.ToString)

        End If

    End Sub

    Private Sub ProcessDataReceivedQueue()

        ' Static locals keep a partial frame between calls, so a frame split across several serial
        ' reads is joined; the buffer spans indices 0 to 10000.
        Static bytHostFrame(10000) As Byte
        Static intHostFrameCurrentByte As Integer = 0
        Static blnBuildingPacketTNCFrame As Boolean

        While quePortInput.Count > 0
            Dim bytPortInput() As Byte
            Try
                bytPortInput = DirectCast(quePortInput.Dequeue, Byte())
            Catch
                Exit Sub
            End Try
            For Each bPort As Byte In bytPortInput
                ' Outside host mode bytes are not framed but appended as characters for
                ' WaitOnNonHostCommandResponse.
                If Not blnHostMode Then
                    ' Use strCommandResponse to build response:
                    strCommandResponse &= Chr(CInt(bPort))
                Else
                    ' We are in host mode:
                    If bPort = DLE And Not blnBuildingPacketTNCFrame Then
                        ' The DLE itself is not stored; it only makes the next byte literal.
                        blnBuildingPacketTNCFrame = True
                    ElseIf bPort = SOH And Not blnBuildingPacketTNCFrame Then
                        ' An unescaped SOH always restarts at index 0, discarding any partial
                        ' frame.
                        intHostFrameCurrentByte = 0
                        bytHostFrame(intHostFrameCurrentByte) = bPort
                        intHostFrameCurrentByte += 1
                    ElseIf bPort = ETB And Not blnBuildingPacketTNCFrame Then
                        ' End of unescaped frame:
                        bytHostFrame(intHostFrameCurrentByte) = bPort
                        ' The ETB's own index becomes the upper bound, so SOH, type, A, B, ETB
                        ' gives a bound of 4; an ETB with nothing collected is ignored.
                        If intHostFrameCurrentByte > 0 Then ProcessReceivedFrame(bytHostFrame, intHostFrameCurrentByte)
                        intHostFrameCurrentByte = 0
                    Else
                        ' Not beginning and not an ETB; take whatever it is:
                        blnBuildingPacketTNCFrame = False
                        ' Bytes arriving before any SOH, escaped or not, are discarded.
                        If intHostFrameCurrentByte = 0 Then
                            ' Spurious character received between frames. Ignore it.
                        ElseIf intHostFrameCurrentByte >= bytHostFrame.Length - 1 Then
                            ' Frame too long for the buffer (room is kept for the ETB). Drop it.
                            intHostFrameCurrentByte = 0
                        Else
                            bytHostFrame(intHostFrameCurrentByte) = bPort
                            intHostFrameCurrentByte += 1
                        End If
                    End If
                End If
            Next
        End While

    End Sub

    Private Sub ProcessLinkReports(ByVal strLinkReport As String)

        ' Only reports starting with XX act; they reopen the window for the next data block.
        If strLinkReport.StartsWith("XX") Then
            blnClearToSend = True
            Exit Sub
        End If

    End Sub

    Private Sub ProcessReceivedFrame(ByRef bytHostFrame As Byte(), ByVal intHostFrameUpperBound As Integer)

        ' The payload runs from index 2 to the byte before the ETB; frames of any other type are
        ' ignored.
        Select Case bytHostFrame(1)
            Case Command
                ProcessCommandResponse(GetString(bytHostFrame, 2, intHostFrameUpperBound - 1))
            Case DataIn
                If Not blnAbort Then
                    ' While aborting, data frames are dropped without being counted.
                    Dim bytData() As Byte = RemoveFrame(bytHostFrame, intHostFrameUpperBound)
                    intReceived += bytData.Count
                    queDataBlocksReceived.Enqueue(bytData)
                End If
            Case Report
                ProcessConnectionReports(GetString(bytHostFrame, 2, intHostFrameUpperBound - 1))
            Case Link
                ProcessLinkReports(GetString(bytHostFrame, 2, intHostFrameUpperBound - 1))
            Case Status
                ProcessStatusReports(GetString(bytHostFrame, 2, intHostFrameUpperBound - 1))
        End Select

    End Sub

    Private Sub ProcessStatusReports(ByVal strStatus As String)

        ' Remembers the last text posted so identical status lines are not queued twice.
        Static strLastVal As String

        If strStatus.Length >= 8 Then
            ' Characters 4 and 5 are read as ASCII digits: '3' gives 51 - 48 = 3; strings shorter
            ' than eight characters are ignored.
            intPacketsOutstanding = Asc(strStatus.Chars(4)) - 48
            Dim intRetryCount As Integer = Asc(strStatus.Chars(5)) - 48
            Dim strVal As String
            If Not blnConnected Then
                strVal = "Received: " & intReceived.ToString _
                                           & "  Posted: " & intPosted.ToString
            Else
                ' Enqueued counts each queued block as 128 bytes.
                strVal = "Received: " & intReceived.ToString _
                                           & "  Posted: " & intPosted.ToString _
                                           & "  Enqueued: " & (queDataBlockOut.Count * 128).ToString _
                                           & "  Retrys: " & intRetryCount.ToString
            End If
            If Not strLastVal = strVal Then
                strLastVal = strVal
                quePacketTNCStatus.Enqueue(strVal)
            End If
        End If

    End Sub

    Private Function RemoveFrame(ByRef bytHostFrame As Byte(), ByVal intHostFrameUpperBound As Integer) As Byte()

        ' The inclusive bound gives upper bound minus 2 bytes, exactly indices 2 through upper
        ' bound minus 1; a bound of 4 yields two bytes.
        Dim bytData(intHostFrameUpperBound - 3) As Byte

        For intSourcePointer As Integer = 2 To intHostFrameUpperBound - 1
            bytData(intSourcePointer - 2) = bytHostFrame(intSourcePointer)
        Next

        Return bytData

    End Function

    ''' <summary>
    ''' Tries ever stronger ways to get a command prompt, returning True at the first step whose
    ''' wait succeeds and False if all fail.
    ''' </summary>
    Private Function RecoverTNC() As Boolean

        Dim i As Integer

        strCommandResponse = ""
        objSerial.Write("*")

        If WaitOnNonHostCommandResponse(1) Then
            Return True
        End If

        strCommandResponse = ""
        ' Chr(3) is the Ctrl-C character; this wait uses the default one second.
        objSerial.Write(Chr(3))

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

        ' Eight tries, each an asterisk, a 200 ms pause and a carriage return, followed by a
        ' one-second wait.
        For i = 1 To 8
            objSerial.Write("*")
            Threading.Thread.Sleep(200)
            objSerial.Write(vbCr)
            If WaitOnNonHostCommandResponse(1) Then
                Return True
            End If
        Next

        objSerial.Write(Chr(3))

        If WaitOnNonHostCommandResponse(1) Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Spins on Application.DoEvents without sleeping until the reply matches or the timeout
    ''' passes, then logs and returns an empty string.
    ''' </summary>
    Private Function WaitOnHostCommandResponse(ByVal strMatch As String, Optional ByVal intTimeoutSeconds As Integer = 5) As String

        Dim t As DateTime
        Dim blnStart As Boolean

        t = Now.AddSeconds(intTimeoutSeconds)
        blnStart = False

        Do While t >= Now
            If Not strCommandResponse = "" Then
                ' Under Option Compare Text the = test against OK ignores case, while StartsWith
                ' does not use that option.
                If strCommandResponse.StartsWith(strMatch) OrElse strCommandResponse = "OK" Then
                    Return strCommandResponse
                ElseIf strCommandResponse.StartsWith("HO$01") Then
                    ' An HO$01 reply confirms host mode whatever strMatch was, and is reported as
                    ' "HO".
                    blnHostMode = True
                    Return "HO"
                End If
            End If
            Application.DoEvents()
        Loop

        Exceptions("[PacketHost.WaitOnHostCommandResponse] " & strMatch & " Timed out")

        Return ""

    End Function

    ''' <summary>
    ''' Polls blnHostMode every 50 ms for up to five seconds.
    ''' </summary>
    Private Function WaitOnHostMode() As Boolean

        Dim t As DateTime

        t = Now.AddSeconds(5)

        Do
            If Now > t Then Return False
            If blnHostMode = True Then Return True
            Threading.Thread.Sleep(50)
        Loop

    End Function

    Private Function WaitOnNonHostCommandResponse(Optional ByVal intTimeoutSeconds As Integer = 1) As Boolean

        If blnAbort Then Return True

        Dim t As DateTime
        Dim blnStart As Boolean

        t = Now
        blnStart = False

        Do
            ' The deadline runs from entry; the reply text grows as ProcessDataReceivedQueue
            ' appends characters while host mode is off.
            If t.AddMilliseconds(intTimeoutSeconds * 1000) > Now Then
                If Not strCommandResponse = "" Then

                    ' A ?WHAT or ?BAD reply ends the wait with False, while a cmd: prompt anywhere
                    ' in the text gives True.
                    If strCommandResponse.ToUpper.IndexOf("?WHAT") <> -1 _
                            Or strCommandResponse.ToUpper.IndexOf("?BAD") <> -1 Then
                        Exit Do
                    ElseIf strCommandResponse.ToLower.IndexOf("cmd:") <> -1 Then
                        ' Command prompt returned when a connect attempt fails
                        Return True
                    End If

                End If
            Else
                Return False
            End If
            Threading.Thread.Sleep(50)
        Loop

        Return False

    End Function

End Class

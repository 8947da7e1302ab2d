Option Compare Text
Imports System.Threading

Public Class PacketInitializers

    Public strErrorDescription As String = ""

    ''' <summary>
    ''' Picks one initializer by the prefix of strPacketTNCType, runs it, copies its error text and
    ''' closes it. The prefix tests use String.StartsWith, which stays case-sensitive whatever
    ''' Option Compare Text says. If no prefix matches, no port is opened, strErrorDescription keeps
    ''' its old text and True is returned. For example, an empty type string matches nothing and
    ''' returns True.
    ''' </summary>
    Public Function Initialize() As Boolean
        ' Defaults to success, so only a matching initializer can make the result False.
        Dim blnResult As Boolean = True

        If strPacketTNCType.StartsWith("AEA/Timewave") Then
            Dim objTimewave As New TimewaveHostInitializer
            blnResult = objTimewave.InitializeTNC()
            ' ErrorDescription is read before Close. If InitializeTNC already closed itself, this
            ' returns the text copied at that close. Otherwise it reads the live
            ' SerialPortInitializer, for example the open-failure message when blnInitOK was
            ' False.
            strErrorDescription = objTimewave.ErrorDescription()
            ' Close releases the port on paths where InitializeTNC returned without closing, such
            ' as a failed open or an exception caught inside it. After an earlier close it does
            ' nothing.
            objTimewave.Close()
        ElseIf strPacketTNCType.StartsWith("Kantronics") Then
            Dim objKantronics As New KantronicsHostInitializer
            blnResult = objKantronics.InitializeTNC()
            strErrorDescription = objKantronics.ErrorDescription()
            objKantronics.Close()
        ElseIf strPacketTNCType.StartsWith("SCS Tracker") Then
            Dim objSCSTracker As New SCSTrackerHostInitializer
            blnResult = objSCSTracker.InitializeTNC()
            strErrorDescription = objSCSTracker.ErrorDescription()
            objSCSTracker.Close()
        ElseIf strPacketTNCType.StartsWith("PTC-II") Or strPacketTNCType.StartsWith("PTC-7") Then
            Dim objPTC As New SCSPTCIIInitializer
            blnResult = objPTC.InitializeTNC()
            strErrorDescription = objPTC.ErrorDescription()
            objPTC.Close()
        ElseIf strPacketTNCType.StartsWith("Kenwood") Then
            Dim objKenwood As New KenwoodInitializer
            blnResult = objKenwood.InitializeTNC()
            strErrorDescription = objKenwood.ErrorDescription()
            objKenwood.Close()
        ElseIf strPacketTNCType.StartsWith("TAPR TNC2") Then
            Dim objTAPR As New TAPRTNC2Initializer
            blnResult = objTAPR.InitializeTNC()
            strErrorDescription = objTAPR.ErrorDescription()
            objTAPR.Close()
        ElseIf strPacketTNCType.StartsWith("OpenTracker USB") Then
            Dim objOpenTracker As New OpenTrackerInitializer
            blnResult = objOpenTracker.InitializeTNC()
            strErrorDescription = objOpenTracker.ErrorDescription()
            objOpenTracker.Close()
        End If
        Return blnResult
    End Function

    ''' <summary>
    ''' Owns one SerialPort for the life of one initializer. The constructor opens it,
    ''' DataReceivedEvent appends every received chunk to strCommandResponse, and Close disposes it.
    ''' A failed open leaves objSerial Nothing and blnInitOK False, so callers must test one of them
    ''' before writing.
    ''' </summary>
    Public Class SerialPortInitializer

        ''' <summary>
        ''' Holds the text of a failed open. The nested initializers also overwrite it with their
        ''' own result, and an empty string marks success.
        ''' </summary>
        Public strErrorDescription As String = ""
        ''' <summary>
        ''' Collects the text received from the modem. Initializers clear it just before each write
        ''' and then poll it for a prompt substring, so it only reflects output that arrived after
        ''' the last clear.
        ''' </summary>
        Public strCommandResponse As String = ""

        Public WithEvents objSerial As IO.Ports.SerialPort
        ''' <summary>
        ''' True only when the constructor ends with an open port; Close sets it back to False.
        ''' </summary>
        Public blnInitOK As Boolean = False

        ''' <summary>
        ''' Sets 8 data bits, one stop bit, no parity and no handshake at the configured port and
        ''' baud, and raises RTS and DTR. It then makes up to intCOMopenTries attempts to open the
        ''' port, and leaves objSerial Nothing on any failure.
        ''' </summary>
        Public Sub New()

            blnInitOK = False

            Try
                ' open serial port
                objSerial = New IO.Ports.SerialPort
                ' The handler is attached before Open so bytes arriving right after the open are
                ' not missed. A ReceivedBytesThreshold of 1 raises the event as soon as a single
                ' byte is buffered.
                AddHandler objSerial.DataReceived, AddressOf DataReceivedEvent
                objSerial.PortName = strPacketTNCSerialPort
                ' ReceivedBytesThreshold stays at its default of 1: Mono's setter throws.
                objSerial.BaudRate = intPacketSerialPortBaud
                objSerial.DataBits = 8
                objSerial.StopBits = IO.Ports.StopBits.One
                objSerial.Parity = IO.Ports.Parity.None
                objSerial.Handshake = IO.Ports.Handshake.None
                objSerial.RtsEnable = True
                objSerial.DtrEnable = True

                'open COM port
                Dim errortext As String = ""
                ' A failed try sleeps intCOMopenDelay ms before the next one, while a successful
                ' open exits before that delay. If intCOMopenTries is zero or less the loop never
                ' runs and the port is treated as not opened.
                For i As Integer = 1 To intCOMopenTries
                    ' Reset on every try, so only the exception text of the last attempt is
                    ' reported.
                    errortext = ""
                    Try
                        RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "?")
                        objSerial.Open()
                        RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "+")
                        ' IsOpen is checked once straight after Open and again after a 500 ms
                        ' pause before the try counts as failed.
                        If objSerial.IsOpen Then Exit For
                        Thread.Sleep(500)
                        If objSerial.IsOpen Then Exit For
                    Catch ex As Exception
                        errortext = Err.Description
                        RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "!X")
                    End Try
                    Thread.Sleep(intCOMopenDelay)
                Next
                If Not objSerial.IsOpen Then
                    ' Under Option Compare Text the comparison with "TCP" ignores case. That name
                    ' suppresses the message, queue entry and log, but the port object is still
                    ' disposed and blnInitOK stays False.
                    If strPacketTNCSerialPort <> "TCP" Then
                        strErrorDescription = "*** Failed to open serial port on " & strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr
                        ' The same text goes onto queTNCEvents as well as into
                        ' strErrorDescription, where ErrorDescription reports it.
                        queTNCEvents.Enqueue(strErrorDescription)
                        If errortext <> "" Then
                            Exceptions("[PacketHost.New 2] Failed to open serial port on " & strPacketTNCSerialPort & ": " & errortext, True)
                        Else
                            Exceptions("[PacketHost.New 2] Failed to open serial port on " & strPacketTNCSerialPort, True)
                        End If
                    End If
                    Try
                        ' Dispose errors are ignored. objSerial is set to Nothing either way, and
                        ' that is what keeps blnInitOK False at the end.
                        objSerial.Dispose()
                        RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "-")
                    Catch ex As Exception
                    End Try
                    objSerial = Nothing
                End If

            Catch ex As Exception
                ' Reached when configuring the port throws before any open attempt, for example a
                ' baud rate of zero or less. It reports the same message as a failed open.
                strErrorDescription = "*** Failed to open serial port on " & strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr
                queTNCEvents.Enqueue(strErrorDescription)
                Exceptions("[PacketHost.OpenSerialPort] " & Err.Description, False)
                Try
                    objSerial.Dispose()
                    RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "-")
                Catch ex2 As Exception
                End Try
                objSerial = Nothing
            End Try
            ' blnInitOK depends only on objSerial, because every failure path above sets objSerial
            ' to Nothing.
            If Not objSerial Is Nothing Then blnInitOK = True
            ' Mono raises no DataReceived event for a serial port; there the port is read on a timer.
            If blnInitOK And Type.GetType("Mono.Runtime") IsNot Nothing Then tmrMonoRead = New Timer(AddressOf MonoRead, Nothing, 50, 50)
        End Sub

        Private tmrMonoRead As Timer

        Private Sub MonoRead(objState As Object)
            Try
                If objSerial IsNot Nothing AndAlso objSerial.IsOpen AndAlso objSerial.BytesToRead > 0 Then DataReceivedEvent(objSerial, Nothing)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Closes and then disposes the port, swallowing any exception, and can be called
        ''' repeatedly. Afterwards objSerial is Nothing and blnInitOK is False, so later writes
        ''' through objSerial fail.
        ''' </summary>
        Public Sub Close()
            If tmrMonoRead IsNot Nothing Then tmrMonoRead.Dispose()
            If Not objSerial Is Nothing Then
                Try
                    objSerial.Close()
                    Try
                        objSerial.Dispose()
                        RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "-")
                    Catch ex3 As Exception
                    End Try
                Catch ex As Exception
                End Try
                objSerial = Nothing
            End If
            blnInitOK = False
        End Sub

        ''' <summary>
        ''' Runs on a SerialPort worker thread, not on the thread that sends commands. It reads
        ''' exactly the bytes that are buffered, converts them to text and appends the trimmed
        ''' result to strCommandResponse. The command thread only sees that text on its next poll of
        ''' the field.
        ''' </summary>
        Private Sub DataReceivedEvent(ByVal s As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)
            Try
                ' Events that arrive after Close has set objSerial to Nothing or closed the port
                ' are ignored.
                If Not objSerial Is Nothing Then
                    If objSerial.IsOpen Then
                        ' number of bytes in input buffer
                        Dim n As Integer
                        Try
                            ' A failure to read the count is logged and the event ends, so nothing
                            ' is appended for this chunk.
                            n = objSerial.BytesToRead
                        Catch ex As Exception
                            Exceptions("PacketInitializers.DataReceivedEvent exception getting bytes to read: " & Err.Description, False)
                            Return
                        End Try
                        ' read in bytes of data
                        Dim intcount As Integer
                        ' Sized from BytesToRead; when n is 0 this declares an empty array and
                        ' Read asks for zero bytes.
                        Dim bytData(n - 1) As Byte
                        Try
                            ' Each chunk is trimmed before it is appended, so line breaks at chunk
                            ' edges disappear and the chunks are joined directly. A prompt split
                            ' across two events still matches, for example "cm" followed by "d:"
                            ' gives "cmd:".
                            intcount = objSerial.Read(bytData, 0, n)
                        Catch ex As Exception
                            Exceptions("PacketInitializers.DataReceivedEvent exception reading data: " & Err.Description, False)
                            Return
                        End Try
                        ' verify that number of bytes read is correct
                        If intcount <> n Then
                            ' A short read is only logged; the full n-byte buffer is still
                            ' converted and appended.
                            Exceptions("[PacketHost.DataReceivedEvent] Byte count received does not match byte count expected", True)
                        End If
                        ' convert byte array to string
                        Dim strChunk As String = GetString(bytData, 0, -1).Trim
                        Dim strOld As String
                        Do
                            strOld = strCommandResponse
                        Loop While Interlocked.CompareExchange(strCommandResponse, strOld & strChunk, strOld) IsNot strOld
                    End If
                End If
            Catch ex As Exception
                ' Any other failure is logged and swallowed, so no exception escapes the event
                ' handler.
                Exceptions("PacketInitializers.DataReceivedEvent exception: " & Err.Description, True)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Works only through the modem's text command prompt. It wakes the prompt, writes the
    ''' exit-KISS and exit-host byte sequences, sends a fixed list of settings, and then sends link
    ''' values chosen by model prefix and air rate, each as one CR-terminated line. Success depends
    ''' only on a "cmd:" prompt arriving after the last command.
    ''' </summary>
    Private Class KantronicsHostInitializer

        Private Const COMMAND As Byte = &H4F
        Private Const ETB As Byte = 23
        Private Const SOH As Byte = 1

        ''' <summary>
        ''' Written raw, three bytes each, between the wake-up attempt and the first text command.
        ''' Their replies are never checked.
        ''' </summary>
        Private bytExitHostMode() As Byte = {&HC0, &H71, &HC0}
        Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0}

        ''' <summary>
        ''' Copy of the SerialPortInitializer's error text, taken by Close so that ErrorDescription
        ''' still has an answer after the port is released.
        ''' </summary>
        Public strErrorDescription As String = ""
        ''' <summary>
        ''' Created fresh by each InitializeTNC call and set to Nothing by Close.
        ''' </summary>
        Private objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If Not objSerialInitializer Is Nothing Then
                Try
                    strErrorDescription = objSerialInitializer.strErrorDescription
                    objSerialInitializer.Close()
                Catch ex As Exception
                End Try
                objSerialInitializer = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Returns the live text while the SerialPortInitializer exists, otherwise the copy kept by
        ''' Close. Either way it is the last error text set, and it is empty on success.
        ''' </summary>
        Public Function ErrorDescription() As String
            If Not objSerialInitializer Is Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function

        ''' <summary>
        ''' Returns False at once if the port did not open, leaving the open-failure text for
        ''' ErrorDescription. Otherwise it runs the wake-up, mode exits, settings and final prompt
        ''' check, and closes the port itself on both normal outcomes.
        ''' </summary>
        Public Function InitializeTNC() As Boolean
            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer Is Nothing Then Return False
            If objSerialInitializer.objSerial Is Nothing Then Return False
            If objSerialInitializer.blnInitOK = False Then Return False

            Try
                'exit KISS and host modes
                objSerialInitializer.strCommandResponse = ""
                ' '*' is sent first and given 1000 ms to produce "cmd:". If it does not, a CR gets
                ' the default 2000 ms. The result of that second wait is ignored, so setup always
                ' goes on to the mode-exit sequences.
                objSerialInitializer.objSerial.Write("*")
                If Not WaitOnNonHostCommandResponse(1000) Then
                    objSerialInitializer.objSerial.Write(vbCr)
                    WaitOnNonHostCommandResponse()
                End If
                ' Each exit sequence is followed by a 100 ms pause before the next write, and
                ' neither reply is checked.
                objSerialInitializer.objSerial.Write(bytExitKissMode, 0, 3)
                Thread.Sleep(100)
                objSerialInitializer.objSerial.Write(bytExitHostMode, 0, 3)
                Thread.Sleep(100)

                'enter command mode
                NonHostCommand("")

                'set defaults
                NonHostCommand("MYCALL " & PacketCallsign(), 300)
                ' These settings use the 50 ms default pause and are not checked. A write failure
                ' is logged inside NonHostCommand and the list carries on.
                NonHostCommand("INT TERMINAL")
                NonHostCommand("8BITCONV ON")
                NonHostCommand("CRSUP OFF")
                NonHostCommand("CMSG OFF")
                NonHostCommand("CD SOFTWARE")
                NonHostCommand("CONMODE CONVERS")
                NonHostCommand("ECHO OFF")
                NonHostCommand("FLOW OFF")
                NonHostCommand("LFADD OFF")
                NonHostCommand("LFSUB OFF")
                NonHostCommand("MALL OFF")
                NonHostCommand("MCOM OFF")
                NonHostCommand("MCON OFF")
                NonHostCommand("PID OFF")
                NonHostCommand("RELINK OFF")
                NonHostCommand("TRFLOW OFF")
                NonHostCommand("TXFLOW OFF")
                NonHostCommand("XFLOW OFF")

                'Kantronics KAM XL
                If strPacketTNCModel.StartsWith("KAM-XL") Then
                    NonHostCommand("USERS 1/1")
                    ' Only air rates of exactly 1200 or 9600 configure the link for this prefix;
                    ' any other rate leaves it with just USERS 1/1 from this block. Only the 9600
                    ' branch ends with RESET and a 1300 ms pause.
                    If intPacketAirDataRate = 1200 Then
                        NonHostCommand("HBAUD 1200/1200")
                        NonHostCommand("PORT 2")
                        NonHostCommand("FRACK " & intPacketFrack.ToString)
                        NonHostCommand("MAXFRAME " & intPacketMaxFrames.ToString)
                        NonHostCommand("PACLEN " & intPacketMaxFrameSize)
                        NonHostCommand("PERSIST " & intPacketPersistance.ToString)
                        NonHostCommand("RETRY " & intPacketMaxRetries.ToString)
                        NonHostCommand("SLOTTIME " & intPacketSlotTime.ToString)
                        ' Integer division truncates, so a TX delay of 255 is sent as TXDELAY 25
                        ' and 250 is sent as 25 too.
                        NonHostCommand("TXDELAY " & (intPacketTXDelay \ 10).ToString)
                        ' XMITLVL always carries both levels as "1200level/9600level" whichever
                        ' rate branch runs. Setting blnDisableXmitAdjust skips the command
                        ' entirely.
                        If blnDisableXmitAdjust = False Then NonHostCommand("XMITLVL " & intPacketTXLevel.ToString & "/" & intPacket9600TXLevel.ToString)
                    ElseIf intPacketAirDataRate = 9600 Then
                        NonHostCommand("HBAUD 1200/9600")
                        NonHostCommand("PORT 2")
                        NonHostCommand("FRACK " & intPacket9600Frack.ToString)
                        NonHostCommand("MAXFRAME " & intPacket9600MaxFrames.ToString)
                        NonHostCommand("PACLEN " & intPacket9600MaxFrameSize)
                        NonHostCommand("PERSIST " & intPacket9600Persistance.ToString)
                        NonHostCommand("RETRY " & intPacket9600MaxRetries.ToString)
                        NonHostCommand("SLOTTIME " & intPacket9600SlotTime.ToString)
                        NonHostCommand("TXDELAY " & (intPacket9600TXDelay \ 10).ToString)
                        If blnDisableXmitAdjust = False Then NonHostCommand("XMITLVL " & intPacketTXLevel.ToString & "/" & intPacket9600TXLevel.ToString)
                        NonHostCommand("RESET", 1300)
                    End If
                    ' Kantronics KPC-9612
                ElseIf strPacketTNCModel.StartsWith("KPC-9612") Then
                    ' For this prefix RESET comes before the settings, with a 1300 ms pause,
                    ' whereas the branch above sends it last.
                    NonHostCommand("RESET", 1300)
                    NonHostCommand("USERS 1/1")
                    If intPacketAirDataRate = 1200 Then
                        NonHostCommand("PORT 1")
                        NonHostCommand("FRACK " & intPacketFrack.ToString)
                        NonHostCommand("MAXFRAME " & intPacketMaxFrames.ToString)
                        NonHostCommand("PACLEN " & intPacketMaxFrameSize)
                        NonHostCommand("PERSIST " & intPacketPersistance.ToString)
                        NonHostCommand("RETRY " & intPacketMaxRetries.ToString)
                        NonHostCommand("SLOTTIME " & intPacketSlotTime.ToString)
                        NonHostCommand("TXDELAY " & (intPacketTXDelay \ 10).ToString)
                    ElseIf intPacketAirDataRate = 9600 Then
                        NonHostCommand("PORT 2")
                        NonHostCommand("FRACK " & intPacket9600Frack.ToString)
                        NonHostCommand("MAXFRAME " & intPacket9600MaxFrames.ToString)
                        NonHostCommand("PACLEN " & intPacket9600MaxFrameSize)
                        NonHostCommand("PERSIST " & intPacket9600Persistance.ToString)
                        NonHostCommand("RETRY " & intPacket9600MaxRetries.ToString)
                        NonHostCommand("SLOTTIME " & intPacket9600SlotTime.ToString)
                        NonHostCommand("TXDELAY " & (intPacket9600TXDelay \ 10).ToString)
                    End If
                    If blnDisableXmitAdjust = False Then
                        ' Each level is capped at 500 before sending, with no lower bound. For
                        ' example, levels 620 and 300 are sent as "XMITLVL 500/300".
                        Dim i1 As Integer = intPacketTXLevel
                        If i1 > 500 Then i1 = 500
                        Dim i2 As Integer = intPacket9600TXLevel
                        If i2 > 500 Then i2 = 500
                        NonHostCommand("XMITLVL " & i1.ToString & "/" & i2.ToString)
                    End If
                ElseIf strPacketTNCModel.StartsWith("KAM-98") Then
                    ' This prefix gets only USERS and HBAUD; none of the user's link timing values
                    ' are sent for it.
                    NonHostCommand("USERS 1")
                    NonHostCommand("HBAUD 1200")
                ElseIf strPacketTNCModel.StartsWith("KAM+") Then
                    NonHostCommand("USERS 1/1")
                    NonHostCommand("HBAUD 300/1200")
                    NonHostCommand("PORT VHF")
                    NonHostCommand("FRACK " & intPacketFrack.ToString)
                    NonHostCommand("MAXFRAME " & intPacketMaxFrames.ToString)
                    NonHostCommand("PACLEN " & intPacketMaxFrameSize)
                    NonHostCommand("PERSIST " & intPacketPersistance.ToString)
                    NonHostCommand("RETRY " & intPacketMaxRetries.ToString)
                    NonHostCommand("SLOTTIME " & intPacketSlotTime.ToString)
                    NonHostCommand("TXDELAY " & (intPacketTXDelay \ 10).ToString)
                    If blnDisableXmitAdjust = False Then NonHostCommand("XMITLVL " & intPacketTXLevel.ToString & "/" & intPacket9600TXLevel.ToString)
                Else
                    NonHostCommand("USERS 1")
                    ' For any unlisted model the air rate itself becomes the HBAUD value, with a
                    ' 500 ms pause. The 1200-rate settings are then sent whatever that rate is.
                    NonHostCommand("HBAUD " & intPacketAirDataRate.ToString, 500)
                    NonHostCommand("FRACK " & intPacketFrack.ToString)
                    NonHostCommand("MAXFRAME " & intPacketMaxFrames.ToString)
                    NonHostCommand("PACLEN " & intPacketMaxFrameSize)
                    NonHostCommand("PERSIST " & intPacketPersistance.ToString)
                    NonHostCommand("RETRY " & intPacketMaxRetries.ToString)
                    NonHostCommand("SLOTTIME " & intPacketSlotTime.ToString)
                    NonHostCommand("TXDELAY " & (intPacketTXDelay \ 10).ToString)
                    If blnDisableXmitAdjust = False Then NonHostCommand("XMITLVL " & intPacketTXLevel.ToString & "/" & intPacket9600TXLevel.ToString)
                End If

                ' MYCALL is written again after the model block, so it also follows any RESET sent
                ' above.
                NonHostCommand("MYCALL " & PacketCallsign)
                NonHostCommand("CONOK ON")
                NonHostCommand("XMITOK ON")

                ' NonHostCommand cleared strCommandResponse before XMITOK ON, so this 2000 ms wait
                ' succeeds only on a "cmd:" that arrives after that last write.
                If Not WaitOnNonHostCommandResponse() Then
                    objSerialInitializer.strErrorDescription = "Initialization of the packet TNC failed"
                    Close()
                    Return False
                End If

                ' An empty error text marks success; Close copies it, so ErrorDescription returns
                ' an empty string.
                objSerialInitializer.strErrorDescription = ""
                Close()
                Return True

            Catch ex As Exception
                ' On an exception the port is left open here; Initialize closes it after reading
                ' the error text.
                Exceptions("[KantronicsHostInitilizer.InitializeTNC] " & Err.Description, True)
                If Not objSerialInitializer Is Nothing Then
                    objSerialInitializer.strErrorDescription = Err.Description
                End If
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Clears strCommandResponse, writes the command plus CR, and then always sleeps intTimeout
        ''' ms (default 50), even after a failed write. The reply is never examined here; only a
        ''' later WaitOnNonHostCommandResponse looks at it.
        ''' </summary>
        Private Sub NonHostCommand(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 50)

            Try
                objSerialInitializer.strCommandResponse = ""
                objSerialInitializer.objSerial.Write(strCommand & vbCr)
            Catch ex As Exception
                Exceptions("KantronicsHostInitilizer.NonHostCommand exception: " & Err.Description, True)
            End Try
            Thread.Sleep(intTimeout)

        End Sub

        ''' <summary>
        ''' Polls every 50 ms until the deadline for "cmd:" anywhere in strCommandResponse, matched
        ''' case-insensitively through ToLower. For example, with a 1000 ms timeout and "CMD:"
        ''' arriving after 300 ms, it returns True on the next poll. With no reply it returns False
        ''' after about 1000 ms, and exceptions during a poll are ignored.
        ''' </summary>
        Private Function WaitOnNonHostCommandResponse(Optional ByVal intTimeoutMs As Integer = 2000) As Boolean
            ' Kantronics CMD: response

            Dim dtmStart As DateTime = Now.AddMilliseconds(intTimeoutMs)
            Do While dtmStart > Now
                Try
                    If objSerialInitializer.strCommandResponse <> "" Then
                        If objSerialInitializer.strCommandResponse.ToLower.IndexOf("cmd:") <> -1 Then Return True
                    End If
                Catch ex As Exception
                End Try
                Thread.Sleep(50)
            Loop
            Return False

        End Function

    End Class

    ''' <summary>
    ''' Drives the modem through its escape-prefixed command set, where each command is ESC, the
    ''' text and CR. RecoverTNC is tried up to three times to force command mode, the settings are
    ''' then written, and success is judged by whether "CHANNEL" appears after a final S1.
    ''' </summary>
    Private Class SCSTrackerHostInitializer

        ''' <summary>
        ''' Prefix for every UserCommand and for the E1 command written directly in RecoverTNC.
        ''' </summary>
        Private Const ESC As Char = Chr(27)

        ''' <summary>
        ''' Both sequences are written raw by RecoverTNC; bytExitHostMode is written only after the
        ''' single-byte probe gets some reply.
        ''' </summary>
        Private bytExitHostMode() As Byte = {0, 1, 5, 74, 72, 79, 83, 84, 48}
        Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0, 13}

        Public strErrorDescription As String = ""
        Private objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If Not objSerialInitializer Is Nothing Then
                Try
                    strErrorDescription = objSerialInitializer.strErrorDescription
                    objSerialInitializer.Close()
                Catch ex As Exception
                End Try
                objSerialInitializer = Nothing
            End If
        End Sub

        Public Function ErrorDescription() As String
            If Not objSerialInitializer Is Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function

        ''' <summary>
        ''' Returns False without writing anything to the modem if the port did not open.
        ''' </summary>
        Public Function InitializeTNC() As Boolean
            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer.blnInitOK = False Then Return False

            ' Attempt to recover TNC
            If Not RecoverTNC() AndAlso Not RecoverTNC() AndAlso Not RecoverTNC() Then
                ' AndAlso stops at the first RecoverTNC that succeeds, so a modem found at once
                ' gets one recovery pass. Only three failures in a row end initialization here.
                Exceptions("{[PacketHostInitializer.InitializeTNC] '" & strPacketTNCModel & "' RecoverTNC returned " & objSerialInitializer.strErrorDescription, False)
                Close()
                Return False
            End If

            ' Initialize
            Try
                ' Each UserCommand waits only 20 ms and ignores the reply. An exception anywhere
                ' in this block is logged, and control falls through to the S1 check below instead
                ' of returning.
                UserCommand("S0")
                UserCommand("A0")
                UserCommand("E0")
                UserCommand("F500")
                UserCommand("I" & PacketCallsign)
                UserCommand("MN")
                ' Any rate other than exactly 9600 uses the base values and %XA, so a rate of 4800
                ' still takes this branch.
                If intPacketAirDataRate <> 9600 Then
                    UserCommand("O" & intPacketMaxFrames.ToString)
                    UserCommand("P" & intPacketPersistance.ToString)
                    ' The TX delay is integer-divided by 10 here, for example 300 becomes T30.
                    UserCommand("T" & (intPacketTXDelay \ 10).ToString)
                    UserCommand("%XA" & intPacketTXLevel.ToString)
                    UserCommand("W" & intPacketSlotTime.ToString)
                Else
                    UserCommand("O" & intPacket9600MaxFrames.ToString)
                    UserCommand("P" & intPacket9600Persistance.ToString)
                    UserCommand("T" & (intPacket9600TXDelay \ 10).ToString)
                    UserCommand("%XF" & intPacket9600TXLevel.ToString)
                    UserCommand("W" & intPacket9600SlotTime.ToString)
                End If
                UserCommand("R1")
                UserCommand("Y1")
                UserCommand("Z0")
                UserCommand("@D0")
                UserCommand("@F0")
                UserCommand("@I60")
                UserCommand("@T2050")
                UserCommand("@T318000")
                UserCommand("@U0")
                UserCommand("@V0")
                UserCommand("%A0")
                ' The configured air rate is also sent verbatim as the %B value.
                UserCommand("%B" & intPacketAirDataRate.ToString)
                UserCommand("%F1700")
            Catch ex As Exception
                Exceptions("SCSTracketHostInitializer.InitializeTNC A] " & Err.Description, True)
            End Try

            ' Set control registers
            objSerialInitializer.strCommandResponse = ""
            ' UserCommand clears strCommandResponse before writing S1, so the test below only sees
            ' output from this write onward, collected over its 20 ms pause plus 300 ms more.
            UserCommand("S1")
            Thread.Sleep(300)

            ' Test to see if initialization succeeded
            If objSerialInitializer.strCommandResponse.IndexOf("CHANNEL") <> -1 Then
                ' IndexOf with a string is case-sensitive here, so only an uppercase "CHANNEL"
                ' counts as success.
                objSerialInitializer.strErrorDescription = ""
                Close()
                Return True
            End If

            ' No error text is set on this path, so the caller gets whatever the
            ' SerialPortInitializer already held, which is empty after a successful open.
            Close()
            Return False

        End Function

        ''' <summary>
        ''' Clears strCommandResponse, writes ESC, the command and CR, then pauses 20 ms. A write
        ''' failure is logged and otherwise ignored, and no reply is read.
        ''' </summary>
        Private Sub UserCommand(ByVal strCommand As String)

            objSerialInitializer.strCommandResponse = ""
            Try
                objSerialInitializer.objSerial.Write(ESC & strCommand & vbCr)
            Catch ex As Exception
                Exceptions("PacketInitializers.UserCommand exception: " & Err.Description, True)
            End Try
            Thread.Sleep(20)

        End Sub

        Private Function SerialWrite(ByVal text As String) As Boolean
            Try
                If objSerialInitializer.objSerial Is Nothing OrElse Not objSerialInitializer.objSerial.IsOpen Then Return False
                objSerialInitializer.objSerial.Write(text)
            Catch ex As Exception
                Exceptions("PacketInitializers.SerialWrite text exception: " & Err.Description, False)
                Return False
            End Try
            Return True
        End Function

        Private Function SerialWrite(buffer() As Byte, offset As Integer, count As Integer) As Boolean
            Try
                If objSerialInitializer.objSerial Is Nothing OrElse Not objSerialInitializer.objSerial.IsOpen Then Return False
                objSerialInitializer.objSerial.Write(buffer, offset, count)
            Catch ex As Exception
                Exceptions("PacketInitializers.SerialWrite byte buffer exception: " & Err.Description, False)
                Return False
            End Try
            Return True
        End Function

        Private Function SerialWrite(buffer() As Char, offset As Integer, count As Integer) As Boolean
            Try
                If objSerialInitializer.objSerial Is Nothing OrElse Not objSerialInitializer.objSerial.IsOpen Then Return False
                objSerialInitializer.objSerial.Write(buffer, offset, count)
            Catch ex As Exception
                Exceptions("PacketInitializers.SerialWrite char buffer exception: " & Err.Description, False)
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Tries two ways to reach command mode. First it sends S1, two D commands, the exit-KISS
        ''' bytes and ESC E1, then "***" with CR, and waits up to 1 s for "***" in the reply. If
        ''' that fails, it sends a single byte of value 1 up to 256 times until anything is
        ''' received, then writes bytExitHostMode.
        ''' </summary>
        Private Function RecoverTNC() As Boolean

            Try

                UserCommand("S1")
                UserCommand("D")
                UserCommand("D")

                objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
                Thread.Sleep(100)
                objSerialInitializer.objSerial.Write(ESC & "E1" & vbCr)
                Thread.Sleep(50)

                ' try "***" 
                objSerialInitializer.strCommandResponse = ""
                objSerialInitializer.objSerial.Write("***" & vbCr)
                Thread.Sleep(50)
                ' The 1 s window starts after the 50 ms pause, and any reply containing "***"
                ' counts, matched case-sensitively.
                Dim dtmStart As DateTime = Now.AddSeconds(1)
                Do While dtmStart > Now
                    If objSerialInitializer.strCommandResponse <> "" Then
                        If objSerialInitializer.strCommandResponse.IndexOf("***") <> -1 Then Return True
                    End If
                    Thread.Sleep(50)
                Loop


                ' try ^A
                Dim arr() As Byte = {1}
                Dim intBaud As Integer = 1
                ' If no probe byte ever gets a reply, the For loop ends with intBaud one past its
                ' limit, 257, which is what the test below checks. An early Exit For leaves it
                ' between 1 and 256. The worst case is about 256 × 20 ms, or 5.1 s.
                For intBaud = 1 To 256
                    objSerialInitializer.strCommandResponse = ""
                    objSerialInitializer.objSerial.Write(arr, 0, 1)
                    Thread.Sleep(20)
                    If objSerialInitializer.strCommandResponse <> "" Then Exit For
                Next
                If intBaud = 257 Then Return False
                objSerialInitializer.strCommandResponse = ""
                objSerialInitializer.objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
                Thread.Sleep(50)
                ' Returns True without reading any reply to bytExitHostMode; the S1 test in
                ' InitializeTNC decides whether setup worked.
                Return True

            Catch ex As Exception
                ' An exception counts as a failed attempt, so InitializeTNC can try again.
                Exceptions("PacketInitializers.RecoverTNC exception: " & Err.Description, True)
                Return False
            End Try

        End Function

    End Class

    ''' <summary>
    ''' Uses the modem's plain text prompt, with CR-terminated commands and no ESC prefix.
    ''' RecoverTNC first brings it to a "CMD" or "PAC" prompt, if need be after a RESET.
    ''' InitializeTNC then selects the packet prompt, optionally picks a port, checks for a modem
    ''' and writes the link settings, and sends KISS last unless blnPtcHostMode is set.
    ''' </summary>
    Private Class SCSPTCIIInitializer

        Private bytExitHostMode() As Byte = {0, 1, 5, 74, 72, 79, 83, 84, 48}
        Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0, 13}

        Public strErrorDescription As String = ""
        Private objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If Not objSerialInitializer Is Nothing Then
                Try
                    strErrorDescription = objSerialInitializer.strErrorDescription
                    objSerialInitializer.Close()
                Catch ex As Exception
                End Try
                objSerialInitializer = Nothing
            End If
        End Sub

        Public Function ErrorDescription() As String
            If Not objSerialInitializer Is Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function

        Public Function InitializeTNC() As Boolean
            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer.blnInitOK = False Then Return False

            ' Attempt to recover TNC
            If Not RecoverTNC() Then
                Exceptions("{[PacketHostInitializer.InitializeTNC] SCS PTC RecoverTNC returned " & objSerialInitializer.strErrorDescription, False)
                Close()
                Return False
            End If

            ' Initialize
            Try

                ' PAC gets 200 ms. Each Command clears strCommandResponse first, so an optional
                ' port command replaces PAC's reply as the text the modem check reads.
                Command("PAC", 200)

                ' String.Contains is case-sensitive. A type naming both ports sends both commands,
                ' and only the later one's reply reaches the check below.
                If strPacketTNCType.Contains("Port 1") Then Command("Port 1", 200)
                If strPacketTNCType.Contains("Port 2") Then Command("Port 2", 200)

                ' Verify modem present
                If objSerialInitializer.strCommandResponse.ToUpper.Contains("NO MODEM DETECTED") Then
                    ' This branch runs when the reply to the last command sent above contains "NO
                    ' MODEM DETECTED", matched case-insensitively through ToUpper.
                    Exceptions("{[PacketHostInitializer.InitializeTNC] '" & strPacketTNCType & "' No modem detected", False)
                    objSerialInitializer.strErrorDescription = "No packet modem detected"
                    ' The suffix repeats the same Contains tests, giving for example "No packet
                    ' modem detected on Port 2".
                    If strPacketTNCType.Contains("Port 1") Then objSerialInitializer.strErrorDescription &= " on Port 1"
                    If strPacketTNCType.Contains("Port 2") Then objSerialInitializer.strErrorDescription &= " on Port 2"
                    Close()
                    Return False
                End If

                Command("S 0", 50)
                Command("MYCALL " & PacketCallsign)
                ' Exactly 9600 selects the 9600 values. TX takes the delay in 10 ms units, as in
                ' the classes above, so 300 becomes TX 30.
                If intPacketAirDataRate <> 9600 Then
                    Command("MAX " & intPacketMaxFrames.ToString)
                    Command("PE " & intPacketPersistance.ToString)
                    Command("TX " & (intPacketTXDelay \ 10).ToString)
                    Command("TXL A " & intPacketTXLevel.ToString)
                    Command("SL " & intPacketSlotTime.ToString)
                Else
                    Command("MAX " & intPacket9600MaxFrames.ToString)
                    Command("PE " & intPacket9600Persistance.ToString)
                    Command("TX " & (intPacket9600TXDelay \ 10).ToString)
                    Command("TXL F " & intPacket9600TXLevel.ToString)
                    Command("SL " & intPacket9600SlotTime.ToString)
                End If
                ' BAUD gets a 500 ms pause, and whatever arrives after its write is what the 2 s
                ' loop below searches for "PAC".
                Command("BAUD " & intPacketAirDataRate.ToString, 500)

                Dim dtmStart As DateTime
                dtmStart = Now
                ' dtmStart is fixed before the loop, which polls every 50 ms for up to 2 s. A
                ' reply containing "pac" in any case succeeds.
                Do While dtmStart.AddSeconds(2) > Now
                    If objSerialInitializer.strCommandResponse <> "" Then
                        If objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") Then
                            ' KISS is sent only when blnPtcHostMode is False, and its reply is not
                            ' read before the port is closed.
                            If Not blnPtcHostMode Then Command("KISS", 100)
                            Close()
                            Return True
                        End If
                    End If
                    Thread.Sleep(50)
                Loop

            Catch ex As Exception
                Exceptions("PacketInitializers.InitializeTNC exception: " & Err.Description, True)
            End Try

            ' Reached on timeout or after an exception. RecoverTNCwork cleared strErrorDescription
            ' when it succeeded, so the caller receives empty error text from this path.
            Close()
            Return False

        End Function

        ''' <summary>
        ''' Same clear, write and wait pattern as the other classes, but the sleep is inside the
        ''' Try, so a failed write also skips the pause.
        ''' </summary>
        Private Sub Command(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 50)
            Try
                objSerialInitializer.strCommandResponse = ""
                objSerialInitializer.objSerial.Write(strCommand & vbCr)
                Thread.Sleep(intTimeout)
            Catch ex As Exception
                Exceptions("PacketInitializers.Command exception: " & Err.Description, True)
            End Try
        End Sub

        ''' <summary>
        ''' First gives the modem a 6 s window. If that fails, it sends RESET, waits 3 s, processes
        ''' pending window messages with Application.DoEvents, and tries again with a 10 s window.
        ''' The worst case is about 6 + 3 + 10 s plus the command pauses.
        ''' </summary>
        Private Function RecoverTNC() As Boolean

            If RecoverTNCwork(6) Then Return True

            Command("RESET", 3000)
            Application.DoEvents()

            Return RecoverTNCwork(10)

        End Function

        Private Function RecoverTNCwork(ByVal intWaitSeconds As Integer) As Boolean

            Try

                ' Cleared at the start so a success leaves no stale text; the failure text is set
                ' only at the end.
                objSerialInitializer.strErrorDescription = ""

                ' Two bare CRs at 100 ms each; only the reply to the second one is left in
                ' strCommandResponse for the test below.
                Command("", 100)
                Command("", 100)

                ' Both tests go through ToUpper, so "cmd:" or "pac:" in any case skips the
                ' recovery bytes. And evaluates both operands.
                If Not objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") And Not objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") Then

                    ' this hack attempts to recover TNC after PTC-IIe disconnects terminal from computer
                    ' a bug in the PTC-IIe causes the terminal to be in a weird mode after the disconnect
                    objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
                    Thread.Sleep(100)
                    objSerialInitializer.objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
                    Thread.Sleep(100)

                    Command("", 100)

                End If

                ' Quit clears strCommandResponse, so the loop below only accepts prompts that
                ' arrive after it.
                Command("Quit", 50)

                Dim dtmStart As DateTime
                dtmStart = Now
                ' For example, with intWaitSeconds 6 and "pac:" arriving after 1 s, PAC is found,
                ' a second Quit is sent and True is returned. A "cmd:" reply returns True without
                ' the extra Quit.
                Do While dtmStart.AddSeconds(intWaitSeconds) > Now
                    If objSerialInitializer.strCommandResponse <> "" Then
                        If objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") Or objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") Then
                            If objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") Then Command("Quit", 50)
                            Return True
                        End If
                    End If
                    Thread.Sleep(50)
                Loop

            Catch ex As Exception
                Exceptions("PacketInitializers.RecoverTNCwork exception: " & Err.Description, True)
            End Try

            ' Reached on timeout and also after an exception, since the Catch does not return.
            objSerialInitializer.strErrorDescription = "Unable to recover TNC or TNC not found."
            Return False

        End Function

    End Class

    ''' <summary>
    ''' Handles modems driven by CR-terminated text commands. RecoverTNC tries a chain of wake-up
    ''' and mode-exit writes until a "cmd:" prompt appears. InitializeTNC then resets the modem,
    ''' sends "*" and a common settings list, runs the block of every matching model prefix, and
    ''' requires a final MYCALL to be answered with "cmd:".
    ''' </summary>
    Private Class TimewaveHostInitializer

        ''' <summary>
        ''' These three constants are used only to build bytExitHostMode below.
        ''' </summary>
        Private Const COMMAND As Byte = &H4F
        Private Const ETB As Byte = 23
        Private Const SOH As Byte = 1

        Private bytExitHostMode() As Byte = {SOH, SOH, COMMAND, Asc("H"), COMMAND, Asc("N"), ETB}
        Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0}

        Public strErrorDescription As String = ""
        Private objSerialInitializer As SerialPortInitializer

        ''' <summary>
        ''' Needs no Try of its own, because SerialPortInitializer.Close catches its own exceptions.
        ''' </summary>
        Public Sub Close()
            If Not objSerialInitializer Is Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub

        Public Function ErrorDescription() As String
            If Not objSerialInitializer Is Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function

        Public Function InitializeTNC() As Boolean
            objSerialInitializer = New SerialPortInitializer
            ' Returns False before any write if the port did not open.
            If objSerialInitializer.blnInitOK = False Then Return False

            ' Attempt to recover TNC
            If Not RecoverTNC() Then
                Exceptions("{[PacketHostInitializer.InitializeTNC] '" & strPacketTNCModel & "' RecoverTNC returned " & objSerialInitializer.strErrorDescription, False)
                Close()
                Return False
            End If

            ' Move TNC to DOS baud rate
            Try
                ' A failed RESET or "*" write is logged and rethrown to the enclosing Try, which
                ' swallows it. A failed RESET therefore also skips "*", and setup continues either
                ' way.
                Try
                    objSerialInitializer.objSerial.Write("RESET" & vbCr)
                Catch ex As Exception
                    Exceptions("PacketInitializers.RecoverTNCwork exception writing RESET: " & Err.Description, False)
                    Throw
                End Try
                Thread.Sleep(3000)
                Try
                    objSerialInitializer.objSerial.Write("*")
                Catch ex As Exception
                    Exceptions("PacketInitializers.RecoverTNCwork exception writing autobaud character: " & Err.Description, False)
                    Throw
                End Try
            Catch ex As Exception
            End Try
            ' Follows the 3000 ms wait after RESET with another 600 ms after "*" before the first
            ' setting is written.
            Thread.Sleep(600)

            ' Initialize
            NonHostCommand("EXPERT ON")
            ' The common list uses the 300 ms default pause, so its 14 commands take about 4.2 s.
            NonHostCommand("AUTOBAUD OFF")
            NonHostCommand("8BITCONV ON")
            NonHostCommand("ACRPAC OFF")
            NonHostCommand("ALFDISP OFF")
            NonHostCommand("ALFPACK OFF")
            NonHostCommand("AWLEN 8")
            NonHostCommand("CONMODE TRANS")
            NonHostCommand("ECHO OFF")
            NonHostCommand("HPOLL OFF")
            NonHostCommand("ILFPACK OFF")
            NonHostCommand("MONITOR OFF")
            NonHostCommand("XFLOW OFF")
            NonHostCommand("PARITY 0")
            ' Each model block is its own If, so every block whose prefix matches runs in turn.
            ' Most block commands pass 100 ms, which sets how long each block takes.
            If strPacketTNCModel.StartsWith("PK-232") Then
                NonHostCommand("3RDPARTY OFF", 100)
                NonHostCommand("ACKPRIOR OFF", 100)
                NonHostCommand("ACRDISP 0", 100)
                NonHostCommand("ACRR 0", 100)
                NonHostCommand("AFILTER  OFF", 100)
                NonHostCommand("ARQT 30", 100)
                NonHostCommand("AUTOBAUD OFF", 100)
                NonHostCommand("AX25L2V2 ON", 100)
                NonHostCommand("AXDELAY 0", 100)
                NonHostCommand("AXHANG 0", 100)
                NonHostCommand("BBSMSGS OFF", 100)
                NonHostCommand("BEACON EVERY 0", 100)
                NonHostCommand("CBELL OFF", 100)
                NonHostCommand("CFROM ALL", 100)
                NonHostCommand("CHCALL OFF", 100)
                NonHostCommand("CHECK 0", 100)
                NonHostCommand("CMSG OFF", 100)
                NonHostCommand("CONMODE TRANS", 100)
                NonHostCommand("CONSTAMP OFF", 100)
                NonHostCommand("CPACTIME OFF", 100)
                NonHostCommand("CUSTOM $0A15", 100)
                NonHostCommand("DAYSTAMP OFF", 100)
                NonHostCommand("DIGIPEAT OFF", 100)
                NonHostCommand("EAS OFF ", 100)
                NonHostCommand("ESCAPE OFF", 100)
                NonHostCommand("FLOW OFF", 100)
                NonHostCommand("FULLDUP OFF", 100)
                NonHostCommand("HID OFF", 100)
                NonHostCommand("KISS $00", 100)
                NonHostCommand("MAILDROP OFF", 100)
                NonHostCommand("MCON 0", 100)
                NonHostCommand("MDIGI OFF", 100)
                NonHostCommand("MDMON OFF", 100)
                NonHostCommand("MFROM NONE", 100)
                NonHostCommand("MID 0", 100)
                NonHostCommand("MONITOR 0", 100)
                NonHostCommand("MPROTO OFF", 100)
                NonHostCommand("MTO NONE", 100)
                NonHostCommand("MXMIT OFF", 100)
                NonHostCommand("MYALIAS", 100)
                NonHostCommand("NEWMODE OFF", 100)
                NonHostCommand("NOMODE ON", 100)
                NonHostCommand("NUCR OFF", 100)
                NonHostCommand("NULF OFF", 100)
                NonHostCommand("PACTIME 0", 100)
                NonHostCommand("PASSALL OFF", 100)
                NonHostCommand("PPERSIST ON", 100)
                NonHostCommand("RAWHDLC OFF", 100)
                NonHostCommand("RELINK OFF", 100)
                NonHostCommand("RESPTIME 1", 100)
                NonHostCommand("RXREV OFF", 100)
                NonHostCommand("SQUELCH OFF", 100)
                NonHostCommand("TRACE OFF", 100)
                NonHostCommand("TRFLOW OFF", 100)
                NonHostCommand("TXFLOW OFF", 100)
                NonHostCommand("TXREV OFF", 100)
                NonHostCommand("USERS 1", 100)
                NonHostCommand("VHF ON", 100)
                NonHostCommand("WIDESHFT OFF", 100)
                NonHostCommand("WHYNOT OFF", 100)
                NonHostCommand("XMITOK ON", 100)
                ' The user's 1200-rate values are sent here whatever intPacketAirDataRate is; only
                ' HBAUD carries the rate itself.
                NonHostCommand("FRACK " & intPacketFrack.ToString)
                NonHostCommand("MAXFRAME " & intPacketMaxFrames.ToString)
                NonHostCommand("PACLEN " & intPacketMaxFrameSize)
                NonHostCommand("PERSIST " & intPacketPersistance.ToString)
                NonHostCommand("RETRY " & intPacketMaxRetries.ToString)
                NonHostCommand("SLOTTIME " & intPacketSlotTime.ToString)
                NonHostCommand("TXDELAY " & (intPacketTXDelay \ 10).ToString)
                NonHostCommand("HBAUD " & intPacketAirDataRate.ToString)
                NonHostCommand("MYCALL " & PacketCallsign)
                NonHostCommand("PA")
            End If
            If strPacketTNCModel.StartsWith("PK-900") Then
                NonHostCommand("3RDPARTY OFF", 100)
                NonHostCommand("ACKPRIOR OFF", 100)
                NonHostCommand("ACRDISP 0", 100)
                NonHostCommand("ACRR 0", 100)
                NonHostCommand("AFILTER  OFF", 100)
                NonHostCommand("ARQT 30", 100)
                NonHostCommand("AUTOBAUD OFF", 100)
                NonHostCommand("AX25L2V2 ON", 100)
                NonHostCommand("AXDELAY 0", 100)
                NonHostCommand("AXHANG 0", 100)
                NonHostCommand("BBSMSGS OFF", 100)
                NonHostCommand("BEACON EVERY 0", 100)
                NonHostCommand("CBELL OFF", 100)
                NonHostCommand("CFROM ALL", 100)
                NonHostCommand("CHCALL OFF", 100)
                NonHostCommand("CHECK 0", 100)
                NonHostCommand("CMSG OFF", 100)
                NonHostCommand("CONMODE TRANS", 100)
                NonHostCommand("CONSTAMP OFF", 100)
                NonHostCommand("CPACTIME OFF", 100)
                NonHostCommand("CUSTOM $0A15", 100)
                NonHostCommand("DAYSTAMP OFF", 100)
                NonHostCommand("DIGIPEAT OFF", 100)
                NonHostCommand("EAS OFF", 100)
                NonHostCommand("ESCAPE OFF", 100)
                NonHostCommand("FLOW OFF", 100)
                NonHostCommand("FULLDUP OFF", 100)
                NonHostCommand("HID OFF", 100)
                NonHostCommand("KISS $00", 100)
                NonHostCommand("MAILDROP OFF", 100)
                NonHostCommand("MCON 0", 100)
                NonHostCommand("MDIGI OFF", 100)
                NonHostCommand("MDMON OFF", 100)
                NonHostCommand("MFROM NONE", 100)
                NonHostCommand("MID 0", 100)
                NonHostCommand("MMSG OFF", 100)
                NonHostCommand("MONITOR 0", 100)
                NonHostCommand("MPROTO OFF", 100)
                NonHostCommand("MTO NONE", 100)
                NonHostCommand("MXMIT OFF", 100)
                NonHostCommand("MYALIAS", 100)
                NonHostCommand("NEWMODE OFF", 100)
                NonHostCommand("NOMODE ON", 100)
                NonHostCommand("NUCR OFF", 100)
                NonHostCommand("NULF OFF", 100)
                NonHostCommand("PASSALL OFF", 100)
                NonHostCommand("PPERSIST ON", 100)
                NonHostCommand("PT200 ON", 20)
                NonHostCommand("PTHUFF 0", 100)
                NonHostCommand("RAWHDLC OFF", 100)
                NonHostCommand("RELINK OFF", 100)
                NonHostCommand("RESPTIME 0", 100)
                NonHostCommand("RXREV OFF", 100)
                NonHostCommand("SQUELCH OFF", 100)
                NonHostCommand("TRACE OFF", 100)
                NonHostCommand("TRFLOW OFF", 100)
                NonHostCommand("TXFLOW OFF", 100)
                NonHostCommand("USERS 1", 100)
                NonHostCommand("VHF ON", 100)
                NonHostCommand("WIDESHFT OFF", 100)
                NonHostCommand("WHYNOT OFF", 100)
                NonHostCommand("XMITOK ON", 100)
                ' Only 1200 or 9600 selects link values in this block. The 9600 branch writes each
                ' value and the callsign with a leading slash, and any other rate gets only the
                ' shared commands above.
                If intPacketAirDataRate = 1200 Then
                    NonHostCommand("FRACK " & intPacketFrack.ToString)
                    NonHostCommand("MAXFRAME " & intPacketMaxFrames.ToString)
                    NonHostCommand("PACLEN " & intPacketMaxFrameSize)
                    NonHostCommand("PERSIST " & intPacketPersistance.ToString)
                    NonHostCommand("RETRY " & intPacketMaxRetries.ToString)
                    NonHostCommand("SLOTTIME " & intPacketSlotTime.ToString)
                    NonHostCommand("TXDELAY " & (intPacketTXDelay \ 10).ToString)
                    NonHostCommand("RADIO 1/0")
                    NonHostCommand("MODEM 11")
                    NonHostCommand("MYCALL " & PacketCallsign)
                    NonHostCommand("PA")
                    NonHostCommand("HBAUD " & intPacketAirDataRate.ToString)
                    NonHostCommand("CHSWITCH $7C")
                    NonHostCommand("|0")
                    NonHostCommand("CHSWITCH $00")
                ElseIf intPacketAirDataRate = 9600 Then
                    NonHostCommand("FRACK /" & intPacket9600Frack.ToString)
                    NonHostCommand("MAXFRAME /" & intPacket9600MaxFrames.ToString)
                    NonHostCommand("PACLEN /" & intPacket9600MaxFrameSize)
                    NonHostCommand("PERSIST /" & intPacket9600Persistance.ToString)
                    NonHostCommand("RETRY /" & intPacket9600MaxRetries.ToString)
                    NonHostCommand("SLOTTIME /" & intPacket9600SlotTime.ToString)
                    NonHostCommand("TXDELAY /" & (intPacket9600TXDelay \ 10).ToString)
                    NonHostCommand("RADIO 0/2")
                    NonHostCommand("MODEM /11")
                    NonHostCommand("MYCALL /" & PacketCallsign)
                    NonHostCommand("PA")
                    NonHostCommand("HBAUD /" & intPacketAirDataRate.ToString)
                    NonHostCommand("CHSWITCH $7C")
                    NonHostCommand("|A")
                    NonHostCommand("CHSWITCH $00")
                End If
            End If
            If strPacketTNCModel.StartsWith("DSP-232") Then
                NonHostCommand("EXPERT ON", 100)
                NonHostCommand("3RDPARTY OFF", 100)
                NonHostCommand("8BITCONV ON", 100)
                NonHostCommand("ACKPRIOR OFF", 100)
                NonHostCommand("ACRDISP 0", 100)
                NonHostCommand("ACRR 0", 100)
                NonHostCommand("ACRPAC OFF", 100)
                NonHostCommand("AFILTER  OFF", 100)
                NonHostCommand("ALFDISP OFF", 100)
                NonHostCommand("ALFPAC OFF", 100)
                NonHostCommand("ARQT 30", 100)
                NonHostCommand("AUTOBAUD OFF", 100)
                NonHostCommand("AWLEN 8", 100)
                NonHostCommand("AX25L2V2 ON", 100)
                NonHostCommand("AXDELAY 0", 100)
                NonHostCommand("AXHANG 0", 100)
                NonHostCommand("BBSMSGS OFF", 100)
                NonHostCommand("BEACON EVERY 0", 100)
                NonHostCommand("CBELL OFF", 100)
                NonHostCommand("CFROM ALL", 100)
                NonHostCommand("CHCALL OFF", 100)
                NonHostCommand("CHECK 0", 100)
                NonHostCommand("CMSG OF", 100)
                NonHostCommand("CONMODE TRANS", 100)
                NonHostCommand("CONSTAMP OFF", 100)
                NonHostCommand("CPACTIME OFF", 100)
                NonHostCommand("CUSTOM $0A15", 100)
                NonHostCommand("DAYSTAMP OFF", 100)
                NonHostCommand("DIGIPEAT OFF", 100)
                NonHostCommand("EAS OFF", 100)
                NonHostCommand("ESCAPE OFF", 100)
                NonHostCommand("FLOW OFF", 100)
                NonHostCommand("FULLDUP OFF", 100)
                NonHostCommand("HID OFF", 100)
                NonHostCommand("ILFPACK OFF", 100)
                NonHostCommand("KISS $00", 100)
                NonHostCommand("MAILDROP OFF", 100)
                NonHostCommand("MCON 0", 100)
                NonHostCommand("MDIGI OFF", 100)
                NonHostCommand("MDMON OFF", 100)
                NonHostCommand("MFROM NONE", 100)
                NonHostCommand("MID 0", 100)
                NonHostCommand("MMSG OFF", 100)
                NonHostCommand("MOD 27", 100)
                NonHostCommand("MONITOR 0", 100)
                NonHostCommand("MPROTO OFF", 100)
                NonHostCommand("MTO NONE", 100)
                NonHostCommand("MXMIT OFF", 100)
                NonHostCommand("MYALIAS", 100)
                NonHostCommand("NEWMODE OFF", 100)
                NonHostCommand("NOMODE ON", 100)
                NonHostCommand("NUCR OFF", 100)
                NonHostCommand("NULF OFF", 100)
                NonHostCommand("PACTIME 0", 100)
                NonHostCommand("PASSALL OFF", 100)
                NonHostCommand("PPERSIST ON", 100)
                NonHostCommand("PT200 ON", 100)
                NonHostCommand("PTHUFF 0", 100)
                NonHostCommand("RAWHDLC OFF", 100)
                NonHostCommand("RELINK OFF", 100)
                NonHostCommand("RESPTIME 0", 100)
                NonHostCommand("RXREV OFF", 100)
                NonHostCommand("SQUELCH OFF", 100)
                NonHostCommand("TRACE OFF", 100)
                NonHostCommand("TRFLOW OFF", 100)
                NonHostCommand("TXFLOW OFF", 100)
                NonHostCommand("USERS 1", 100)
                NonHostCommand("VHF ON", 100)
                NonHostCommand("WIDESHFT OFF", 100)
                NonHostCommand("WHYNOT OFF", 100)
                NonHostCommand("XFLOW OFF", 100)
                NonHostCommand("XMITOK ON", 100)
                ' MODEM 10 or 16 is chosen by rate. A rate that is neither sends no MODEM command,
                ' but HBAUD below still sends that rate.
                If intPacketAirDataRate = 1200 Then
                    NonHostCommand("FRACK " & intPacketFrack.ToString)
                    NonHostCommand("MAXFRAME " & intPacketMaxFrames.ToString)
                    NonHostCommand("PACLEN " & intPacketMaxFrameSize)
                    NonHostCommand("PERSIST " & intPacketPersistance.ToString)
                    NonHostCommand("RETRY " & intPacketMaxRetries.ToString)
                    NonHostCommand("SLOTTIME " & intPacketSlotTime.ToString)
                    NonHostCommand("TXDELAY " & (intPacketTXDelay \ 10).ToString)
                    NonHostCommand("MODEM 10")
                ElseIf intPacketAirDataRate = 9600 Then
                    NonHostCommand("FRACK " & intPacket9600Frack.ToString)
                    NonHostCommand("MAXFRAME " & intPacket9600MaxFrames.ToString)
                    NonHostCommand("PACLEN " & intPacket9600MaxFrameSize)
                    NonHostCommand("PERSIST " & intPacket9600Persistance.ToString)
                    NonHostCommand("RETRY " & intPacket9600MaxRetries.ToString)
                    NonHostCommand("SLOTTIME " & intPacket9600SlotTime.ToString)
                    NonHostCommand("TXDELAY " & (intPacket9600TXDelay \ 10).ToString)
                    NonHostCommand("MODEM 16")
                End If
                NonHostCommand("HBAUD " & intPacketAirDataRate.ToString)
                NonHostCommand("MYCALL " & PacketCallsign)
                NonHostCommand("PA")
            End If
            If strPacketTNCModel.StartsWith("PK-88") Then
                ' This block sends fixed link values instead of the user's settings, at 300 ms per
                ' command, so its 72 commands take about 21.6 s. It contains no MYCALL; the final
                ' check below sends one.
                NonHostCommand("3RDPARTY OFF", 300)
                NonHostCommand("8BITCONV ON", 300)
                NonHostCommand("ACKPRIOR OFF", 300)
                NonHostCommand("ACRDISP 0", 300)
                NonHostCommand("ACRPAC OFF", 300)
                NonHostCommand("AFILTER  OFF", 300)
                NonHostCommand("ALFDISP OFF", 300)
                NonHostCommand("ALFPAC OFF", 300)
                NonHostCommand("AUTOBAUD OFF", 300)
                NonHostCommand("AWLEN 8", 300)
                NonHostCommand("AX25L2V2 ON", 300)
                NonHostCommand("AXDELAY 0", 300)
                NonHostCommand("AXHANG 0", 300)
                NonHostCommand("BBSMSGS OFF", 300)
                NonHostCommand("BEACON EVERY 0", 300)
                NonHostCommand("CBELL OFF", 300)
                NonHostCommand("CFROM ALL", 300)
                NonHostCommand("CHCALL OFF", 300)
                NonHostCommand("CHECK 0", 300)
                NonHostCommand("CMSG OFF", 300)
                NonHostCommand("CONMODE TRANS", 300)
                NonHostCommand("CONSTAMP OFF", 300)
                NonHostCommand("CPACTIME OFF", 300)
                NonHostCommand("CUSTOM $0A15", 300)
                NonHostCommand("DAYSTAMP OFF", 300)
                NonHostCommand("DIGIPEAT OFF", 300)
                NonHostCommand("ECHO OFF", 300)
                NonHostCommand("ESCAPE OFF", 300)
                NonHostCommand("FLOW OFF", 300)
                NonHostCommand("FRACK 1", 300)
                NonHostCommand("FULLDUP OFF", 300)
                NonHostCommand("HBAUD 1200", 300)
                NonHostCommand("HID OFF", 300)
                NonHostCommand("ILFPACK OFF", 300)
                NonHostCommand("KISS $00", 300)
                NonHostCommand("MAILDROP OFF", 300)
                NonHostCommand("MAXFRAME 4", 300)
                NonHostCommand("MCON 0", 300)
                NonHostCommand("MDIGI OFF", 300)
                NonHostCommand("MDMON OFF", 300)
                NonHostCommand("MFROM NONE", 300)
                NonHostCommand("MID 0", 300)
                NonHostCommand("MMSG OFF", 300)
                NonHostCommand("MONITOR 0", 300)
                NonHostCommand("MPROTO OFF", 300)
                NonHostCommand("MTO NONE", 300)
                NonHostCommand("MXMIT OFF", 300)
                NonHostCommand("MYALIAS", 300)
                NonHostCommand("NEWMODE OFF", 300)
                NonHostCommand("NOMODE ON", 300)
                NonHostCommand("NUCR OFF", 300)
                NonHostCommand("NULF OFF", 300)
                NonHostCommand("PACLEN 128", 300)
                NonHostCommand("PARITY 0", 300)
                NonHostCommand("PASSALL OFF", 300)
                NonHostCommand("PERSIST 63", 300)
                NonHostCommand("PPERSIST ON", 300)
                NonHostCommand("RAWHDLC OFF", 300)
                NonHostCommand("RELINK OFF", 300)
                NonHostCommand("RESPTIME 0", 300)
                NonHostCommand("RETRY 10", 300)
                NonHostCommand("SLOTTIME 10", 300)
                NonHostCommand("SQUELCH OFF", 300)
                NonHostCommand("TONE 3 ", 300)
                NonHostCommand("TRACE OFF", 300)
                NonHostCommand("TRFLOW OFF", 300)
                NonHostCommand("TXDELAY 40", 300)
                NonHostCommand("TXFLOW OFF", 300)
                NonHostCommand("USERS 1", 300)
                NonHostCommand("WHYNOT OFF", 300)
                NonHostCommand("XFLOW OFF", 300)
                NonHostCommand("XMITOK ON", 300)
            End If
            If strPacketTNCModel.StartsWith("PK-96") Then
                ' Follows the same shape as the block above: common settings, then link values
                ' chosen by rate, then HBAUD and MYCALL.
                NonHostCommand("EXPERT ON", 100)
                NonHostCommand("3RDPARTY OFF", 100)
                NonHostCommand("8BITCONV ON", 100)
                NonHostCommand("ACKPRIOR OFF", 100)
                NonHostCommand("ACRDISP 0", 100)
                NonHostCommand("ACRPAC OFF", 100)
                NonHostCommand("AFILTER  OFF", 100)
                NonHostCommand("ALFDISP OFF", 100)
                NonHostCommand("ALFPAC OFF", 100)
                NonHostCommand("AUTOBAUD OFF", 100)
                NonHostCommand("AWLEN 8", 100)
                NonHostCommand("AX25L2V2 ON", 100)
                NonHostCommand("AXDELAY 0", 100)
                NonHostCommand("AXHANG 0", 100)
                NonHostCommand("BBSMSGS OFF", 100)
                NonHostCommand("BEACON EVERY 0", 100)
                NonHostCommand("CBELL OFF", 100)
                NonHostCommand("CFROM ALL", 100)
                NonHostCommand("CHCALL OFF", 100)
                NonHostCommand("CHECK 0", 100)
                NonHostCommand("CMSG OFF", 100)
                NonHostCommand("CONMODE TRANS", 100)
                NonHostCommand("CONSTAMP OFF", 100)
                NonHostCommand("CPACTIME OFF", 100)
                NonHostCommand("CUSTOM $0A15", 100)
                NonHostCommand("DAYSTAMP OFF", 100)
                NonHostCommand("DIGIPEAT OFF", 100)
                NonHostCommand("ESCAPE OFF", 100)
                NonHostCommand("FLOW OFF", 100)
                NonHostCommand("FULLDUP OFF", 100)
                NonHostCommand("HID OFF", 100)
                NonHostCommand("ILFPACK OFF", 100)
                NonHostCommand("KISS $00", 100)
                NonHostCommand("MAILDROP OFF", 100)
                NonHostCommand("MCON 0", 100)
                NonHostCommand("MDIGI OFF", 100)
                NonHostCommand("MDMON OFF", 100)
                NonHostCommand("MFROM NONE", 100)
                NonHostCommand("MID 0", 100)
                NonHostCommand("MMSG OFF", 100)
                NonHostCommand("MONITOR 0", 100)
                NonHostCommand("MPROTO OFF", 100)
                NonHostCommand("MTO NONE", 100)
                NonHostCommand("MXMIT OFF", 100)
                NonHostCommand("MYALIAS", 100)
                NonHostCommand("NEWMODE OFF", 100)
                NonHostCommand("NOMODE ON", 100)
                NonHostCommand("NUCR OFF", 100)
                NonHostCommand("NULF OFF", 100)
                NonHostCommand("PACTIME 0", 100)
                NonHostCommand("PASSALL OFF", 100)
                NonHostCommand("PPERSIST ON", 100)
                NonHostCommand("RAWHDLC OFF", 100)
                NonHostCommand("RELINK OFF", 100)
                NonHostCommand("RESPTIME 0", 100)
                NonHostCommand("SQUELCH OFF", 100)
                NonHostCommand("TRACE OFF", 100)
                NonHostCommand("TRFLOW OFF", 100)
                NonHostCommand("TXFLOW OFF", 100)
                NonHostCommand("USERS 1", 100)
                NonHostCommand("VHF ON", 100)
                NonHostCommand("WHYNOT OFF", 100)
                NonHostCommand("XFLOW OFF", 100)
                NonHostCommand("XMITOK ON", 100)
                If intPacketAirDataRate = 1200 Then
                    NonHostCommand("FRACK " & intPacketFrack.ToString)
                    NonHostCommand("MAXFRAME " & intPacketMaxFrames.ToString)
                    NonHostCommand("PACLEN " & intPacketMaxFrameSize)
                    NonHostCommand("PERSIST " & intPacketPersistance.ToString)
                    NonHostCommand("RETRY " & intPacketMaxRetries.ToString)
                    NonHostCommand("SLOTTIME " & intPacketSlotTime.ToString)
                    NonHostCommand("TXDELAY " & (intPacketTXDelay \ 10).ToString)
                ElseIf intPacketAirDataRate = 9600 Then
                    NonHostCommand("FRACK " & intPacket9600Frack.ToString)
                    NonHostCommand("MAXFRAME " & intPacket9600MaxFrames.ToString)
                    NonHostCommand("PACLEN " & intPacket9600MaxFrameSize)
                    NonHostCommand("PERSIST " & intPacket9600Persistance.ToString)
                    NonHostCommand("RETRY " & intPacket9600MaxRetries.ToString)
                    NonHostCommand("SLOTTIME " & intPacket9600SlotTime.ToString)
                    NonHostCommand("TXDELAY " & (intPacket9600TXDelay \ 10).ToString)
                End If
                NonHostCommand("HBAUD " & intPacketAirDataRate.ToString)
                NonHostCommand("MYCALL " & PacketCallsign)
            End If

            ' Test to see if initialization succeeded
            objSerialInitializer.strCommandResponse = ""
            ' Between the explicit clear and NonHostCommand's own clear, the 1 s wait below only
            ' sees output from this MYCALL write onward, including anything that arrived during
            ' its 300 ms pause.
            NonHostCommand("MYCALL " & PacketCallsign, 300)
            ' A "?WHAT" or "?BAD" reply fails at once instead of waiting out the full second.
            If Not WaitOnNonHostCommandResponse(1) Then
                objSerialInitializer.strErrorDescription = "Initialization of the packet TNC failed"
                Close()
                Return False
            Else
                objSerialInitializer.strErrorDescription = ""
                Close()
                Return True
            End If

        End Function

        ''' <summary>
        ''' Defaults to a 300 ms pause, longer than the sibling classes' 50 ms. The reply is never
        ''' examined here.
        ''' </summary>
        Private Sub NonHostCommand(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 300)

            objSerialInitializer.strCommandResponse = ""
            Try
                objSerialInitializer.objSerial.Write(strCommand & vbCr)
            Catch ex As Exception
                Exceptions("PacketInitializers.NonHostCommand exception: " & Err.Description, True)
            End Try
            Thread.Sleep(intTimeout)

        End Sub

        ''' <summary>
        ''' Escalates through wake-up attempts and returns True at the first "cmd:" prompt. The
        ''' waits are 1, 1, 2, 2 and 6 s, then eight rounds of '*' (200 ms + 1 s) and CR (1 s), then
        ''' a final 1 s, about 30.6 s in the worst case. An error marker in a reply ends the current
        ''' wait early, so the next step starts at once.
        ''' </summary>
        Private Function RecoverTNC() As Boolean

            Try

                objSerialInitializer.strCommandResponse = ""
                objSerialInitializer.objSerial.Write("*")
                ' wait for response
                If WaitOnNonHostCommandResponse(1) Then Return True

                ' try CTRL-C
                objSerialInitializer.strCommandResponse = ""
                objSerialInitializer.objSerial.Write(Chr(&H3))
                ' wait for response
                If WaitOnNonHostCommandResponse(1) Then Return True
                ' try sending host exit mode
                objSerialInitializer.objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
                ' wait for response
                If WaitOnNonHostCommandResponse(2) Then Return True
                ' try sending KISS exit mode
                objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
                ' wait for response
                If WaitOnNonHostCommandResponse(2) Then Return True

                ' try SCS PTC hack
                objSerialInitializer.strCommandResponse = ""
                ' The two exit writes above do not clear strCommandResponse, so earlier replies
                ' still count during their waits; it is cleared again here. RESTART is written
                ' without a CR.
                objSerialInitializer.objSerial.Write("RESTART")
                ' wait for response
                If WaitOnNonHostCommandResponse(6) Then Return True

                ' try basic commands
                For i As Integer = 1 To 8
                    ' Each round clears before '*' but not before its CR, so the CR's wait can
                    ' still see the reply to '*'.
                    objSerialInitializer.strCommandResponse = ""
                    objSerialInitializer.objSerial.Write("*")
                    Thread.Sleep(200) ' needed for PK-96; works for PK-232
                    ' wait for response
                    If WaitOnNonHostCommandResponse(1) Then Return True
                    objSerialInitializer.objSerial.Write(vbCr)
                    ' wait for response
                    If WaitOnNonHostCommandResponse(1) Then Return True
                Next

                ' try ^C
                objSerialInitializer.objSerial.Write(Chr(&H3))
                ' wait for response
                If WaitOnNonHostCommandResponse(1) Then Return True

            Catch ex As Exception
                Exceptions("PacketInitializers.RecoverTNC exception: " & Err.Description, True)
            End Try

            ' Set only when every step failed or an exception interrupted the chain.
            objSerialInitializer.strErrorDescription = "Unable to recover TNC or TNC not found"
            Return False

        End Function

        ''' <summary>
        ''' The timeout is given in seconds and multiplied by 1000, so 2 gives a 2000 ms window
        ''' polled every 50 ms. Error markers are tested before the prompt, so a reply containing
        ''' both "?BAD" and "cmd:" returns False.
        ''' </summary>
        Private Function WaitOnNonHostCommandResponse(Optional ByVal intTimeoutSeconds As Integer = 1) As Boolean

            Dim dtmStart As DateTime = Now
            Do While dtmStart.AddMilliseconds(intTimeoutSeconds * 1000) > Now
                If objSerialInitializer.strCommandResponse <> "" Then
                    If objSerialInitializer.strCommandResponse.ToUpper.IndexOf("?WHAT") <> -1 _
                        Or objSerialInitializer.strCommandResponse.ToUpper.IndexOf("?BAD") <> -1 Then
                        Exit Do
                    ElseIf objSerialInitializer.strCommandResponse.ToLower.IndexOf("cmd:") <> -1 Then
                        Return True
                    End If
                End If
                Thread.Sleep(50)
            Loop

            Return False

        End Function

    End Class

    ''' <summary>
    ''' Does all of its configuration inside RecoverTNC. It writes the exit bytes and a bare CR,
    ''' runs model commands chosen by substrings of strPacketTNCType, checks for a "CMD" prompt, and
    ''' then turns KISS on and restarts. InitializeTNC only opens the port, calls RecoverTNC and
    ''' closes.
    ''' </summary>
    Private Class KenwoodInitializer

        ''' <summary>
        ''' Written raw at the start of RecoverTNC, before the exit-KISS bytes, with a 100 ms pause
        ''' after each sequence.
        ''' </summary>
        Private bytKenwoodExitConv() As Byte = {3, 3, 3}
        Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0, 13}

        Public strErrorDescription As String = ""
        Private objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If Not objSerialInitializer Is Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub

        Public Function ErrorDescription() As String
            If Not objSerialInitializer Is Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function

        ''' <summary>
        ''' The only failure text comes from RecoverTNC when no prompt appears. Success is returned
        ''' once the final RESTART has been written.
        ''' </summary>
        Public Function InitializeTNC() As Boolean
            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer.blnInitOK = False Then Return False

            ' Attempt to recover TNC
            If Not RecoverTNC() Then
                Exceptions("{[PacketHostInitializer.InitializeTNC] '" & strPacketTNCModel & "' RecoverTNC returned " & objSerialInitializer.strErrorDescription, False)
                Close()
                Return False
            End If

            Close()
            Return True

        End Function

        ''' <summary>
        ''' Clears strCommandResponse, writes the command plus CR, and always sleeps intTimeout ms;
        ''' write failures are only logged.
        ''' </summary>
        Private Sub Command(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 50)
            objSerialInitializer.strCommandResponse = ""
            Try
                objSerialInitializer.objSerial.Write(strCommand & vbCr)
            Catch ex As Exception
                Exceptions("PacketInitializers.Command exception: " & Err.Description, True)
            End Try
            Thread.Sleep(intTimeout)
        End Sub

        Private Function RecoverTNC() As Boolean

            Try
                objSerialInitializer.objSerial.Write(bytKenwoodExitConv, 0, bytKenwoodExitConv.Length)
                Thread.Sleep(100)
                objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
                Thread.Sleep(100)
                ' The bare CR comes before the model commands. The model tests below are separate
                ' case-sensitive Contains checks, so a type naming several models runs each
                ' matching branch, and one naming none goes straight to the prompt check.
                Command("", 50)


                ' Kenwood TH-D7
                If strPacketTNCType.Contains("TH-D7") Then
                    Command("TC 1", 50)
                    Command("TNC 2")
                    ' A type containing "A-Band" selects 0 in BC and DTB; any other type selects
                    ' 1.
                    If strPacketTNCType.Contains("A-Band") Then
                        Command("BC 0")
                        Command("DTB 0")
                    Else
                        Command("BC 1")
                        Command("DTB 1")
                    End If
                    Command("TC 0", 1500)
                    ' Only this branch sends TXDELAY, integer-divided by 10, so 300 becomes
                    ' TXDELAY 30.
                    Command("TXDELAY " & (intPacketTXDelay \ 10).ToString)
                End If
                ' Kenwood TM-D700
                If strPacketTNCType.Contains("TM-D700") Then
                    Command("TC 1")
                    Command("TNC 2")
                    If strPacketTNCType.Contains("A-Band") Then
                        Command("BC 0,0")
                        Command("DTB 0")
                    Else
                        Command("BC 1,1")
                        Command("DTB 1")
                    End If
                    Command("TC 0", 1500)
                End If

                ' Kenwood TM-D710
                If strPacketTNCType.Contains("TM-D710") Then
                    Command("TC 1")
                    ' TN is sent with 1000 ms pauses, and TC 1 is repeated between the two TN
                    ' commands.
                    Command("TN 1,0", 1000)
                    Command("TC 1")
                    If strPacketTNCType.Contains("A-Band") Then
                        Command("TN 2,0", 1000)
                    Else
                        Command("TN 2,1", 1000)
                    End If
                End If

                ' Kenwood TS-2000
                If strPacketTNCType.Contains("TS-2000") Then
                    Command("TC 1")
                    Command("TC 0", 1000)
                End If

                ' Clears strCommandResponse, so the loop below only accepts a "CMD" that arrives
                ' after this last CR.
                Command("", 50)

                Dim dtmStart As DateTime
                dtmStart = Now
                ' The deadline is tested first on each pass. After 2 s without "CMD" (matched in
                ' any case through ToUpper) it sets the error text and returns False.
                Do
                    If dtmStart.AddSeconds(2) <= Now Then
                        objSerialInitializer.strErrorDescription = "Unable to Initialize TNC or TNC not found"
                        Return False
                    End If
                    If objSerialInitializer.strCommandResponse <> "" Then
                        If objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") Then
                            Exit Do
                        End If
                    End If
                    Thread.Sleep(50)
                Loop

                ' These four commands get 50 ms each and their replies are never read; True
                ' follows regardless of how the modem answers.
                Command("MONITOR OFF", 50)
                Command("HBAUD " & intPacketAirDataRate.ToString, 50)
                Command("KISS ON", 50)
                Command("RESTART", 50)

                Return True

            Catch ex As Exception
                Exceptions("PacketInitializers.RecoverTNC exception: " & Err.Description, True)
                Return False
            End Try

        End Function

    End Class

    ''' <summary>
    ''' A shorter form of the same recovery: exit-KISS bytes, a bare CR, and a 2 s wait for "CMD",
    ''' followed by MONITOR OFF, KISS ON and RESTART at 50 ms each. InitializeTNC wraps the whole
    ''' sequence in a Try and closes the port on both normal outcomes.
    ''' </summary>
    Private Class TAPRTNC2Initializer

        Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0, 13}

        Public strErrorDescription As String = ""
        Private objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If Not objSerialInitializer Is Nothing Then
                Try
                    strErrorDescription = objSerialInitializer.strErrorDescription
                    objSerialInitializer.Close()
                Catch ex As Exception
                End Try
                objSerialInitializer = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Returns the live text while the SerialPortInitializer exists, otherwise the copy kept by
        ''' Close.
        ''' </summary>
        Public Function ErrorDescription() As String
            If Not objSerialInitializer Is Nothing Then
                Try
                    Return objSerialInitializer.strErrorDescription
                Catch ex As Exception
                End Try
            End If
            Return strErrorDescription
        End Function

        Public Function InitializeTNC() As Boolean

            Try
                objSerialInitializer = New SerialPortInitializer
                ' Returns False before any write if the port did not open, leaving the
                ' open-failure text for ErrorDescription.
                If objSerialInitializer.blnInitOK = False Then Return False

                ' Attempt to recover TNC
                If Not RecoverTNC() Then
                    Exceptions("{[PacketHostInitializer.InitializeTNC] '" & strPacketTNCModel & "' RecoverTNC returned " & objSerialInitializer.strErrorDescription, False)
                    Close()
                    Return False
                End If

                Close()
                Return True
            Catch ex As Exception
                Exceptions("{[PacketHostInitializer.InitializeTNC 2] '" & strPacketTNCModel & "' RecoverTNC returned " & objSerialInitializer.strErrorDescription, False)
                Return False
            End Try

        End Function

        Private Sub Command(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 50)
            objSerialInitializer.strCommandResponse = ""
            Try
                objSerialInitializer.objSerial.Write(strCommand & vbCr)
            Catch ex As Exception
                Exceptions("PacketInitializers.Command exception: " & Err.Description, True)
            End Try
            Thread.Sleep(intTimeout)
        End Sub

        Private Function RecoverTNC() As Boolean

            Try
                objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
                Thread.Sleep(100)
                ' Command clears strCommandResponse, so only a reply to this bare CR can satisfy
                ' the loop below.
                Command("", 50)

                Dim dtmStart As DateTime
                dtmStart = Now
                Do
                    If dtmStart.AddSeconds(2) <= Now Then
                        objSerialInitializer.strErrorDescription = "Unable to Initialize TNC or TNC not found"
                        Return False
                    End If
                    If objSerialInitializer.strCommandResponse <> "" Then
                        If objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") Then
                            Exit Do
                        End If
                    End If
                    Thread.Sleep(50)
                Loop

                ' These three commands use the 50 ms default and are not checked; True follows
                ' once they have been written.
                Command("MONITOR OFF")
                Command("KISS ON")
                Command("RESTART")

                Return True

            Catch ex As Exception
                Exceptions("PacketInitializers.RecoverTNC exception: " & Err.Description, True)
                Return False
            End Try

        End Function

    End Class

    ''' <summary>
    ''' Uses the same recovery and prompt check as the class above, but its only setting is USBKISS
    ''' ON, sent without reading the reply.
    ''' </summary>
    Private Class OpenTrackerInitializer

        Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0, 13}

        Public strErrorDescription As String = ""
        Private objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If Not objSerialInitializer Is Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub

        Public Function ErrorDescription() As String
            If Not objSerialInitializer Is Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function

        Public Function InitializeTNC() As Boolean
            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer.blnInitOK = False Then Return False

            ' Attempt to recover TNC
            If Not RecoverTNC() Then
                Exceptions("{[PacketHostInitializer.InitializeTNC] '" & strPacketTNCModel & "' RecoverTNC returned " & objSerialInitializer.strErrorDescription, False)
                Close()
                Return False
            End If

            Close()
            Return True

        End Function

        Private Sub Command(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 50)
            objSerialInitializer.strCommandResponse = ""
            Try
                objSerialInitializer.objSerial.Write(strCommand & vbCr)
            Catch ex As Exception
                Exceptions("PacketInitializers.Command exception: " & Err.Description, True)
            End Try
            Thread.Sleep(intTimeout)
        End Sub

        Private Function RecoverTNC() As Boolean

            Try
                objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
                Thread.Sleep(100)
                ' Command clears strCommandResponse, so the 2 s loop below only accepts a "CMD"
                ' that arrives after this bare CR.
                Command("", 50)

                Dim dtmStart As DateTime
                dtmStart = Now
                Do
                    If dtmStart.AddSeconds(2) <= Now Then
                        objSerialInitializer.strErrorDescription = "Unable to Initialize TNC or TNC not found"
                        Return False
                    End If
                    If objSerialInitializer.strCommandResponse <> "" Then
                        If objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") Then
                            Exit Do
                        End If
                    End If
                    Thread.Sleep(50)
                Loop

                ' Written with the 50 ms default; True is returned without any reply check.
                Command("USBKISS ON")

                Return True

            Catch ex As Exception
                Exceptions("PacketInitializers.RecoverTNC exception: " & Err.Description, True)
                Return False
            End Try

        End Function

    End Class

    ''' <summary>
    ''' Opens its own SerialPort with the same line settings and retry loop as
    ''' SerialPortInitializer, writes the exit-KISS bytes followed by a WriteLine, and closes the
    ''' port again. No DataReceived handler is attached and nothing is read, so the modem's reply is
    ''' never checked.
    ''' </summary>
    Public Shared Sub ExitKiss()

        Dim port As New IO.Ports.SerialPort
        Dim exitKissMode() As Byte = {&HC0, &HFF, &HC0}

        Try
            ' Set the connection params above, but keep it closed in case the connect fails
            port.PortName = strPacketTNCSerialPort
            port.BaudRate = intPacketSerialPortBaud
            port.DataBits = 8
            port.StopBits = IO.Ports.StopBits.One
            port.Parity = IO.Ports.Parity.None
            port.Handshake = IO.Ports.Handshake.None
            port.RtsEnable = True
            port.DtrEnable = True

            ' Open up the connection
            Dim strErrorText As String = ""
            ' Follows the same retry rules as SerialPortInitializer: up to intCOMopenTries
            ' attempts, intCOMopenDelay ms after each failure, and only the last exception's text
            ' kept.
            For i As Integer = 1 To intCOMopenTries
                strErrorText = ""
                Try
                    RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "?")
                    port.Open()
                    RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "+")
                    If port.IsOpen Then Exit For
                    Thread.Sleep(500)
                    If port.IsOpen Then Exit For
                Catch ex As Exception
                    strErrorText = Err.Description
                    RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "!X")
                End Try
                Thread.Sleep(intCOMopenDelay)
            Next
            If Not port.IsOpen Then
                ' A "TCP" port name, compared case-insensitively, suppresses the log, but the port
                ' is still disposed and nothing is sent.
                If strPacketTNCSerialPort <> "TCP" Then
                    If strErrorText <> "" Then
                        Exceptions("[PacketHost.New 1] Failed to open serial port on " & strPacketTNCSerialPort & ": " & strErrorText, True)
                    Else
                        Exceptions("[PacketHost.New 1] Failed to open serial port on " & strPacketTNCSerialPort, True)
                    End If
                End If
                Try
                    port.Dispose()
                    RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "-")
                Catch ex As Exception
                End Try
                port = Nothing
                ' Exit Try leaves the outer Try, so the write and the close below are skipped.
                Exit Try
            End If

            ' Set up to send
            port.WriteTimeout = 1000

            ' Send it
            Try
                ' With the 1000 ms WriteTimeout set above, a write that cannot finish throws a
                ' TimeoutException, which is logged here. WriteLine("") sends the port's NewLine,
                ' which defaults to a line feed.
                port.Write(exitKissMode, 0, exitKissMode.Length)
                port.WriteLine("")
            Catch ex As Exception
                Exceptions("[PacketInitializers.ExitKiss] Error writing exit KISS mode: " & Err.Description, False)
            End Try

            ' Close the connection.  We reopen for the actual use.
            Try
                ' Close and Dispose failures are ignored, and the diagnostic record is skipped if
                ' Dispose throws.
                port.Close()
                Try
                    port.Dispose()
                    RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "-")
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try
            port = Nothing

        Catch ex As Exception
            ' Reached if setting a port property throws before the open loop; the port is then
            ' disposed quietly.
            Try
                port.Dispose()
                RecordSerialPortDiagnostic("PK", strPacketTNCSerialPort, "-")
            Catch ex2 As Exception
            End Try
            port = Nothing
        End Try

    End Sub

End Class

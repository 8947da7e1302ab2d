Option Compare Text

''' <summary>
''' Holds one serial port at a time. InitializeTNC opens it, RecoverTNC and UserCommand write to it,
''' and DataReceivedEvent appends incoming text to strCommandResponse. The writers clear that text,
''' wait for a fixed time, then read it to see the modem's answer.
''' </summary>
Public Class RPRInitializer

    Const ESC As Char = Chr(27)
    ''' <summary>
    ''' Written raw by RecoverTNC after the repeated single-byte writes get a reply.
    ''' </summary>
    Private bytExitHostMode() As Byte = {0, 1, 5, 74, 72, 79, 83, 84, 48}
    ''' <summary>
    ''' Written raw by RecoverTNC before the echo command, ahead of the "***" probe.
    ''' </summary>
    Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0, &HD}
    ''' <summary>
    ''' Filled only by DataReceivedEvent on the port's event thread and cleared by the senders.
    ''' There is no lock, so a response is whatever text arrived between a clear and the next check.
    ''' </summary>
    Private strCommandResponse As String = ""
    Private strErrorDescription As String = ""
    Private strTargetResponse As String = ""
    Private WithEvents objSerial As System.IO.Ports.SerialPort

    ''' <summary>
    ''' Closes the port and records a "-" diagnostic after disposing it, with a one-second pause
    ''' before disposal. Every failure is swallowed, so objSerial always ends as Nothing.
    ''' </summary>
    Public Sub Close()

        If objSerial IsNot Nothing Then
            Try
                If objSerial.IsOpen = True Then objSerial.Close()
                System.Threading.Thread.Sleep(1000)
                Try : objSerial.Dispose() : Globals.RecordSerialPortDiagnostic("RPR", Globals.strRPRTNCSerialPort, "-") : Catch : End Try
            Catch : End Try
            objSerial = Nothing
        End If

    End Sub

    Private Sub DataReceivedEvent(ByVal s As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)

        Try
            If Not objSerial Is Nothing Then
                If objSerial.IsOpen = True Then
                    ' Reads exactly the bytes counted at this moment. If none are waiting, the
                    ' buffer has length zero and nothing is appended. A short read is logged, but
                    ' the whole buffer is still converted.
                    Dim intOctetsAvailable As Integer = objSerial.BytesToRead
                    Dim strBuffer(intOctetsAvailable - 1) As Byte
                    If objSerial.Read(strBuffer, 0, intOctetsAvailable) <> intOctetsAvailable Then
                        Globals.Exceptions("[RPRInitializer.DataReceivedEvent] Byte count received does not match byte count expected", False)
                    End If
                    ' Each chunk is trimmed before it is appended, so whitespace and line ends at
                    ' chunk edges are lost. The searches for "***" and "CHANNEL" run on the joined
                    ' text.
                    Dim strChunk As String = Globals.GetString(strBuffer, 0, -1).Trim()
                    Dim strOld As String
                    Do
                        strOld = strCommandResponse
                    Loop While Threading.Interlocked.CompareExchange(strCommandResponse, strOld & strChunk, strOld) IsNot strOld
                End If
            End If
        Catch
            Globals.Exceptions("RPRInitializer.DataReceivedEvent exception: " & Err.Description, True)
        End Try

    End Sub

    Public Function ErrorDescription() As String

        Return strErrorDescription

    End Function

    ''' <summary>
    ''' Returns True only when the modem's reply after the final S1 contains "CHANNEL". Failing to
    ''' open, recover or answer returns False. ErrorDescription is set only when opening throws.
    ''' </summary>
    Public Function InitializeTNC() As Boolean

        ' Drops any port left from an earlier call, so the setup below starts from a fresh object.
        If objSerial IsNot Nothing Then
            Try
                If objSerial.IsOpen = True Then objSerial.Close()
                Try : objSerial.Dispose() : Catch : End Try
            Catch
            End Try
            objSerial = Nothing
        End If

        Try

            objSerial = New System.IO.Ports.SerialPort
            AddHandler objSerial.DataReceived, AddressOf DataReceivedEvent
            objSerial.PortName = Globals.strRPRTNCSerialPort
            objSerial.ReceivedBytesThreshold = 1
            objSerial.BaudRate = Globals.intRPRSerialPortBaud
            objSerial.DataBits = 8
            objSerial.StopBits = IO.Ports.StopBits.One
            objSerial.Parity = IO.Ports.Parity.None
            objSerial.Handshake = IO.Ports.Handshake.None
            objSerial.RtsEnable = True
            objSerial.DtrEnable = True

            ' Tries Open up to five times, 90 ms apart, recording "?" before and "+" after each
            ' try. If Open throws, control jumps to the Catch below instead of retrying.
            For intPtr As Integer = 1 To 5
                Globals.RecordSerialPortDiagnostic("RPR", Globals.strRPRTNCSerialPort, "?")
                objSerial.Open()
                Globals.RecordSerialPortDiagnostic("RPR", Globals.strRPRTNCSerialPort, "+")
                If objSerial.IsOpen = True Then Exit For
                System.Threading.Thread.Sleep(90)
            Next
            If objSerial.IsOpen = False Then
                Globals.queTNCEvents.Enqueue("*** Failed to open serial port on " & Globals.strRPRTNCSerialPort & ". Port may be in use by another application." & vbCr)
                Exceptions("[RPRInitializer.InitilizeTNC A] Failed to open serial port on " & Globals.strRPRTNCSerialPort, False)
                Try : objSerial.Dispose() : Catch : End Try
                objSerial = Nothing
                Return False
            End If

        Catch
            Globals.queTNCEvents.Enqueue("*** Failed to open serial port on " & Globals.strRPRTNCSerialPort & ". Port may be in use by another application." & vbCr)
            strErrorDescription = Err.Description
            Exceptions("[RPRInitilizer.InitilizeTNC B] " & Err.Description, True)
            Try : objSerial.Dispose() : Catch : End Try
            objSerial = Nothing
            Return False
        End Try


        ' Allows up to three recovery attempts. After the third failure it gives up without
        ' sending any parameters.
        If RecoverTNC() = False Then
            If RecoverTNC() = False Then
                If RecoverTNC() = False Then
                    Exceptions("{[RPRInitializer.InitializeTNC C] SCS Tracker RecoverTNC() returned False", False)
                    Return False
                End If
            End If
        End If

        ' Set TNC parameters
        UserCommand("S0")
        UserCommand("A0")
        UserCommand("E0")
        UserCommand("F150")
        UserCommand("I" & Globals.strMyCallsign)
        UserCommand("MN")
        UserCommand("O2")
        UserCommand("P32")
        ' The delay is sent in tens using integer division, so 250 becomes T25 and 255 also
        ' becomes T25.
        UserCommand("T" & (Globals.intRPRTXDelay \ 10).ToString)
        UserCommand("%XR" & Globals.intRPRTXLevel.ToString)
        UserCommand("W10")
        UserCommand("R1")
        UserCommand("Y1")
        UserCommand("Z0")
        UserCommand("@D0")
        UserCommand("@F0")
        UserCommand("@I60")
        UserCommand("@T2150")
        UserCommand("@T318000")
        UserCommand("@U0")
        UserCommand("@V0")
        UserCommand("%A0")
        UserCommand("%BR300")
        UserCommand("%F1500")

        ' UserCommand clears the response itself. The 20 ms inside UserCommand plus the 300 ms
        ' here is all the time the modem gets to answer S1.
        strCommandResponse = ""
        UserCommand("S1")
        System.Threading.Thread.Sleep(300)
        If strCommandResponse.IndexOf("CHANNEL") <> -1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sends ESC, the command and a carriage return, then waits 20 ms. Nothing is read back here,
    ''' so callers that need the reply inspect strCommandResponse afterwards. Write errors are
    ''' logged, not raised.
    ''' </summary>
    Private Sub UserCommand(ByVal strCommand As String)

        strCommandResponse = ""
        Try
            objSerial.Write(ESC & strCommand & vbCr)
        Catch
            Globals.Exceptions("RPRInitializer.UserCommand exception: " & Err.Description, True)
        End Try
        System.Threading.Thread.Sleep(20)

    End Sub

    ''' <summary>
    ''' First sends "***" and returns True if it is echoed within about one second. Otherwise it
    ''' writes single 0x01 bytes until any text arrives, then sends the exit sequence and returns
    ''' True without checking a reply. An exception falls through to the default False.
    ''' </summary>
    Private Function RecoverTNC() As Boolean

        Try

            UserCommand("S1")   ' Turn on visibility of commands (strCommandResponse)
            UserCommand("D")    ' Go to command mode
            UserCommand("D")    ' Go to command mode

            objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
            System.Threading.Thread.Sleep(100)
            objSerial.Write(ESC & "E1" & vbCr)  ' Echo command characters
            System.Threading.Thread.Sleep(50)

            ' Cleared so the watchdog loop below only sees replies to the "***" line.
            strCommandResponse = ""
            objSerial.Write("***" & vbCr)
            System.Threading.Thread.Sleep(50)
            Dim dtmWatchdog As Date
            dtmWatchdog = Now
            Do
                If dtmWatchdog.AddSeconds(1) <= Now Then
                    ' No response. Go to brute force.
                    Exit Do
                End If
                If strCommandResponse <> "" Then
                    If strCommandResponse.IndexOf("***") <> -1 Then
                        Return True
                    End If
                End If
                System.Threading.Thread.Sleep(50)
            Loop

            ' Send 00000001
            Dim bytOneByte() As Byte = {&H1}
            ' At worst this takes about 256 × 20 ms, a little over five seconds, before returning
            ' False.
            For bytPtr As Integer = 1 To 256
                strCommandResponse = ""
                objSerial.Write(bytOneByte, 0, 1)
                System.Threading.Thread.Sleep(20)
                If strCommandResponse <> "" Then
                    Exit For
                End If
                If bytPtr = 256 Then
                    ' No joy!
                    Return False
                End If
            Next

            strCommandResponse = ""
            objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
            System.Threading.Thread.Sleep(50)

            Return True ' for sanity

        Catch
            Globals.Exceptions("RPRInitializer.RecoverTNC exception: " & Err.Description, True)
        End Try

    End Function

End Class

' Opens a serial link to a TNC, forces the device back into a known command state and then
' configures it with a fixed series of escape-prefixed commands. InitializeTNC builds and opens
' the port, calls RecoverTNC up to three times, sends the settings through UserCommand and reports
' success only if the final reply contains "CHANNEL". Replies arrive on the port's DataReceived
' thread and are appended to strCommandResponse. The sending methods clear that buffer and poll it
' after fixed sleeps, so commands must go out one at a time from a single caller.
Option Compare Text

Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class RPRInitializer

    Private Const ESC As Char = Chr(27)
    ''' <summary>
    ''' Raw byte sequences that RecoverTNC writes as they stand, without the ESC prefix or CR that
    ''' UserCommand adds.
    ''' </summary>
    Private bytExitHostMode() As Byte = {0, 1, 5, 74, 72, 79, 83, 84, 48}
    Private bytExitKissMode() As Byte = {192, 255, 192, 13}

    ''' <summary>
    ''' Shared between the receive thread, which appends to it, and the sending methods, which clear
    ''' it and search it.
    ''' </summary>
    Private strCommandResponse As String = ""
    Private strErrorDescription As String = ""
    Private strTargetResponse As String = ""

    Private WithEvents objSerial As SerialPort

    ''' <summary>
    ''' Waits one second after closing before disposing; does nothing when no port exists.
    ''' </summary>
    Public Sub Close()

        If objSerial Is Nothing = False Then
            If objSerial.IsOpen Then objSerial.Close()
            Thread.Sleep(1000)
            objSerial.Dispose()
            objSerial = Nothing
        End If

    End Sub

    Private Sub DataReceivedEvent(s As Object, e As SerialDataReceivedEventArgs)

        If objSerial Is Nothing = False Then
            If objSerial.IsOpen Then
                Dim intBytesToRead As Integer = objSerial.BytesToRead
                ' When BytesToRead is zero this gives an empty array and a zero-length read.
                Dim bytReceived(intBytesToRead - 1) As Byte
                Dim intBytesRead As Integer = objSerial.Read(bytReceived, 0, intBytesToRead)
                If intBytesToRead <> intBytesRead Then Exceptions("[RPRInitializer.DataReceivedEvent] Byte count received does not match byte count expected")
                ' Each chunk is trimmed on its own, so line ends and spaces at chunk edges are
                ' dropped before joining.
                Dim strChunk As String = GetString(bytReceived).Trim
                Dim strOld As String
                ' Compare-and-swap append: if a sender cleared or changed the buffer between the
                ' read and the swap, the loop retries against the new value, so no chunk is lost
                ' or written over a clear.
                Do
                    strOld = strCommandResponse
                Loop While Threading.Interlocked.CompareExchange(strCommandResponse, strOld & strChunk, strOld) IsNot strOld
            End If
        End If

    End Sub

    Function ErrorDescription() As String

        Return (strErrorDescription)

    End Function

    Public Function InitializeTNC() As Boolean

        ' Any earlier port is discarded so every initialization starts from a fresh object.
        If objSerial Is Nothing = False Then
            If objSerial.IsOpen Then objSerial.Close()
            objSerial.Dispose()
            objSerial = Nothing
        End If

        Try
            objSerial = New SerialPort

            AddHandler objSerial.DataReceived, AddressOf DataReceivedEvent
            objSerial.PortName = strRPRTNCSerialPort
            ' A threshold of one raises DataReceived for every arriving byte.
            objSerial.ReceivedBytesThreshold = 1
            objSerial.BaudRate = intRPRSerialPortBaud
            objSerial.DataBits = 8
            objSerial.StopBits = StopBits.One
            objSerial.Parity = Parity.None
            objSerial.Handshake = Handshake.None
            objSerial.RtsEnable = True
            objSerial.DtrEnable = True

            ' Open throws when the port is unavailable, which goes to the Catch block; the retry
            ' only covers an Open that returns without opening.
            For intCount As Integer = 1 To 5
                objSerial.Open()
                If objSerial.IsOpen = True Then
                    Exit For
                Else
                    Thread.Sleep(90)
                End If
            Next

            If objSerial.IsOpen = False Then
                queTNCEvents.Enqueue("*** Failed to open serial port on " & strRPRTNCSerialPort & ". Port may be in use by another application." & vbCr)
                Exceptions("[RPRInitializer.InitilizeTNC A] Failed to open serial port on " & strRPRTNCSerialPort)
                objSerial.Dispose()
                objSerial = Nothing
                Return (False)
            End If

        Catch
            queTNCEvents.Enqueue("*** Failed to open serial port on " & strRPRTNCSerialPort & ". Port may be in use by another application." & vbCr)
            strErrorDescription = Err.Description
            Exceptions("[RPRInitilizer.InitilizeTNC B] " & Err.Description, True)
            objSerial.Dispose()
            objSerial = Nothing
            Return (False)
        End Try

        ' Up to three recovery attempts before giving up.
        If RecoverTNC() = False Then
            If RecoverTNC() = False Then
                If RecoverTNC() = False Then
                    Exceptions("{[RPRInitializer.InitializeTNC C] SCS Tracker RecoverTNC() returned False")
                    Return False
                End If
            End If
        End If

        'Turn off voice identifier
        UserCommand("S0")
        'Allow asterisk commands
        UserCommand("A0")
        'Set echo mode off
        UserCommand("E0")
        'Set mark/space filters to widest setting
        UserCommand("F150")
        'Set callsign
        UserCommand("I" & strMyCallsign)
        'Set Modem to Packet
        UserCommand("MN")
        'Set to new Command/Response
        UserCommand("O2")
        UserCommand("P32")
        ' Integer division, so a delay of 250 or 259 both send "T25".
        UserCommand("T" & (intRPRTXDelay \ 10).ToString)
        UserCommand("%XR" & intRPRTXLevel.ToString)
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
        strCommandResponse = ""
        UserCommand("S1")
        ' Waits for the reply to the final S1; only a reply containing "CHANNEL" counts as
        ' success.
        Thread.Sleep(300)
        If strCommandResponse.IndexOf("CHANNEL") <> -1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sends ESC, the command and CR, then pauses 20 ms without reading or checking any reply.
    ''' </summary>
    Private Sub UserCommand(ByVal strCommand As String)

        strCommandResponse = ""
        objSerial.Write(ESC & strCommand & vbCr)
        Thread.Sleep(20)

    End Sub

    Private Function RecoverTNC() As Boolean

        UserCommand("S1")
        UserCommand("D")
        UserCommand("D")
        ' The KISS exit frame is written, then echo is turned on so the next probe comes back if
        ' the device is in command mode.
        objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
        Thread.Sleep(100)
        objSerial.Write(ESC & "E1" & vbCr)
        Thread.Sleep(50)
        strCommandResponse = ""
        objSerial.Write("***" & vbCr)
        Thread.Sleep(50)
        Dim dteWait As Date = Now
        ' Polls for about one second of wall-clock time for the echoed "***".
        Do Until dteWait.AddSeconds(1) <= Now
            If strCommandResponse <> "" Then
                If strCommandResponse.IndexOf("***") <> -1 Then
                    Return (True)
                End If
            End If
            Thread.Sleep(50)
        Loop

        ' With no echo, a single byte of value 1 is sent up to 256 times, 20 ms apart, until any
        ' reply appears; 256 silent tries return False.
        Dim bytCodes() As Byte = {1}
        Dim intCount As Integer = 1
        Do
            strCommandResponse = ""
            objSerial.Write(bytCodes, 0, 1)
            Thread.Sleep(20)
            If strCommandResponse <> "" Then Exit Do
            If intCount = 256 Then Return (False)
            intCount += 1
        Loop

        strCommandResponse = ""
        ' The host-mode exit sequence is sent and success is returned without checking its reply.
        objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
        Thread.Sleep(50)
        Return (True)

    End Function

End Class

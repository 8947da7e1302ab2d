' Opens a serial link to a packet TNC, brings the TNC back to its text command prompt from
' whatever mode it was left in, and then sends a fixed series of configuration commands. Bytes
' arriving on the port are appended by the DataReceived handler to a shared response string. Each
' outgoing command clears that string first. WaitOnNonHostCommandResponse then polls the string
' for a "cmd:" prompt or an error reply. InitializeTNC drives the whole sequence, and Close
' releases the port.
Option Compare Text
Option Strict On
Option Explicit On

Imports System.IO.Ports

Public Class PacketHostInitializer
    Private Const COMMAND As Byte = &H4F 'O
    Private Const ETB As Byte = &H17 '<ETB>
    Private Const SOH As Byte = &H1 '<SOH>

    ''' <summary>
    ''' This host-mode exit frame starts with two SOH bytes and ends with ETB. RecoverTNC sends it
    ''' in case the TNC was left in host mode.
    ''' </summary>
    Private bytExitHostMode() As Byte = New Byte() {SOH, SOH, COMMAND, &H48, &H4F, &H4E, ETB} 'H O N

    ''' <summary>
    ''' This is the KISS return sequence: FEND (0xC0), command 0xFF, FEND. It drops a TNC out of
    ''' KISS mode.
    ''' </summary>
    Private bytExitKissMode() As Byte = New Byte() {&HC0, &HFF, &HC0}

    ''' <summary>
    ''' The serial event thread appends to this buffer, and the calling thread clears it before each
    ''' command. Appends and clears are taken under objResponseLock.
    ''' </summary>
    Private strCommandResponse As String = ""
    Private objResponseLock As New Object

    Private Sub ClearCommandResponse()
        SyncLock objResponseLock
            strCommandResponse = ""
        End SyncLock
    End Sub

    Private strErrorDescription As String = ""
    Private WithEvents objSerial As SerialPort
    Public Sub Close()
        If objSerial IsNot Nothing Then
            If objSerial.IsOpen Then
                objSerial.Close()
            End If
            objSerial.Dispose()
            objSerial = Nothing
        End If
    End Sub

    ''' <summary>
    ''' This handler runs on the serial port's event thread. It reads exactly the count reported by
    ''' BytesToRead and appends the decoded text to the shared buffer.
    ''' </summary>
    Private Sub DataReceivedEvent(ByVal s As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)
        Dim bytData As Byte()
        Dim intBytesRead As Integer
        Dim intBytesExpected As Integer

        If objSerial Is Nothing Then Exit Sub
        If objSerial.IsOpen = False Then Exit Sub

        intBytesExpected = objSerial.BytesToRead()
        ReDim bytData(0 To intBytesExpected - 1)
        intBytesRead = objSerial.Read(bytData, 0, intBytesExpected)
        ' A short read is only logged; whatever was read is still appended below.
        If intBytesRead <> intBytesExpected Then Exceptions("[PacketHost.DataReceivedEvent] Byte count received does not match byte count expected")
        SyncLock objResponseLock
            strCommandResponse &= GetString(bytData, 0, -1)
        End SyncLock

    End Sub

    Public Function ErrorDescription() As String
        Return strErrorDescription
    End Function

    ''' <summary>
    ''' Any existing port is disposed first, so calling this again starts from a fresh port. It
    ''' returns False if the port fails to open, if recovery fails, or if the final reply check
    ''' fails; an open failure also queues an event message.
    ''' </summary>
    Public Function InitializeTNC() As Boolean
        If objSerial IsNot Nothing Then
            If objSerial.IsOpen Then
                objSerial.Close()
            End If
            objSerial.Dispose()
            objSerial = Nothing
        End If


        Try
            objSerial = New SerialPort
            AddHandler objSerial.DataReceived, AddressOf DataReceivedEvent
            objSerial.PortName = strPacketTNCSerialPort
            ' A threshold of 1 raises DataReceived as soon as any byte arrives.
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
            ' This records the description of the exception caught by the unqualified Catch.
            strErrorDescription = Err.Description
            Exceptions("[PacketHost.OpenSerialPortHostMode] " & Err.Description)
            objSerial.Dispose()
            objSerial = Nothing
            Return False
        End Try

        ' Recovery has to reach the "cmd:" prompt before any text commands are sent.
        If RecoverTNC() = False Then
            Exceptions("{[PacketHostInitializer.InitializeTNC] '" & strPacketTNCModel & "' RecoverTNC returned False")
            Return False
        End If

        ' RESET is given 2000 ms. A "*" and a 600 ms pause follow before configuration starts.
        NonHostCommand("RESET", 2000)
        objSerial.Write("*")
        Threading.Thread.Sleep(600)

        NonHostCommand("EXPERT ON")
        NonHostCommand("8BITCONV ON")
        NonHostCommand("ACRPAC OFF")
        NonHostCommand("ALFDISP OFF")
        NonHostCommand("ALFPACK OFF")
        NonHostCommand("AWLEN 8")
        NonHostCommand("CONMODE TRANS")
        NonHostCommand("ECHO OFF")
        NonHostCommand("HPOLL OFF")
        NonHostCommand("ILFPACK OFF")
        NonHostCommand("MAXFRAME " & intPacketMaxFrames.ToString)
        NonHostCommand("MONITOR OFF")
        NonHostCommand("PACLEN " & intPacketMaxFrameSize)
        NonHostCommand("PERSIST " & intPacketPersistance.ToString)
        NonHostCommand("RETRY " & intPacketMaxRetries.ToString)
        NonHostCommand("SLOTTIME " & intPacketSlotTime.ToString)
        ' TXDELAY is divided by 10 using integer division, so a stored value of 255 is sent as 25.
        NonHostCommand("TXDELAY " & (intPacketTXDelay \ 10).ToString)

        If strPacketTNCModel.StartsWith("PK-232") Then NonHostCommand("PA")

        If strPacketTNCModel.StartsWith("DSP-232") Then
            ' For air rates other than 1200 and 9600, no MODEM command is sent.
            If intPacketAirDataRate = 1200 Then
                NonHostCommand("MODEM 10")
            ElseIf intPacketAirDataRate = 9600 Then
                NonHostCommand("MODEM 16")
            End If
            NonHostCommand("PA")


        End If

        NonHostCommand("HBAUD " & intPacketAirDataRate.ToString, 500)
        NonHostCommand("MYCALL " & strMyCallsign, 500)


        ' NonHostCommand clears the buffer before each write, so only the reply to MYCALL is
        ' checked here. Replies to the earlier commands are discarded unchecked.
        If WaitOnNonHostCommandResponse() = False Then
            strErrorDescription = "Initialization of the packet TNC failed"
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Writes the command with a trailing CR and sleeps for a fixed time, 300 ms by default. It
    ''' never inspects the reply.
    ''' </summary>
    Private Sub NonHostCommand(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 300)

        ClearCommandResponse()
        objSerial.Write(strCommand & vbCr)
        System.Threading.Thread.Sleep(intTimeout)
    End Sub
    ''' <summary>
    ''' Tries escalating wake-up methods in order: "*", Ctrl-C, the host-mode exit frame, and the
    ''' KISS exit frame. It then makes eight "*"+CR attempts 200 ms apart, followed by a final
    ''' Ctrl-C. It returns True at the first "cmd:" prompt. Each attempt clears the buffer first so
    ''' stale text cannot match.
    ''' </summary>
    Private Function RecoverTNC() As Boolean
        Dim n As Integer
        ClearCommandResponse()
        objSerial.Write("*")
        If WaitOnNonHostCommandResponse() Then Return True

        ClearCommandResponse()
        objSerial.Write(Chr(3))
        If WaitOnNonHostCommandResponse() Then Return True

        'Port may have been in KISS mode, 
        'try to exit it before doing anything else with the port
        ClearCommandResponse()
        objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
        If WaitOnNonHostCommandResponse(2) Then Return True

        ClearCommandResponse()
        objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
        If WaitOnNonHostCommandResponse(2) Then Return True

        For n = 1 To 8
            ClearCommandResponse()
            objSerial.Write("*")
            Threading.Thread.Sleep(200)
            objSerial.Write(vbCr)
            If WaitOnNonHostCommandResponse() Then Return True
        Next n

        ClearCommandResponse()
        objSerial.Write(Chr(3))
        If WaitOnNonHostCommandResponse() Then Return True

        strErrorDescription = "Unable to recover TNC or TNC not found"
        Return False
    End Function
    ''' <summary>
    ''' Polls the buffer every 50 ms until the deadline; a timeout of 2 gives a 2000 ms deadline.
    ''' "?WHAT" and "?BAD" are checked before "cmd:", so a reply containing both counts as failure.
    ''' Reaching the deadline without either returns False.
    ''' </summary>
    Private Function WaitOnNonHostCommandResponse(Optional ByVal intTimeoutSeconds As Integer = 1) As Boolean
        Dim dt As DateTime
        Dim blnCMDFound As Boolean

        dt = Now
        blnCMDFound = False

        Do Until dt.AddMilliseconds(intTimeoutSeconds * 1000) <= Now
            If strCommandResponse = "" Then
                Threading.Thread.Sleep(50)
            ElseIf strCommandResponse.ToUpper.IndexOf("?WHAT") <> -1 Or _
                strCommandResponse.ToUpper.IndexOf("?BAD") <> -1 Then
                Return False
            ElseIf strCommandResponse.ToLower.IndexOf("cmd:") <> -1 Then
                Return True
            Else
                Threading.Thread.Sleep(50)
            End If
        Loop

        Return False
    End Function
End Class

' Puts an external packet TNC into a known state before the rest of the program uses it, choosing
' a model-specific initializer from the configured TNC type. Each initializer opens the serial
' port through SerialPortInitializer, whose DataReceived handler appends everything the TNC sends
' to the shared strCommandResponse string. Meanwhile the initializer's own thread writes commands,
' sleeps, and polls that string for a prompt such as "cmd:", "CMD", "PAC" or "CHANNEL". The usual
' order is: open the port, recover the TNC out of KISS or host mode to a command prompt, send
' settings, confirm a prompt, then close the port. Error text comes back through
' strErrorDescription, which Close copies out of SerialPortInitializer before releasing the port,
' so ErrorDescription still works afterwards. Option Compare Text makes the = and <> string
' comparisons here case-insensitive, but it does not affect StartsWith, Contains or IndexOf.
Option Compare Text
Imports System.IO.Ports

Public Class PacketInitializers

    ''' <summary>
    ''' Copied from the chosen initializer after it runs; it keeps its initial empty value when no
    ''' TNC type prefix matches.
    ''' </summary>
    Public strErrorDescription As String = ""

    ''' <summary>
    ''' Runs the first initializer whose prefix matches strPacketTNCType, copies its error text and
    ''' closes it. Returns True when no prefix matches, so an unrecognised type gets no setup and no
    ''' error. Every branch reads ErrorDescription before Close; because Close copies the text out
    ''' first, the value is the same either way. The extra Close after an InitializeTNC that already
    ''' closed does nothing, since Close checks for Nothing.
    ''' </summary>
    Public Function Initialize() As Boolean

        Debug.Print("*** Initializing the " & strPacketTNCModel & " TNC" & vbCr)

        ' Default result for a TNC type that matches none of the prefixes below.
        Initialize = True

        ' String.StartsWith is case-sensitive and ignores Option Compare Text, so a type string in
        ' different letter case matches no branch and Initialize returns True.
        If strPacketTNCType.StartsWith("AEA/Timewave") Then
            Dim objTimeWave As New TimewaveHostInitializer
            Initialize = objTimeWave.InitializeTNC
            ' ErrorDescription reads the live SerialPortInitializer text if the port object still
            ' exists, otherwise the copy kept by the initializer.
            strErrorDescription = objTimeWave.ErrorDescription
            objTimeWave.Close()

        ElseIf strPacketTNCType.StartsWith("Kantronics") Then
            Dim objKantronics As New KantronicsHostInitializer
            Initialize = objKantronics.InitializeTNC
            strErrorDescription = objKantronics.ErrorDescription
            objKantronics.Close()

        ElseIf strPacketTNCType.StartsWith("SCS Tracker") Then
            Dim objSCS As New SCSTrackerHostInitializer
            Initialize = objSCS.InitializeTNC
            strErrorDescription = objSCS.ErrorDescription
            objSCS.Close()

        ElseIf strPacketTNCType.StartsWith("PTC-II") Or strPacketTNCType.StartsWith("PTC-7") Then
            Dim objSCS As New SCSPTCIIInitializer
            Initialize = objSCS.InitializeTNC
            strErrorDescription = objSCS.ErrorDescription
            objSCS.Close()

        ElseIf strPacketTNCType.StartsWith("Kenwood") Then
            Dim objKenwood As New KenwoodInitializer
            Initialize = objKenwood.InitializeTNC
            strErrorDescription = objKenwood.ErrorDescription
            objKenwood.Close()

        ElseIf strPacketTNCType.StartsWith("TAPR TNC2") Then
            Dim objTAPR As New TAPRTNC2Initializer
            Initialize = objTAPR.InitializeTNC
            strErrorDescription = objTAPR.ErrorDescription
            objTAPR.Close()

        ElseIf strPacketTNCType.StartsWith("OpenTracker USB") Then
            Dim objOT As New OpenTrackerInitializer
            Initialize = objOT.InitializeTNC
            strErrorDescription = objOT.ErrorDescription
            objOT.Close()

        End If

    End Function

    ''' <summary>
    ''' Opens the TNC serial port on its own, without SerialPortInitializer, writes the KISS exit
    ''' bytes followed by a newline, and closes it again. Nothing is returned and later failures are
    ''' swallowed, so callers cannot tell whether the bytes went out. Only a failed open is
    ''' reported, through Exceptions. Another SerialPort holding the same port makes Open throw on
    ''' every try.
    ''' </summary>
    Public Shared Sub ExitKiss()

        Dim objSerial As New SerialPort
        ' The same three bytes the initializer classes keep in bytExitKissMode, without the
        ' trailing carriage return that some of them add.
        Dim bytExitKissMode() As Byte = {CType(192, Byte), CType(255, Byte), CType(192, Byte)}
        Try
            ' Line settings match SerialPortInitializer, so the TNC sees the same framing here as
            ' during initialization; the baud rate is the host serial rate, not the radio rate.
            objSerial.PortName = strPacketTNCSerialPort
            objSerial.BaudRate = intPacketSerialPortBaud
            objSerial.DataBits = 8
            objSerial.StopBits = IO.Ports.StopBits.One
            objSerial.Parity = Parity.None
            objSerial.Handshake = Handshake.None
            objSerial.RtsEnable = True
            objSerial.DtrEnable = True
            ' Tries intCOMopenTries times; a count of zero or less skips the loop and lands in the
            ' not-opened path. Each attempt checks IsOpen at once and again after 500 ms. A
            ' successful open leaves the loop without the intCOMopenDelay pause, while a failed or
            ' throwing attempt still pauses before the next.
            For intI As Integer = 1 To intCOMopenTries
                Try
                    objSerial.Open()
                    If objSerial.IsOpen Then
                        Exit For
                    End If
                    Threading.Thread.Sleep(500)
                    If objSerial.IsOpen Then
                        Exit For
                    End If
                Catch
                    ' Inside a Catch, VB has filled the Err object from the exception just caught,
                    ' so this prints that exception's message.
                    Debug.Print(Err.Description)
                End Try
                Threading.Thread.Sleep(intCOMopenDelay)
            Next
            If objSerial.IsOpen = False Then
                ' Because of Option Compare Text this comparison ignores case, so a port named
                ' "tcp" is also exempt from the error report.
                If strPacketTNCSerialPort <> "TCP" Then
                    Exceptions("[PacketHost.New 1] Failed to open serial port on " & strPacketTNCSerialPort, True)
                End If
                Try
                    objSerial.Dispose()
                Catch
                End Try
                objSerial = Nothing
                Return
            End If

            ' Bounds each write to one second; a write that times out throws and lands in the
            ' empty Catch below.
            objSerial.WriteTimeout = 1000
            Try
                objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
                ' WriteLine with an empty string sends only the port's NewLine, a line feed by
                ' default, after the KISS bytes.
                objSerial.WriteLine("")
            Catch
            End Try

            ' Close and Dispose share one Try, so if Close throws, Dispose is skipped; the
            ' reference is dropped either way.
            Try
                objSerial.Close()
                objSerial.Dispose()
            Catch
            End Try
            objSerial = Nothing
        Catch
            Try
                objSerial.Dispose()
            Catch
            End Try
            objSerial = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Owns the serial port for one initialization run and collects incoming text. The constructor
    ''' does all the opening, so creating the object is the open step, and blnInitOK tells the
    ''' caller whether a usable port came out. DataReceivedEvent writes strCommandResponse on a
    ''' worker thread, while the initializer's thread reads it and resets it to an empty string. For
    ''' that reason the appends go through Interlocked.
    ''' </summary>
    Public Class SerialPortInitializer

        ''' <summary>
        ''' Set here only when opening fails; the initializer classes later overwrite it with their
        ''' own outcome.
        ''' </summary>
        Public strErrorDescription As String = ""
        ''' <summary>
        ''' Trimmed text received since an initializer last reset it to an empty string. Prompts are
        ''' found by searching this string, never by reading the port directly.
        ''' </summary>
        Public strCommandResponse As String = ""
        ''' <summary>
        ''' Nothing after a failed open or after Close; callers detect that through blnInitOK.
        ''' </summary>
        Public WithEvents objSerial As SerialPort
        ''' <summary>
        ''' True only between a successful constructor and Close.
        ''' </summary>
        Public blnInitOK As Boolean = False

        Public Sub New()

            ' Reset first so that an object whose constructor fails part-way never reports
            ' success.
            blnInitOK = False
            Try
                objSerial = New SerialPort
                ' SerialPort raises DataReceived on a worker thread of its own, not on the thread
                ' running the initializer.
                AddHandler objSerial.DataReceived, AddressOf Me.DataReceivedEvent
                objSerial.PortName = strPacketTNCSerialPort
                ' A threshold of 1 raises DataReceived as soon as any byte arrives, so a short
                ' prompt is not held back waiting for more data.
                objSerial.ReceivedBytesThreshold = 1

                objSerial.BaudRate = intPacketSerialPortBaud 'Note: This setting is for the serial port - NOT the packet TNC!
                objSerial.DataBits = 8
                objSerial.StopBits = IO.Ports.StopBits.One
                objSerial.Parity = Parity.None
                objSerial.Handshake = Handshake.None
                objSerial.RtsEnable = True
                objSerial.DtrEnable = True
                ' Same retry pattern as ExitKiss: up to intCOMopenTries attempts, a 500 ms
                ' recheck, and an intCOMopenDelay pause after each failed attempt. Here,
                ' exceptions from Open are dropped without printing.
                For intI As Integer = 1 To intCOMopenTries
                    Try
                        objSerial.Open()
                        If objSerial.IsOpen Then
                            Exit For
                        End If
                        Threading.Thread.Sleep(500)
                        If objSerial.IsOpen Then
                            Exit For
                        End If
                    Catch

                    End Try
                    Threading.Thread.Sleep(intCOMopenDelay)
                Next
                ' The port is still closed after all tries. Unless the port is named TCP (any
                ' case, because of Option Compare Text), the error is queued on queTNCEvents and
                ' logged. The object is then dropped either way, so blnInitOK stays False.
                If objSerial.IsOpen = False Then
                    If strPacketTNCSerialPort <> "TCP" Then
                        ' The message ends with vbCr and is queued on queTNCEvents as well as
                        ' logged through Exceptions.
                        strErrorDescription = "*** Failed to open serial port on " & strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr
                        queTNCEvents.Enqueue(strErrorDescription)
                        Exceptions("[PacketHost.New 2] Failed to open serial port on " & strPacketTNCSerialPort, True)
                    End If
                    Try
                        objSerial.Dispose()
                    Catch
                    End Try
                    objSerial = Nothing
                End If
            Catch
                ' Reached when port configuration or AddHandler throws. The same queued message is
                ' used, but the log entry carries the exception text and passes False rather than
                ' True.
                strErrorDescription = "*** Failed to open serial port on " & strPacketTNCSerialPort & ". Port may be in use by another application." & vbCr
                queTNCEvents.Enqueue(strErrorDescription)
                Exceptions("[PacketHost.OpenSerialPort] " & Err.Description, False)
                Try
                    objSerial.Dispose()
                Catch
                End Try
                objSerial = Nothing
            End Try

            ' The only place blnInitOK becomes True; every failure path above has set objSerial to
            ' Nothing.
            If objSerial IsNot Nothing Then blnInitOK = True


        End Sub

        ''' <summary>
        ''' Releases the port and marks the object unusable; a second call finds objSerial already
        ''' Nothing and only resets the flag. Error text and collected response are left untouched,
        ''' so callers can still read them.
        ''' </summary>
        Public Sub Close()

            If objSerial IsNot Nothing Then
                Try
                    objSerial.Close()
                    objSerial.Dispose()
                Catch
                End Try
                objSerial = Nothing
            End If
            blnInitOK = False

        End Sub


        ''' <summary>
        ''' Reads everything currently buffered, converts it with GetString, trims surrounding
        ''' whitespace and appends it to strCommandResponse. It skips the read when the port has
        ''' already been closed or released on the other thread. Because every chunk is trimmed,
        ''' line breaks between chunks disappear. A prompt split across two events, such as "cm"
        ''' then "d:", still reads as "cmd:".
        ''' </summary>
        Private Sub DataReceivedEvent(ByVal s As Object, ByVal e As SerialDataReceivedEventArgs)

            If objSerial IsNot Nothing Then
                If objSerial.IsOpen Then
                    ' When BytesToRead is 0, the buffer below is declared with upper bound -1,
                    ' giving an empty array, and a zero-length Read returns 0, so the count check
                    ' passes.
                    Dim intBytesToRead As Integer = objSerial.BytesToRead
                    Dim bytInBuffer(intBytesToRead - 1) As Byte
                    ' A short read is only logged; processing goes on with the same buffer.
                    If objSerial.Read(bytInBuffer, 0, intBytesToRead) <> intBytesToRead Then
                        Exceptions("[PacketHost.DataReceivedEvent] Byte count received does not match byte count expected", True)
                    End If
                    Dim strChunk As String = GetString(bytInBuffer, 0, -1).Trim
                    Dim strOld As String
                    ' Lock-free append: take the current string, try to swap in old plus chunk,
                    ' and retry if the other thread replaced strCommandResponse in between, for
                    ' example by resetting it. IsNot compares references, so the loop ends only
                    ' when the exact string that was read is the one replaced.
                    Do
                        strOld = strCommandResponse
                    Loop While Threading.Interlocked.CompareExchange(strCommandResponse, strOld & strChunk, strOld) IsNot strOld
                End If
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Brings a TNC of a type starting "Kantronics" out of KISS or host mode into its text command
    ''' interface, then sends configuration lines one at a time. NonHostCommand only writes and
    ''' sleeps, so replies are examined only at the start (for a wake-up prompt) and at the end. At
    ''' the end, a "cmd:" reply to the last command counts as success.
    ''' </summary>
    Private Class KantronicsHostInitializer
        Const SOH As Byte = 1S             'SOH B = 1 Byte (Sets Kantronics host mode)
        Const COMMAND As Byte = 79S        'COMMAND O = 79 Byte (Sets Kantronics host mode)
        Const ETB As Byte = 23S            'ETB CTL = 23 Byte (Sets Kantronics host mode)

        ''' <summary>
        ''' Written right after bytExitKissMode during recovery, each followed by a 100 ms pause.
        ''' </summary>
        Dim bytExitHostMode() As Byte = {CType(192, Byte), CType(113, Byte), CType(192, Byte)}
        Dim bytExitKissMode() As Byte = {CType(192, Byte), CType(255, Byte), CType(192, Byte)}

        ''' <summary>
        ''' Holds the error text after Close has released objSerialInitializer.
        ''' </summary>
        Public strErrorDescription As String = ""
        Private objSerialInitializer As SerialPortInitializer

        ''' <summary>
        ''' Copies the error text out before releasing the port, so ErrorDescription keeps returning
        ''' it afterwards; does nothing if already closed.
        ''' </summary>
        Public Sub Close()

            If objSerialInitializer IsNot Nothing Then
                Try
                    strErrorDescription = objSerialInitializer.strErrorDescription
                    objSerialInitializer.Close()
                Catch

                End Try
                objSerialInitializer = Nothing
            End If

        End Sub
        ''' <summary>
        ''' Returns the live error text while a port object exists and the copied text afterwards,
        ''' so the value is the same before and after Close.
        ''' </summary>
        Public Function ErrorDescription() As String

            If objSerialInitializer IsNot Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If

        End Function
        ''' <summary>
        ''' Opens the port, tries to wake a prompt, exits KISS and host modes, and sends general
        ''' settings. It then sends the block chosen by the prefix of strPacketTNCModel and finally
        ''' waits for "cmd:" after XMITOK ON. Returns False on a port that would not open, on a
        ''' missing final prompt, or on any exception. The success and prompt-failure paths close
        ''' the port themselves; the exception path leaves that to the Close call in Initialize.
        ''' </summary>
        Public Function InitializeTNC() As Boolean
            'Initialize the TNC for use with SOLRITRA Express

            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer Is Nothing Then Return False
            ' Or evaluates both sides; after a failed open, objSerial being Nothing and blnInitOK
            ' being False happen together.
            If objSerialInitializer.objSerial Is Nothing Or objSerialInitializer.blnInitOK = False Then Return False

            Try
                objSerialInitializer.strCommandResponse = ""
                ' A single "*" with no carriage return. A reply containing "cmd:" within 1 s means
                ' the TNC is already at its prompt; otherwise a bare carriage return gets a 2 s
                ' wait. The second wait's result is ignored and the sequence continues either way.
                objSerialInitializer.objSerial.Write("*") ' Attempt to exit from various modes 
                If WaitOnNonHostCommandResponse(1000) = False Then
                    objSerialInitializer.objSerial.Write(vbCr)
                    WaitOnNonHostCommandResponse(2000)
                End If

                ' The count of 3 matches both arrays' length. The 100 ms after each write gives
                ' the TNC time to act before the next bytes arrive.
                objSerialInitializer.objSerial.Write(bytExitKissMode, 0, 3)
                Threading.Thread.Sleep(100)
                objSerialInitializer.objSerial.Write(bytExitHostMode, 0, 3)
                Threading.Thread.Sleep(100)


                'Attempt to initialize the firmware 
                NonHostCommand("")
                ' MYCALL is sent here with a 300 ms pause and again after the model blocks.
                ' NonHostCommand clears strCommandResponse before each write, so replies to
                ' earlier commands that arrived before that clear are discarded.
                NonHostCommand("MYCALL " & strMyCallsign, 300)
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
                ' Used only by the 'KPC-9612' branch to hold transmit levels capped at 500.
                Dim intTXLevel As Integer
                Dim int9600TXLevel As Integer
                ' Model chosen by prefix of strPacketTNCModel; anything unmatched falls to the
                ' generic Else block. For 'KAM-XL', only an air rate of exactly 1200 or 9600 sends
                ' timing values; any other rate skips them.
                If strPacketTNCModel.StartsWith("KAM-XL") Then
                    NonHostCommand("USERS 1/1")
                    If intPacketAirDataRate = 1200 Then
                        NonHostCommand("HBAUD 1200/1200")
                        NonHostCommand("PORT 2")
                        NonHostCommand("FRACK " & intPacketFrack.ToString)
                        NonHostCommand("MAXFRAME " & intPacketMaxFrames.ToString)
                        NonHostCommand("PACLEN " & intPacketMaxFrameSize)
                        NonHostCommand("PERSIST " & intPacketPersistance.ToString)
                        NonHostCommand("RETRY " & intPacketMaxRetries.ToString)
                        NonHostCommand("SLOTTIME " & intPacketSlotTime.ToString)
                        ' TXDELAY is sent in 10 ms units by integer division, which truncates: a
                        ' stored 250 ms becomes 25, and 259 ms also becomes 25.
                        NonHostCommand("TXDELAY " & (intPacketTXDelay \ 10).ToString)
                        ' XMITLVL carries the 1200 level then the 9600 level, and is skipped
                        ' entirely when blnDisableXmitAdjust is True.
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
                        ' Only the 'KAM-XL' 9600 path resets the TNC here, with 1300 ms before the
                        ' next command.
                        NonHostCommand("RESET", 1300)
                    End If
                ElseIf strPacketTNCModel.StartsWith("KPC-9612") Then
                    ' 'KPC-9612' resets first, before any of its settings, and waits 1300 ms.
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
                    ' Levels above 500 are capped before sending: stored levels of 650 and 320 go
                    ' out as XMITLVL 500/320. Values at or below 500 pass through unchanged.
                    If blnDisableXmitAdjust = False Then
                        intTXLevel = intPacketTXLevel
                        If intTXLevel > 500 Then intTXLevel = 500
                        int9600TXLevel = intPacket9600TXLevel
                        If int9600TXLevel > 500 Then int9600TXLevel = 500
                        NonHostCommand("XMITLVL " & intTXLevel.ToString & "/" & int9600TXLevel.ToString)
                    End If
                ElseIf strPacketTNCModel.StartsWith("KAM-98") Then
                    NonHostCommand("USERS 1")
                    NonHostCommand("HBAUD 1200")
                ElseIf strPacketTNCModel.StartsWith("KAM+") Then
                    ' The 'KAM+' block always sends the 1200-rate values; intPacketAirDataRate is
                    ' not consulted.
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
                    ' The generic block passes the air data rate straight to HBAUD and gives it
                    ' 500 ms, longer than the 50 ms default.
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

                ' Sent for every model after the model blocks.
                NonHostCommand("MYCALL " & strMyCallsign)
                NonHostCommand("CONOK ON")
                NonHostCommand("XMITOK ON")
                ' XMITOK ON cleared the buffer before it was written, so this 2 s wait succeeds
                ' only when "cmd:" arrives in reply to that command or later.
                If Not WaitOnNonHostCommandResponse(2000) Then
                    objSerialInitializer.strErrorDescription = "Initialization of the packet TNC failed"
                    Close()

                    Return False
                Else
                    ' Clearing the text before Close means ErrorDescription returns an empty
                    ' string after a success.
                    objSerialInitializer.strErrorDescription = ""
                    Close()

                    Return True
                End If

            Catch
                ' Reached when a write throws. The port object is not closed here; the Close call
                ' in Initialize releases it.
                Exceptions("[KantronicsHostInitilizer.InitializeTNC] " & Err.Description, True)

                If objSerialInitializer IsNot Nothing Then
                    objSerialInitializer.strErrorDescription = Err.Description
                End If

                Return False

            End Try

        End Function

        ''' <summary>
        ''' Clears the collected response, writes the command with a carriage return, then blocks
        ''' the thread for intTimeout ms (50 by default) so the TNC can answer. The reply is never
        ''' read or checked. A write failure is logged and the sleep still happens.
        ''' </summary>
        Private Sub NonHostCommand(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 50)
            'Send a serial command to the TNC, in non-host mode.

            objSerialInitializer.strCommandResponse = ""
            'NOTE: Do NOT issue the following command here: .ReadExisting(), as that function only reads a portion 
            'of characters returned, unless you wait long enough or specify an appropriately-sized buffer. see the DataReceivedEvent() instead.
            Try : objSerialInitializer.objSerial.Write(strCommand & vbCr) : Catch ex As Exception : Exceptions("KantronicsHostInitilizer.NonHostCommand exception: " & Err.Description, True) : End Try

            Threading.Thread.Sleep(intTimeout)

        End Sub

        ''' <summary>
        ''' Polls strCommandResponse every 50 ms until it contains "cmd:" in any letter case or the
        ''' timeout in milliseconds passes. The buffer is not cleared, so a prompt received before
        ''' the call counts at once. A 1000 ms timeout allows about 20 polls measured against Now.
        ''' </summary>
        Private Function WaitOnNonHostCommandResponse(Optional ByVal intTimeoutMs As Integer = 2000) As Boolean
            Dim dteEndTime As Date = Now.AddMilliseconds(intTimeoutMs)
            Do Until dteEndTime <= Now
                If objSerialInitializer.strCommandResponse <> "" Then
                    If objSerialInitializer.strCommandResponse.ToLower.IndexOf("cmd:") <> -1 Then
                        Return True
                    End If
                End If
                Threading.Thread.Sleep(50)
            Loop

            Return False
        End Function

    End Class

    ''' <summary>
    ''' Drives the TNC with ESC-prefixed commands. InitializeTNC makes up to three recovery
    ''' attempts, sends the settings, and treats the word CHANNEL in the reply to a final S1 as
    ''' success. RecoverTNC first looks for "***" to come back, and otherwise sends single probe
    ''' bytes until anything answers before writing bytExitHostMode.
    ''' </summary>
    Private Class SCSTrackerHostInitializer
        ''' <summary>
        ''' Prefixed to every UserCommand line and to the E1 command written during recovery.
        ''' </summary>
        Const ESC As Char = ChrW(27S)       'ESC Character - Used for Command (Host) Mode

        Dim bytExitHostMode() As Byte = {CType(&H0, Byte), CType(&H1, Byte), CType(&H5, Byte), CType(&H4A, Byte), CType(&H48, Byte), CType(&H4F, Byte), CType(&H53, Byte), CType(&H54, Byte), CType(&H30, Byte)}
        ''' <summary>
        ''' This copy ends with a carriage return byte after the three KISS exit bytes.
        ''' </summary>
        Dim bytExitKissMode() As Byte = {CType(192, Byte), CType(255, Byte), CType(192, Byte), 13}

        Public strErrorDescription As String = ""
        Private objSerialInitializer As SerialPortInitializer

        ''' <summary>
        ''' Copies the error text out, then releases the port; a second call does nothing.
        ''' </summary>
        Public Sub Close()

            If objSerialInitializer IsNot Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub
        Public Function ErrorDescription() As String

            If objSerialInitializer IsNot Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If

        End Function

        ''' <summary>
        ''' Opens the port, recovers the TNC, sends the settings below and then checks the reply to
        ''' S1. Exceptions while sending settings are logged, and the method still goes on to that
        ''' check.
        ''' </summary>
        Public Function InitializeTNC() As Boolean
            'Initialize the TNC for use with SOLRITRA Express

            objSerialInitializer = New SerialPortInitializer
            ' blnInitOK is True only when the constructor left an open port in objSerial.
            If objSerialInitializer.blnInitOK = False Then Return False

            'Exit from command mode or other modes
            If RecoverTNC() = False Then
                ' Each RecoverTNC can take about 6.4 s when nothing answers: 1 s waiting for "***"
                ' plus 256 single-byte probes at 20 ms. Three failures therefore cost roughly 19
                ' s.
                If RecoverTNC() = False Then
                    If RecoverTNC() = False Then
                        Exceptions("{[PacketHostInitializer.InitializeTNC] '" & strPacketTNCModel & "' RecoverTNC returned " & objSerialInitializer.strErrorDescription, False)
                        Close()

                        Return False
                    End If
                End If
            End If

            Try
                'Attempt to initialize the firmware 
                UserCommand("S0")           'Enter terminal mode
                UserCommand("A0")           'Character lengtth 8 bits
                UserCommand("E0")           'ECHO off 
                UserCommand("F500")         'Channel status to command mode only
                UserCommand("I" & strMyCallsign)       'Station Callsign
                UserCommand("MN")           'Monitor off 
                ' Any rate other than exactly 9600 uses the 1200 values and transmit level A; 9600
                ' uses the 9600 values and level F.
                If intPacketAirDataRate <> 9600 Then
                    UserCommand("O" & intPacketMaxFrames.ToString)          'Max number of frames to send before link with remote station is formed
                    ' With the formula in the comment, P=63 gives 64/256, a 25% chance of
                    ' transmitting when the channel is clear.
                    UserCommand("P" & intPacketPersistance.ToString)        'Persistance value 1-256 (Probability of transmitting when the channel is clear = (P+1)/256)
                    ' Integer division: 300 ms is sent as T30, and 305 ms also as T30.
                    UserCommand("T" & (intPacketTXDelay \ 10).ToString)             'Set transmitter key delay in 10ms increments
                    UserCommand("%XA" & intPacketTXLevel.ToString)          'TNC transmit level (Adjust for 1200 baud data rate)
                    UserCommand("W" & intPacketSlotTime.ToString)           'Set Persistance Timer value for CSMA algorithm
                Else
                    UserCommand("O" & intPacket9600MaxFrames.ToString)          'Max number of frames to send before link with remote station is formed
                    UserCommand("P" & intPacket9600Persistance.ToString)        'Persistance value 1-256 (Probability of transmitting when the channel is clear = (P+1)/256)
                    UserCommand("T" & (intPacket9600TXDelay \ 10).ToString)     'Set transmitter key delay in 10ms increments
                    UserCommand("%XF" & intPacket9600TXLevel.ToString)      'TNC transmit level (Adjust for 9600 baud data rate)
                    UserCommand("W" & intPacket9600SlotTime.ToString)           'Set Persistance Timer value for CSMA algorithm
                End If
                UserCommand("R1")           'Retry timer - how long to wait for a response, tenths of seconds. 
                UserCommand("Y1")           'Local character is <ESC> (chr(27)) 
                UserCommand("Z0")           'Turn on monitor (required for APRS display)
                UserCommand("@D0")          'Disable Data carrier detect (DCD is delivered in upper case 'H' APRS responses 
                UserCommand("@F0")          'Mode Press <ESC><ESC> to exit back to terminal mode 
                UserCommand("@I60")         'Inactivity timer 60 Minutes of no activity results in return to terminal mode
                UserCommand("@T2050")       'Time out for key release 
                UserCommand("@T318000")     'Time out for channel busy 
                UserCommand("@U0")          'Dump error data off 
                UserCommand("@V0")          'Mailbox disabled 
                UserCommand("%A0")          'MODEM Interface mode
                ' The configured air rate is sent as stored; no check limits it to 1200 or 9600.
                UserCommand("%B" & intPacketAirDataRate.ToString)          'MODEM Baud Rate 1200 or 9600 
                UserCommand("%F1700")       'Frequency of DAC 

            Catch
                Exceptions("SCSTracketHostInitializer.InitializeTNC A] " & Err.Description, True)
            End Try

            'Verify that the above initializations went OK
            objSerialInitializer.strCommandResponse = ""
            ' UserCommand clears the buffer again before writing, so only text arriving in its 20
            ' ms pause plus the 300 ms below is searched.
            UserCommand("S1") 'terminal mode - need to enter this mode once again to make sure we are in it.
            Threading.Thread.Sleep(300)

            ' String.IndexOf is case-sensitive here, so only upper-case CHANNEL counts; Option
            ' Compare Text does not change String methods.
            If objSerialInitializer.strCommandResponse.IndexOf("CHANNEL") <> -1 Then
                objSerialInitializer.strErrorDescription = ""
                Close()
                Return True
            Else
                Close()
                Return False
            End If

        End Function

        ''' <summary>
        ''' Clears the response buffer, writes ESC, the command and a carriage return, then waits a
        ''' fixed 20 ms; the reply is not checked.
        ''' </summary>
        Private Sub UserCommand(ByVal strCommand As String)
            'Send a serial command to the TNC, in host mode.

            objSerialInitializer.strCommandResponse = ""  'Purge the COM read buffer
            objSerialInitializer.objSerial.Write(ESC & strCommand & vbCr)
            Threading.Thread.Sleep(20)

        End Sub

        ''' <summary>
        ''' Returns True as soon as "***" appears within 1 s. Otherwise it returns True once any
        ''' probe byte is answered and bytExitHostMode has been written, without confirming that the
        ''' exit worked. Returns False only when 256 probes get no answer.
        ''' </summary>
        Private Function RecoverTNC() As Boolean
            'Sends commands to the SCSTracker T2 to get it to switch to the Ham serial driver (send the 'bytExitKissMode' to exit KISS mode) then switch to TNC mode ("S",13). 

            'Exit from KISS mode, into ScS mode human readable text
            UserCommand("S1")   'Switch into terminal mode
            ' Sent twice, each with its own 20 ms pause.
            UserCommand("D")    'Disconnect
            UserCommand("D")    'Disconnect
            ' Written raw after the terminal and disconnect commands. ESC E1 then goes out with
            ' its own carriage return rather than through UserCommand, so the buffer is not
            ' cleared between them.
            objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
            Threading.Thread.Sleep(100)
            objSerialInitializer.objSerial.Write(ESC & "E1" & vbCr)
            Threading.Thread.Sleep(50)

            ' Cleared here so that only text received after "***" is sent can satisfy the loop
            ' below.
            objSerialInitializer.strCommandResponse = ""
            objSerialInitializer.objSerial.Write("***" & vbCr)
            Threading.Thread.Sleep(50)

            ' Up to 1 s, polling every 50 ms.
            Dim dteEndTime As Date = Now.AddSeconds(1)
            Do Until dteEndTime <= Now
                If objSerialInitializer.strCommandResponse <> "" Then
                    If objSerialInitializer.strCommandResponse.IndexOf("***") <> -1 Then  'Exit the function
                        Return True
                    End If
                End If
                Threading.Thread.Sleep(50)
            Loop

            'Send ChrW(1) as many times as necessary to get a response 
            Dim bytCtrlA() As Byte = {CType(1, Byte)}
            ' Up to 256 single-byte probes 20 ms apart, about 5.1 s in all. Any received text ends
            ' the loop; Exit For runs before the count test, so an answer to the 256th probe still
            ' counts.
            For intI As Integer = 1 To 256
                objSerialInitializer.strCommandResponse = ""
                objSerialInitializer.objSerial.Write(bytCtrlA, 0, 1)
                Threading.Thread.Sleep(20)

                If objSerialInitializer.strCommandResponse <> "" Then
                    Exit For
                Else
                    If intI = 256 Then Return False
                End If
            Next

            'Exit host mode
            objSerialInitializer.strCommandResponse = ""
            ' Written without waiting for a reply; the 50 ms pause is the only settling time
            ' before settings are sent.
            objSerialInitializer.objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
            Threading.Thread.Sleep(50)

            Return True

        End Function

    End Class


    ''' <summary>
    ''' Initializes types starting "PTC-II" or "PTC-7". It recovers to a command prompt, enters the
    ''' packet prompt with PAC, picks a port when the type string names one, sends the settings, and
    ''' waits for a reply containing PAC. When blnPtcHostMode is False the TNC is also switched to
    ''' KISS. Replies are upper-cased before matching, so prompt case does not matter.
    ''' </summary>
    Private Class SCSPTCIIInitializer
        'Declare the commands sent to the TNC in order to get it to exit any modes and start in terminal mode
        'Sending this sequence should ensure that it exits all PTC modes, including terminal and command mode,
        'into a mode where it should respond to the "PAC" string (such as a Telnet session in a terminal window) 
        Dim bytExitHostMode() As Byte = {CType(&H0, Byte), CType(&H1, Byte), CType(&H5, Byte), CType(&H4A, Byte), CType(&H48, Byte), CType(&H4F, Byte), CType(&H53, Byte), CType(&H54, Byte), CType(&H30, Byte)}
        Dim bytExitKissMode() As Byte = {CType(192, Byte), CType(255, Byte), CType(192, Byte), 13}

        Public strErrorDescription As String = ""
        Private objSerialInitializer As SerialPortInitializer

        Public Sub Close()

            If objSerialInitializer IsNot Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub
        Public Function ErrorDescription() As String

            If objSerialInitializer IsNot Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If

        End Function

        ''' <summary>
        ''' Recovery is called once here, but RecoverTNC itself retries after a RESET.
        ''' </summary>
        Public Function InitializeTNC() As Boolean
            'Initialize the TNC for use with SOLRITRA Express

            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer.blnInitOK = False Then Return False

            'Exit from command mode or other modes
            If Not RecoverTNC() Then
                Exceptions("{[PacketHostInitializer.InitializeTNC] SCS PTC RecoverTNC returned " & objSerialInitializer.strErrorDescription, False)
                Close()
                Return False
            End If

            ' Each Command clears the buffer first, so after the port commands the buffer holds
            ' only the reply to the last one sent. When neither port is named, the modem check
            ' below sees the reply to PAC.
            Command("PAC", 200)
            ' Contains is case-sensitive. A type string naming both ports sends both commands,
            ' Port 1 first.
            If strPacketTNCType.Contains("Port 1") Then
                Command("Port 1", 200)
            End If
            If strPacketTNCType.Contains("Port 2") Then
                Command("Port 2", 200)
            End If

            ' ToUpper makes this check ignore case; it sees only the reply to the last PAC or Port
            ' command.
            If objSerialInitializer.strCommandResponse.ToUpper.Contains("NO MODEM DETECTED") Then
                Exceptions("{[PacketHostInitializer.InitializeTNC] '" & strPacketTNCType & "' No modem detected", False)
                ' Example: a type containing "Port 2" yields "No packet modem detected on Port 2".
                objSerialInitializer.strErrorDescription = "No packet modem detected"
                If strPacketTNCType.Contains("Port 1") Then
                    objSerialInitializer.strErrorDescription &= " on Port 1"
                End If
                If strPacketTNCType.Contains("Port 2") Then
                    objSerialInitializer.strErrorDescription &= " on Port 2"
                End If
                Close()
                Return False
            End If

            ' Settings get 50 ms each and BAUD gets 500 ms. Because Command clears the buffer
            ' first, the reply to BAUD is what the loop below searches for PAC.
            Command("S 0", 50)
            Command("MYCALL " & strMyCallsign, 50)
            ' Any rate other than exactly 9600 uses the 1200 values and transmit level A; 9600
            ' uses level F.
            If intPacketAirDataRate <> 9600 Then
                Command("MAX " & intPacketMaxFrames.ToString, 50)        'Max number of frames to send before link with remote station is formed
                Command("PE " & intPacketPersistance.ToString, 50)       'Persistance value 1-256 (Probability of transmitting when the channel is clear = (P+1)/256)
                Command("TX " & (intPacketTXDelay \ 10).ToString, 50)          'Set transmitter key delay in 10ms increments
                Command("TXL A " & intPacketTXLevel.ToString(), 50)          'TNC transmit level (Adjust for 1200 baud data rate)
                Command("SL " & intPacketSlotTime.ToString, 50)           'Set Persistance Timer value for CSMA algorithm
            Else
                Command("MAX " & intPacket9600MaxFrames.ToString, 50)       'Max number of frames to send before link with remote station is formed
                Command("PE " & intPacket9600Persistance.ToString, 50)      'Persistance value 1-256 (Probability of transmitting when the channel is clear = (P+1)/256)
                Command("TX " & (intPacket9600TXDelay \ 10).ToString, 50)         'Set transmitter key delay in 10ms increments
                Command("TXL F " & intPacket9600TXLevel.ToString(), 50)         'TNC transmit level (Adjust for 9600 baud data rate)
                Command("SL " & intPacket9600SlotTime.ToString, 50)          'Set Persistance Timer value for CSMA algorithm
            End If
            Command("BAUD " & intPacketAirDataRate.ToString, 500)

            ' Up to 2 s, polling every 50 ms, for PAC in any letter case.
            Dim dteEndTime As Date = Now.AddSeconds(2)
            Do Until dteEndTime <= Now
                If objSerialInitializer.strCommandResponse <> "" Then
                    If objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") Then  'Exit the function
                        ' KISS is sent only when host mode is not wanted; its 100 ms pause is the
                        ' only wait before the port closes.
                        If Not blnPtcHostMode Then
                            Command("KISS", 100)
                        End If
                        Close()
                        Return True
                    End If
                End If
                Threading.Thread.Sleep(50)
            Loop

            ' No PAC within 2 s after BAUD counts as failure even though every setting was
            ' written.
            Close()
            Return False

        End Function

        ''' <summary>
        ''' Clears the buffer, writes the text with a carriage return, and sleeps intTimeout ms (50
        ''' by default); the reply is never checked. An empty string sends a bare carriage return.
        ''' </summary>
        Private Sub Command(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 50)
            'Send a serial command to the TNC, in host mode.

            objSerialInitializer.strCommandResponse = ""  'Purge the COM read buffer
            objSerialInitializer.objSerial.Write(strCommand & vbCr)
            Threading.Thread.Sleep(intTimeout)


        End Sub

        ''' <summary>
        ''' First tries with a 6 s wait. On failure it sends RESET and waits 3 s, then DoEvents
        ''' processes pending Windows Forms messages before a second try with a 10 s wait. With no
        ''' answer at all, that is roughly 19 s plus command pauses.
        ''' </summary>
        Private Function RecoverTNC() As Boolean
            'Sends commands to the SCS PTC II to get it to switch to the Ham serial driver(send the 'bytExitKissMode' to exit KISS mode) then switch to TNC mode ("QUIT"). 

            If RecoverTNCwork(6) Then
                Return True
            Else
                Command("RESET", 3000)
                Windows.Forms.Application.DoEvents()
                Return RecoverTNCwork(10)
            End If

        End Function

        ''' <summary>
        ''' Two bare carriage returns probe for a prompt. If the reply to the second contains
        ''' neither CMD nor PAC, the KISS and host exit sequences are written and another carriage
        ''' return is sent. Quit is then sent, and the method waits intWaitSeconds for CMD or PAC. A
        ''' PAC reply is followed by one more Quit, whose reply is not checked, before returning
        ''' True.
        ''' </summary>
        Private Function RecoverTNCwork(ByVal intWaitSeconds As Integer) As Boolean
            'Sends commands to the SCS PTC II to get it to switch to the Ham serial driver(send the 'bytExitKissMode' to exit KISS mode) then switch to TNC mode ("QUIT"). 

            objSerialInitializer.strErrorDescription = ""

            Command("", 100)
            Command("", 100)
            ' And and Or evaluate every operand here; the operands only read the buffer, so that
            ' changes nothing.
            If Not objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") And Not objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") Then
                objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
                Threading.Thread.Sleep(100)
                objSerialInitializer.objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
                Threading.Thread.Sleep(100)
                Command("", 100)
            End If

            Command("Quit", 50)

            Dim dteEndTime As Date = Now.AddSeconds(intWaitSeconds)
            Do Until dteEndTime <= Now
                If objSerialInitializer.strCommandResponse <> "" Then
                    If objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") Or objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") Then  'Exit the function

                        If objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") Then
                            Command("Quit", 50)
                        End If
                        Return True
                    End If
                End If
                Threading.Thread.Sleep(50)
            Loop


            objSerialInitializer.strErrorDescription = "Unable to recover TNC or TNC not found."
            Return False 'We never say "CMD", so we didn't get an "OK" to proceed.


        End Function


    End Class

    ''' <summary>
    ''' Initializes TNC types starting "AEA/Timewave". After recovery to a "cmd:" prompt, the TNC is
    ''' reset and woken with "*". It then gets shared settings and one model block chosen by prefix
    ''' of strPacketTNCModel. Success is a "cmd:" reply to a final MYCALL. This class's wait helper
    ''' takes seconds, not milliseconds, and fails early on "?WHAT" or "?BAD".
    ''' </summary>
    Private Class TimewaveHostInitializer
        Const SOH As Byte = 1S             'SOH B = 1 Byte (Sets Kantronics host mode)
        Const COMMAND As Byte = 79S        'COMMAND O = 79 Byte (Sets Kantronics host mode)
        Const ETB As Byte = 23S            'ETB CTL = 23 Byte (Sets Kantronics host mode)

        ''' <summary>
        ''' Written during recovery only after "*" and ChrW(3) have both failed to bring a prompt.
        ''' </summary>
        Dim bytExitHostMode() As Byte = {CType(1, Byte), CType(1, Byte), CType(79, Byte), CType(72, Byte), CType(79, Byte), CType(78, Byte), CType(23, Byte)}
        Dim bytExitKissMode() As Byte = {CType(192, Byte), CType(255, Byte), CType(192, Byte)}

        Public strErrorDescription As String = ""
        Private objSerialInitializer As SerialPortInitializer


        Public Sub Close()

            If objSerialInitializer IsNot Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub
        Public Function ErrorDescription() As String

            If objSerialInitializer IsNot Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If

        End Function

        ''' <summary>
        ''' RESET is written without checking a reply and followed by a fixed 3 s pause, then "*"
        ''' with 600 ms, before any settings go out. The model blocks are separate If statements.
        ''' The prefixes PK-232, PK-900, DSP-232, PK-88 and PK-96 do not overlap, so at most one
        ''' block runs. A model matching none gets only the shared settings before the final check.
        ''' </summary>
        Public Function InitializeTNC() As Boolean
            'Initialize the TNC for use with SOLRITRA Express

            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer.blnInitOK = False Then Return False

            'Exit from command mode or other modes
            If RecoverTNC() = False Then
                Exceptions("{[PacketHostInitializer.InitializeTNC] '" & strPacketTNCModel & "' RecoverTNC returned " & objSerialInitializer.strErrorDescription, False)
                Close()

                Return False
            End If

            objSerialInitializer.objSerial.Write("RESET" & vbCr)
            Threading.Thread.Sleep(3000)

            objSerialInitializer.objSerial.Write("*")
            Threading.Thread.Sleep(600)

            ' Shared settings for every model, each followed by 300 ms.
            NonHostCommand("EXPERT ON", 300)
            NonHostCommand("AUTOBAUD OFF", 300)
            NonHostCommand("8BITCONV ON", 300)
            NonHostCommand("ACRPAC OFF", 300)
            NonHostCommand("ALFDISP OFF", 300)
            NonHostCommand("ALFPACK OFF", 300)
            NonHostCommand("AWLEN 8", 300)
            NonHostCommand("CONMODE TRANS", 300)
            NonHostCommand("ECHO OFF", 300)
            NonHostCommand("HPOLL OFF", 300)
            NonHostCommand("ILFPACK OFF", 300)
            NonHostCommand("MONITOR OFF", 300)
            NonHostCommand("XFLOW OFF", 300)
            NonHostCommand("PARITY 0", 300)


            ' 'PK-232' sends the 1200-rate values whatever intPacketAirDataRate is, then HBAUD
            ' with the configured rate.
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

                NonHostCommand("FRACK " & intPacketFrack.ToString, 300)
                NonHostCommand("MAXFRAME " & intPacketMaxFrames.ToString, 300)
                NonHostCommand("PACLEN " & intPacketMaxFrameSize, 300)
                NonHostCommand("PERSIST " & intPacketPersistance.ToString, 300)
                NonHostCommand("RETRY " & intPacketMaxRetries.ToString, 300)
                NonHostCommand("SLOTTIME " & intPacketSlotTime.ToString, 300)
                NonHostCommand("TXDELAY " & (intPacketTXDelay \ 10).ToString, 300)
                NonHostCommand("HBAUD " & intPacketAirDataRate.ToString, 300)
                NonHostCommand("MYCALL " & strMyCallsign, 300)
                NonHostCommand("PA", 300)
            End If


            ' 'PK-900' sends timing values only for an air rate of exactly 1200 or 9600; any other
            ' rate gets just the general list.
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
                ' The only command in this block with a 20 ms pause instead of 100 ms.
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

                If intPacketAirDataRate = 1200 Then

                    NonHostCommand("FRACK " & intPacketFrack.ToString, 300)
                    NonHostCommand("MAXFRAME " & intPacketMaxFrames.ToString, 300)
                    NonHostCommand("PACLEN " & intPacketMaxFrameSize, 300)
                    NonHostCommand("PERSIST " & intPacketPersistance.ToString, 300)
                    NonHostCommand("RETRY " & intPacketMaxRetries.ToString, 300)
                    NonHostCommand("SLOTTIME " & intPacketSlotTime.ToString, 300)
                    NonHostCommand("TXDELAY " & (intPacketTXDelay \ 10).ToString, 300)
                    NonHostCommand("RADIO 1/0", 300)
                    NonHostCommand("MODEM 11", 300)
                    NonHostCommand("MYCALL " & strMyCallsign, 300)
                    NonHostCommand("PA", 300)
                    NonHostCommand("HBAUD " & intPacketAirDataRate.ToString, 300)
                    ' CHSWITCH is changed, a line starting with "|" is sent, and CHSWITCH is set
                    ' back to $00, each with 300 ms. The 1200 path sends "|0" and the 9600 path
                    ' "|A".
                    NonHostCommand("CHSWITCH $7C", 300)
                    NonHostCommand("|0", 300)
                    NonHostCommand("CHSWITCH $00", 300)

                ElseIf intPacketAirDataRate = 9600 Then

                    ' The 9600 path puts a slash before each value, including MYCALL and HBAUD,
                    ' and selects RADIO 0/2 and MODEM /11 instead of 1/0 and 11.
                    NonHostCommand("FRACK /" & intPacket9600Frack.ToString, 300)
                    NonHostCommand("MAXFRAME /" & intPacket9600MaxFrames.ToString, 300)
                    NonHostCommand("PACLEN /" & intPacket9600MaxFrameSize, 300)
                    NonHostCommand("PERSIST /" & intPacket9600Persistance.ToString, 300)
                    NonHostCommand("RETRY /" & intPacket9600MaxRetries.ToString, 300)
                    NonHostCommand("SLOTTIME /" & intPacket9600SlotTime.ToString, 300)
                    NonHostCommand("TXDELAY /" & (intPacket9600TXDelay \ 10).ToString, 300)
                    NonHostCommand("RADIO 0/2", 300)
                    NonHostCommand("MODEM /11", 300)
                    NonHostCommand("MYCALL /" & strMyCallsign, 300)
                    NonHostCommand("PA", 300)
                    NonHostCommand("HBAUD /" & intPacketAirDataRate.ToString, 300)
                    NonHostCommand("CHSWITCH $7C", 300)
                    NonHostCommand("|A", 300)
                    NonHostCommand("CHSWITCH $00", 300)

                End If
            End If


            ' 'DSP-232' repeats several shared settings, then selects MODEM 10 for 1200 or MODEM
            ' 16 for 9600. HBAUD, MYCALL and PA follow for any rate.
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


                If intPacketAirDataRate = 1200 Then
                    NonHostCommand("FRACK " & intPacketFrack.ToString, 300)
                    NonHostCommand("MAXFRAME " & intPacketMaxFrames.ToString, 300)
                    NonHostCommand("PACLEN " & intPacketMaxFrameSize, 300)
                    NonHostCommand("PERSIST " & intPacketPersistance.ToString, 300)
                    NonHostCommand("RETRY " & intPacketMaxRetries.ToString, 300)
                    NonHostCommand("SLOTTIME " & intPacketSlotTime.ToString, 300)
                    NonHostCommand("TXDELAY " & (intPacketTXDelay \ 10).ToString, 300)
                    NonHostCommand("MODEM 10", 300)
                ElseIf intPacketAirDataRate = 9600 Then
                    NonHostCommand("FRACK " & intPacket9600Frack.ToString, 300)
                    NonHostCommand("MAXFRAME " & intPacket9600MaxFrames.ToString, 300)
                    NonHostCommand("PACLEN " & intPacket9600MaxFrameSize, 300)
                    NonHostCommand("PERSIST " & intPacket9600Persistance.ToString, 300)
                    NonHostCommand("RETRY " & intPacket9600MaxRetries.ToString, 300)
                    NonHostCommand("SLOTTIME " & intPacket9600SlotTime.ToString, 300)
                    NonHostCommand("TXDELAY " & (intPacket9600TXDelay \ 10).ToString, 300)
                    NonHostCommand("MODEM 16", 300)
                End If


                NonHostCommand("HBAUD " & intPacketAirDataRate.ToString, 300)
                NonHostCommand("MYCALL " & strMyCallsign, 300)
                NonHostCommand("PA", 300)

            End If


            ' 'PK-88' ignores the configured timing values and sends fixed ones: FRACK 1, MAXFRAME
            ' 4, PACLEN 128, PERSIST 63, RETRY 10, SLOTTIME 10, TXDELAY 40 and HBAUD 1200. Its 72
            ' commands at 300 ms each take about 21.6 s.
            If strPacketTNCModel.StartsWith("PK-88") Then

                NonHostCommand("3RDPARTY OFF", 300)
                NonHostCommand("8BITCONV ON", 300)
                NonHostCommand("ACKPRIOR OFF", 300)
                NonHostCommand("ACRDISP 0", 300)                'ACRDISP 0–2
                NonHostCommand("ACRPAC OFF", 300)
                NonHostCommand("AFILTER  OFF", 300)
                NonHostCommand("ALFDISP OFF", 300)
                NonHostCommand("ALFPAC OFF", 300)
                NonHostCommand("AUTOBAUD OFF", 300)
                NonHostCommand("AWLEN 8", 300)
                NonHostCommand("AX25L2V2 ON", 300)
                NonHostCommand("AXDELAY 0", 300)                'AXDELAY 0–255
                NonHostCommand("AXHANG 0", 300)                 'AXHANG 0–255
                NonHostCommand("BBSMSGS OFF", 300)
                NonHostCommand("BEACON EVERY 0", 300)           'BEACON EVERY 0–255
                NonHostCommand("CBELL OFF", 300)
                NonHostCommand("CFROM ALL", 300)
                NonHostCommand("CHCALL OFF", 300)
                NonHostCommand("CHECK 0", 300)                  'CHECK 0–255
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
                NonHostCommand("MAXFRAME 4", 300)               'MAXFRAME 1–7
                NonHostCommand("MCON 0", 300)                   'MCON 0–8
                NonHostCommand("MDIGI OFF", 300)
                NonHostCommand("MDMON OFF", 300)
                NonHostCommand("MFROM NONE", 300)
                NonHostCommand("MID 0", 300)                    'MID 0–255
                NonHostCommand("MMSG OFF", 300)
                NonHostCommand("MONITOR 0", 300)                'MONITOR 0–2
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
                NonHostCommand("PERSIST 63", 300)               'PERSIST 0–255
                NonHostCommand("PPERSIST ON", 300)
                NonHostCommand("RAWHDLC OFF", 300)
                NonHostCommand("RELINK OFF", 300)
                NonHostCommand("RESPTIME 0", 300)               'RESPTIME 0–255
                NonHostCommand("RETRY 10", 300)
                NonHostCommand("SLOTTIME 10", 300)              'SLOTTIME 0–255
                NonHostCommand("SQUELCH OFF", 300)
                NonHostCommand("TONE 3 ", 300)
                NonHostCommand("TRACE OFF", 300)
                NonHostCommand("TRFLOW OFF", 300)
                NonHostCommand("TXDELAY 40", 300)               'TXDELAY 0–255
                NonHostCommand("TXFLOW OFF", 300)
                NonHostCommand("USERS 1", 300)
                NonHostCommand("WHYNOT OFF", 300)
                NonHostCommand("XFLOW OFF", 300)
                NonHostCommand("XMITOK ON", 300)

            End If


            ' 'PK-96' follows the 'DSP-232' pattern without MODEM commands and ends with HBAUD and
            ' MYCALL, but not PA.
            If strPacketTNCModel.StartsWith("PK-96") Then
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

                ' Rates other than exactly 1200 or 9600 skip the timing values.
                If intPacketAirDataRate = 1200 Then
                    NonHostCommand("FRACK " & intPacketFrack.ToString, 300)
                    NonHostCommand("MAXFRAME " & intPacketMaxFrames.ToString, 300)
                    NonHostCommand("PACLEN " & intPacketMaxFrameSize, 300)
                    NonHostCommand("PERSIST " & intPacketPersistance.ToString, 300)
                    NonHostCommand("RETRY " & intPacketMaxRetries.ToString, 300)
                    NonHostCommand("SLOTTIME " & intPacketSlotTime.ToString, 300)
                    NonHostCommand("TXDELAY " & (intPacketTXDelay \ 10).ToString, 300)

                ElseIf intPacketAirDataRate = 9600 Then
                    NonHostCommand("FRACK " & intPacket9600Frack.ToString, 300)
                    NonHostCommand("MAXFRAME " & intPacket9600MaxFrames.ToString, 300)
                    NonHostCommand("PACLEN " & intPacket9600MaxFrameSize, 300)
                    NonHostCommand("PERSIST " & intPacket9600Persistance.ToString, 300)
                    NonHostCommand("RETRY " & intPacket9600MaxRetries.ToString, 300)
                    NonHostCommand("SLOTTIME " & intPacket9600SlotTime.ToString, 300)
                    NonHostCommand("TXDELAY " & (intPacket9600TXDelay \ 10).ToString, 300)
                End If

                NonHostCommand("HBAUD " & intPacketAirDataRate.ToString, 300)
                NonHostCommand("MYCALL " & strMyCallsign, 300)
            End If


            ' The buffer is cleared here and again inside NonHostCommand. After the 300 ms pause
            ' the wait adds 1 s, so a "cmd:" reply has about 1.3 s to arrive.
            objSerialInitializer.strCommandResponse = ""
            NonHostCommand("MYCALL " & strMyCallsign, 300)
            If Not WaitOnNonHostCommandResponse() Then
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
        ''' Works like the Kantronics version, but with a 300 ms default pause and no Try, so a
        ''' write exception leaves through InitializeTNC to its caller.
        ''' </summary>
        Private Sub NonHostCommand(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 300)
            'Send a serial command to the TNC, in non-host mode.

            objSerialInitializer.strCommandResponse = ""  'Purge the COM read buffer
            objSerialInitializer.objSerial.Write(strCommand & vbCr)
            Threading.Thread.Sleep(intTimeout)

        End Sub

        ''' <summary>
        ''' Escalates through wake-up attempts, each followed by a wait for "cmd:". The order is "*"
        ''' (1 s), ChrW(3) (1 s), bytExitHostMode (2 s), bytExitKissMode (2 s), raw RESTART without
        ''' a carriage return (6 s), eight rounds of "*" then a carriage return, and a final
        ''' ChrW(3). With no reply at all this takes about 31 s: 12 s, plus 8 × 2.2 s, plus 1 s. A
        ''' "?WHAT" or "?BAD" reply ends a wait early as a failure, and the next step runs.
        ''' </summary>
        Private Function RecoverTNC() As Boolean
            'Sends commands to the TNC to get it to switch to the Ham serial driver(send the 'bytExitKissMode' to exit KISS mode) then switch to TNC mode ("*"). 
            'HOWEVER.....(on the Timewave) trying to issue "*" when already in Host mode causes confusion with the XOR packet transmit method.
            'So we must send "CTRL C" to force an exit here.  (CTRL-C is the correct way to enter terminal mode or to break out of a loop).
            'Also on the Timewave, you cannot get TO Convers mode if you're ALREADY IN Convers mode so trying to enter either mode will
            'act like you're ENTERING or LEAVING a mode based on the actual mode. CTRL-C seems to work every time.......

            objSerialInitializer.strCommandResponse = ""  'Purge the COM read buffer
            objSerialInitializer.objSerial.Write("*")

            ' This class's WaitOnNonHostCommandResponse counts in seconds; the default is 1 s.
            If WaitOnNonHostCommandResponse() Then
                Return True
            End If

            objSerialInitializer.strCommandResponse = ""  'Purge the COM read buffer
            objSerialInitializer.objSerial.Write(ChrW(3))
            If WaitOnNonHostCommandResponse() Then
                Return True
            End If


            ' The buffer is not cleared before this step or the KISS step, so text from the
            ' earlier attempts is still searched.
            objSerialInitializer.objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
            If WaitOnNonHostCommandResponse(2) Then
                Return True
            End If

            ' OK so the above failed, in addition to regular termimal mode and regular convers mode, enter packet terminal mode in non host mode 
            objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)

            If WaitOnNonHostCommandResponse(2) Then
                Return True
            End If

            objSerialInitializer.strCommandResponse = ""  'Purge the COM read buffer
            objSerialInitializer.objSerial.Write("RESTART")  ' DSP only
            If WaitOnNonHostCommandResponse(6) Then
                Return True
            End If


            ' Try several times to get the TNC into Non Host  mode.

            For intI As Integer = 1 To 8
                ' Cleared each round, but not before the carriage return below, so a late reply to
                ' "*" can still satisfy that second wait.
                objSerialInitializer.strCommandResponse = ""  'Purge the COM read buffer
                objSerialInitializer.objSerial.Write("*")
                Threading.Thread.Sleep(200)
                If WaitOnNonHostCommandResponse() Then
                    Return True
                End If

                objSerialInitializer.objSerial.Write(vbCr)
                If WaitOnNonHostCommandResponse() Then
                    Return True
                End If

            Next

            ' The last attempt reuses ChrW(3) without clearing the buffer first.
            objSerialInitializer.objSerial.Write(ChrW(3))
            If WaitOnNonHostCommandResponse() Then
                Return True
            End If

            ' Left in place for InitializeTNC to put in its log entry.
            objSerialInitializer.strErrorDescription = "Unable to recover TNC or TNC not found"
            Return False 'We never say "cmd:", so we didn't get an "OK" to proceed. 

        End Function

        ''' <summary>
        ''' Polls every 50 ms for up to intTimeoutSeconds seconds, 1 by default; the value is
        ''' converted to milliseconds for the deadline. The error markers are tested before the
        ''' prompt, so a buffer holding both "?BAD" and "cmd:" returns False. Both tests ignore
        ''' letter case through ToUpper and ToLower.
        ''' </summary>
        Private Function WaitOnNonHostCommandResponse(Optional ByVal intTimeoutSeconds As Integer = 1) As Boolean
            'Returns FALSE when "?WHAT" or "?BAD" is detected when searching for "cmd:"


            Dim dteEndTime As Date = Now.AddMilliseconds(intTimeoutSeconds * 1000)
            Do Until dteEndTime <= Now
                If objSerialInitializer.strCommandResponse <> "" Then
                    If objSerialInitializer.strCommandResponse.ToUpper.IndexOf("?WHAT") <> -1 Or objSerialInitializer.strCommandResponse.ToUpper.IndexOf("?BAD") <> -1 Then   'Exit the function with a FALSE response
                        Return False
                    End If
                    If objSerialInitializer.strCommandResponse.ToLower.IndexOf("cmd:") <> -1 Then
                        Return True
                    End If
                End If
                Threading.Thread.Sleep(50)
            Loop

            Return False

        End Function

    End Class


    ''' <summary>
    ''' Prepares TNC types starting "Kenwood". All the work is in RecoverTNC: it writes
    ''' bytKenwoodExitConv and the KISS exit bytes, sends setup chosen by substrings of
    ''' strPacketTNCType, and on a CMD prompt switches the TNC to KISS and restarts it.
    ''' InitializeTNC only opens the port, calls RecoverTNC once and closes.
    ''' </summary>
    Private Class KenwoodInitializer
        'NOTE:  This class encapsulates some code for the Kenwood TH-D7's TNC.

        Dim bytKenwoodExitConv() As Byte = {3S, 3S, 3S}
        Dim bytExitKissMode() As Byte = {CType(192, Byte), CType(255, Byte), CType(192, Byte), 13}

        Public strErrorDescription As String = ""
        Private objSerialInitializer As SerialPortInitializer

        Public Sub Close()

            If objSerialInitializer IsNot Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub
        Public Function ErrorDescription() As String

            If objSerialInitializer IsNot Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If

        End Function

        ''' <summary>
        ''' Success means the KISS commands were written after a CMD prompt; no reply to them is
        ''' checked.
        ''' </summary>
        Public Function InitializeTNC() As Boolean
            'Initialize the TNC for use with SOLRITRA Express

            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer.blnInitOK = False Then Return False

            'Exit from command mode or other modes
            If Not RecoverTNC() Then
                Exceptions("{[PacketHostInitializer.InitializeTNC] '" & strPacketTNCModel & "' RecoverTNC returned " & objSerialInitializer.strErrorDescription, False)
                Close()
                Return False
            End If

            Close()
            Return True

        End Function

        ''' <summary>
        ''' Clears the buffer, writes the text with a carriage return, and sleeps intTimeout ms (50
        ''' by default); the reply is never checked.
        ''' </summary>
        Private Sub Command(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 50)
            'Send a serial command to the TNC, in host mode.

            objSerialInitializer.strCommandResponse = ""  'Purge the COM read buffer
            objSerialInitializer.objSerial.Write(strCommand & vbCr)
            Threading.Thread.Sleep(intTimeout)


        End Sub

        Private Function RecoverTNC() As Boolean

            objSerialInitializer.objSerial.Write(bytKenwoodExitConv, 0, bytKenwoodExitConv.Length)
            Threading.Thread.Sleep(100)

            objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
            Threading.Thread.Sleep(100)


            ' Bare carriage return after the exit bytes, with the default 50 ms pause.
            Command("")
            ' The substring tests are case-sensitive and independent, so a type string containing
            ' more than one model name runs every matching block in order.
            If strPacketTNCType.Contains("TH-D7") Then             ' need to verify TH-D72

                Command("TC 1")
                Command("TNC 2")
                ' "A-Band" selects 0 for both settings; any other type string selects 1.
                If strPacketTNCType.Contains("A-Band") Then
                    Command("BC 0")
                    Command("DTB 0")
                Else
                    Command("BC 1")
                    Command("DTB 1")
                End If
                ' TC 0 is followed by 1500 ms before the next command, instead of 50.
                Command("TC 0", 1500)

                ' Only this path sends TXDELAY, in 10 ms units by integer division: 300 ms becomes
                ' 30.
                Command("TXDELAY " & (intPacketTXDelay \ 10).ToString)

            End If

            If strPacketTNCType.Contains("TM-D700") Then             ' need to verify TH-D72

                Command("TC 1")
                Command("TNC 2")
                If strPacketTNCType.Contains("A-Band") Then
                    ' The TM-D700 path gives BC two values, "0,0" or "1,1".
                    Command("BC 0,0")
                    Command("DTB 0")
                Else
                    Command("BC 1,1")
                    Command("DTB 1")

                End If

                Command("TC 0", 1500)

            End If

            If strPacketTNCType.Contains("TM-D710") Then             ' need to verify TH-D72

                ' This path uses TN commands with 1 s pauses; a second TC 1 comes before the band
                ' choice, "2,0" for A-Band and "2,1" otherwise.
                Command("TC 1")
                Command("TN 1,0", 1000)
                Command("TC 1")
                If strPacketTNCType.Contains("A-Band") Then
                    Command("TN 2,0", 1000)
                Else
                    Command("TN 2,1", 1000)

                End If

            End If

            If strPacketTNCType.Contains("TS-2000") Then               ' probably needs work

                Command("TC 1")

                Command("TC 0", 1000)
            End If


            ' Bare carriage return, then up to 2 s polling for CMD in any letter case; the model
            ' commands above never have their replies checked.
            Command("")
            Dim dteEndTime As Date = Now.AddSeconds(2)
            Do Until dteEndTime <= Now
                If objSerialInitializer.strCommandResponse <> "" Then
                    If objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") Then
                        ' Sent only after a prompt is seen; HBAUD uses the configured air rate,
                        ' and RESTART ends the sequence.
                        Command("MONITOR OFF")
                        Command("HBAUD " & intPacketAirDataRate.ToString)
                        Command("KISS ON")
                        Command("RESTART")

                        Return True
                    End If
                End If
                Threading.Thread.Sleep(50)
            Loop
            objSerialInitializer.strErrorDescription = "Unable to Initialize TNC or TNC not found"
            Return False 'We never say "CMD", so we didn't get an "OK" to proceed.

        End Function

    End Class


    ''' <summary>
    ''' Initializes types starting "TAPR TNC2". It writes the KISS exit bytes, sends a bare carriage
    ''' return and, once a CMD prompt appears within 2 s, turns monitoring off, enables KISS and
    ''' restarts. No air-rate or timing settings are sent.
    ''' </summary>
    Private Class TAPRTNC2Initializer
        'NOTE:  This class encapsulates some code for the TAPR TNC-2.

        Dim bytExitKissMode() As Byte = {CType(192, Byte), CType(255, Byte), CType(192, Byte), 13}

        Public strErrorDescription As String = ""
        Private objSerialInitializer As SerialPortInitializer


        Public Sub Close()

            If objSerialInitializer IsNot Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub
        Public Function ErrorDescription() As String

            If objSerialInitializer IsNot Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If

        End Function

        ''' <summary>
        ''' Returns True only when RecoverTNC saw the prompt and wrote the KISS commands.
        ''' </summary>
        Public Function InitializeTNC() As Boolean
            'Initialize the TNC for use with SOLRITRA Express

            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer.blnInitOK = False Then Return False

            'Exit from command mode or other modes
            If Not RecoverTNC() Then
                Exceptions("{[PacketHostInitializer.InitializeTNC] '" & strPacketTNCModel & "' RecoverTNC returned " & objSerialInitializer.strErrorDescription, False)
                Close()

                Return False
            End If

            Close()
            Return True

        End Function

        Private Sub Command(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 50)
            'Send a serial command to the TNC, in host mode.

            objSerialInitializer.strCommandResponse = ""  'Purge the COM read buffer
            objSerialInitializer.objSerial.Write(strCommand & vbCr)
            Threading.Thread.Sleep(intTimeout)


        End Sub

        Private Function RecoverTNC() As Boolean

            ' The 100 ms after the KISS exit bytes passes before the carriage return that asks for
            ' a prompt.
            objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
            Threading.Thread.Sleep(100)
            Command("")

            Dim dteEndTime As Date = Now.AddSeconds(2)
            Do Until dteEndTime <= Now

                If objSerialInitializer.strCommandResponse <> "" Then
                    If objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") Then
                        Command("MONITOR OFF")
                        Command("KISS ON")
                        Command("RESTART")

                        Return True
                    End If
                End If
                Threading.Thread.Sleep(50)

            Loop
            objSerialInitializer.strErrorDescription = "Unable to Initialize TNC or TNC not found"
            Return False 'We never say "CMD", so we didn't get an "OK" to proceed.

        End Function

    End Class

    ''' <summary>
    ''' Follows the same sequence as TAPRTNC2Initializer, except that the only command sent after
    ''' the CMD prompt is USBKISS ON, with no restart.
    ''' </summary>
    Private Class OpenTrackerInitializer

        Dim bytExitKissMode() As Byte = {CType(192, Byte), CType(255, Byte), CType(192, Byte), 13}
        '1:   FLAG -- 192
        '2:   CONTROL BYTE -- 255
        '3:   FLAG -- 192
        '13:  carriage return

        Public strErrorDescription As String = ""
        Private objSerialInitializer As SerialPortInitializer


        Public Sub Close()

            If objSerialInitializer IsNot Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub
        Public Function ErrorDescription() As String

            If objSerialInitializer IsNot Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If

        End Function

        Public Function InitializeTNC() As Boolean
            'Initialize the TNC for use with SOLRITRA Express

            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer.blnInitOK = False Then Return False

            'Exit from command mode or other modes
            If Not RecoverTNC() Then
                Exceptions("{[PacketHostInitializer.InitializeTNC] '" & strPacketTNCModel & "' RecoverTNC returned " & objSerialInitializer.strErrorDescription, False)
                Close()

                Return False

            Else

                Close()
                Return True

            End If

        End Function

        Private Sub Command(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 50)
            'Send a serial command to the TNC, in host mode.

            objSerialInitializer.strCommandResponse = ""  'Purge the COM read buffer
            objSerialInitializer.objSerial.Write(strCommand & vbCr)
            Threading.Thread.Sleep(intTimeout)


        End Sub

        Private Function RecoverTNC() As Boolean

            objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
            Threading.Thread.Sleep(100)
            Command("")

            Dim dteEndTime As Date = Now.AddSeconds(2)
            Do Until dteEndTime <= Now

                If objSerialInitializer.strCommandResponse <> "" Then
                    If objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") Then
                        ' Sent with the default 50 ms pause; the port closes right after without
                        ' checking the reply.
                        Command("USBKISS ON")

                        Return True
                    End If
                End If
                Threading.Thread.Sleep(50)

            Loop
            objSerialInitializer.strErrorDescription = "Unable to Initialize TNC or TNC not found"
            Return False 'We never say "CMD", so we didn't get an "OK" to proceed.

        End Function

    End Class

End Class

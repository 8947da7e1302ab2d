Option Compare Text
#Region "Imports"

Imports System.IO.Ports
Imports System.Threading

#End Region

Partial Public Class Radio
    Inherits Form

    #Region "Port Open Close"

    ''' <summary>
    ''' Disposes any earlier port instance and builds a new one for the model. It then tries up to
    ''' intCOMopenTries times to open it. On failure it disposes the instance and leaves
    ''' objControlPort as Nothing, so callers must test the result before writing.
    ''' </summary>
    Private Function OpenControlPort() As Boolean
        'Opens Control Port
        'Returns True if successful or not needed
        'Doesn't open port if control type is none, manual, or via TNC

        If strModel = "Manual" Then Return True
        ' With Option Compare Text these "=" comparisons ignore case, so "via tnc" also skips
        ' opening the port.
        If strControlPort = "Via TNC" Then Return True
        If strControlPort = "None" Then Return True

        Dim PortOpend As Boolean

        Try

            'Try closing port if it was previously open
            If Not (objControlPort Is Nothing) Then
                If objControlPort.IsOpen Then
                    objControlPort.Close()
                    ' Pauses after Close before the same port name is reopened below.
                    Thread.Sleep(intComCloseTime) 'ms
                End If
                Try
                    objControlPort.Dispose()
                Catch

                End Try
                objControlPort = Nothing
            End If
            ' Cleared before the new attempt so that no failure path below leaves it reporting an
            ' earlier open port.
            blnControlPortOpen = False
            'Open Port with standard parameters
            objControlPort = New SerialPort
            objControlPort.WriteTimeout = 1000
            ' ReceivedBytesThreshold stays at its default of 1: Mono's setter throws.
            objControlPort.BaudRate = intControlBaud
            objControlPort.DataBits = 8
            objControlPort.Parity = Parity.None
            ' Two stop bits, no parity and no handshake are used for every model on this port.
            objControlPort.StopBits = StopBits.Two
            objControlPort.PortName = strControlPort
            objControlPort.Handshake = Handshake.None
            ' RTS and DTR are raised on the control port, whereas OpenPTTPort starts both lines
            ' low.
            objControlPort.RtsEnable = True
            objControlPort.DtrEnable = True
            If strModel = "Kenwood Amateur" _
                    Or strModel = "Kenwood Radios" _
                    Or strModel = "Flex Radios" _
                    Then
                ' Sets the terminator that SerialPort ReadLine and WriteLine use for these models.
                ' Icom CI-V frames are written as raw bytes and end with &HFD instead.
                objControlPort.NewLine = ";"
            End If

            'Try to open port
            Dim strErrorMessage As String = ""
            Dim iTryCount As Integer
            ' If the loop exits early, iTryCount holds the attempt that succeeded. If all attempts
            ' fail, it ends one past intCOMopenTries. A failed attempt waits intCOMopenDelay
            ' before the next one; a success exits before that wait.
            For iTryCount = 1 To intCOMopenTries
                Try
                    ' The message is reset on every attempt, so only the error from the final
                    ' attempt is kept for the test below.
                    strErrorMessage = ""
                    If objControlPort.IsOpen Then
                        Exit For
                    End If
                    ' Diagnostic markers record an attempt ("?"), a successful Open ("+") and an
                    ' exception ("!X") for each port.
                    RecordSerialPortDiagnostic("RC", strControlPort, "?")
                    objControlPort.Open()
                    RecordSerialPortDiagnostic("RC", strControlPort, Chr(43))
                    Thread.Sleep(100)
                    If objControlPort.IsOpen Then
                        Exit For
                    End If
                Catch
                    strErrorMessage = Err.Description
                    RecordSerialPortDiagnostic("RC", strControlPort, "!X")
                End Try
                Thread.Sleep(intCOMopenDelay)
            Next
            If blnLogRadioCommands Then
                If objControlPort.IsOpen Then
                    ' For example, an Open that succeeds on the second pass logs "after 2 tries".
                    If iTryCount = 1 Then
                        EventsLog("Successfully opened radio control port " + strControlPort, True)
                    Else
                        EventsLog("Successfully opened radio control port " + strControlPort + " after " + iTryCount.ToString + " tries.", True)
                    End If
                Else
                    EventsLog("Error: Unable to open radio control port " + strControlPort, True)
                    Exceptions("[Radio.OpenControlPort] Error: Unable to open radio control port " + strControlPort, True)
                End If
            End If
            ' Success needs both a clean final attempt and an open port. If intCOMopenTries is
            ' below 1, the loop never runs, the port stays closed, and the default message is
            ' used.
            If strErrorMessage = "" AndAlso objControlPort.IsOpen Then
                ' Discards anything queued before this open, so the first command read or written
                ' starts from empty buffers.
                objControlPort.DiscardInBuffer()
                objControlPort.DiscardOutBuffer()
                ' Mono raises no DataReceived event for a serial port; there the port is read on a timer.
                If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso tmrMonoRead Is Nothing Then tmrMonoRead = New Timer(AddressOf MonoRead, New Object, 50, 50)
            Else
                If strErrorMessage = "" Then strErrorMessage = "Unable to open radio control port"
                If Not blnReportedRadioControlPortProblem Then
                    blnReportedRadioControlPortProblem = True
                    MsgBox("Unable to open radio serial port " + strControlPort + ". May be in use by another application. (" + strErrorMessage + ")", MsgBoxStyle.Information)
                End If
                Try
                    objControlPort.Dispose()
                Catch

                End Try
                objControlPort = Nothing
                ' Callers get False with objControlPort set to Nothing, never a half-open
                ' instance.
                Return False
            End If

            'Test for port open
            PortOpend = objControlPort.IsOpen
            blnControlPortOpen = PortOpend
            ' The result is returned by assigning to the function name. It is the live IsOpen
            ' value, which matched PortOpend a line earlier.
            OpenControlPort = objControlPort.IsOpen
        Catch
            If Not blnReportedRadioControlPortProblem Then
                blnReportedRadioControlPortProblem = True
                Exceptions("[Radio.OpenControlPort] " + Err.Description, False)
                MsgBox("Unable to open radio serial port " + strControlPort + ". See exceptions log.", MsgBoxStyle.Information)
            End If
            If Not objControlPort Is Nothing Then
                Try
                    objControlPort.Dispose()
                Catch

                End Try
                objControlPort = Nothing
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens a separate PTT port only when it is a COM name different from the control port. For a
    ''' separate port it uses the same retry scheme as OpenControlPort, with RTS and DTR low.
    ''' </summary>
    Private Function OpenPTTPort() As Boolean
        'Opens PTT Port if needed; Powers up and sets rts and dtr off
        'Returns True if successful or not needed
        Dim PortOpend As Boolean
        ' String.StartsWith is case-sensitive, so a name such as "com4" is treated as not being a
        ' COM port.
        If Not strPTTPort.StartsWith("COM") Then
            'PTT doesn't come from the radio.  Does not compete for com ports
            objPTTPort = Nothing
            Return True
        End If
        ' The "=" here ignores case under Option Compare Text, so "com3" and "COM3" count as one
        ' shared port.
        If strPTTPort = strControlPort And strPTTPort.StartsWith("COM") Then
            'PTT comes from the radio control port
            objPTTPort = Nothing
            Return True
        End If
        Try
            'Try closing port if it was previously open
            If Not (objPTTPort Is Nothing) Then
                If objPTTPort.IsOpen Then
                    objPTTPort.Close()
                    Thread.Sleep(intComCloseTime) 'ms
                End If
                Try
                    objPTTPort.Dispose()
                Catch

                End Try
                objPTTPort = Nothing
            End If

            'Open Port with standard parameters
            objPTTPort = New SerialPort
            objPTTPort.WriteTimeout = 1000
            ' ReceivedBytesThreshold stays at its default of 1: Mono's setter throws.
            objPTTPort.BaudRate = intPTTBaud
            objPTTPort.DataBits = 8
            objPTTPort.Parity = Parity.None
            objPTTPort.StopBits = StopBits.Two
            objPTTPort.PortName = strPTTPort
            objPTTPort.Handshake = Handshake.None
            ' Both lines start deasserted, in contrast to the control port, which raises them.
            objPTTPort.RtsEnable = False
            objPTTPort.DtrEnable = False

            'Try to open port
            Dim strErrorMessage As String = ""
            Dim iTryCount As Integer
            For iTryCount = 1 To intCOMopenTries
                Try
                    strErrorMessage = ""
                    If objPTTPort.IsOpen Then
                        Exit For
                    End If
                    RecordSerialPortDiagnostic("PT", strPTTPort, "?")
                    objPTTPort.Open()
                    RecordSerialPortDiagnostic("PT", strPTTPort, Chr(43))
                    ' Open is checked at once and again after a 500 ms wait, before the
                    ' intCOMopenDelay between attempts.
                    If objPTTPort.IsOpen Then
                        Exit For
                    End If
                    Thread.Sleep(500)
                    If objPTTPort.IsOpen Then
                        Exit For
                    End If
                Catch
                    strErrorMessage = Err.Description
                    RecordSerialPortDiagnostic("PT", strPTTPort, "!X")
                End Try
                Thread.Sleep(intCOMopenDelay)
            Next
            If strErrorMessage = "" AndAlso objPTTPort.IsOpen Then
                ' Errors while clearing the buffers are ignored, so a port that opened still
                ' counts as success.
                Try
                    objPTTPort.DiscardInBuffer()
                    objPTTPort.DiscardOutBuffer()
                Catch

                End Try
            Else
                If strErrorMessage = "" Then strErrorMessage = "Unable to open PTT serial port"
                ' Uses the control-port flag, so a PTT failure after a reported control failure
                ' shows no message.
                If Not blnReportedRadioControlPortProblem Then
                    blnReportedRadioControlPortProblem = True
                    MsgBox("Unable to open radio serial port " + strPTTPort + ". May be in use by another application. (" + strErrorMessage + ")", MsgBoxStyle.Information)
                End If
                Try
                    objPTTPort.Dispose()
                Catch

                End Try
                objPTTPort = Nothing
                Return False
            End If

            'Test for port open
            PortOpend = objPTTPort.IsOpen
            OpenPTTPort = PortOpend
        Catch
            If objPTTPort IsNot Nothing Then
                Try
                    objPTTPort.Dispose()
                Catch

                End Try
                objPTTPort = Nothing
            End If
            Return False
        End Try

    End Function

    Private tmrMonoRead As Timer

    Private Sub MonoRead(objState As Object)
        SyncLock objState
            Try
                If objControlPort IsNot Nothing AndAlso objControlPort.IsOpen AndAlso objControlPort.BytesToRead > 0 Then OnRadioResponse(objControlPort, Nothing)
            Catch
            End Try
        End SyncLock
    End Sub

#End Region

    Private Function ProcessChannelSelection(Optional intHertz As Integer = 0) As Boolean

    End Function

    ''' <summary>
    ''' Resolves the CI-V address first, so an invalid-address prompt can appear even when the
    ''' frequency is then rejected. It then announces the radio to a TNC if control goes that way.
    ''' Next it sends the model's frequency, mode and filter frames, and finally the IC-7610 antenna
    ''' frame. Models not listed in the Select send nothing beyond the TNC line.
    ''' </summary>
    Private Sub ProcessIcom(intHertz As Integer)
        Dim intRadioHertz As Integer

        Dim IcomReceive As Byte 'Home
        ' The default 11-byte buffer fits a CI-V set-frequency frame: two preamble bytes, an
        ' address byte, &HE0, command 5, five frequency bytes and &HFD.
        Dim ControlBytesXXXX(0 To 10) As Byte
        Dim strResponse As String
        Dim bLSDigit As Integer
        Dim bMDLSDigit As Integer
        Dim bMDMSDigit As Integer
        Dim bMSDigit As Integer
        Dim bVMSDigit As Integer

        If IsIcom7300Family(strModel) Then
            If Not TryGetIcom7300Address(IcomReceive, "channel change") Then
                Return
            End If
        ElseIf strModel = "Icom 7610" Then
            If Not TryGetIcom7610Address(IcomReceive, "channel change") Then
                Return
            End If
        Else
            Try
                ' For example, "94" parses as &H94, which is 148. Non-hex text or a value above FF
                ' throws, which leads to the default-address prompt.
                IcomReceive = CByte("&H" + strIcomAddress)
            Catch
                Dim strDefaultAddress As String = "00"
                Dim defaultIcomAddress As Byte = &H0
                'ICF-8101 presets CS13 vFOA address
                If strModel = "Icom IC-F8101" Then
                    strDefaultAddress = "8A"
                    defaultIcomAddress = &H8A
                End If
                ' Answering No abandons the whole channel change before any frame is sent.
                If MsgBox(strIcomAddress + " is not a valid Icom address. Icom address is set to default of " + strDefaultAddress + ". Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    IcomReceive = defaultIcomAddress
                Else
                    Return
                End If
            End Try
        End If
        ' Requests below 1,801,500 Hz send nothing at all, not even the TNC setup line.
        If intHertz < 1801500 Then Exit Sub
        If blnFM = False Then
            intRadioHertz = intHertz - intOffset
        Else 'FM
            intRadioHertz = intHertz
        End If
        Dim strIcomFrequency As String
        ' The setup line embeds the raw strIcomAddress text, not the resolved IcomReceive byte,
        ' along with the control baud rate.
        If strControlPort = "Via TNC" Then
            If strModel.StartsWith("Icom HF Marine") Then

                RaiseEvent RadioCommand(GetBytes("#TRX TY K " + intControlBaud.ToString + " - V24"))
            ElseIf P4modem(strTNCType) Or strTNCType.EndsWith("IIpro") Or strTNCType.EndsWith("IIusb") Then
                If blnTTL = False Then
                    RaiseEvent RadioCommand(GetBytes("#TRX TY I " + intControlBaud.ToString _
                    + " $" + strIcomAddress + " V24"))
                Else
                    RaiseEvent RadioCommand(GetBytes("#TRX TY I " + intControlBaud.ToString _
                    + " $" + strIcomAddress + " TTL"))
                End If
            Else
                RaiseEvent RadioCommand(GetBytes("#TRX TY I " + intControlBaud.ToString _
                    + " $" + strIcomAddress))
            End If
        End If
        Select Case strModel
            Case "Icom Amateur Radios", "Icom 7100", "Icom 7200", "Icom 7610", "Icom 7300", "Icom 7300MK2",
                 "Icom 7410", "Icom 7600", "Icom 9100", "Icom IC-F8101", "Icom 705"
                ' Pads the frequency to nine decimal digits and packs each pair into one byte,
                ' tens digit in the high nibble, least significant pair first. For example,
                ' 14,103,000 gives "014103000" and the bytes &H00, &H30, &H10, &H14 and &H00.
                strIcomFrequency = Format(intRadioHertz, "000000000")
                bLSDigit = 16 * CInt(strIcomFrequency.Substring(7, 1)) + CInt(strIcomFrequency.Substring(8, 1))
                bMDLSDigit = 16 * CInt(strIcomFrequency.Substring(5, 1)) + CInt(strIcomFrequency.Substring(6, 1))
                bMDMSDigit = 16 * CInt(strIcomFrequency.Substring(3, 1)) + CInt(strIcomFrequency.Substring(4, 1))
                bMSDigit = 16 * CInt(strIcomFrequency.Substring(1, 1)) + CInt(strIcomFrequency.Substring(2, 1))
                ' The top byte holds one digit, so only hundreds of megahertz go here. A
                ' non-positive dial frequency forces it to zero.
                If intRadioHertz > 0 Then
                    bVMSDigit = CInt(strIcomFrequency.Substring(0, 1))
                Else
                    bVMSDigit = 0
                End If

                If strModel = "Icom IC-F8101" Then
                    ' Ensure VFO A is selected to prevent SET FREQ command from writting to VFOB frequency memory
                    ControlBytesXXXX = New Byte(6) {&HFE, &HFE, IcomReceive, &HE0, 7, 0, 253} 'Switch to VFO A
                    SendHybridCommand(ControlBytesXXXX, -1, "Switch to VFO A")
                    ControlBytesXXXX = New Byte(11) {&HFE, &HFE, IcomReceive, &HE0, 26, 53, bLSDigit, bMDLSDigit, bMDMSDigit, bMSDigit, bVMSDigit, 253}
                    SendHybridCommand(ControlBytesXXXX, -1, "Set radio frequency")
                Else
                    If blnLogRadioCommands Then
                        ' Dividing by 1000 logs kilohertz; for example, 14,103,000 logs as
                        ' "14103.000".
                        Dim dblFrequency As Double = intRadioHertz / 1000
                        RadioLog("Set radio dial frequency = " + dblFrequency.ToString("0.000"))
                    End If
                    ControlBytesXXXX(0) = &HFE
                    ControlBytesXXXX(1) = &HFE
                    ControlBytesXXXX(2) = IcomReceive  'Home ID of Remote
                    ControlBytesXXXX(3) = &HE0
                    ControlBytesXXXX(4) = 5
                    ControlBytesXXXX(5) = bLSDigit
                    ControlBytesXXXX(6) = bMDLSDigit
                    ControlBytesXXXX(7) = bMDMSDigit
                    ControlBytesXXXX(8) = bMSDigit
                    ControlBytesXXXX(9) = bVMSDigit
                    ControlBytesXXXX(10) = &HFD '<EOM>
                    SendHybridCommand(ControlBytesXXXX, -1, "Set radio frequency")
                End If
                If blnFM = False Then
                    If blnUSBDigital AndAlso SupportsCombinedIcomModeCommand(strModel) Then
                        ' Digital USB on supporting models uses this single command instead of the
                        ' separate sideband and data frames below.
                        blnAutomaticFilterOneSelectedBySetRadio = SendCombinedIcomModeCommand(IcomReceive, 1)
                    Else
                        'Set to USB
                        If strModel <> "Icom IC-F8101" Then
                            RadioLog("Set radio upper sideband")
                            ControlBytesXXXX = New Byte(6) {&HFE, &HFE, IcomReceive, &HE0, 6, 1, &HFD}
                            ' The 7300 MK2 digital case appends an extra 1 before &HFD, which
                            ' makes the frame eight bytes long.
                            If strModel = "Icom 7300MK2" AndAlso blnUSBDigital Then
                                ReDim Preserve ControlBytesXXXX(7)
                                ControlBytesXXXX(6) = 1
                                ControlBytesXXXX(7) = &HFD
                            Else
                                ControlBytesXXXX(6) = &HFD

                            End If
                            SendHybridCommand(ControlBytesXXXX, -1, "Set upper sideband")

                        End If

                        ' The 7200 branch and the final Else keep bytes 0 to 3 (FE FE address E0)
                        ' from the sideband frame just built and overwrite only the command bytes.
                        ' Moving or removing that frame would leave these frames without a valid
                        ' header.
                        If strModel = "Icom 7200" Then
                            ReDim Preserve ControlBytesXXXX(8)
                            ControlBytesXXXX(4) = &H1A
                            ControlBytesXXXX(5) = &H4
                            If blnUSBDigital Then
                                strResponse = "Set radio DATA1 mode and wide filter 1"
                                ' In command 1A 04, the first byte chooses data (1) or analog (0),
                                ' and the second byte follows the same choice.
                                ControlBytesXXXX(6) = 1
                                ControlBytesXXXX(7) = 1
                            Else
                                strResponse = "Set radio analog mode and wide filter 1"
                                ControlBytesXXXX(6) = 0
                                ControlBytesXXXX(7) = 0
                            End If

                            ControlBytesXXXX(8) = &HFD
                        ElseIf strModel = "Icom IC-F8101" Then
                            ' This frame is built from scratch because no sideband frame was made
                            ' for this model.
                            ControlBytesXXXX = New Byte(8) {&HFE, &HFE, IcomReceive, &HE0, 26, 54, 0, 0, 0}
                            If blnUSBDigital Then
                                ControlBytesXXXX(6) = 0
                                ControlBytesXXXX(7) = &H19
                                strResponse = "Select Data mode"
                            Else
                                ControlBytesXXXX(6) = 0
                                ControlBytesXXXX(7) = 1
                                strResponse = "Select analog mode"
                            End If
                            ControlBytesXXXX(8) = &HFD
                        Else
                            ReDim Preserve ControlBytesXXXX(8)
                            ControlBytesXXXX(4) = &H1A
                            ControlBytesXXXX(5) = &H6
                            If blnUSBDigital Then
                                ControlBytesXXXX(6) = 1
                                strResponse = "Set radio DATA1 mode and wide filter #1"
                            Else
                                ControlBytesXXXX(6) = 0
                                strResponse = "Set radio analog mode"
                            End If
                            ' In the 7300 family, analog mode sends 0 as the second byte; every
                            ' other case sends 1. For example, a digital frame for another model
                            ' is FE FE address E0 1A 06 01 01 FD.
                            If IsIcom7300Family(strModel) AndAlso blnUSBDigital = False Then
                                ControlBytesXXXX(7) = 0
                            Else
                                ControlBytesXXXX(7) = 1
                            End If
                            ControlBytesXXXX(8) = &HFD

                        End If

                        ' This is the only send here that passes 200 rather than -1 as the second
                        ' argument.
                        SendHybridCommand(ControlBytesXXXX, 200, strResponse) 'set mode and wide filter #1

                    End If
                Else
                    'Set to FM
                    ControlBytesXXXX = New Byte(6) {&HFE, &HFE, IcomReceive, &HE0, 6, 5, &HFD}
                    ' FM uses command 6 with mode byte 5. No data-mode or filter frame follows in
                    ' this case.
                    SendHybridCommand(ControlBytesXXXX, -1, "Select FM")

                End If
            Case "Icom 706"
                ' Packs eight digits into four bytes with the fifth forced to zero. For example,
                ' 7,102,000 gives "07102000" and the bytes &H00, &H20, &H10, &H07 and &H00.
                strIcomFrequency = Format(intRadioHertz, "00000000")
                bLSDigit = 16 * CInt(strIcomFrequency.Substring(6, 1)) + CInt(strIcomFrequency.Substring(7, 1))
                bMDLSDigit = 16 * CInt(strIcomFrequency.Substring(4, 1)) + CInt(strIcomFrequency.Substring(5, 1))
                bMDMSDigit = 16 * CInt(strIcomFrequency.Substring(2, 1)) + CInt(strIcomFrequency.Substring(3, 1))
                bMSDigit = 16 * CInt(strIcomFrequency.Substring(0, 1)) + CInt(strIcomFrequency.Substring(1, 1))
                bVMSDigit = 0
                If blnLogRadioCommands Then
                    Dim dblFrequency As Double = intRadioHertz / 1000
                    RadioLog("Set radio dial frequency = " + dblFrequency.ToString("0.000"))
                End If
                ' ReDim without Preserve zeroes the buffer before the frame is filled.
                ReDim ControlBytesXXXX(10)
                ControlBytesXXXX(0) = &HFE
                ControlBytesXXXX(1) = &HFE
                ControlBytesXXXX(2) = IcomReceive  'Home ID of Remote
                ControlBytesXXXX(3) = &HE0
                ControlBytesXXXX(4) = 5
                ControlBytesXXXX(5) = bLSDigit
                ControlBytesXXXX(6) = bMDLSDigit
                ControlBytesXXXX(7) = bMDMSDigit
                ControlBytesXXXX(8) = bMSDigit
                ControlBytesXXXX(9) = bVMSDigit
                ControlBytesXXXX(10) = &HFD
                SendHybridCommand(ControlBytesXXXX, -1, "Set frequency")
                'Set to USB
                ControlBytesXXXX = New Byte(6) {&HFE, &HFE, IcomReceive, &HE0, 6, 1, &HFD}
                ' USB is selected whatever blnFM holds; this branch never reads it.
                SendHybridCommand(ControlBytesXXXX, -1, "Set radio to upper sideband")
            Case "Icom Amateur Radios (Early)"
                ' These radios take only four frequency bytes, so the frame is ten bytes long,
                ' with &HFD at index 9.
                strIcomFrequency = Format(intRadioHertz, "00000000")
                bLSDigit = 16 * CInt(strIcomFrequency.Substring(6, 1)) + CInt(strIcomFrequency.Substring(7, 1))
                bMDLSDigit = 16 * CInt(strIcomFrequency.Substring(4, 1)) + CInt(strIcomFrequency.Substring(5, 1))
                bMDMSDigit = 16 * CInt(strIcomFrequency.Substring(2, 1)) + CInt(strIcomFrequency.Substring(3, 1))
                bMSDigit = 16 * CInt(strIcomFrequency.Substring(0, 1)) + CInt(strIcomFrequency.Substring(1, 1))
                If blnLogRadioCommands Then
                    Dim dblFrequency As Double = intRadioHertz / 1000
                    RadioLog("Set radio dial frequency = " + dblFrequency.ToString("0.000"))
                End If
                ReDim ControlBytesXXXX(9)
                ControlBytesXXXX(0) = &HFE
                ControlBytesXXXX(1) = &HFE
                ControlBytesXXXX(2) = IcomReceive  'Home ID of Remote
                ControlBytesXXXX(3) = &HE0
                ControlBytesXXXX(4) = 5
                ControlBytesXXXX(5) = bLSDigit
                ControlBytesXXXX(6) = bMDLSDigit
                ControlBytesXXXX(7) = bMDMSDigit
                ControlBytesXXXX(8) = bMSDigit
                ControlBytesXXXX(9) = &HFD
                SendHybridCommand(ControlBytesXXXX, -1, "Set frequency")
                'Set to USB
                ControlBytesXXXX = New Byte(6) {&HFE, &HFE, IcomReceive, &HE0, 6, 1, &HFD}
                SendHybridCommand(ControlBytesXXXX, -1, "Set radio to upper sideband")
                'Set USB DATA 
                ReDim Preserve ControlBytesXXXX(7)
                ControlBytesXXXX(0) = &HFE
                ControlBytesXXXX(1) = &HFE
                ControlBytesXXXX(2) = IcomReceive  'Home ID of Remote
                ControlBytesXXXX(3) = &HE0
                ControlBytesXXXX(4) = &H1A
                ControlBytesXXXX(5) = &H6
                If blnUSBDigital Then
                    ControlBytesXXXX(6) = 1
                    strResponse = "Set radio digital mode"
                Else
                    ControlBytesXXXX(6) = 0
                    strResponse = "Set radio analog mode"
                End If
                ControlBytesXXXX(7) = &HFD
                SendHybridCommand(ControlBytesXXXX, -1, strResponse)

            Case "Icom HF Marine Radios", "Icom M801", "Icom M802"
                ' These NMEA sentences enable remote control first, then send the mode, then set
                ' identical receive and transmit frequencies in MHz to six decimals. For example,
                ' 8,414,500 Hz with a 1500 Hz offset becomes "8.413000". The offset is applied
                ' here even when blnFM is True.
                SendNMEACommand(ComputeNMEACommand("REMOTE,ON"), "Enable radio control")
                SendNMEACommand(ComputeNMEACommand("MODE,USB"), "Select USB")
                SendNMEACommand(ComputeNMEACommand("RXF," + ConvertDoubleToString((intHertz - intOffset) / 1000000, "#0.000000")), "Set receive frequency")
                SendNMEACommand(ComputeNMEACommand("TXF," + ConvertDoubleToString((intHertz - intOffset) / 1000000, "#0.000000")), "Set transmit frequency")
            Case "Icom M803"
                SendNMEACommand(ComputeNMEACommand("REMOTE,ON"), "Enable radio control")
                ' Sends the same sequence as the other marine models except that the mode is J2B
                ' instead of USB.
                SendNMEACommand(ComputeNMEACommand("MODE,J2B"), "Select J2B data mode")
                SendNMEACommand(ComputeNMEACommand("RXF," + ConvertDoubleToString((intHertz - intOffset) / 1000000, "#0.000000")), "Set receive frequency")
                SendNMEACommand(ComputeNMEACommand("TXF," + ConvertDoubleToString((intHertz - intOffset) / 1000000, "#0.000000")), "Set transmit frequency")
        End Select
        ' This runs after the Select, so the antenna frame follows the frequency and mode frames,
        ' including when control goes via a TNC.
        If strModel = "Icom 7610" Then
            ' A non-empty override wins; otherwise the saved selection is used. Any value other
            ' than "Internal 1" or "Internal 2" sends no antenna frame.
            Dim strAntennaToUse As String = strAntennaSelectionOverride
            If strAntennaToUse = "" Then strAntennaToUse = strAntennaSelection
            If strAntennaToUse = "Internal 1" OrElse strAntennaToUse = "Internal 2" Then
                ' "Internal 1" maps to 0 and "Internal 2" maps to 1 in command &H12. The byte that
                ' follows is 0.
                Dim AntennaValue As Byte = If(strAntennaToUse = "Internal 1", CByte(0), CByte(1))
                Dim ControlBytesAntenna() As Byte = New Byte() {&HFE, &HFE, IcomReceive,
                    &HE0, &H12, AntennaValue,
                    0, 253}
                SendHybridCommand(ControlBytesAntenna, -1, "Select IC-7610 antenna with RX ANT off")
            End If
        End If

    End Sub

End Class

Option Compare Text
Imports System.IO.Ports
Partial Public Class Radio
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Chooses one keying method from strModel and strPTTPort, tried in order: marine Icom NMEA
    ''' first, then the disable checks, then the maker keyword branches, and last raw DTR/RTS on a
    ''' COM port. Any exception is logged and never reaches the caller.
    ''' </summary>
    Public Sub PTT(ByVal blnPTT As Boolean)

        'PTT - Key (blnPTT = TRUE) or unkey (blnPTT = FALSE) the transmitter
        Try
            ' Logging happens before any check, so a request is logged even when keying is then
            ' disabled or fails.
            If blnLogRadioCommands Then
                If strPTTPort IsNot Nothing Then
                    If blnPTT Then
                        RadioLog("PTT On.  PTTport = " & strPTTPort)
                    Else
                        RadioLog("PTT Off.  PTTport = " & strPTTPort)
                    End If
                Else
                    If blnPTT Then
                        RadioLog("PTT On")
                    Else
                        RadioLog("PTT Off")
                    End If
                End If
            End If

            ' Marine Icom radios are keyed by NMEA sentences, and this branch runs before the port
            ' checks, so it applies even when the ports are None or Via TNC.
            If strModel = "Icom HF Marine Radios" Or strModel.StartsWith("Icom M80") Then
                If blnPTT Then
                    SendNMEACommand(ComputeNMEACommand("TRX,TX"), "PTT on")
                Else
                    SendNMEACommand(ComputeNMEACommand("TRX,RX"), "PTT off")
                End If
                ' This exit skips both the disable checks and the blnLastPTTState update at the
                ' end.
                Exit Sub
            End If

            'PTT is completely disabled if both control port and PTT port are None or if control port is set to "Via TNC" 
            '   or if the PTT port is "External"
            '   or if PTT port is "" (this will happen if the PTTport is not in the same list as the control port and you
            '      choose "Control line from CAT port" for the PTT method while the CAT port is "None")
            If strPTTPort Is Nothing Or
                    strControlPort Is Nothing _
                    OrElse (strControlPort = "Via TNC" Or strPTTPort = "External" Or strPTTPort = "") Then Exit Sub

            ' Reached only when both port names are set, the control port is not "Via TNC" and the
            ' PTT port is neither "External" nor "". Codan keying also requires the control port
            ' to be open.
            If strPTTPort IsNot Nothing AndAlso strPTTPort.StartsWith("Codan") AndAlso objControlPort.IsOpen Then
                If blnPTT = True Then
                    ' Each Codan keying command is followed by a 50 ms pause.
                    SendCodanCommand("ptt on data", 50, Nothing)
                Else
                    SendCodanCommand("ptt off", 50, Nothing)
                End If
            ElseIf strPTTPort = "CI-V" Then
                ' Generic CI-V keying happens only on an open control port; otherwise the request
                ' is silently dropped.
                If objControlPort IsNot Nothing Then
                    If objControlPort.IsOpen Then
                        strIcomAddress = strIcomAddress.Trim
                        ' The address must be non-empty hex digits; if it is not, an error is
                        ' shown and nothing is sent.
                        If strIcomAddress = "" Or Not System.Text.RegularExpressions.Regex.IsMatch(strIcomAddress, "^[0-9A-Fa-f]+$") Then
                            Exceptions("Invalid Icom CI-V address: " & strIcomAddress, True)
                            MessageBox.Show("Invalid CI-V unit address: " & strIcomAddress, "Invalid CI-V address", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If
                        Dim strPTTCommand(7) As Byte
                        strPTTCommand(0) = &HFE
                        strPTTCommand(1) = &HFE
                        ' A value can pass the hex check yet not fit a byte. For example, "1FF" is
                        ' 511, so CByte throws and the user is asked whether to fall back to 00,
                        ' while "94" parses to &H94 = 148.
                        Try
                            strPTTCommand(2) = CByte("&H" & strIcomAddress)
                        Catch
                            If MsgBox(strIcomAddress & " is not a valid Icom address. Icom address is set to default of 00. Continue?", vbYesNo) = MsgBoxResult.Yes Then
                                strPTTCommand(2) = &H0
                            Else
                                Exit Sub
                            End If
                        End Try
                        strPTTCommand(3) = &HE0
                        strPTTCommand(4) = &H1C
                        strPTTCommand(5) = &H0
                        Dim strComment As String
                        ' Only byte 6 differs between the on and off frames (1 versus 0); apart
                        ' from the address at byte 2, the rest of the 8-byte frame is fixed.
                        If blnPTT Then
                            strPTTCommand(6) = &H1
                            strComment = "PTT on"
                        Else
                            strPTTCommand(6) = &H0
                            strComment = "PTT off"
                        End If
                        strPTTCommand(7) = &HFD
                        SendBinaryCommand(strPTTCommand, 0, strComment)
                    End If
                End If
            ElseIf strPTTPort = "Icom 7100" Or strPTTPort = "Icom 7200" Or strPTTPort = "Icom 7300" Or strPTTPort = "Icom 7300MK2" Or strPTTPort = "Icom 7410" Or strPTTPort = "Icom 7600" Or strPTTPort = "Icom 7610" Or strPTTPort = "Icom 9100" Or strPTTPort = "Icom 705" Then
                ' Builds the same 8-byte frame as the CI-V branch, but the address source depends
                ' on the model. The 7300 family and the 7610 get theirs from their own helpers,
                ' and keying stops when those return False; the others parse strIcomAddress with
                ' the 00 fallback.
                If objControlPort IsNot Nothing Then
                    If objControlPort.IsOpen Then
                        Dim strPTTCommand(7) As Byte
                        Dim strComment As String
                        strPTTCommand(0) = &HFE
                        strPTTCommand(1) = &HFE
                        If IsIcom7300Family(strPTTPort) Then
                            If Not TryGetIcom7300Address(strPTTCommand(2), "PTT command") Then Exit Sub
                        ElseIf strPTTPort = "Icom 7610" Then
                            If Not TryGetIcom7610Address(strPTTCommand(2), "PTT command") Then Exit Sub
                        Else
                            Try
                                strPTTCommand(2) = CByte("&H" & strIcomAddress)
                            Catch
                                If MsgBox(strIcomAddress & " is not a valid Icom address. Icom address is set to default of 00. Continue?", vbYesNo) = MsgBoxResult.Yes Then
                                    strPTTCommand(2) = &H0
                                Else
                                    Exit Sub
                                End If
                            End Try
                        End If
                        strPTTCommand(3) = &HE0
                        ' Byte 3 and the last byte are fixed here; bytes 4 to 6 follow below in
                        ' the same layout as the CI-V branch.
                        strPTTCommand(7) = &HFD

                        strPTTCommand(4) = &H1C
                        strPTTCommand(5) = &H0
                        If blnPTT Then
                            strPTTCommand(6) = &H1
                            strComment = "PTT on"
                        Else
                            strPTTCommand(6) = &H0
                            strComment = "PTT off"
                        End If
                        SendBinaryCommand(strPTTCommand, 0, strComment)
                    End If
                End If

            ElseIf strPTTPort = "Icom IC-F8101" Then
                ' The IC-F8101 uses a 9-byte frame. Its address falls back to &H8A rather than 00,
                ' and byte 7 carries the state: 2 for on, 0 for off.
                If objControlPort IsNot Nothing Then
                    If objControlPort.IsOpen Then
                        Dim strPTTCommand(8) As Byte
                        Dim strComment As String
                        strPTTCommand(0) = &HFE
                        strPTTCommand(1) = &HFE
                        Try
                            strPTTCommand(2) = CByte("&H" & strIcomAddress)
                        Catch
                            If MsgBox(strIcomAddress & " is not a valid Icom address. Icom address is set to default of 8A. Continue?", vbYesNo) = MsgBoxResult.Yes Then
                                strPTTCommand(2) = &H8A
                            Else
                                Exit Sub
                            End If
                        End Try
                        strPTTCommand(3) = &HE0
                        strPTTCommand(4) = &H1A
                        strPTTCommand(5) = &H37
                        strPTTCommand(6) = &H0
                        If blnPTT Then
                            ' Keying forces the USBMod property on before the frame is sent;
                            ' unkeying leaves it as it is.
                            If USBMod = False Then USBMod = True
                            'send a command to initiate TX
                            'XTXW radio sim does not send the reply and does not seem
                            '   to be checking for the correct checksum
                            strPTTCommand(7) = &H2
                            strComment = "PTT on"
                        Else
                            'send a different command to stop TX
                            strPTTCommand(7) = &H0
                            strComment = "PTT off"
                        End If
                        strPTTCommand(8) = &HFD
                        SendBinaryCommand(strPTTCommand, 0, strComment)
                    End If
                End If

            ElseIf strPTTPort = "KCOM" Then
                ' KCOM commands end in a carriage return and are sent without checking the control
                ' port, so SendASCIICommand decides the route and handles failures.
                If blnPTT Then
                    ' Reads the radio button directly rather than the cached blnUSBDigital, so a
                    ' change on the form affects keying even before a refresh: TX1 when checked,
                    ' TX0 otherwise.
                    If rdoUSBDigital.Checked Then
                        SendASCIICommand("TX1" & vbCr, 0, "PTT on - data mode", Nothing)
                    Else
                        SendASCIICommand("TX0" & vbCr, 0, "PTT on", Nothing)
                    End If
                Else
                    SendASCIICommand("RX" & vbCr, 0, "PTT off", Nothing)
                End If

            ElseIf strPTTPort = "Kenwood TS-590S" Or strPTTPort = "Kenwood TS-590SG" Or strPTTPort = "Kenwood TS-850S" Or strPTTPort = "Kenwood TS-890S" Then
                If objControlPort IsNot Nothing Then
                    If objControlPort.IsOpen Then
                        ' For the TS-590S and TS-590SG, the audio source is set before every
                        ' key-up. A delay of -1 becomes the 50 ms default in SendASCIICommand, so
                        ' the pause comes before the TX command.
                        If blnPTT Then
                            If strPTTPort = "Kenwood TS-590S" Then
                                If blnUSBMod Then
                                    SendASCIICommand("EX06300001;", -1, "select USB for Audio Mux", Nothing)
                                Else
                                    SendASCIICommand("EX06300000;", -1, "select ACC2 for Audio Mux", Nothing)
                                End If
                            ElseIf strPTTPort = "Kenwood TS-590SG" Then
                                If blnUSBMod Then
                                    SendASCIICommand("EX06900001;", -1, "select USB for Audio Mux", Nothing)
                                Else
                                    SendASCIICommand("EX06900000;", -1, "select ACC2 for Audio Mux", Nothing)
                                End If
                            End If
                            ' The TS-850S gets a bare "TX;" and the other Kenwood models get
                            ' "TX1;"; all of them unkey with "RX;".
                            If strPTTPort = "Kenwood TS-850S" Then
                                SendASCIICommand("TX;", 0, "PTT on", Nothing)
                            Else
                                SendASCIICommand("TX1;", 0, "PTT on", Nothing)
                            End If
                        Else
                            SendASCIICommand("RX;", 0, "PTT off", Nothing)
                        End If
                    End If
                End If
            ElseIf strPTTPort = "K450" Then
                ' This branch and the K480, K590 and Yaesu CAT branches below send without
                ' checking objControlPort, leaving a missing or closed port to SendASCIICommand's
                ' own error path.
                If blnPTT Then
                    SendASCIICommand("TX;", 0, "PTT on", Nothing)
                Else
                    SendASCIICommand("RX;", 0, "PTT off", Nothing)
                End If
            ElseIf strPTTPort = "K480-Aux" Then
                ' The Aux and Mic variants differ only in the TX argument (1 versus 0); both unkey
                ' with "RX;".
                If blnPTT Then
                    SendASCIICommand("TX1;", 0, "PTT on", Nothing)
                Else
                    SendASCIICommand("RX;", 0, "PTT off", Nothing)
                End If
            ElseIf strPTTPort = "K480-Mic" Then
                If blnPTT Then
                    SendASCIICommand("TX0;", 0, "PTT on", Nothing)
                Else
                    SendASCIICommand("RX;", 0, "PTT off", Nothing)
                End If
            ElseIf strPTTPort = "K590-Data" Then
                If blnPTT Then
                    SendASCIICommand("TX1;", 0, "PTT on", Nothing)
                Else
                    SendASCIICommand("RX;", 0, "PTT off", Nothing)
                End If
            ElseIf strPTTPort = "Y450" Or strPTTPort = "Y2000" Or strPTTPort = "Y950" Or strPTTPort = "FT-950" Or strPTTPort = "FT-450" Then
                ' In this Yaesu set both states use TX: TX1 keys and TX0 unkeys, rather than the
                ' "RX;" style.
                If blnPTT Then
                    SendASCIICommand("TX1;", 0, "PTT on", Nothing)
                Else
                    SendASCIICommand("TX0;", 0, "PTT off", Nothing)
                End If
            ElseIf strPTTPort = "Y8x7" Or strPTTPort = "FT-847" Or strPTTPort = "FT-817" Or strPTTPort = "FT-857" Or strPTTPort = "FT-897" Then
                ' A five-byte binary frame: four zero bytes, then a final byte that alone selects
                ' on (&H8) or off (&H88).
                Dim strPTTCommand(4) As Byte
                Dim strComment As String
                strPTTCommand(0) = &H0
                strPTTCommand(1) = &H0
                strPTTCommand(2) = &H0
                strPTTCommand(3) = &H0
                If blnPTT Then
                    strPTTCommand(4) = &H8
                    strComment = "PTT on"
                Else
                    strPTTCommand(4) = &H88
                    strComment = "PTT off"
                End If
                SendBinaryCommand(strPTTCommand, 0, strComment)
            ElseIf strPTTPort = "FT-100" Then
                ' A five-byte frame where byte 3 carries the state (1 on, 0 off) and byte 4 is the
                ' fixed &HF; the FT-1000 branch below builds the identical frame.
                Dim strPTTCommand(4) As Byte
                Dim strComment As String
                strPTTCommand(0) = &H0
                strPTTCommand(1) = &H0
                strPTTCommand(2) = &H0
                If blnPTT Then
                    strPTTCommand(3) = &H1
                    strComment = "PTT on"
                Else
                    strPTTCommand(3) = &H0
                    strComment = "PTT off"
                End If
                strPTTCommand(4) = &HF
                SendBinaryCommand(strPTTCommand, 0, strComment)
            ElseIf strPTTPort.StartsWith("FT-991") Or strPTTPort = "FT-891" _
                    Or strPTTPort.StartsWith("FTDX10") _
                    Or strPTTPort = "FT-710" Then
                ' These newer Yaesu models get a 20 ms pause after each TX command instead of
                ' none.
                If blnPTT Then
                    SendASCIICommand("TX1;", 20, "PTT on", Nothing)
                Else
                    SendASCIICommand("TX0;", 20, "PTT off", Nothing)
                End If
            ElseIf strPTTPort = "Y1000" Or strPTTPort = "FT-1000" Then
                Dim strPTTCommand(4) As Byte
                Dim strComment As String
                strPTTCommand(0) = &H0
                strPTTCommand(1) = &H0
                strPTTCommand(2) = &H0
                If blnPTT Then
                    strPTTCommand(3) = &H1
                    strComment = "PTT on"
                Else
                    strPTTCommand(3) = &H0
                    strComment = "PTT off"
                End If
                strPTTCommand(4) = &HF
                SendBinaryCommand(strPTTCommand, 0, strComment)
            ElseIf strPTTPort = "FT-920" Then
                'the FT-920 has a bug that affects both analog and digital mic, and both digital and analog data. 
                'PTT on/off happens with no audio if a PTT command is even SENT during an audio stream.
                'The PTT delay algorithm should ensure we are not sending PTT commands at the same time as the data 
                '   stream for both cases.

            ElseIf strPTTPort = "Flex" Or strPTTPort = "K3" Or strPTTPort = "K4" Then
                ' The Flex, K3 and K4 keywords share the "TX;"/"RX;" pair.
                If blnPTT Then
                    SendASCIICommand("TX;", 0, "PTT on", Nothing)
                Else
                    SendASCIICommand("RX;", 0, "PTT off", Nothing)
                End If
            ElseIf strPTTPort = "Orion" Or strPTTPort = "Eagle" Then
                ' Orion and Eagle commands begin with "*" and end with a carriage return.
                If blnPTT Then
                    SendASCIICommand("*TK" & vbCr, 0, "PTT on", Nothing)
                Else
                    SendASCIICommand("*TU" & vbCr, 0, "PTT off", Nothing)
                End If
            ElseIf strPTTPort = "Omni-7" Or strPTTPort = "Jupiter" Then
                'The command terminator is ASCII 13 (docs also say some commands are terminated with "CR" which is presumable ASCII 13 too)
                If blnPTT Then
                    ' Sent as raw bytes because the on and off frames differ in a non-printable
                    ' byte (&H4 versus &H0); the closing &HD is the carriage return terminator.
                    SendBinaryCommand(New Byte() {&H2A, &H54, &H4, &H0, &HD}, 0, "PTT on")
                Else
                    SendBinaryCommand(New Byte() {&H2A, &H54, &H0, &H0, &HD}, 0, "PTT off")
                End If
            ElseIf strPTTPort IsNot Nothing AndAlso strPTTPort.StartsWith("COM") Then
                'If we are using DTR or RTS for PTT, then we need to know if PTT port= control port (disregard the DTR/RTS
                '   checkbox), or they are on different ports (use the DTR/RTS check box)
                If strPTTPort = strControlPort Then
                    ' When the ports are the same, the PTT DTR and RTS checkboxes decide which
                    ' line follows blnPTT on the already open control port. Both lines switch if
                    ' both are checked, and nothing changes when the port is closed.
                    If objControlPort IsNot Nothing Then
                        If objControlPort.IsOpen Then
                            If blnPTTDTR Then
                                RadioLog(strPTTPort & " DTR high = " & blnPTT.ToString())
                                objControlPort.DtrEnable = blnPTT
                            End If

                            If blnPTTRTS Then
                                RadioLog(strPTTPort & " RTS high = " & blnPTT.ToString())
                                objControlPort.RtsEnable = blnPTT
                            End If
                        End If
                    End If

                Else
                    'PTT port is different from control port
                    If objPTTPort IsNot Nothing AndAlso objPTTPort.IsOpen Then
                        ' Each line change is wrapped on its own, so a failure setting DTR still
                        ' lets RTS be set, and neither failure reaches the outer handler or its
                        ' log.
                        If blnPTTDTR Then
                            RadioLog(strPTTPort & " DTR high = " & blnPTT.ToString())
                            Try
                                objPTTPort.DtrEnable = blnPTT
                            Catch
                            End Try
                        End If

                        If blnPTTRTS Then
                            RadioLog(strPTTPort & " RTS high = " & blnPTT.ToString())
                            Try
                                objPTTPort.RtsEnable = blnPTT
                            Catch
                            End Try
                        End If
                    ElseIf objPTTPort IsNot Nothing AndAlso blnLogRadioCommands Then
                        ' A closed PTT port is reported only when command logging is on; when
                        ' objPTTPort is Nothing, nothing is reported.
                        EventsLog("PTT port " & strPTTPort & " is not open", True)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any failure above is logged here, and control still falls through to record
            ' blnLastPTTState.
            Exceptions("Radio.PTT exception: " & Err.Description, True)
        End Try

        ' Reached after normal completion or a caught exception, but never after an Exit Sub
        ' above.
        blnLastPTTState = blnPTT

    End Sub

    ''' <summary>
    ''' On close, only marine Icom models are sent a command, which tells them to leave remote mode.
    ''' </summary>
    Private Sub Radio_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If strModel = "Icom HF Marine Radios" Or strModel.StartsWith("Icom M80") Then
            If strControlPort = "Via TNC" Then
                ' Over the TNC, the command is handed off through the event and the form closes at
                ' once, without the pause.
                RaiseEvent RadioCommand(GetBytes(ComputeNMEACommand("REMOTE,OFF")))
                Exit Sub
            Else
                If objControlPort IsNot Nothing Then
                    ' With a serial control port, the command still goes out through the
                    ' RadioCommand event rather than objControlPort.Write, and only while that
                    ' port is open.
                    If objControlPort.IsOpen = True Then
                        RaiseEvent RadioCommand(GetBytes(ComputeNMEACommand("REMOTE,OFF")))
                    End If
                End If
                ' The 2-second sleep blocks the closing thread whenever the non-TNC path is taken,
                ' even if nothing was sent.
                System.Threading.Thread.Sleep(2000) 'insert a nap so we can get it
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies control values into the cached fields that PTT and SetRadio read, so it must run
    ''' before SetRadio for edits to apply.
    ''' </summary>
    Private Sub RefreshPropertyValues()
        'Refresh property values with values from control components

        blnControlDTR = chkControlDTR.Checked
        blnControlRTS = chkControlRTS.Checked
        blnTTL = chkTTL.Checked
        blnFM = rdoFM.Checked
        blnUSB = rdoUSB.Checked
        blnUSBDigital = rdoUSBDigital.Checked
        blnPTTDTR = chkPTTDTR.Checked
        blnPTTRTS = chkPTTRTS.Checked
        blnTuner = chkInternalTuner.Checked
        blnInternalSoundcard = chkInternalSoundcard.Checked
        blnAutomaticFilterWidth = chkAutoRadioFilterWidth.Checked
        ' CInt throws on an empty or non-numeric entry, which stops the refresh here and leaves
        ' the later fields unchanged.
        intAutomaticFilterExtraWidth = CInt(txtAutoRadioFilterExtraWidth.Text.Trim)
        strModel = cmbModel.Text

        ' An empty baud box means 9600, for both the control and PTT ports.
        If cmbControlBaud.Text = "" Then
            intControlBaud = 9600
        Else
            intControlBaud = CInt(cmbControlBaud.Text)
        End If
        If cmbPTTBaud.Text = "" Then
            intPTTBaud = 9600
        Else
            intPTTBaud = CInt(cmbPTTBaud.Text)
        End If

        strAntennaSelection = cmbAntenna.Text

        'check Icom address for validity, then set value
        Dim strPreviousIcomAddress As String = strIcomAddress

        ' For example, "5eh " becomes "5EH" and then "5E". An invalid result restores the previous
        ' address and exits, which also skips updating the control and PTT port fields below.
        strIcomAddress = txtIcomAddress.Text.Trim.ToUpper()
        'Delete trailing "H" if it's there
        If strIcomAddress.EndsWith("H") Then strIcomAddress = strIcomAddress.Substring(0, strIcomAddress.Length - 1)
        If strIcomAddress = "" Or Not System.Text.RegularExpressions.Regex.IsMatch(strIcomAddress, "^[0-9A-Fa-f]+$") Then
            Globals.Exceptions("Invalid Icom CI-V address: " & strIcomAddress, True)
            MessageBox.Show("Invalid CI-V unit address: " & strIcomAddress, "Invalid CI-V address", MessageBoxButtons.OK, MessageBoxIcon.Error)
            strIcomAddress = strPreviousIcomAddress
            Exit Sub
        End If

        Dim strtemp As String = cmbControlPort.Text.Trim()
        ' An empty control port entry keeps the previous value and writes it back into the box, so
        ' the field is never cleared.
        If strtemp <> "" Then
            strControlPort = strtemp
        Else
            cmbControlPort.Text = strControlPort
        End If
        ' The port is upper-cased, so "com3" becomes "COM3"; the "=" tests in PTT still match
        ' mixed-case keywords because of Option Compare Text.
        strPTTPort = cmbPTTPort.Text.Trim.ToUpper

    End Sub
    ''' <summary>
    ''' Runs once per session: it reuses or opens the PTT port, forces PTT off, reuses or opens the
    ''' control port with the configured DTR/RTS levels, then hands off to the maker-specific setup.
    ''' Returns False if a port cannot be opened or an exception occurs.
    ''' </summary>
    Private Function SetRadio(Optional blnLog As Boolean = True) As Boolean

        'SetRadio - Opens COM ports and initializes radio
        If blnLog Then
            ' With blnLog False only this logging is skipped; the port and radio steps run either
            ' way.
            EventsLog("Initializing radio for " & GetSessionType() & " session.", True)
            EventsLog("Radio model = " & strModel _
                & ", PTT port = " & strPTTPort, True)
            EventsLog("Digital data mode = " & blnUSBDigital.ToString _
                & ", Internal soundcard = " & blnInternalSoundcard.ToString, True)
        End If

        Try
            'open PTT port
            If objPTTPort IsNot Nothing Then
                ' The port is reused only when it is already open with the same name and baud;
                ' otherwise OpenPTTPort decides, and its failure aborts SetRadio.
                If objPTTPort.IsOpen And objPTTPort.PortName = strPTTPort And objPTTPort.BaudRate = intPTTBaud Then
                    'already open with correct parameters
                ElseIf Not OpenPTTPort() Then
                    Return False
                End If
            ElseIf Not OpenPTTPort() Then
                Return False
            End If

            ' Forces the unkeyed state before any radio setup, using whichever keying method the
            ' current fields select.
            PTT(False)

            'Open control port
            'If Not using a control port OR MANUAL is selected, do not open a control port
            If strControlPort <> "None" And strModel <> "Manual" And strControlPort <> "Via TNC" Then
                'If control port is open with required name and baud rate, do nothing.
                'If control port is open with different parameters, close it and reopen with desired parameters.
                'If control port is closed, open it 
                If objControlPort IsNot Nothing Then
                    ' The port is reopened when it is closed or its name or baud differ. After a
                    ' successful open, the DTR/RTS levels are applied and the radio state is saved
                    ' only if not saved already.
                    If Not (objControlPort.IsOpen And objControlPort.PortName = strControlPort And
                            objControlPort.BaudRate = intControlBaud) Then
                        'control port is open with wrong parameters
                        If Not OpenControlPort() Then
                            Return False
                        Else
                            If objControlPort IsNot Nothing Then
                                objControlPort.DtrEnable = blnControlDTR
                                objControlPort.RtsEnable = blnControlRTS
                                If Not blnSavedRadioState Then
                                    SaveRadioState()
                                End If
                            End If
                        End If
                    End If
                Else
                    'control port is closed
                    If Not OpenControlPort() Then
                        Return False
                    Else
                        If objControlPort IsNot Nothing Then
                            objControlPort.DtrEnable = blnControlDTR
                            objControlPort.RtsEnable = blnControlRTS
                            If Not blnSavedRadioState Then
                                SaveRadioState()
                            End If
                        End If
                    End If
                End If

                ' The levels are applied again unconditionally, so a port reused without reopening
                ' still gets the current checkbox values.
                If objControlPort IsNot Nothing Then
                    objControlPort.DtrEnable = blnControlDTR
                    objControlPort.RtsEnable = blnControlRTS
                End If

            End If

            ' Only "None" returns here; "Via TNC" and "Manual" still reach the model dispatch
            ' below.
            If strControlPort = "None" Then Return True

            ' Dispatch goes by model name prefix. Flex models share the Kenwood routine, the two
            ' Ten-Tec names must match exactly, and an unmatched model simply returns True.
            If strModel.StartsWith("Icom") Then
                ProcessIcom(intHertz)

            ElseIf strModel.StartsWith("Kenwood") Or strModel.StartsWith("Flex") Then
                ProcessKenwood(intHertz)

            ElseIf strModel.StartsWith("Yaesu") Then
                ProcessYaesu(intHertz)

            ElseIf strModel.StartsWith("Barrett") Then
                ProcessBarrett(intHertz)

            ElseIf strModel.StartsWith("Codan") Then
                ProcessCODAN(intHertz)

            ElseIf strModel.StartsWith("Micom") Then
                ProcessMicom(intHertz)

            ElseIf strModel.StartsWith("Elecraft") Then
                ProcessElecraft(intHertz)

            ElseIf strModel = "Ten-Tec Orion & Eagle" Then
                ProcessTenTecOrion(intHertz)

            ElseIf strModel = "Ten-Tec Omni 7 & Jupiter" Then
                ProcessTenTecOmni(intHertz)

            End If

        Catch ex As Exception
            ' Exceptions from opening ports or from the maker routines land here and make SetRadio
            ' return False.
            EventsLog("[Radio.SetRadio] exception: " & ex.Message, True)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Builds the TNC transfer text "#TRX T " followed by two upper-case hex digits per byte, with
    ''' no separators; for example, {&amp;H5, &amp;H1A} gives "#TRX T 051A". A Nothing payload or a
    ''' length outside 0 to the payload length returns Nothing, length 0 gives only the prefix, and
    ''' -1 means the whole array.
    ''' </summary>
    Private Function BuildTncTransferCommand(ByVal bytPayload() As Byte, Optional ByVal intLength As Integer = -1) As Byte()
        If bytPayload Is Nothing Then Return Nothing
        If intLength = -1 Then intLength = bytPayload.Length
        If intLength < 0 OrElse intLength > bytPayload.Length Then Return Nothing

        Dim strCommand As String = "#TRX T "
        For intI As Integer = 0 To intLength - 1
            Dim strHexByte As String = Hex(bytPayload(intI))
            ' Hex drops leading zeros, so single-digit values are padded to keep every byte
            ' exactly two characters.
            If strHexByte.Length = 1 Then strCommand += "0"
            strCommand += strHexByte
        Next
        Return GetBytes(strCommand)
    End Function

    ''' <summary>
    ''' Sends a text command either to the TNC as "#TRX T " plus the text through RadioCommand, or
    ''' straight to objControlPort, then pauses. A negative delay, such as the -1 passed for the
    ''' Kenwood audio mux commands, becomes 50 ms, and zero means no pause.
    ''' </summary>
    Private Function SendASCIICommand(ByVal strCommand As String, Optional ByVal intDelayMs As Integer = 50,
                                      Optional ByVal strComment As String = "", Optional ByVal strLogCommandOverride As String = Nothing) As Boolean

        'SendASCIICommand - sends an ASCII command to the radio and logs the command if CATLogging is set

        If intDelayMs < 0 Then intDelayMs = 50

        ' strLogCommandOverride changes only the logged text; the command actually sent is always
        ' strCommand.
        If blnLogRadioCommands Then
            'Convert strCommand to displayable string
            Dim strDisplayString As String
            If strLogCommandOverride Is Nothing Then
                strDisplayString = DisplayHybridString(strCommand, False)
            Else
                strDisplayString = strLogCommandOverride
            End If
            If strComment <> "" Then
                strDisplayString &= "  (" & strComment & ")"
            End If
            ' The log shows the TNC prefix only on the TNC route, matching what is actually sent.
            If strControlPort = "Via TNC" Then
                RadioLog("ascii->" & "Radio " & "#TRX T " & strDisplayString)
            Else
                RadioLog("ascii->" & "Radio " & strDisplayString)
            End If
        End If

        Try
            If strControlPort = "Via TNC" Then
                RaiseEvent RadioCommand(GetBytes("#TRX T " & strCommand))
            Else
                Try
                    ' A failed write is logged and returns False at once, skipping the delay.
                    If objControlPort IsNot Nothing Then objControlPort.Write(strCommand)
                Catch
                    Exceptions("Radio.SendASCIICommand exception: " & Err.Description, True)
                    Return False
                End Try
            End If

            ' The sleep blocks the calling thread for the whole delay before the method returns.
            If intDelayMs > 0 Then System.Threading.Thread.Sleep(intDelayMs)

            Return True

        Catch
            Exceptions("[Radio.SendASCIICommand] Err:" & Err.Description, False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Unlike SendASCIICommand, this always goes through the RadioCommand event, adds no TNC prefix
    ''' and defaults to no pause.
    ''' </summary>
    Private Function SendASCIIRadioCommand(strCommand As String, Optional ByVal intDelayMs As Integer = 0) As Boolean

        'SendASCIIRadioCommand - sends an ASCII command to the radio and logs the command if CATLogging is set

        If blnLogRadioCommands Then
            'Convert strCommand to displayable string
            Dim strDisplayString As String = DisplayHybridString(strCommand, False)
            ' The "RadioCmd->" tag separates these entries from the "ascii->" ones in the radio
            ' log.
            RadioLog("RadioCmd->" & "Radio " & strDisplayString)

        End If

        Try
            RaiseEvent RadioCommand(GetBytes(strCommand))

            If intDelayMs > 0 Then System.Threading.Thread.Sleep(intDelayMs)

            Return True

        Catch
            Exceptions("[Radio.SendASCIIRadioCommand] Err:" & Err.Description, False)
            Return False
        End Try

    End Function

End Class

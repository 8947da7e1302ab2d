Option Compare Text

Imports System.Threading
Imports System.IO.Ports

Partial Public Class Radio
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The getter returns the last requested value, not a value read back from the radio. The
    ''' setter records the request and, if the radio can be reached, sends that model's command
    ''' frames. A model with no matching Case gets no command.
    ''' </summary>
    Public Property USBMod() As Boolean
        Get
            Return blnUSBMod
        End Get
        Set(ByVal value As Boolean)

            ' Example: with blnInternalSoundcard False, assigning True stores False, and the radio
            ' is told to take its audio from the aux/ACC data port instead.
            If Not blnInternalSoundcard Then value = False
            ' Stored before any frame is built. Every early Exit Property, the IC-F8101 mode check
            ' and any exception therefore still leave the requested value recorded.
            blnUSBMod = value

            Dim strDescription As String
            Try
                ' Commands go out only when control runs through the TNC or the serial control
                ' port is open. Otherwise only the stored value changes, and nothing is logged.
                If strControlPort = "Via TNC" OrElse (Not objControlPort Is Nothing AndAlso objControlPort.IsOpen) Then
                    If blnLogRadioCommands Then
                        If value Then
                            RadioLog("Set data MOD connector to internal USB soundcard")
                        Else
                            RadioLog("Set data MOD connector to ACC (external modulation)")
                        End If
                    End If

                    Select Case strModel
                        Case "Icom 705", "Icom 7100", "Icom 7300", "Icom 7300MK2", "Icom 7410"
                            ' Ten-byte frame: two fixed leading bytes, the radio address at index
                            ' 2, a family-dependent byte at index 3, three command bytes plus a
                            ' model-specific category, the selection value at index 8, and the
                            ' closing byte at index 9.
                            Dim bytCmd(9) As Byte
                            bytCmd(0) = &HFE
                            bytCmd(1) = &HFE
                            ' For the 7300 family the address comes from TryGetIcom7300Address. A
                            ' False result abandons the change before anything is sent.
                            If IsIcom7300Family(strModel) Then
                                If Not TryGetIcom7300Address(bytCmd(2), "modulation source change") Then Exit Property
                            Else
                                Try
                                    ' The other models in this Case parse strIcomAddress directly.
                                    ' If the user declines the prompt, the property exits without
                                    ' sending, although blnUSBMod already holds the new value.
                                    bytCmd(2) = CByte("&H" & strIcomAddress)
                                Catch
                                    If MsgBox(strIcomAddress & " is not a valid Icom address. " & "Icom address is set to default of 00. " & "Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                        bytCmd(2) = &H0
                                    Else
                                        Exit Property
                                    End If
                                End Try
                            End If
                            ' Index 3 is &HE0 for the 7300 family and &HF1 for the 705, 7100 and
                            ' 7410 in this Case, unlike the separate Icom branches below, which
                            ' always use &HE0.
                            If IsIcom7300Family(strModel) Then
                                bytCmd(3) = &HE0
                            Else
                                bytCmd(3) = &HF1
                            End If
                            bytCmd(4) = &H1A
                            bytCmd(5) = &H5
                            bytCmd(6) = &H0
                            ' The category byte is fixed per model, except for the 7300 family,
                            ' whose category depends on blnUSBDigital through
                            ' GetIcom7300MuxCategory.
                            If strModel = "Icom 7100" Then
                                bytCmd(7) = &H91
                            ElseIf IsIcom7300Family(strModel) Then
                                bytCmd(7) = GetIcom7300MuxCategory(blnUSBDigital)
                            ElseIf strModel = "Icom 705" Then
                                bytCmd(7) = &H67
                            Else
                                bytCmd(7) = &H39
                            End If

                            ' True selects the USB soundcard and False the external port. The 7300
                            ' family takes both values from helper functions; the other models
                            ' here use 3 and 1.
                            If value Then
                                If IsIcom7300Family(strModel) Then
                                    bytCmd(8) = GetIcom7300USBMuxValue()
                                Else
                                    bytCmd(8) = &H3
                                End If
                                strDescription = "Select USB soundcard"
                            Else
                                If IsIcom7300Family(strModel) Then
                                    bytCmd(8) = GetIcom7300AuxMuxValue()
                                Else
                                    bytCmd(8) = &H1
                                End If
                                strDescription = "Select aux data port"
                            End If
                            bytCmd(9) = &HFD
                            ' 7300-family frames go through SendHybridCommand with 200 as the
                            ' second argument. The 705, 7100 and 7410 use SendBinaryCommand with
                            ' 0.
                            If IsIcom7300Family(strModel) Then
                                SendHybridCommand(bytCmd, 200, strDescription)
                                ' Only when control is via the TNC and commands are logged: a
                                ' nine-byte readback reuses the address and category of the change
                                ' but omits the value byte, and it is sent right after the change.
                                If strControlPort = "Via TNC" AndAlso blnLogRadioCommands Then
                                    Dim bytRead(8) As Byte
                                    bytRead(0) = &HFE
                                    bytRead(1) = &HFE
                                    bytRead(2) = bytCmd(2)
                                    bytRead(3) = &HE0
                                    bytRead(4) = &H1A
                                    bytRead(5) = &H5
                                    bytRead(6) = &H0
                                    bytRead(7) = bytCmd(7)
                                    bytRead(8) = &HFD
                                    SendHybridCommand(bytRead, 200, "Read " & strModel & " modulation source after change")
                                End If
                            Else
                                SendBinaryCommand(bytCmd, 0, strDescription)
                            End If

                        Case "Icom 7200"
                            ' This frame is one byte shorter because the command group takes three
                            ' bytes ending in &H24. The value therefore sits at index 7 and the
                            ' closing byte at index 8.
                            Dim bytCmd(8) As Byte
                            bytCmd(0) = &HFE
                            bytCmd(1) = &HFE
                            Try
                                bytCmd(2) = CByte("&H" & strIcomAddress)
                            Catch
                                If MsgBox(strIcomAddress & " is not a valid Icom address. " & "Icom address is set to default of 00. " & "Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                    bytCmd(2) = &H0
                                Else
                                    Exit Property
                                End If
                            End Try
                            bytCmd(3) = &HE0
                            bytCmd(4) = &H1A
                            bytCmd(5) = &H3
                            bytCmd(6) = &H24
                            If value Then
                                bytCmd(7) = &H3
                                strDescription = "Select USB soundcard"
                            Else
                                bytCmd(7) = &H1
                                strDescription = "Select aux data port"
                            End If
                            bytCmd(8) = &HFD
                            SendBinaryCommand(bytCmd, 0, strDescription)

                        Case "Icom 7600"
                            Dim bytCmd(9) As Byte
                            bytCmd(0) = &HFE
                            bytCmd(1) = &HFE
                            Try
                                bytCmd(2) = CByte("&H" & strIcomAddress)
                            Catch
                                If MsgBox(strIcomAddress & " is not a valid Icom address." & " Icom address is set to default of 00. Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                    bytCmd(2) = &H0
                                Else
                                    Exit Property
                                End If
                            End Try
                            bytCmd(3) = &HE0
                            bytCmd(4) = &H1A
                            bytCmd(5) = &H5
                            bytCmd(6) = &H0
                            bytCmd(7) = &H31
                            If value Then
                                bytCmd(8) = &H3
                                strDescription = "Select USB soundcard"
                            Else
                                bytCmd(8) = &H1
                                strDescription = "Select aux data port"
                            End If
                            bytCmd(9) = &HFD
                            SendBinaryCommand(bytCmd, 0, strDescription)

                        Case "Icom 7610"
                            Dim bytCmd(9) As Byte
                            bytCmd(0) = &HFE
                            bytCmd(1) = &HFE
                            ' The 7610 gets its address from TryGetIcom7610Address and, like the
                            ' 7300 family, drops the change with nothing sent when that returns
                            ' False.
                            If Not TryGetIcom7610Address(bytCmd(2), "modulation connector change") Then Exit Property
                            bytCmd(3) = &HE0
                            bytCmd(4) = &H1A
                            bytCmd(5) = &H5
                            bytCmd(6) = &H0
                            ' Example: with blnUSBDigital True the category is &H92, otherwise
                            ' &H91. The value byte then follows the usual 3 for USB and 1 for the
                            ' aux port.
                            bytCmd(7) = If(blnUSBDigital, CByte(&H92), CByte(&H91))
                            If value Then
                                bytCmd(8) = &H3
                                strDescription = "Select USB soundcard"
                            Else
                                bytCmd(8) = &H1
                                strDescription = "Select aux data port"
                            End If
                            bytCmd(9) = &HFD
                            SendBinaryCommand(bytCmd, 0, strDescription)

                        Case "Icom 9100"
                            Dim bytCmd(9) As Byte
                            bytCmd(0) = &HFE
                            bytCmd(1) = &HFE
                            Try
                                bytCmd(2) = CByte("&H" & strIcomAddress)
                            Catch
                                If MsgBox(strIcomAddress & " is not a valid Icom address." & " Icom address is set to default of 00. Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                    bytCmd(2) = &H0
                                Else
                                    Exit Property
                                End If
                            End Try
                            bytCmd(3) = &HE0
                            bytCmd(4) = &H1A
                            bytCmd(5) = &H5
                            bytCmd(6) = &H0
                            bytCmd(7) = &H57
                            If value Then
                                bytCmd(8) = &H3
                                strDescription = "Select USB soundcard"
                            Else
                                bytCmd(8) = &H1
                                strDescription = "Select aux data port"
                            End If
                            bytCmd(9) = &HFD
                            SendBinaryCommand(bytCmd, 0, strDescription)

                        Case "Icom IC-F8101"
                            ' With neither mode flag set, the change is only logged and the
                            ' property exits. blnUSBMod still holds the requested value.
                            If Not (blnUSB Or blnUSBDigital) Then
                                RadioLog("The IC-F8101 modulation connector was not changed because no supported mode is selected")
                                Exit Property
                            End If

                            Dim bytCmd(10) As Byte
                            bytCmd(0) = &HFE
                            bytCmd(1) = &HFE
                            Try
                                bytCmd(2) = CByte("&H" & strIcomAddress)
                            Catch
                                ' Unlike the other Icom branches, an unparsable address falls back
                                ' to &H8A rather than 0 when the user answers Yes.
                                If MsgBox(strIcomAddress & " is not a valid Icom address. " & "Icom address is set to default of 8A. " & "Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                    bytCmd(2) = &H8A
                                Else
                                    Exit Property
                                End If
                            End Try
                            bytCmd(3) = &HE0
                            bytCmd(4) = &H1A
                            bytCmd(5) = &H5

                            ' The eleven-byte frame carries the command group in indexes 4 to 8
                            ' and the value at index 9, where 1 means USB soundcard and 2 means
                            ' aux port. Both modes use the same layout and differ only at index 6.
                            If blnUSB Then
                                bytCmd(6) = &H8
                                bytCmd(7) = &H3
                                bytCmd(8) = &H0
                                If value Then
                                    bytCmd(9) = &H1
                                    strDescription = "Select USB soundcard, non-digital mode"
                                Else
                                    bytCmd(9) = &H2
                                    strDescription = "Select aux data port, non-digital mode"
                                End If
                            ElseIf blnUSBDigital Then
                                bytCmd(6) = &H13
                                bytCmd(7) = &H3
                                bytCmd(8) = &H0
                                If value Then
                                    bytCmd(9) = &H1
                                    strDescription = "Select USB soundcard, digital mode"
                                Else
                                    bytCmd(9) = &H2
                                    strDescription = "Select aux data port, digital mode"
                                End If
                            End If
                            bytCmd(10) = &HFD
                            SendBinaryCommand(bytCmd, 0, strDescription)


                        ' Each Kenwood pair of strings differs only in the last digit before the
                        ' semicolon. One command is sent with -1 and Nothing as the remaining
                        ' arguments.
                        Case "Kenwood TS-590S"
                            If value Then
                                SendASCIICommand("EX06300001;", -1, "select USB for Audio Mux", Nothing)
                            Else
                                SendASCIICommand("EX06300000;", -1, "select ACC2 for Audio Mux", Nothing)
                            End If

                        Case "Kenwood TS-590SG"
                            If value Then
                                SendASCIICommand("EX06900001;", -1, "select USB for Audio Mux", Nothing)
                            Else
                                SendASCIICommand("EX06900000;", -1, "select ACC2 for Audio Mux", Nothing)
                            End If

                        Case "Kenwood TS-850S", "Kenwood TS-890S"
                            If value Then
                                ' The TS-850S and TS-890S share one command, with the last digit 2
                                ' for USB and 1 for ACC2.
                                SendASCIICommand("MS102;", -1, "select USB for Audio Mux", Nothing)
                            Else
                                SendASCIICommand("MS101;", -1, "select ACC2 for Audio Mux", Nothing)
                            End If

                        Case "Yaesu FT-847"
                            Dim bytCmd(4) As Byte
                            SendHybridCommand(bytCmd, -1, "Turn CAT commands on")

                        ' No command is sent for this model; only the stored value changes.
                        Case "Yaesu FT-891"

                        Case "Yaesu FT-991"
                            ' The two commands are sent in this order. The FT-991 and FT-991/A
                            ' differ only in the menu number of the second command, and the
                            ' trailing digit is 1 for USB and 0 for the data port.
                            If value Then
                                SendASCIICommand("EX0721;", -1, "Select data input from USB soundcard", Nothing)
                                SendASCIICommand("EX1111;", -1, "Allow USB port to send Data", Nothing)
                            Else
                                SendASCIICommand("EX0720;", -1, "Select data input from data port", Nothing)
                                SendASCIICommand("EX1110;", -1, "Allow Data port to send Data", Nothing)
                            End If

                        Case "Yaesu FT-991/A"
                            If value Then
                                SendASCIICommand("EX0721;", -1, "Select data input from USB soundcard", Nothing)
                                SendASCIICommand("EX1091;", -1, "Allow USB port to send Data", Nothing)
                            Else
                                SendASCIICommand("EX0720;", -1, "Select data input from data port", Nothing)
                                SendASCIICommand("EX1090;", -1, "Allow Data port to send Data", Nothing)
                            End If

                        ' FTDX10 and FTDX101D/MP each send two menu commands, ending in 1 for the
                        ' USB soundcard and 0 for the data port.
                        Case "Yaesu FTDX10"
                            If value Then
                                SendASCIICommand("EX0101141;", -1, "SSB rear select USB souncard", Nothing)
                                SendASCIICommand("EX0104161;", -1, "Data rear select USB souncard", Nothing)
                            Else
                                SendASCIICommand("EX0101140;", -1, "SSB rear select data port", Nothing)
                                SendASCIICommand("EX0104160;", -1, "Data rear select data port", Nothing)
                            End If

                        Case "Yaesu FTDX101D/MP"
                            If value Then
                                SendASCIICommand("EX0101121;", -1, "Data input from USB souncard", Nothing)
                                SendASCIICommand("EX0104141;", -1, "Data rear select USB souncard", Nothing)
                            Else
                                SendASCIICommand("EX0101120;", -1, "Data input from data port", Nothing)
                                SendASCIICommand("EX0104140;", -1, "Data rear select data port", Nothing)
                            End If

                        Case "Yaesu FT-710"
                            ' Unlike the other Yaesu models, the FT-710 uses trailing digit 2
                            ' rather than 0 for the data port.
                            If value Then
                                SendASCIICommand("EX0101141;", -1, "SSB mod source USB souncard", Nothing)
                                SendASCIICommand("EX0104141;", -1, "Data mod source USB souncard", Nothing)
                            Else
                                SendASCIICommand("EX0101142;", -1, "SSB mod source data port", Nothing)
                                SendASCIICommand("EX0104142;", -1, "Data mod source data port", Nothing)
                            End If

                    End Select

                End If

            Catch
                ' Any exception while building or sending a frame is reported through Exceptions.
                ' The setter still finishes by storing value, so the getter reports the request
                ' even when the radio never received it.
                Exceptions("Radio.USBMod exception: " & Err.Description, True)
            End Try
            blnUSBMod = value

        End Set

    End Property

    ''' <summary>
    ''' The checks run in order, and any failing check exits with the dialog left open and nothing
    ''' saved. Only after all checks pass is PTT released, the property values refreshed, the
    ''' settings written and the dialog closed with OK.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click


        ' The Codan password box is validated first, so a bad password stops everything before any
        ' other prompt appears.
        If Not ValidateEnteredPassword(txtCodanPassword) Then Exit Sub

        ' Under Option Compare Text the = test ignores case. The warning appears only for names
        ' beginning with COM, so two ports both set to "Via TNC" or "None" pass silently.
        If cmbControlPort.Text = cmbPTTPort.Text And cmbControlPort.Text.StartsWith("COM") Then

            If MsgBox("The same serial port is selected for both control " & "and PTT. This may not work with all radios! Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

        End If

        Dim intAutoRadioFilterExtraWidth As Integer
        ' Examples: " 250 " is trimmed and accepted. "-1", "3001" and "12.5" are rejected, and
        ' focus returns to the box so it can be corrected.
        If Not Integer.TryParse(txtAutoRadioFilterExtraWidth.Text.Trim(), intAutoRadioFilterExtraWidth) OrElse intAutoRadioFilterExtraWidth < 0 OrElse intAutoRadioFilterExtraWidth > 3000 Then
            MessageBox.Show("The extra automatic filter width must be a whole number from 0 through 3000 Hz.", "Invalid automatic filter width", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtAutoRadioFilterExtraWidth.Focus()
            Exit Sub
        End If


        ' Applies only to Ardop sessions whose PTT choice is neither "External" nor a COM port. In
        ' that case a numeric control baud below 9600, for example 4800, blocks saving, and a
        ' non-numeric baud skips the test.
        If strCurrentSession.StartsWith("Ardop") Then

            If cmbPTTPort.Text <> "External" And cmbPTTPort.Text.StartsWith("COM") = False Then

                ' Check for control baud of at least 9600
                If IsNumeric(cmbControlBaud.Text) Then
                    Dim baudrate As Integer
                    baudrate = CInt(cmbControlBaud.Text)
                    If baudrate < 9600 Then
                        MsgBox("Radio control port baud must be > 4800 for command PTT", MsgBoxStyle.Information)
                        Exit Sub
                    End If
                End If

            End If

        End If

        ' PTT is released before the values are refreshed and written, so no transmitter stays
        ' keyed once the dialog closes.
        PTT(False)
        RefreshPropertyValues()
        WriteRadioSettings()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' The shutdown order is PTT off, ALE scanning enabled, saved radio state restored,
    ''' model-specific shutdown commands, then control port, PTT port, timer and form. An exception
    ''' in the first group is reported, and port teardown still runs.
    ''' </summary>
    Public Sub CloseRadio()

        If blnLastPTTState = True Then

            Exceptions("[Radio.CloseRadio]  Last PTT was ON.  Set to off", False)

        End If


        Try

            PTT(False)
            EnableALEscanning(True)

            If blnSavedRadioState Then
                RestoreRadioState()
            End If

            ' Marine models are sent a REMOTE,OFF sentence built by ComputeNMEACommand, which has
            ' to go out before the port is closed below.
            If strModel = "Icom HF Marine Radios" Or strModel.StartsWith("Icom M80") Then
                SendNMEACommand(ComputeNMEACommand("REMOTE,OFF"), "Shut down radio control")
                ' Wait about 1 sec for NMEA command to process and then kill comm port
                Dim dt As DateTime
                ' Waits about 1000 ms, sleeping 10 ms at a time and calling DoEvents, so the form
                ' keeps processing messages while the NMEA command is handled.
                dt = DateAndTime.Now.AddMilliseconds(1000)
                Do While dt > DateAndTime.Now
                    Application.DoEvents()
                    Thread.Sleep(10)
                Loop
            ElseIf strModel = "Yaesu FT-847" Then
                ' Shut down FT-847
                Dim bytCmd(4) As Byte
                bytCmd(3) = &H0
                bytCmd(4) = &H80
                ' The FT-847 gets its shutdown frame through SendHybridCommand with -1, the same
                ' call form USBMod uses for this model.
                SendHybridCommand(bytCmd, -1, "Turn CAT commands off")
            End If

        Catch
            Exceptions("Radio.CloseRadio part 1 exception: " & Err.Description, True)
        End Try

        ' Pause for 1/10 sec to clear port
        Thread.Sleep(100)

        ' Each teardown step has its own Try, so a failure while reading, discarding or closing
        ' does not stop disposal or the clearing of the reference.
        If Not objControlPort Is Nothing Then
            Try
                ' Flush any pending bytes from the serial port
                Dim intPending As Integer = objControlPort.BytesToRead
                If intPending > 0 Then
                    ' The upper bound intPending - 1 gives exactly intPending elements. For
                    ' example, 7 pending bytes fill indexes 0 through 6 in a single Read.
                    Dim bytDump(intPending - 1) As Byte
                    objControlPort.Read(bytDump, 0, intPending)
                End If
            Catch
                Exceptions("[Radio.CloseRadio] Error reading pending control port bytes: " & Err.Description, False)
            End Try

            Try
                objControlPort.DiscardInBuffer()
                objControlPort.DiscardOutBuffer()
            Catch
            End Try

            Try
                objControlPort.Close()
            Catch
            End Try
            ' The intComCloseTime wait comes after Close and before the IsOpen check and Dispose,
            ' so the still-open test sees the port after the pause.
            Thread.Sleep(intComCloseTime)  ' Pause to make sure port closes completely.

            ' Only when logging is on: a port that still reports open is written to both the radio
            ' log and Exceptions, and a closed port gets a success line.
            If blnLogRadioCommands Then
                Try
                    If objControlPort.IsOpen Then
                        RadioLog("Error: Radio control port still open after close " & strControlPort)
                        Exceptions("[Radio.CloseRadio] Error: Radio control port still open after close " & strControlPort, True)
                    Else
                        RadioLog("Successfully closed radio control port " & strControlPort)
                    End If
                Catch
                End Try
            End If

            Try
                objControlPort.Dispose()
                ' Shares the Try with Dispose, so the diagnostic is recorded only if Dispose does
                ' not throw.
                RecordSerialPortDiagnostic("RC", strControlPort, "-")
            Catch
            End Try
            objControlPort = Nothing

        End If

        ' The PTT port gets the same flush, close, wait and dispose steps, but without the buffer
        ' discard or the still-open check.
        If Not objPTTPort Is Nothing Then
            Try
                ' Flush any pending bytes from the serial port
                Dim intPending As Integer = objPTTPort.BytesToRead
                If intPending > 0 Then
                    Dim bytDump(intPending - 1) As Byte
                    objPTTPort.Read(bytDump, 0, intPending)
                End If
            Catch
            End Try
            Try
                objPTTPort.Close()
            Catch
            End Try
            Thread.Sleep(intComCloseTime)  ' Pause to make sure port closes completely.
            Try
                objPTTPort.Dispose()
                RecordSerialPortDiagnostic("PT", strPTTPort, "-")
            Catch
            End Try
            objPTTPort = Nothing
        End If

        ' The timer is disposed and the form closed only after both serial ports have been
        ' released.
        DisposeMiTimer()
        If tmrMonoRead IsNot Nothing Then tmrMonoRead.Dispose()
        ' Close down Radio form.
        Me.Close()

    End Sub

    ''' <summary>
    ''' Adjusts the PTT choices and the enabled state of the baud, DTR, RTS and TTL controls. There
    ''' are three cases: no control port, control via the TNC, and a serial control port.
    ''' </summary>
    Private Sub cmbControlPort_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbControlPort.TextChanged

        ' The port names are read once and shared by both soundcard branches. An empty list
        ' disables the PTT baud, DTR and RTS controls.
        Dim ports() As String = SerialPort.GetPortNames()

        If cmbModel.Text.StartsWith("Icom") AndAlso cmbControlPort.Text = "Via TNC" Then
            chkTTL.Checked = True
        End If
        ' No control port: in a soundcard session, "External" and the serial port names are added
        ' to the existing PTT items when missing and External is chosen. The control-port settings
        ' and TTL are disabled and cleared.
        If cmbControlPort.Text = "None" Or cmbControlPort.Text = "" Then
            If SoundcardSession() Then
                If Not cmbPTTPort.Items.Contains("External") Then cmbPTTPort.Items.Add("External")
                If ports.Length > 0 Then
                    cmbPTTBaud.Enabled = True
                    chkPTTDTR.Enabled = True
                    chkPTTRTS.Enabled = True
                    For Each port As String In ports
                        If Not cmbPTTPort.Items.Contains(CleanSerialPort(port)) Then cmbPTTPort.Items.Add(CleanSerialPort(port))
                    Next
                Else
                    cmbPTTBaud.Enabled = False
                    chkPTTDTR.Enabled = False
                    chkPTTRTS.Enabled = False
                End If
                cmbPTTPort.Text = "External"
            End If
            cmbControlBaud.Enabled = False
            chkControlDTR.Enabled = False
            chkControlRTS.Enabled = False
            chkTTL.Checked = False
            chkTTL.Enabled = False
        ElseIf cmbControlPort.Text = "Via TNC" Then
            ' Via the TNC: the PTT list is emptied and disabled. The control baud stays editable
            ' while DTR and RTS are locked.
            cmbPTTPort.Items.Clear()
            cmbPTTPort.Enabled = False
            cmbControlBaud.Enabled = True
            chkControlDTR.Enabled = False
            chkControlRTS.Enabled = False
            ' Icom radios can use a TTL CI-V connection through a P4 modem, IIpro or IIusb TNC.

            If P4modem(strTNCType) Or strTNCType.EndsWith("IIpro") Or strTNCType.EndsWith("IIusb") Then
                chkTTL.Enabled = True
                chkTTL.Checked = blnTTL
            Else
                ' For other TNC types TTL is cleared and locked, and this replaces the checked
                ' state set above for Icom models.
                chkTTL.Checked = False
                chkTTL.Enabled = False
            End If
        Else
            ' Serial control port: the line settings are enabled and TTL is cleared and locked,
            ' since TTL is offered only through the TNC.
            cmbControlBaud.Enabled = True
            chkControlDTR.Enabled = True
            chkControlRTS.Enabled = True
            chkTTL.Checked = False
            chkTTL.Enabled = False
            If SoundcardSession() Then
                ' The PTT list is rebuilt from scratch in a fixed order: External, CI-V, the radio
                ' names, and then the serial port names last.
                cmbPTTPort.Items.Clear()
                cmbPTTPort.Items.Add("External")
                cmbPTTPort.Items.Add("CI-V")
                cmbPTTPort.Items.Add("Icom 705")
                cmbPTTPort.Items.Add("Icom 706")
                cmbPTTPort.Items.Add("Icom 7100")
                cmbPTTPort.Items.Add("Icom 7200")
                cmbPTTPort.Items.Add("Icom 7300")
                cmbPTTPort.Items.Add("Icom 7300MK2")
                cmbPTTPort.Items.Add("Icom 7410")
                cmbPTTPort.Items.Add("Icom 7600")
                cmbPTTPort.Items.Add("Icom 7610")
                cmbPTTPort.Items.Add("Icom 9100")
                cmbPTTPort.Items.Add("Icom IC-F8101")
                cmbPTTPort.Items.Add("Icom M801")
                cmbPTTPort.Items.Add("Icom M802")
                cmbPTTPort.Items.Add("Icom M803")
                cmbPTTPort.Items.Add("Codan")
                cmbPTTPort.Items.Add("KCOM")
                cmbPTTPort.Items.Add("K450")
                cmbPTTPort.Items.Add("K480-Aux")
                cmbPTTPort.Items.Add("K480-Mic")
                cmbPTTPort.Items.Add("Kenwood TS-590S")
                cmbPTTPort.Items.Add("Kenwood TS-590SG")
                cmbPTTPort.Items.Add("Kenwood TS-850S")
                cmbPTTPort.Items.Add("Kenwood TS-890S")
                cmbPTTPort.Items.Add("FT-450")
                cmbPTTPort.Items.Add("FT-950")
                cmbPTTPort.Items.Add("FT-100")
                cmbPTTPort.Items.Add("FT-710")
                cmbPTTPort.Items.Add("FT-817")
                cmbPTTPort.Items.Add("FT-847")
                cmbPTTPort.Items.Add("FT-857")
                cmbPTTPort.Items.Add("FT-897")
                cmbPTTPort.Items.Add("FT-891")
                cmbPTTPort.Items.Add("FT-920")
                cmbPTTPort.Items.Add("FT-991")
                cmbPTTPort.Items.Add("FT-991/A")
                cmbPTTPort.Items.Add("FT-1000")
                cmbPTTPort.Items.Add("FTDX10")
                cmbPTTPort.Items.Add("FTDX101D/MP")
                cmbPTTPort.Items.Add("Flex")
                cmbPTTPort.Items.Add("K3")
                cmbPTTPort.Items.Add("K4")
                cmbPTTPort.Items.Add("Orion")
                cmbPTTPort.Items.Add("Omni-7")
                cmbPTTPort.Items.Add("Eagle")
                cmbPTTPort.Items.Add("Jupiter")
                If ports.Length > 0 Then
                    cmbPTTBaud.Enabled = True
                    chkPTTDTR.Enabled = True
                    chkPTTRTS.Enabled = True
                    For Each port As String In ports
                        cmbPTTPort.Items.Add(CleanSerialPort(port))
                    Next
                Else
                    cmbPTTBaud.Enabled = False
                    chkPTTDTR.Enabled = False
                    chkPTTRTS.Enabled = False
                End If
                ' The PTT choice starts at External. SetDefaultPTT may replace it only when
                ' blnInitializingDisplay is False and the control port name begins with COM.
                cmbPTTPort.Text = "External"
                If Not blnInitializingDisplay And cmbControlPort.Text.StartsWith("COM") Then
                    SetDefaultPTT(cmbModel.Text)
                End If
            End If
        End If

    End Sub

End Class

Option Compare Text


Imports System.Threading

Imports System.Net.Sockets
Imports System.ServiceModel.Description
Imports System.Runtime.InteropServices
Imports System.Management
Imports SyslogLib
Imports Ionic.Zip
Imports System.Net.NetworkInformation

Imports Microsoft.VisualBasic.Logging


Partial Public Class Radio
    Inherits System.Windows.Forms.Form
    '  Everything to do with controlling or monitoring the radio

    ''' <summary>
    ''' Sends the Kenwood command sequence for one frequency: optional TNC setup, then either SSB
    ''' setup (VFO A, mode, antenna, tuner) or FM setup. Each command gets the 50 ms delay argument.
    ''' </summary>
    Private Sub ProcessKenwood(ByVal intHertz As Integer)

        ' Requests below 1801500 Hz send nothing at all, not even the TNC setup or the log line.
        If intHertz < 1801500 Then Exit Sub

        Dim intNewHertz As Integer
        Dim strFrequency As String

        ' intNewHertz is used only for the log line; the frequency actually sent is computed again
        ' below.
        If blnFM Then
            intNewHertz = intHertz
        Else
            intNewHertz = intHertz - intOffset
        End If


        If blnLogRadioCommands Then
            Dim dblScreen As Double = intNewHertz / 1000
            RadioLog("Set radio dial frequency = " + dblScreen.ToString("0.000"))
        End If

        ' Only when control goes through the TNC; P4 modems and the IIpro and IIusb types also get
        ' a V24 or TTL level chosen by blnTTL.
        If strControlPort = "Via TNC" Then
            If P4modem(strTNCType) Or strTNCType.EndsWith("IIpro") Or strTNCType.EndsWith("IIusb") Then
                If blnTTL = False Then
                    RaiseEvent RadioCommand(GetBytes("#TRX TY K " + intControlBaud.ToString + " A V24"))
                Else
                    RaiseEvent RadioCommand(GetBytes("#TRX TY K " + intControlBaud.ToString + " A TTL"))
                End If
            Else
                RaiseEvent RadioCommand(GetBytes("#TRX TY K " + intControlBaud.ToString + " A"))
            End If

        End If

        ' Every command below ends with this separator, so the Commercial model gets a carriage
        ' return in place of the semicolon.
        Dim chrSeparator As Char = Chr(59) 'default is ; for kenwood radios

        If strModel = "Kenwood Commercial" Then
            chrSeparator = Chr(&HD)
        End If
        If blnFM = False Then

            ' Dial frequency padded to eleven digits; for 14105000 Hz with a 1500 Hz offset this
            ' gives "00014103500".
            strFrequency = Format((intHertz - intOffset), "00000000000") 'eleven characters
            ' Split is turned off only for the Commercial model; other models receive no split
            ' command.
            If strModel = "Kenwood Commercial" Then SendASCIICommand("A00" & chrSeparator, 50, "", Nothing)  'turn off Split mode

            SendASCIICommand("BC0" & chrSeparator, 50, "", Nothing)  'Turn ON auto Information
            SendASCIICommand("NB0" & chrSeparator, 50, "", Nothing)  'Turn off noise blanker
            SendASCIICommand("NR0" & chrSeparator, 50, "", Nothing)  'Turn off noise reduction

            SendASCIICommand("FR0" & chrSeparator, 50, "", Nothing)  'Set Receive VFOA
            SendASCIICommand("FT0" & chrSeparator, 50, "", Nothing)  'Set Transmit VFOA
            SendASCIICommand("RC" & chrSeparator, 50, "", Nothing)  'Clear RIT
            ' The frequency goes to VFO A after receive and transmit have both been set to VFO A,
            ' so they share one frequency.
            SendASCIICommand("FA" & strFrequency & chrSeparator, 50, "", Nothing)

            ' USB takes precedence over USB Digital; if neither flag is set, no mode command is
            ' sent and the radio keeps its current mode.
            If blnUSB Then
                If strModel = "Kenwood TS-850S" Or strModel = "Kenwood TS-890S" Then
                    SendASCIICommand("OM02" & chrSeparator, 50, "", Nothing)  'USB mode
                Else
                    SendASCIICommand("MD2" & chrSeparator, 50, "", Nothing)  'USB mode

                    If strModel = "Kenwood TS-590S" Or strModel = "Kenwood TS-590SG" Then
                        SendASCIICommand("DA0" & chrSeparator, 50, "", Nothing)  'USB mode data off
                    End If

                End If


            ElseIf blnUSBDigital Then
                If strModel = "Kenwood TS-850S" Or strModel = "Kenwood TS-890S" Then
                    SendASCIICommand("OM0D" & chrSeparator, 50, "", Nothing)  'LSB Data mode
                ElseIf strModel = "Kenwood TS-590S" Or strModel = "Kenwood TS-590SG" Then
                    SendASCIICommand("MD2" & chrSeparator, 50, "", Nothing)  'LSB mode
                    SendASCIICommand("DA1" & chrSeparator, 50, "", Nothing)  'USB mode data on
                Else
                    SendASCIICommand("MD9" & chrSeparator, 50, "", Nothing)  'LSB Data mode
                End If
            End If

            ' The override path and the default path group the models differently (TS-850S gets
            ' the AN1999 form here but AN199 below), so a change to one path does not carry over
            ' to the other. A selection other than "Internal 1" or "Internal 2" sends no antenna
            ' command.
            If strAntennaSelectionOverride = "" Then
                If strAntennaSelection = "Internal 1" Then
                    If strModel = "Kenwood TS-590S" Or strModel = "Kenwood TS-590SG" Then
                        SendASCIICommand("AN199" & chrSeparator, 50, "", Nothing)  'Do all above plus use DAT/ACC substitute ONLY IF AUTO selected
                    ElseIf strModel = "Kenwood TS-850S" Or strModel = "Kenwood TS-890S" Then
                        SendASCIICommand("AN1999" & chrSeparator, 50, "", Nothing)  'Do all above plus use DAT/ACC substitute ONLY IF AUTO selected
                    Else
                        SendASCIICommand("AN1" & chrSeparator, 50, "", Nothing)  'Do all above plus use DAT/ACC substitute ONLY IF AUTO selected
                    End If
                ElseIf strAntennaSelection = "Internal 2" Then
                    If strModel = "Kenwood TS-590S" Or strModel = "Kenwood TS-590SG" Then
                        SendASCIICommand("AN299" & chrSeparator, 50, "", Nothing)  'Do all above plus use DAT/ACC substitute ONLY IF AUTO selected
                    ElseIf strModel = "Kenwood TS-850S" Or strModel = "Kenwood TS-890S" Then
                        SendASCIICommand("AN2999" & chrSeparator, 50, "", Nothing)  'Do all above plus use DAT/ACC substitute ONLY IF AUTO selected
                    Else
                        SendASCIICommand("AN2" & chrSeparator, 50, "", Nothing)  'Do all above plus use DAT/ACC substitute ONLY IF AUTO selected
                    End If
                End If
            Else
                If strAntennaSelectionOverride = "Internal 1" Then
                    If strModel = "Kenwood TS-890S" Then
                        SendASCIICommand("AN1999" & chrSeparator, 50, "", Nothing)  'Do all above plus use DAT/ACC substitute ONLY IF AUTO selected
                    ElseIf strModel = "Kenwood TS-590S" Or strModel = "Kenwood TS-590SG" Or strModel = "Kenwood TS-850S" Then
                        SendASCIICommand("AN199" & chrSeparator, 50, "", Nothing)  'Do all above plus use DAT/ACC substitute ONLY IF AUTO selected
                    Else
                        SendASCIICommand("AN1" & chrSeparator, 50, "", Nothing)  'Do all above plus use DAT/ACC substitute ONLY IF AUTO selected
                    End If
                ElseIf strAntennaSelectionOverride = "Internal 2" Then
                    If strModel = "Kenwood TS-890S" Then
                        SendASCIICommand("AN2999" & chrSeparator, 50, "", Nothing)  'Do all above plus use DAT/ACC substitute ONLY IF AUTO selected
                    ElseIf strModel = "Kenwood TS-590S" Or strModel = "Kenwood TS-590SG" Or strModel = "Kenwood TS-850S" Then
                        SendASCIICommand("AN299" & chrSeparator, 50, "", Nothing)  'Do all above plus use DAT/ACC substitute ONLY IF AUTO selected
                    Else
                        SendASCIICommand("AN2" & chrSeparator, 50, "", Nothing)  'Do all above plus use DAT/ACC substitute ONLY IF AUTO selected
                    End If
                End If
            End If

            ' The tuner command is sent only when blnTuner is set; no command turns the tuner off
            ' when it is clear.
            If blnTuner Then
                SendASCIICommand("AC111" & chrSeparator, 50, "", Nothing)
            End If

        Else    ' here for FM

            ' FM takes the requested frequency without the offset, for example 146520000 Hz
            ' becomes "00146520000".
            strFrequency = Format(intHertz, "00000000000") 'eleven characters

            SendASCIICommand("MD4" & chrSeparator, 50, "", Nothing)  'FM mode
            SendASCIICommand("FR0" & chrSeparator, 50, "", Nothing)  'Set Receive VFOA
            SendASCIICommand("FT0" & chrSeparator, 50, "", Nothing)  'Set Transmit VFOA
            SendASCIICommand("FA" & strFrequency & chrSeparator, 50, "", Nothing)

        End If

    End Sub


    ''' <summary>
    ''' Tunes a Barrett radio: optional TNC setup, then a fixed sequence of XOY, a PC channel setup,
    ''' the PC frequency command, and XC for the same channel.
    ''' </summary>
    Private Sub ProcessBarrett(ByVal intHertz As Integer)

        If intHertz < 1801500 Then Exit Sub

        Dim intNewHertz As Integer
        Dim strFrequency As String

        If blnFM Then
            intNewHertz = intHertz
        Else
            intNewHertz = intHertz - intOffset
        End If

        Dim strReceiverCommand As String
        ' Declared as String despite its prefix; it holds the channel text "9999" that is inserted
        ' into the PC and XC commands.
        Dim strReceiver As String
        Dim strFrequencyCommand As String

        If blnLogRadioCommands Then
            Dim dblScreen As Double = intNewHertz / 1000
            RadioLog("Set radio dial frequency = " + dblScreen.ToString("0.000"))
        End If


        ' Unlike ProcessKenwood, the TNC setup goes through SendASCIIRadioCommand and also sets no
        ' parity and RTS high.
        If strControlPort = "Via TNC" Then
            If P4modem(strTNCType) Or strTNCType.EndsWith("IIpro") Or strTNCType.EndsWith("IIusb") Then
                SendASCIIRadioCommand("#TRX TY K " + intControlBaud.ToString + " A V24", 0)
            Else
                SendASCIIRadioCommand("#TRX TY K " + intControlBaud.ToString + " A", 0)
            End If

            SendASCIIRadioCommand("#TRX PARITY 0", 0)           'no parity
            SendASCIIRadioCommand("#TRX RTS 1", 0)              'set RTS high to start
        End If

        SendASCIICommand("XOY" & vbCr, 50, "", Nothing)

        strReceiver = "9999"
        ' Produces "PC9999L099" followed by a carriage return.
        strReceiverCommand = "PC" & strReceiver & "L099" & vbCr
        SendASCIICommand(strReceiverCommand, 50, "", Nothing)

        'the following duplicates the "######" VFO A displayed to the user
        strFrequency = Format((intHertz - intOffset), "00000000")

        ' Receive and transmit get the same eight-digit frequency, for example
        ' "PC9999R14103500T14103500ZNSNBU" for 14105000 Hz with a 1500 Hz offset.
        strFrequencyCommand = "PC" & strReceiver & "R" & strFrequency & "T" & strFrequency & "ZNSNBU" & vbCr

        SendASCIICommand(strFrequencyCommand, 50, "", Nothing)


        ' Sent last, after the channel and frequency commands.
        SendASCIICommand("XC" & strReceiver & vbCr, 50, "", Nothing)

    End Sub



    ''' <summary>
    ''' Codan path: optional TNC setup, a one-time login when chkCodanLogin is checked, then
    ''' SetCodanFrequency. The raw frequency is passed on because SetCodanFrequency subtracts the
    ''' offset itself.
    ''' </summary>
    Private Sub ProcessCODAN(ByVal intHertz As Integer)

        If intHertz < 1801500 Then Exit Sub


        If strControlPort = "Via TNC" Then
            If P4modem(strTNCType) Or strTNCType.EndsWith("IIpro") Or strTNCType.EndsWith("IIusb") Then
                SendASCIIRadioCommand("#TRX TY K " + intControlBaud.ToString + " A V24", 0)
            Else
                SendASCIIRadioCommand("#TRX TY K " + intControlBaud.ToString + " A", 0)
            End If

            SendASCIIRadioCommand("#TRX PARITY 0", 0)           'no parity
            SendASCIIRadioCommand("#TRX RTS 1", 0)              'set RTS high to start
        End If

        If blnCodanInitialized = False And chkCodanLogin.Checked = True Then
            ' The flag is set before the login is sent, so a login is attempted at most once,
            ' whatever the reply.
            blnCodanInitialized = True
            'We did a login, so turn the radio ALE scanning off and set it to a known state. 
            SendCodanCommand("login admin '" & txtCodanPassword.Text.Trim & "'", 50, "login admin '<password redacted>'<0d>")
        End If

        SetCodanFrequency(intHertz)

    End Sub


    ''' <summary>
    ''' Sends "connect tcvr" or "disconnect" only for models whose name begins with "Codan", and
    ''' only when the requested state differs from blnCodanConnected. This way repeated calls send
    ''' nothing.
    ''' </summary>
    Private Sub CodanConnect(blnConnect As Boolean)
        'We're only adjusting the connected status if the model indicates we're connected to a Codan.
        If strModel.StartsWith("Codan") Then
            'We're only adjusting the connected status if the required status is different to the current connected status.
            If blnConnect <> blnCodanConnected Then
                If blnConnect Then
                    SendCodanCommand("connect tcvr")
                Else
                    SendCodanCommand("disconnect")
                End If

                ' The state is recorded as soon as the command is sent; no reply is checked.
                blnCodanConnected = blnConnect
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the Codan frequency and mode commands, using the ALE command set when chkCodanLogin is
    ''' checked and plain commands otherwise. It always returns True.
    ''' </summary>
    Private Function SetCodanFrequency(ByVal intHertz As Integer) As Boolean

        Dim intNewHertz As Integer

        If blnFM Then
            intNewHertz = intHertz
        Else
            intNewHertz = intHertz - intOffset
        End If

        If blnLogRadioCommands Then
            Dim dblScreen As Double = intNewHertz / 1000
            RadioLog("Set radio dial frequency = " + dblScreen.ToString("0.000"))
        End If


        ' The commanded frequency always has the offset removed, FM or not, unlike the logged
        ' value above.
        intHertz = intHertz - intOffset

        ' Order matters here: CodanConnect sets blnCodanConnected first, and EnableCodanScanning
        ' does nothing unless that flag is true, so scanning can be stopped before the rf command.
        ' The rf command carries the same value twice, for example "rf 14103500 14103500".
        If chkCodanLogin.Checked = True Then

            'If we are using the ALE and are connected to the MPDU, then connect to ALE and send the RX frequency command.
            CodanConnect(True)

            EnableCodanScanning(False)
            SendCodanCommand("rf " & intHertz.ToString & " " & intHertz.ToString)

            'Set the mode to match the filter width to be used for the session.
            If cmbCodanFilterWidth.Text.Contains("2.4") Then
                SendCodanCommand("rf mode USB")
            ElseIf cmbCodanFilterWidth.Text.Contains("2.8") Then
                SendCodanCommand("rf mode USBW")
            Else
                SendCodanCommand("rf mode USBUW")
            End If

        Else
            'We are not using the ALE so send the RX frequency command.
            SendCodanCommand("freq " & ConvertDoubleToString((ConvertIntToDouble(intHertz) / 1000), "0.000"))

            'Set the mode to match the filter width to be used for the session.
            If cmbCodanFilterWidth.Text.Contains("2.4") Then
                SendCodanCommand("mode USB")
            ElseIf cmbCodanFilterWidth.Text.Contains("2.8") Then
                SendCodanCommand("mode USBW")
            Else
                SendCodanCommand("mode USBUW")
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Starts or stops Codan ALE scanning and records the result in blnCodanALEscanning. Nothing is
    ''' sent while not connected or when scanning is already in the requested state. The flag
    ''' changes without any reply being checked, and the function always returns True.
    ''' </summary>
    Private Function EnableCodanScanning(ByVal blnEnable As Boolean) As Boolean

        If Not blnCodanConnected Then
            Return True
        End If

        'If already enabled, then skip
        If blnEnable = blnCodanALEscanning Then
            Return True
        End If

        RadioLog("Enable Codan scanning = " + blnEnable.ToString)

        If blnEnable Then
            SendCodanCommand("scan start")
        Else
            SendCodanCommand("scan stop")
        End If
        blnCodanALEscanning = blnEnable


        Return True


    End Function

    ''' <summary>
    ''' Clears the reply buffer and the completion flag before sending, so a later GetCodanReply
    ''' waits for the reply to this command and not an earlier one. A carriage return is appended to
    ''' every command.
    ''' </summary>
    Private Sub SendCodanCommand(strCommand As String, Optional intDelayMs As Integer = 50, Optional strLogCommandOverride As String = Nothing)
        strCodanRcvBuf = ""
        blnCodanReplyComplete = False
        SendASCIICommand(strCommand & vbCr, intDelayMs, "", strLogCommandOverride)

    End Sub


    ''' <summary>
    ''' Blocks the calling thread, checking every 10 ms until blnCodanReplyComplete is set or
    ''' intMilliSec has passed (default 100 ms). On timeout it returns "", so a timeout and an empty
    ''' reply look the same to the caller.
    ''' </summary>
    Private Function GetCodanReply(Optional intMilliSec As Integer = 100) As String

        ' The deadline uses UtcNow, so a local clock change such as a daylight-saving shift does
        ' not stretch or cut the wait.
        Dim dtDeadline As Date = Date.UtcNow.AddMilliseconds(intMilliSec) ' add wait time

        While blnCodanReplyComplete = False And dtDeadline > Date.UtcNow

            Thread.Sleep(10)

        End While

        If blnCodanReplyComplete Then Return strCodanRcvBuf

        Return ""

    End Function

End Class

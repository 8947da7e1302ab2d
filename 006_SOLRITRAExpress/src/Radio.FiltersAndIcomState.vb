Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.ComponentModel
Imports System.Threading
Imports GMap.NET.WindowsForms.Markers
Imports System.Web

Partial Public Class Radio
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets the receive filter width on Elecraft, Kenwood, Yaesu and Icom radios and reads settings
    ''' back to check them. It also saves and restores Icom marine radio state, checks saved Icom
    ''' 7300 values, and loads and saves the form's radio settings. ASCII radios get text commands
    ''' through SendASCIICommand, and Icom radios get CI-V frames built by
    ''' SendAutomaticFilterCommand. Each read clears a shared response field, records which reply it
    ''' expects, sends, then sleeps in 20 ms steps until a receive path fills the field, as
    ''' ProcessTncRadioResponse does for replies through the TNC. Because reads share
    ''' strMuxStateResponse and the expected-response fields, only one read may be in flight at a
    ''' time.
    ''' </summary>
    Private Function SetElecraftK3AutomaticFilterWidth(intRequestedWidth As Integer) As Boolean
        ' Width codes are in 10 Hz steps and are rounded up, so the first try is never narrower
        ' than asked: 2405 Hz gives code 241.
        Dim intWidthCode As Integer = CInt(Math.Ceiling(intRequestedWidth / 10.0))

        ' There are at most five set-and-verify rounds. A failed send, a missing or malformed
        ' reply, or a code above 300 (3000 Hz) ends the loop and falls through to the restore
        ' below.
        For intAttempt As Integer = 1 To 5
            If intWidthCode > 300 Then
                Exit For
            End If

            If Not SendASCIICommand("BW" & intWidthCode.ToString("0000") & ";", 100, "Set DSP filter width", Nothing) Then Exit For

            Dim strResponse As String = ""
            ' The reply must be exactly "BW", four digits and a semicolon, so the width code sits
            ' at characters 2 to 5.
            If Not ReadAutomaticFilterAsciiSetting("BW;", "BW", strResponse, "Verify DSP filter width") OrElse Not Regex.IsMatch(strResponse, "^BW[0-9]{4};$") Then
                Exit For
            End If

            Dim intActualWidthCode As Integer
            If Not Integer.TryParse(strResponse.Substring(2, 4), intActualWidthCode) Then
                Exit For
            End If

            Dim intActualWidth As Integer = intActualWidthCode * 10
            ' The radio may settle on a narrower width than was sent, and only a width at least as
            ' wide as requested counts as success.
            If intActualWidth >= intRequestedWidth Then Return True

            ' Raises the code by the shortfall in 10 Hz steps plus one more: asking 2400 and
            ' reading back BW0235 (2350 Hz) moves code 240 to 246.
            intWidthCode += CInt(Math.Ceiling((intRequestedWidth - intActualWidth) / 10.0)) + 1
        Next

        ' Reached only on failure, and puts back the width held in
        ' strSavedAutomaticFilterAsciiWidth; the result of this send is not checked.
        SendASCIICommand(strSavedAutomaticFilterAsciiWidth, 100, "Restore DSP filter width after unsupported request", Nothing)
        Return False
    End Function

    Private Function SetKenwoodTS890AutomaticFilterWidth(intRequestedWidth As Integer) As Boolean
        ' These are the widths in Hz that the helper chooses from, passed with a starting code of
        ' 0.
        Dim intAllowedWidths() As Integer = {50, 80, 100, 150, 200, 250, 300, 350, 400, 450, 500, 600, 700, 800, 900, 1000, 1100, 1200, 1300, 1400, 1500, 1600, 1700, 1800, 1900, 2000, 2100, 2200, 2300, 2400, 2500, 2600, 2700, 2800, 2900, 3000}
        Dim intWidthCode As Integer
        Dim intWidthHz As Integer

        ' Returns False with nothing sent when TryGetSmallestAutomaticFilterStep finds no step for
        ' the request.
        If Not TryGetSmallestAutomaticFilterStep(intRequestedWidth, intAllowedWidths, 0, intWidthCode, intWidthHz) Then Return False
        ' The code goes out as two digits after "SL0", so code 7 is sent as "SL007;".
        Return SendASCIICommand("SL0" & intWidthCode.ToString("00") & ";", 100, "Set passband width to " & intWidthHz.ToString & " Hz", Nothing)
    End Function

    Private Function SetYaesuAutomaticFilterWidth(intRequestedWidth As Integer) As Boolean
        Dim intWidthCode As Integer = -1
        Dim intWidthHz As Integer = 0
        Dim blnUseNarrowTable As Boolean = False
        Dim strCommand As String

        ' These three models have two width tables, chosen by the NA command, and the wide table's
        ' codes begin at intWideStartCode instead of 1.
        If strModel = "Yaesu FT-891" OrElse strModel = "Yaesu FT-991" OrElse strModel = "Yaesu FT-991/A" Then
            Dim intNarrowAllowedWidths() As Integer
            Dim intWideAllowedWidths() As Integer
            Dim intWideStartCode As Integer

            ' In digital USB mode both tables reach lower widths than in other modes, and the wide
            ' table starts where the narrow one ends (500 or 1800 Hz).
            If blnUSBDigital Then
                intNarrowAllowedWidths = {50, 100, 150, 200, 250, 300, 350, 400, 450, 500}
                intWideAllowedWidths = {500, 800, 1200, 1400, 1700, 2000, 2400, 3000}
                intWideStartCode = 10
            Else
                intNarrowAllowedWidths = {200, 400, 600, 850, 1100, 1350, 1500, 1650, 1800}
                intWideAllowedWidths = {1800, 1950, 2100, 2200, 2300, 2400, 2500, 2600, 2700, 2800, 2900, 3000}
                intWideStartCode = 9
            End If

            Dim intNarrowCode As Integer
            Dim intNarrowHz As Integer
            Dim intWideCode As Integer
            Dim intWideHz As Integer
            ' Both tables are tried with the same request, and each may fail on its own.
            Dim blnUseNarrow As Boolean = TryGetSmallestAutomaticFilterStep(intRequestedWidth, intNarrowAllowedWidths, 1, intNarrowCode, intNarrowHz)
            Dim blnUseWide As Boolean = TryGetSmallestAutomaticFilterStep(intRequestedWidth, intWideAllowedWidths, intWideStartCode, intWideCode, intWideHz)
            If Not blnUseNarrow AndAlso Not blnUseWide Then Return False

            ' The narrow table wins when it alone succeeds or gives a width no wider than the wide
            ' one, so a tie at the shared edge width goes to the narrow table.
            blnUseNarrowTable = blnUseNarrow AndAlso (Not blnUseWide OrElse intNarrowHz <= intWideHz)
            If blnUseNarrowTable Then
                intWidthCode = intNarrowCode
                intWidthHz = intNarrowHz
            Else
                intWidthCode = intWideCode
                intWidthHz = intWideHz
            End If
        Else
            Dim intAllowedWidths() As Integer

            If blnUSBDigital Then
                intAllowedWidths = {50, 100, 150, 200, 250, 300, 350, 400, 450, 500, 600, 800, 1200, 1400, 1700, 2000, 2400, 3000}
            Else
                ' The FTDX101D/MP list differs from the default only in the steps between 2100 and
                ' 2500 Hz.
                If strModel = "Yaesu FTDX101D/MP" Then 'values for MP
                    intAllowedWidths = {300, 400, 600, 850, 1100, 1200, 1500, 1650, 1800, 1950, 2100, 2200, 2300, 2400, 2500, 2600, 2700, 2800, 2900, 3000}
                Else
                    intAllowedWidths = {300, 400, 600, 850, 1100, 1200, 1500, 1650, 1800, 1950, 2100, 2250, 2400, 2450, 2500, 2600, 2700, 2800, 2900, 3000}
                End If
            End If

            ' Other models use one table whose codes start at 1, and blnUseNarrowTable stays
            ' False, so the NA command below always sends 0 for them.
            If Not TryGetSmallestAutomaticFilterStep(intRequestedWidth, intAllowedWidths, 1, intWidthCode, intWidthHz) Then Return False
        End If

        ' The table is selected before the width code, because the same code stands for different
        ' widths in each table; a failed table switch stops before any width is sent.
        If Not SendASCIICommand("NA0" & If(blnUseNarrowTable, "1", "0") & ";", 100, "Select filter-width table", Nothing) Then Return False
        ' Command formats differ by model. With code 12, an FT-891 in the narrow table gets
        ' "SH0112;", an FT-991 gets "SH012;", and other models get "SH0012;".
        If strModel = "Yaesu FT-891" Then
            strCommand = "SH0" & If(blnUseNarrowTable, "1", "0") & intWidthCode.ToString("00") & ";"
        ElseIf strModel = "Yaesu FT-991" OrElse strModel = "Yaesu FT-991/A" Then
            strCommand = "SH0" & intWidthCode.ToString("00") & ";"
        Else
            strCommand = "SH00" & intWidthCode.ToString("00") & ";"
        End If
        Return SendASCIICommand(strCommand, 100, "Set filter width to " & intWidthHz.ToString & " Hz", Nothing)
    End Function

    ''' <summary>
    ''' Sends an ASCII query and waits up to 600 ms for strAutomaticFilterAsciiResponse to become
    ''' non-empty. Because this loop only sleeps, another thread has to fill that field while
    ''' strAutomaticFilterAsciiExpectedPrefix is set.
    ''' </summary>
    Private Function ReadAutomaticFilterAsciiSetting(strCommand As String, strExpectedPrefix As String, ByRef strResponse As String, strDescription As String) As Boolean
        strResponse = ""
        ' Clearing the shared fields first keeps an earlier reply from being taken as the answer
        ' to this query.
        strControlResponse = ""
        strAutomaticFilterAsciiResponse = ""
        strAutomaticFilterAsciiExpectedPrefix = strExpectedPrefix

        ' A delay of 0 is passed here, unlike the 100 used for set commands, so the wait below
        ' starts right after sending.
        If Not SendASCIICommand(strCommand, 0, strDescription, Nothing) Then
            strAutomaticFilterAsciiExpectedPrefix = ""
            Return False
        End If

        Dim dttStart As DateTime = Now
        While Now.Subtract(dttStart).TotalMilliseconds < 600 AndAlso strAutomaticFilterAsciiResponse = ""
            Thread.Sleep(20)
        End While

        ' The prefix is cleared on every exit path so that replies arriving later are not
        ' captured.
        strAutomaticFilterAsciiExpectedPrefix = ""
        strResponse = strAutomaticFilterAsciiResponse
        ' An empty result means a timeout; the caller checks the reply's format itself.
        Return strResponse <> ""
    End Function

    ''' <summary>
    ''' Sends the same two data bytes to subcommands 7 and 8 of command 14, and skips the second
    ''' send if the first fails.
    ''' </summary>
    Private Function CenterIcomAutomaticFilterPassband() As Boolean
        Dim bytData() As Byte = {1, 40}

        If Not SendAutomaticFilterCommand(&H14, 7, bytData, "Center inner Twin PBT") Then Return False
        Return SendAutomaticFilterCommand(&H14, 8, bytData, "Center outer Twin PBT")
    End Function

    ''' <summary>
    ''' Models not listed return False, with the outputs left at 0 and at -1, which means no
    ''' subcommand.
    ''' </summary>
    Private Function TryGetIcomAutomaticFilterShapeCommand(ByRef bytCommand As Byte, ByRef intSubcommand As Integer) As Boolean
        bytCommand = 0
        intSubcommand = -1

        Select Case strModel
            Case "Icom 7100", "Icom 7300", "Icom 7300MK2", "Icom 7610", "Icom 9100"
                bytCommand = &H16
                intSubcommand = &H56
                Return True
            Case "Icom 7200"
                bytCommand = &H1A
                intSubcommand = 5
                Return True
            Case "Icom 7600"
                bytCommand = &H1A
                intSubcommand = 8
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Every model except the Icom 7200 uses subcommand 3.
    ''' </summary>
    Private Function GetIcomAutomaticFilterWidthSubcommand() As Integer
        If strModel = "Icom 7200" Then Return 2
        Return 3
    End Function

    ''' <summary>
    ''' Reads one CI-V setting and returns exactly intDataLength data bytes from the reply. The
    ''' expected command and subcommand are stored as comma-separated hex (command 14 with
    ''' subcommand 7 becomes "14,07") for IsAutomaticFilterResponse to match against.
    ''' </summary>
    Private Function ReadAutomaticFilterSetting(bytCommand As Byte, intSubcommand As Integer, intDataLength As Integer, ByRef bytData() As Byte, strDescription As String) As Boolean
        bytData = Nothing
        strControlResponse = ""
        strMuxStateResponse = ""
        strIcomAutomaticFilterExpectedResponse = bytCommand.ToString("X2")
        If intSubcommand >= 0 Then strIcomAutomaticFilterExpectedResponse &= "," & intSubcommand.ToString("X2")
        ' blnReadingIcomState is True only while waiting, and both it and the expected response
        ' are reset on every path out.
        blnReadingIcomState = True

        ' Passing Nothing as data sends the bare command and subcommand, which is the read form of
        ' the request.
        If Not SendAutomaticFilterCommand(bytCommand, intSubcommand, Nothing, strDescription) Then
            blnReadingIcomState = False
            strIcomAutomaticFilterExpectedResponse = ""
            Return False
        End If

        ' Through the TNC, a response request is raised right after sending and then again every
        ' 300 ms within the 1200 ms wait.
        If strControlPort = "Via TNC" Then RaiseEvent RadioResponseRequest()

        Dim dttStart As DateTime = Now
        Dim intNextTncPoll As Integer = 300
        Do While Now.Subtract(dttStart).TotalMilliseconds < 1200 AndAlso strMuxStateResponse = ""
            Thread.Sleep(20)
            If strControlPort = "Via TNC" Then
                If Now.Subtract(dttStart).TotalMilliseconds >= intNextTncPoll Then
                    RaiseEvent RadioResponseRequest()
                    intNextTncPoll += 300
                End If
            End If
        Loop

        ' The port check only adds a log line that explains a timeout; the result is False either
        ' way.
        If strMuxStateResponse = "" AndAlso strControlPort <> "Via TNC" Then
            If objControlPort Is Nothing OrElse Not objControlPort.IsOpen Then
                RadioLog("Radio control port is not available while waiting for automatic-filter response " & strIcomAutomaticFilterExpectedResponse & " (" & strDescription & ")")
            End If
        End If

        blnReadingIcomState = False
        strIcomAutomaticFilterExpectedResponse = ""

        If strMuxStateResponse = "" Then Return False

        Dim strParts() As String = strMuxStateResponse.Split(CChar(","))
        ' A reply reads FE, FE, E0, radio address, command, optional subcommand, data, FD, so the
        ' data begins at index 6 when there is a subcommand and at 5 when there is none.
        Dim intDataIndex As Integer = If(intSubcommand >= 0, 6, 5)
        ' The length must match exactly: command 14, subcommand 7 and two data bytes need 9 parts,
        ' with indices 6 and 7 holding data and 8 holding FD.
        If strParts.Length <> intDataIndex + intDataLength + 1 Then Return False

        ReDim bytData(intDataLength - 1)
        For intByte As Integer = 0 To intDataLength - 1
            ' Any part that does not parse as hex fails the whole read, and bytData may then be
            ' left partly filled.
            If Not TryParseIcomHexByte(strParts(intDataIndex + intByte), bytData(intByte)) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Builds and sends a CI-V frame: two FE bytes, the radio address from strIcomAddress, E0, the
    ''' command, an optional subcommand, the data and a closing FD. A negative subcommand leaves
    ''' that byte out.
    ''' </summary>
    Private Function SendAutomaticFilterCommand(bytCommand As Byte, intSubcommand As Integer, bytData() As Byte, strDescription As String) As Boolean
        Dim bytAddress As Byte
        ' An address that is not valid hex stops the send before anything goes out.
        If Not TryParseIcomHexByte(strIcomAddress, bytAddress) Then Return False

        Dim intDataLength As Integer = If(bytData Is Nothing, 0, bytData.Length)
        Dim intSubcommandLength As Integer = If(intSubcommand >= 0, 1, 0)
        ' The frame holds six fixed bytes plus the subcommand and data: command 14, subcommand 7
        ' and two data bytes make a 9-byte frame.
        Dim bytCommandData(0 To 5 + intSubcommandLength + intDataLength) As Byte

        bytCommandData(0) = &HFE
        bytCommandData(1) = &HFE
        bytCommandData(2) = bytAddress
        bytCommandData(3) = &HE0
        bytCommandData(4) = bytCommand

        Dim intIndex As Integer = 5
        If intSubcommand >= 0 Then
            bytCommandData(intIndex) = CByte(intSubcommand)
            intIndex += 1
        End If

        If bytData IsNot Nothing Then
            Array.Copy(bytData, 0, bytCommandData, intIndex, bytData.Length)
            intIndex += bytData.Length
        End If

        bytCommandData(intIndex) = &HFD

        ' Sent with a 100 ms delay, and the result is whatever SendHybridCommand reports.
        Return SendHybridCommand(bytCommandData, 100, strDescription)
    End Function

    ''' <summary>
    ''' Turns a width in Hz into a two-digit packed BCD code, after clamping the width to 50 to 3000
    ''' Hz.
    ''' </summary>
    Private Function GetIcomFilterWidthCode(intWidth As Integer) As Byte
        intWidth = Math.Max(50, Math.Min(3000, intWidth))
        Dim intCode As Integer
        ' Up to 500 Hz, codes go in 50 Hz steps from 0; above that, 100 Hz steps start at code 10,
        ' with values rounded up: 300 gives 5, and 2400 gives 10 + 18 = 28.
        If intWidth <= 500 Then
            intCode = CInt(Math.Ceiling(intWidth / 50) - 1)
        Else
            intCode = CInt(10 + Math.Ceiling((intWidth - 600) / 100))
        End If
        ' Tens go in the high nibble and units in the low nibble, so code 28 becomes &H28.
        Return CByte((intCode \ 10 << 4) Or (intCode Mod 10))
    End Function

    ''' <summary>
    ''' Checks whether a split reply frame is the one a pending ReadAutomaticFilterSetting is
    ''' waiting for; nothing matches when no read is pending.
    ''' </summary>
    Private Function IsAutomaticFilterResponse(strReply() As String) As Boolean
        If strIcomAutomaticFilterExpectedResponse = "" OrElse strReply Is Nothing OrElse strReply.Length < 8 Then Return False
        If strReply(0) <> "FE" OrElse strReply(1) <> "FE" OrElse strReply(strReply.Length - 1) <> "FD" Then Return False

        Dim bytReplyAddress As Byte
        Dim bytControllerAddress As Byte
        Dim bytCommand As Byte
        ' Byte 2 of the reply must be E0 and byte 3 must be the configured radio address, which is
        ' parsed into bytCommand here; an address that won't parse rejects every reply.
        If Not TryParseIcomHexByte(strReply(2), bytReplyAddress) OrElse Not TryParseIcomHexByte(strReply(3), bytControllerAddress) OrElse Not TryParseIcomHexByte(strIcomAddress, bytCommand) Then Return False
        If bytReplyAddress <> &HE0 OrElse bytControllerAddress <> bytCommand Then Return False

        Dim strExpected() As String = strIcomAutomaticFilterExpectedResponse.Split(CChar(","))
        ' The frame needs room for the expected bytes plus the FD after them.
        If strReply.Length < 5 + strExpected.Length + 1 Then Return False

        For intIndex As Integer = 0 To strExpected.Length - 1
            Dim bytActual As Byte
            Dim bytExpected As Byte
            ' Values are compared as numbers, not as text, so "7" and "07" match.
            If Not TryParseIcomHexByte(strReply(4 + intIndex), bytActual) OrElse Not TryParseIcomHexByte(strExpected(intIndex), bytExpected) OrElse bytActual <> bytExpected Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds CI-V frames from raw bytes delivered through the TNC and stores a matching frame in
    ''' strMuxStateResponse, which ends the wait in ReadAutomaticFilterSetting.
    ''' </summary>
    Public Sub ProcessTncRadioResponse(bytResponse() As Byte)
        If bytResponse Is Nothing OrElse strIcomAutomaticFilterExpectedResponse = "" Then Return

        Dim strReply As String = ""
        For Each bytValue As Byte In bytResponse
            ' Bytes before the first FE are skipped; once a frame has begun, every byte is added
            ' until an FD closes it.
            If strReply <> "" OrElse bytValue = &HFE Then
                If strReply <> "" Then strReply &= ","
                ' Hex gives no leading zero, so byte 7 is stored as "7"; the later checks parse
                ' each part as a number and still accept it.
                strReply &= Hex(bytValue).ToUpper

                If bytValue = &HFD Then
                    Dim strParts() As String = strReply.Split(CChar(","))
                    If IsAutomaticFilterResponse(strParts) Then strMuxStateResponse = strReply
                    ' A frame still open when the buffer ends is dropped, because strReply does
                    ' not outlive this call.
                    strReply = ""
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only Codan models can scan. A request to start scanning also needs blnEnableALE, while a
    ''' request to stop is passed on even when ALE is off.
    ''' </summary>
    Public Function EnableALEscanning(blnEnableScan As Boolean) As Boolean

        If (blnEnableScan And Not blnEnableALE) Then Return False
        If strModel.StartsWith("Codan") Then
            ' The result of EnableCodanScanning is not checked, so True here only means the
            ' request was passed on.
            EnableCodanScanning(blnEnableScan)
        Else

            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Copies the stored fields into the form's controls, then enables or disables controls to fit
    ''' the chosen model and ports.
    ''' </summary>
    Private Sub ShowPropertyValues()
        chkControlDTR.Checked = blnControlDTR
        chkControlRTS.Checked = blnControlRTS

        chkTTL.Checked = blnTTL
        rdoFM.Checked = blnFM
        rdoUSB.Checked = blnUSB
        rdoUSBDigital.Checked = blnUSBDigital
        chkPTTDTR.Checked = blnPTTDTR
        chkPTTRTS.Checked = blnPTTRTS
        cmbAntenna.Text = strAntennaSelection
        cmbControlBaud.Text = intControlBaud.ToString
        cmbControlPort.Text = strControlPort
        cmbModel.Text = strModel
        cmbPTTBaud.Text = intPTTBaud.ToString
        cmbPTTPort.Text = strPTTPort
        txtIcomAddress.Text = strIcomAddress
        chkInternalTuner.Checked = blnTuner
        chkLogRadioCommands.Checked = Globals.blnLogRadioCommands
        chkInternalSoundcard.Checked = blnInternalSoundcard
        chkAutoRadioFilterWidth.Checked = blnAutomaticFilterWidth
        txtAutoRadioFilterExtraWidth.Text = intAutomaticFilterExtraWidth.ToString
        UpdateAutomaticFilterControls()

        ' Under Option Compare Text this match ignores case, but the whole model name must be
        ' "Codan"; the password box is enabled only if the login box is already checked.
        If strModel = "Codan" Then
            chkCodanLogin.Enabled = True
            If chkCodanLogin.Checked Then txtCodanPassword.Enabled = True
            chkEnableALE.Enabled = True
            cmbCodanFilterWidth.Enabled = True
            lblCodanFilterWidth.Enabled = True
        Else
            chkCodanLogin.Enabled = False
            txtCodanPassword.Enabled = False
            chkEnableALE.Enabled = False
            cmbCodanFilterWidth.Enabled = False
            lblCodanFilterWidth.Enabled = False
        End If

        ' Through the TNC, the DTR and RTS boxes are disabled. TTL stays available only when
        ' Globals.P4modem is True or the TNC type ends in "IIpro" or "IIusb", and any other type
        ' has TTL cleared.
        If cmbControlPort.Text = "Via TNC" Then
            cmbControlBaud.Enabled = True
            chkControlDTR.Enabled = False
            chkControlRTS.Enabled = False
            If Globals.P4modem(strTNCType) Or strTNCType.EndsWith("IIpro") Or strTNCType.EndsWith("IIusb") Then
                chkTTL.Enabled = True
            Else
                chkTTL.Checked = False
                chkTTL.Enabled = False
            End If
        End If

        ' This only disables the PTT line settings for a port whose name does not start with
        ' "COM"; nothing here enables them again.
        If Not cmbPTTPort.Text.StartsWith("COM") Then
            cmbPTTBaud.Enabled = False
            chkPTTDTR.Enabled = False
            chkPTTRTS.Enabled = False

        End If

    End Sub

    ''' <summary>
    ''' True only when the PTT port, not the control port, is set to "Via TNC".
    ''' </summary>
    Public ReadOnly Property UseTNCPort() As Boolean
        Get
            Return (strPTTPort = "Via TNC")
        End Get
    End Property

    ''' <summary>
    ''' Saves the radio settings to the settings-file section for the current session type, then
    ''' flushes the file. Most values come from the stored fields, but the Codan and logging options
    ''' are read straight from the form's controls and copied back into fields as they are saved.
    ''' </summary>
    Private Sub WriteRadioSettings()

        Dim strSection As String
        ' Vara, Mercury and Ultra sessions share the "Vara" section, and both PK-Link spellings
        ' map to "TwArdop TNC".
        If Globals.strCurrentSession.StartsWith("Vara") Then
            strSection = "Vara"
        ElseIf Globals.strCurrentSession.StartsWith("Mercury") Then
            strSection = "Vara"
        ElseIf Globals.strCurrentSession.StartsWith("Ultra") Then
            strSection = "Vara"
        ElseIf Globals.strCurrentSession.StartsWith("Ardop") Then
            strSection = "Ardop"
        ElseIf Globals.strCurrentSession.StartsWith("Timewave PK-Link") Or Globals.strCurrentSession.ToUpper.StartsWith("PK-LINK") Then
            strSection = "TwArdop TNC"
        ElseIf Globals.strCurrentSession.StartsWith("Packet") Then
            strSection = "Packet"
        ElseIf Globals.strCurrentSession.StartsWith("Pactor") Then
            strSection = "Pactor"
        ElseIf Globals.strCurrentSession.StartsWith("Robust Packet") Then
            strSection = "Robust PR"

        End If

        Globals.objINIFile.WriteInteger(strSection, "PTT Baud", intPTTBaud.ToString)
        Globals.objINIFile.WriteInteger(strSection, "Control Baud", intControlBaud.ToString)

        Globals.objINIFile.WriteString(strSection, "Antenna Selection", strAntennaSelection)

        Globals.objINIFile.WriteString(strSection, "Control DTR", blnControlDTR.ToString)
        Globals.objINIFile.WriteString(strSection, "Control RTS", blnControlRTS.ToString)
        Globals.objINIFile.WriteString(strSection, "Control Port", strControlPort)
        Globals.objINIFile.WriteString(strSection, "Use TTL", blnTTL.ToString)
        Globals.objINIFile.WriteString(strSection, "FM", blnFM.ToString)
        Globals.objINIFile.WriteString(strSection, "USB", blnUSB.ToString)
        Globals.objINIFile.WriteString(strSection, "USBDigital", blnUSBDigital.ToString)
        Globals.objINIFile.WriteString(strSection, "Icom Address", strIcomAddress)
        Globals.objINIFile.WriteString(strSection, "Model", strModel)
        Globals.objINIFile.WriteString(strSection, "PTT Port", strPTTPort)
        Globals.objINIFile.WriteString(strSection, "PTT DTR", blnPTTDTR.ToString)
        Globals.objINIFile.WriteString(strSection, "PTT RTS", blnPTTRTS.ToString)

        Globals.objINIFile.WriteString(strSection, "Tuner", blnTuner.ToString)
        Globals.objINIFile.WriteBoolean(strSection, "Internal soundcard", blnInternalSoundcard)
        Globals.objINIFile.WriteBoolean(strSection, "Automatic filter width", blnAutomaticFilterWidth)
        Globals.objINIFile.WriteInteger(strSection, "Automatic filter extra width", intAutomaticFilterExtraWidth)


        Globals.objINIFile.WriteBoolean(strSection, "Codan login", chkCodanLogin.Checked)
        ' The password is trimmed and written through Globals.WriteEncryptedINIString instead of
        ' WriteString.
        Call Globals.WriteEncryptedINIString(strSection, "Codan password", txtCodanPassword.Text.Trim)

        blnEnableALE = chkEnableALE.Checked

        ' Any choice that mentions neither 2.4 nor 2.8, including an empty box, is saved as
        ' "USBUW".
        If cmbCodanFilterWidth.Text.Contains("2.4") Then
            strCodanFilterWidth = "USB"
        ElseIf cmbCodanFilterWidth.Text.Contains("2.8") Then
            strCodanFilterWidth = "USBW"
        Else
            strCodanFilterWidth = "USBUW"
        End If

        Globals.objINIFile.WriteString(strSection, "Codan filter width", strCodanFilterWidth)
        ' The ALE and logging flags go to the "Radio" and "Properties" sections, so they are
        ' shared by all session types.
        Globals.objINIFile.WriteBoolean("Radio", "Enable ALE", blnEnableALE)
        Globals.blnLogRadioCommands = chkLogRadioCommands.Checked
        Globals.objINIFile.WriteBoolean("Properties", "Debug Radio", Globals.blnLogRadioCommands)

        Globals.objINIFile.Flush()

    End Sub

    ''' <summary>
    ''' Queries the receive frequency, transmit frequency and mode over NMEA, one at a time, each
    ''' with up to a one-second wait. A timeout does not stop the later queries; it only makes the
    ''' result False.
    ''' </summary>
    Private Function SaveIcomMarineState() As Boolean
        Dim blnSuccess As Boolean = True

        ' Clears the shared reply state so earlier replies are not taken for these, and starts
        ' blnSavedFrequency at False for this save.
        blnReadingIcomState = False
        strMuxStateResponse = ""
        strControlResponse = ""
        blnSavedFrequency = False

        SendNMEACommand(ComputeNMEACommand("RXF,"), "Save radio state")
        If Not IcomMarineReadWait() Then blnSuccess = False

        SendNMEACommand(ComputeNMEACommand("TXF,"), "Save radio state")
        If Not IcomMarineReadWait() Then blnSuccess = False

        SendNMEACommand(ComputeNMEACommand("MODE,"), "Save radio state")
        If Not IcomMarineReadWait() Then blnSuccess = False

        Return blnSuccess
    End Function
    ''' <summary>
    ''' Sends the saved receive frequency, transmit frequency and mode back in the order they were
    ''' read, without waiting for or checking any reply.
    ''' </summary>
    Private Sub RestoreIcomMarineRadioState()
        SendNMEACommand(ComputeNMEACommand("RXF," & strSavedIcomMarineRXF), "Restore radio state")
        SendNMEACommand(ComputeNMEACommand("TXF," & strSavedIcomMarineTXF), "Restore radio state")
        SendNMEACommand(ComputeNMEACommand("MODE," & strSavedIcomMarineMode), "Restore radio state")
    End Sub
    ''' <summary>
    ''' Polls blnIcomMarineReplyReceived every 20 ms until it is True or the time runs out (1000 ms
    ''' by default), and logs a timeout; it does not reset the flag itself.
    ''' </summary>
    Private Function IcomMarineReadWait(Optional intMilliseconds As Integer = 1000) As Boolean
        Dim dttStartTimer As DateTime = Now
        While Now.Subtract(dttStartTimer).TotalMilliseconds < intMilliseconds And Not blnIcomMarineReplyReceived
            System.Threading.Thread.Sleep(20)

        End While
        If Not blnIcomMarineReplyReceived Then
            RadioLog("Timeout waiting for response to Icom marine radio command")
        End If
        Return blnIcomMarineReplyReceived
    End Function

    ''' <summary>
    ''' Parses hex with the invariant culture: "1A" gives 26, while an empty string, a "0x" prefix
    ''' or a value over FF fails.
    ''' </summary>
    Private Function TryParseIcomHexByte(strValue As String, ByRef bytValue As Byte) As Boolean
        Return Byte.TryParse(strValue, NumberStyles.HexNumber, CultureInfo.InvariantCulture, bytValue)
    End Function

    ''' <summary>
    ''' True when both nibbles are 0 to 9: &amp;H59 passes and &amp;H5A fails.
    ''' </summary>
    Private Function IsIcomPackedBcdByte(bytValue As Byte) As Boolean
        Return (CInt(bytValue) And &HF) <= 9 AndAlso (CInt(bytValue) And &HF0) <= &H90
    End Function

    Private Function IsIcom7300Family(strRadioModel As String) As Boolean
        Return strRadioModel = "Icom 7300" OrElse strRadioModel = "Icom 7300MK2"
    End Function

    ''' <summary>
    ''' The category byte depends on the model and on data mode, and the MK2 uses a different pair
    ''' of values.
    ''' </summary>
    Private Function GetIcom7300MuxCategory(blnDataMode As Boolean) As Byte
        If strModel = "Icom 7300MK2" Then
            Return If(blnDataMode, CByte(&H85), CByte(&H84))
        End If

        Return If(blnDataMode, CByte(&H67), CByte(&H66))
    End Function

    ''' <summary>
    ''' Accepts exactly the two values GetIcom7300MuxCategory can return for the current model.
    ''' </summary>
    Private Function IsIcom7300MuxCategory(bytCategory As Byte) As Boolean
        If strModel = "Icom 7300MK2" Then
            Return bytCategory = &H84 OrElse bytCategory = &H85
        End If

        Return bytCategory = &H66 OrElse bytCategory = &H67
    End Function

    Private Function GetIcom7300USBMuxValue() As Byte
        If strModel = "Icom 7300MK2" Then Return 1
        Return 3
    End Function

    Private Function GetIcom7300AuxMuxValue() As Byte
        If strModel = "Icom 7300MK2" Then Return 2
        Return 1
    End Function

    ''' <summary>
    ''' Accepts addresses from 02 to DF hex, which also keeps out E0, the controller address these
    ''' frames use; otherwise it logs why the operation was skipped.
    ''' </summary>
    Private Function TryGetIcom7300Address(ByRef bytAddress As Byte, strOperation As String) As Boolean
        If TryParseIcomHexByte(strIcomAddress, bytAddress) AndAlso bytAddress >= &H2 AndAlso bytAddress <= &HDF Then Return True

        Globals.EventsLog("The " & strModel & " " & strOperation & " was skipped because '" & strIcomAddress & "' is not a valid CI-V address.", True)
        Return False
    End Function

    ''' <summary>
    ''' A frequency can be restored only if it has five packed BCD bytes and the last byte is 00.
    ''' </summary>
    Private Function IsIcom7300RestorableFrequency(bytFrequency() As Byte) As Boolean
        If bytFrequency Is Nothing OrElse bytFrequency.Length <> 5 Then Return False

        For intIndex As Integer = 0 To 4
            If Not IsIcomPackedBcdByte(bytFrequency(intIndex)) Then Return False
        Next

        Return bytFrequency(4) = &H0
    End Function

    ''' <summary>
    ''' Allows only filter numbers 1 to 3 and mode bytes 0 to 5, 7 or 8.
    ''' </summary>
    Private Function IsIcom7300RestorableMode(bytMode As Byte, bytFilter As Byte) As Boolean
        If bytFilter < &H1 OrElse bytFilter > &H3 Then Return False

        Select Case bytMode
            Case &H0 To &H5, &H7, &H8
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Data off must come with filter 0 and data on with filter 1 to 3; any other data byte fails.
    ''' </summary>
    Private Function IsIcom7300RestorableDataState(bytDataMode As Byte, bytFilter As Byte) As Boolean
        If bytDataMode = &H0 Then Return bytFilter = &H0
        If bytDataMode = &H1 Then Return bytFilter >= &H1 AndAlso bytFilter <= &H3
        Return False
    End Function

    ''' <summary>
    ''' The MK2 accepts values 0 to 5, and other models accept 0 to 3.
    ''' </summary>
    Private Function IsIcom7300RestorableMux(bytMux As Byte) As Boolean
        If strModel = "Icom 7300MK2" Then Return bytMux <= &H5
        Return bytMux <= &H3
    End Function

    ''' <summary>
    ''' Makes the same frame and address checks as IsAutomaticFilterResponse, with a minimum of six
    ''' parts and no check of the command bytes.
    ''' </summary>
    Private Function IsIcom7300ResponseAddressedToController(strReply() As String) As Boolean
        If strReply Is Nothing OrElse strReply.Length < 6 Then Return False
        If strReply(0) <> "FE" OrElse strReply(1) <> "FE" OrElse strReply(strReply.Length - 1) <> "FD" Then Return False

        Dim bytReplyAddress As Byte
        Dim bytCommandAddress As Byte
        Dim bytControllerAddress As Byte
        If Not TryParseIcomHexByte(strReply(2), bytReplyAddress) OrElse Not TryParseIcomHexByte(strReply(3), bytCommandAddress) OrElse Not TryParseIcomHexByte(strIcomAddress, bytControllerAddress) Then Return False

        Return bytReplyAddress = &HE0 AndAlso bytCommandAddress = bytControllerAddress
    End Function

    ''' <summary>
    ''' Sends a prebuilt frame and waits up to 1000 ms for strMuxStateResponse or
    ''' blnIcom7300CommandRejected, then returns the reply split on commas.
    ''' strIcom7300ExpectedResponse is set only for the length of the wait.
    ''' </summary>
    Private Function ReadIcom7300State(bytCommand() As Byte, strExpectedResponse As String, strDescription As String, ByRef strReply() As String) As Boolean
        strReply = Nothing
        strControlResponse = ""
        strMuxStateResponse = ""
        strIcom7300ExpectedResponse = strExpectedResponse
        blnIcom7300CommandRejected = False
        blnReadingIcomState = True

        ' Sent with no delay so the wait can start at once.
        If Not SendHybridCommand(bytCommand, 0, strDescription) Then
            blnReadingIcomState = False
            strIcom7300ExpectedResponse = ""
            Return False
        End If

        Dim dttStart As DateTime = Now
        While Now.Subtract(dttStart).TotalMilliseconds < 1000 AndAlso strMuxStateResponse = "" AndAlso Not blnIcom7300CommandRejected
            Thread.Sleep(20)
        End While

        blnReadingIcomState = False
        strIcom7300ExpectedResponse = ""

        ' A rejection ends the wait early and counts as failure even if a reply also arrived.
        If blnIcom7300CommandRejected OrElse strMuxStateResponse = "" Then Return False

        strReply = strMuxStateResponse.Split(CChar(","))
        Return True
    End Function

    ''' <summary>
    ''' strReason is followed directly by " It will not be restored.", so it should end with its own
    ''' full stop.
    ''' </summary>
    Private Sub LogIcom7300StateSaveFailure(strSetting As String, strReason As String)
        Globals.EventsLog("Unable to save the " & strModel & " " & strSetting & ": " & strReason & " It will not be restored.", True)
    End Sub


End Class

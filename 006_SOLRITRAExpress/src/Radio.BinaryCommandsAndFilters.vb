Option Compare Text

Imports System.IO.Ports
Imports System.Text.RegularExpressions

Partial Public Class Radio
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sends raw bytes either by serial write or, "Via TNC", as a transfer command raised through
    ''' the RadioCommand event, then waits so the radio can act before the next command; a negative
    ''' delay becomes 100 ms and zero skips the wait.
    ''' </summary>
    Private Function SendBinaryCommand(bytCommand() As Byte, Optional intDelayMs As Integer = 100,
        Optional strComment As String = "") As Boolean
        If intDelayMs < 0 Then intDelayMs = 100

        ' The log line is built only when command logging is on; the "#TRX T" tag marks commands
        ' routed through the TNC.
        If blnLogRadioCommands Then
            Dim commandText As String = FormatHexBytes(bytCommand)
            If strComment <> "" Then commandText += "  (" + strComment + ")"

            If strControlPort = "Via TNC" Then
                RadioLog("bin->Radio #TRX T " + commandText)
            Else
                RadioLog("bin->Radio " + commandText)
            End If
        End If

        Try
            If strControlPort = "Via TNC" Then
                ' The -1 length tells BuildTncTransferCommand to use the whole array;
                ' SendBinaryCommandLength passes an explicit length instead.
                Dim bytTncCommand As Byte() = BuildTncTransferCommand(bytCommand, -1)
                If bytTncCommand Is Nothing Then
                    Exceptions("[Radio.SendBinaryCommand] Unable to encode the Via TNC radio command.", False)
                    Return False
                End If

                RaiseEvent RadioCommand(bytTncCommand)
            Else
                Try
                    ' A closed or missing port is skipped silently, so the method still returns
                    ' True after the delay even though nothing was written.
                    If objControlPort IsNot Nothing AndAlso objControlPort.IsOpen Then
                        objControlPort.Write(bytCommand, 0, bytCommand.Length)
                    End If
                Catch
                    Exceptions("Radio.SendBinaryCommand exception: " + Err.Description, True)
                    Return False
                End Try
            End If
            If intDelayMs > 0 Then System.Threading.Thread.Sleep(intDelayMs)
            Return True
        Catch
            Exceptions("[Radio.SendBinaryCommand] Err:" + Err.Description, True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same routing, logging and delay as SendBinaryCommand, but passes intLength to the TNC
    ''' encoder and has no comment text; here a negative delay is not replaced and simply skips the
    ''' wait.
    ''' </summary>
    Private Function SendBinaryCommandLength(bytCommand() As Byte, intLength As Integer, Optional intDelayMs As Integer = 100) As Boolean
        If blnLogRadioCommands Then
            Dim commandText As String = FormatHexBytes(bytCommand)

            If strControlPort = "Via TNC" Then
                RadioLog("binlen->Radio #TRX T " + commandText)
            Else
                RadioLog("binlen->Radio " + commandText)
            End If
        End If

        Try
            If strControlPort = "Via TNC" Then
                Dim bytTncCommand As Byte() = BuildTncTransferCommand(bytCommand, intLength)
                If bytTncCommand Is Nothing Then
                    Exceptions("[Radio.SendBinaryCommandLength] Unable to encode the Via TNC radio command.", False)
                    Return False
                End If

                RaiseEvent RadioCommand(bytTncCommand)
            Else
                Try
                    If objControlPort IsNot Nothing AndAlso objControlPort.IsOpen Then
                        objControlPort.Write(bytCommand, 0, intLength)
                    End If
                Catch
                    Exceptions("Radio.SendBinaryCommandLength exception: " + Err.Description, True)
                    Return False
                End Try
            End If
            If intDelayMs > 0 Then System.Threading.Thread.Sleep(intDelayMs)
            Return True
        Catch
            Exceptions("[Radio.SendBinaryCommand] Err:" + Err.Description, True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Hybrid commands default to a 150 ms wait (any negative delay) and, "Via TNC", travel as
    ''' readable hex text rather than as an encoded binary transfer.
    ''' </summary>
    Private Function SendHybridCommand(bytCommand() As Byte, Optional intDelayMs As Integer = -1,
        Optional strComment As String = "") As Boolean
        Try
            If intDelayMs < 0 Then intDelayMs = 150

            If blnLogRadioCommands Then
                Dim commandText As String = FormatHexBytes(bytCommand)
                If strComment <> "" Then commandText += "  (" + strComment + ")"

                If strControlPort = "Via TNC" Then
                    RadioLog("hybrid->Radio #TRX T " + commandText)
                Else
                    RadioLog("hybrid->Radio " + commandText)
                End If
            End If
            ' Cleared before sending, so any reply stored afterwards starts from empty rather than
            ' adding to an older response.
            strMuxStateResponse = ""

            Try
                If strControlPort = "Via TNC" Then
                    ' Each byte becomes two uppercase hex digits, padded with a leading zero; for
                    ' example {254, 5} becomes "#TRX T FE05".
                    Dim commandText As String = "#TRX T "
                    For Each bytValue As Byte In bytCommand
                        Dim hexText As String = Hex(bytValue)
                        If hexText.Length = 1 Then
                            commandText += "0" + hexText
                        Else
                            commandText += hexText
                        End If
                    Next
                    RaiseEvent RadioCommand(GetBytes(commandText))
                Else
                    Try
                        If objControlPort IsNot Nothing AndAlso objControlPort.IsOpen Then
                            objControlPort.Write(bytCommand, 0, bytCommand.Length)
                        End If
                    Catch
                        Exceptions("Radio.SendHybridCommand exception: " + Err.Description, True)
                        Return False
                    End Try
                End If

                If intDelayMs > 0 Then
                    System.Threading.Thread.Sleep(intDelayMs)
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        Catch
            Exceptions("Radio.SendHybridCommand exception: " + Err.Description, True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends an NMEA sentence as text and always logs it, whether or not command logging is on; it
    ''' waits a fixed 100 ms and returns False if the write throws.
    ''' </summary>
    Private Function SendNMEACommand(strCommand As String, Optional strComment As String = "") As Boolean
        ' Reply state is reset before writing, so a reply that arrives during or after the wait is
        ' not mixed with an older one.
        blnIcomMarineReplyReceived = False
        strIcomMarineInput = ""
        Dim commandText As String = strCommand
        If strComment <> "" Then commandText += "  (" + strComment + ")"

        If strControlPort = "Via TNC" Then
            RadioLog("NMEA->Radio #TRX T " + commandText)
        Else
            RadioLog("NMEA->Radio " + commandText)
        End If

        Try
            If strControlPort = "Via TNC" Then
                RaiseEvent RadioCommand(GetBytes("#TRX T " + strCommand))
            Else
                Try
                    If objControlPort IsNot Nothing Then
                        ' The byte count is the string length, which matches the byte array only
                        ' while GetBytes yields one byte per character.
                        objControlPort.Write(GetBytes(strCommand), 0, strCommand.Length)
                    End If
                Catch
                    Exceptions("Radio.SendNMEACommand exception: " + Err.Description, True)
                    Return False
                End Try
            End If
            Threading.Thread.Sleep(100)
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Packs the low intLength bytes of intValue into characters, most significant first; for
    ''' example 4660 (0x1234) with length 2 gives the characters 0x12 then 0x34.
    ''' </summary>
    Private Function BinaryString(intValue As Integer, intLength As Integer) As String
        Dim strValue As String = ""

        For i As Integer = intLength - 1 To 0 Step -1
            Dim intByte As Integer = (intValue >> (8 * i)) And 255
            strValue = strValue + Convert.ToChar(intByte)
        Next
        Return strValue
    End Function
    ''' <summary>
    ''' Writes intValue big-endian into intNumBytes slots starting at intOffset; for example 258
    ''' with two bytes at offset 1 puts 1 in bytArray(1) and 2 in bytArray(2). The caller's array
    ''' must be long enough.
    ''' </summary>
    Private Sub MakeByteArray(intValue As Integer, bytArray() As Byte,
        Optional intNumBytes As Integer = 4, Optional intOffset As Integer = 0)
        For i As Integer = 0 To intNumBytes - 1
            bytArray(intNumBytes - 1 - i + intOffset) = (intValue >> (8 * i)) And 255
        Next
    End Sub
    ''' <summary>
    ''' Makes a string loggable: printable ASCII (32 to 126) stays as it is and every other
    ''' character becomes two lowercase hex digits in angle brackets, so "A" followed by a carriage
    ''' return shows as "A&lt;0d&gt;"; blnAllHex forces hex for every character.
    ''' </summary>
    Private Function DisplayHybridString(strInputString As String, Optional blnAllHex As Boolean = False) As String
        Dim strOutput As String = "", I, intValue As Integer
        For I = 0 To strInputString.Length - 1
            intValue = Convert.ToInt32(strInputString(I))
            If blnAllHex Or (intValue < 32) Or (intValue > 126) Then
                strOutput = strOutput + "<" + String.Format("{0:x2}", intValue) + ">"
            Else
                strOutput = strOutput + strInputString(I)
            End If
        Next I
        Return strOutput
    End Function
    ''' <summary>
    ''' Shows every byte as two lowercase hex digits in angle brackets; for example {1, 255} gives
    ''' "&lt;01&gt;&lt;ff&gt;".
    ''' </summary>
    Private Function DisplayByteString(bytArray() As Byte) As String
        Dim strOutput As String = "", I As Integer
        For I = 0 To bytArray.Length - 1
            strOutput = strOutput + "<" + String.Format("{0:x2}", bytArray(I)) + ">"
        Next I
        Return strOutput
    End Function

    ''' <summary>
    ''' Tunes the radio and then sets the receive filter for the channel; a "Manual" model returns
    ''' True at once without touching the radio or the filter.
    ''' </summary>
    Public Function SetFrequency(intHertz As Integer, Optional strAntennaSelectionOverride As String = "",
        Optional blnLog As Boolean = True, Optional intChannelBandwidth As Integer = 0) As Boolean

        If strModel = "Manual" Then Return True
        ' Frequency and antenna override are kept in fields before SetRadio runs, so the tuning
        ' step works from these values.
        Me.intHertz = intHertz
        Me.strAntennaSelectionOverride = strAntennaSelectionOverride
        blnAutomaticFilterOneSelectedBySetRadio = False
        ' A tuning failure returns False before any filter change is attempted.
        If Not SetRadio(blnLog) Then Return False
        ' Only a zero or negative bandwidth raises the request; a value that is still not positive
        ' afterwards gives the 3000 Hz default in SetChannelBandwidth.
        If intChannelBandwidth <= 0 Then RaiseEvent ChannelBandwidthRequest(intChannelBandwidth)
        SetChannelBandwidth(intChannelBandwidth, blnAutomaticFilterOneSelectedBySetRadio)
        Return True
    End Function
    ''' <summary>
    ''' Narrows the receive filter to the channel: on the first use it selects FIL1 on Icom models
    ''' and saves the original settings, then sends one width command in the form the model expects.
    ''' Width failures are only logged, not returned.
    ''' </summary>
    Public Sub SetChannelBandwidth(intChannelBandwidth As Integer, Optional blnFilterOneAlreadySelected As Boolean = False)
        ' Nothing happens unless automatic width is enabled, the mode is not FM, the model, mode
        ' and port combination is supported, and no earlier save or selection has failed.
        If Not blnAutomaticFilterWidth OrElse blnFM OrElse Not SupportsAutomaticFilterWidth(strModel, blnUSBDigital,
            strControlPort) OrElse blnAutomaticFilterStateUnavailable Then Return

        ' Icom widths apply to FIL1, so FIL1 must be selected first unless SetRadio already did
        ' so; a failure here disables automatic control from then on.
        If strModel.StartsWith("Icom") AndAlso Not blnFilterOneAlreadySelected AndAlso
            Not SelectAutomaticFilterOne() Then

            blnAutomaticFilterStateUnavailable = True
            EventsLog("Automatic Icom filter control was skipped because FIL1 could not be selected.", True)
            Return
        End If

        ' The save runs only once; if any original setting cannot be read, automatic control is
        ' disabled instead of changing settings that could not later be put back.
        If Not blnAutomaticFilterStateSaved AndAlso Not SaveAutomaticFilterState() Then
            blnAutomaticFilterStateUnavailable = True
            EventsLog("Automatic filter control was skipped because the original filter settings could not all be read.",
                True)
            Return
        End If

        Dim intFilterWidth As Integer
        ' The width is the channel bandwidth plus intAutomaticFilterExtraWidth, capped at 3000 Hz;
        ' for example 2000 + 500 gives 2500, 2800 + 500 gives 3000, and a bandwidth of 0 gives
        ' 3000.
        If intChannelBandwidth <= 0 Then
            intFilterWidth = 3000
        Else
            intFilterWidth = Math.Min(3000, intChannelBandwidth + intAutomaticFilterExtraWidth)
        End If

        If strModel = "Elecraft K3" Then
            If Not SetElecraftK3AutomaticFilterWidth(intFilterWidth) Then
                EventsLog("The automatic Elecraft K3 filter width could not be set without selecting a narrower filter.",
                    True)
            End If
        ElseIf strModel = "Elecraft K4" Then
            Dim intElecraftFilterWidthTenHertz As Integer
            ' The K4 takes the width in 10 Hz units, rounded up so the passband is never narrower
            ' than asked; 2450 Hz becomes "BW0245;" and 3000 Hz becomes "BW0300;".
            intElecraftFilterWidthTenHertz = CInt(Math.Ceiling(intFilterWidth / 10.0))
            If Not SendASCIICommand("BW" + intElecraftFilterWidthTenHertz.ToString("0000") + ";", 100,
                "Set DSP filter width", Nothing) Then
                EventsLog("The automatic Elecraft K4 filter width could not be set.", True)
            End If
        ElseIf strModel = "Kenwood TS-890S" Then
            If Not SetKenwoodTS890AutomaticFilterWidth(intFilterWidth) Then
                EventsLog("The automatic Kenwood TS-890S filter width could not be set without selecting a narrower filter.",
                    True)
            End If
        ElseIf IsYaesuAutomaticFilterModel(strModel) Then
            If Not SetYaesuAutomaticFilterWidth(intFilterWidth) Then
                EventsLog("The automatic " + strModel + " filter width could not be set without selecting a narrower filter.",
                    True)
            End If
        Else
            ' Any model not matched above gets an Icom width code sent with the same subcommand
            ' the save step read the width from.
            Dim bytFilterWidthCode As Byte = GetIcomFilterWidthCode(intFilterWidth)
            Dim intControlSetting As Integer = GetIcomAutomaticFilterWidthSubcommand()
            If Not SendAutomaticFilterCommand(26, intControlSetting,
                New Byte() {bytFilterWidthCode}, "Set FIL1 width") Then EventsLog("The automatic Icom FIL1 width could not be set.", True)
        End If
    End Sub

    ''' <summary>
    ''' Chooses the mode command for FIL1 on an Icom: the 7200 and USB-digital operation use command
    ''' 26 with their own subcommands, and other cases use command 6 with no subcommand (-1); each
    ''' sends the payload {1, 1}.
    ''' </summary>
    Private Function SelectAutomaticFilterOne() As Boolean
        If strModel = "Icom 7200" Then
            Return SendAutomaticFilterCommand(26, 4, New Byte() {1, 1},
                "Select DATA1 and FIL1")
        ElseIf blnUSBDigital Then
            Return SendAutomaticFilterCommand(26, 6, New Byte() {1, 1},
                "Select DATA1 and FIL1")
        Else
            Return SendAutomaticFilterCommand(6, -1, New Byte() {1, 1},
                "Select USB and FIL1")
        End If
    End Function

    Private Function SupportsCombinedIcomModeCommand(strRadioModel As String) As Boolean
        Return strRadioModel = "Icom 7300" OrElse strRadioModel = "Icom 7300MK2" OrElse
            strRadioModel = "Icom 7610"
    End Function

    ''' <summary>
    ''' Builds one CI-V frame (two 254 preamble bytes, the radio address, controller address 224,
    ''' command 38, then 0, 1, 1 and the filter number, ending with 253). Filter numbers outside 1
    ''' to 3 return False without sending, and a 200 ms wait follows.
    ''' </summary>
    Private Function SendCombinedIcomModeCommand(bytCIVAddress As Byte, bytFilter As Byte) As Boolean
        If bytFilter < 1 OrElse bytFilter > 3 Then Return False

        Dim bytCommand As Byte() = New Byte() {254, 254, bytCIVAddress, 224, 38,
            0, 1, 1, bytFilter, 253}
        Return SendHybridCommand(bytCommand, 200, "Select USB-DATA1 and filter " + bytFilter.ToString)
    End Function

    ''' <summary>
    ''' ASCII-controlled models go to their own save routines; the Icom path reads width, both Twin
    ''' PBT values and, where supported, the filter shape, then sets SHARP and centers the passband.
    ''' </summary>
    Private Function SaveAutomaticFilterState() As Boolean
        If strModel = "Elecraft K3" Then Return SaveElecraftK3AutomaticFilterState()
        If strModel = "Elecraft K4" Then Return SaveElecraftK4AutomaticFilterState()
        If strModel = "Kenwood TS-890S" Then Return SaveKenwoodTS890AutomaticFilterState()
        If IsYaesuAutomaticFilterModel(strModel) Then Return SaveYaesuAutomaticFilterState()

        Dim bytWidth As Byte() = Nothing
        Dim bytInnerPbt As Byte() = Nothing
        Dim bytOuterPbt As Byte() = Nothing
        Dim bytFilterShape As Byte() = Nothing
        Dim bytFilterShapeSetting As Byte
        Dim intFilterShapeControl As Integer
        Dim blnHasFilterShape As Boolean = TryGetIcomAutomaticFilterShapeCommand(bytFilterShapeSetting, intFilterShapeControl)
        ' Cleared before any read, so a save that fails part way never leaves an older shape
        ' marked as saved.
        blnAutomaticFilterShapeSaved = False
        Dim intWidthControl As Integer = GetIcomAutomaticFilterWidthSubcommand()

        ' All reads finish before anything is stored, so a failed read returns False and leaves
        ' the saved fields and the saved flag unchanged.
        If Not ReadAutomaticFilterSetting(26, intWidthControl, 1, bytWidth,
            "Read FIL1 width") Then Return False
        If Not ReadAutomaticFilterSetting(20, 7, 2, bytInnerPbt,
            "Read inner Twin PBT") Then Return False
        If Not ReadAutomaticFilterSetting(20, 8, 2, bytOuterPbt,
            "Read outer Twin PBT") Then Return False
        If blnHasFilterShape AndAlso Not ReadAutomaticFilterSetting(bytFilterShapeSetting, intFilterShapeControl, 1,
            bytFilterShape, "Read FIL1 filter shape") Then Return False

        ' Only shape values 0 and 1 are accepted; a larger value stops the save, because the
        ' change could not be restored reliably.
        If blnHasFilterShape AndAlso bytFilterShape(0) > 1 Then
            Return False
        End If

        bytSavedAutomaticFilterWidth = bytWidth(0)
        Array.Copy(bytInnerPbt, bytSavedAutomaticFilterPbtInner, 2)
        Array.Copy(bytOuterPbt, bytSavedAutomaticFilterPbtOuter, 2)
        If blnHasFilterShape Then
            bytSavedAutomaticFilterShape = bytFilterShape(0)
            blnAutomaticFilterShapeSaved = True
        End If
        ' The saved flag is set before SHARP and centering are sent, so
        ' RestoreAutomaticFilterState can put back what was just read if either step fails.
        blnAutomaticFilterStateSaved = True
        If blnHasFilterShape Then
            RadioLog("Saved FIL1 width, filter shape, and Twin PBT settings")
        Else
            RadioLog("Saved FIL1 width and Twin PBT settings")
        End If

        ' New Byte(0) {} is a one-element array holding 0, which the code labels SHARP.
        If blnHasFilterShape AndAlso Not SendAutomaticFilterCommand(bytFilterShapeSetting, intFilterShapeControl, New Byte(0) {},
            "Set FIL1 filter shape to SHARP") Then
            EventsLog("Automatic Icom filter control was skipped because FIL1 filter shape could not be set to SHARP.", True)
            RestoreAutomaticFilterState()
            Return False
        End If

        If Not CenterIcomAutomaticFilterPassband() Then
            EventsLog("Automatic Icom filter control was skipped because Twin PBT could not be centered.", True)
            RestoreAutomaticFilterState()
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The K4 saves only its DSP width (for example "BW0240;") and changes nothing else, so there
    ''' is no rollback step.
    ''' </summary>
    Private Function SaveElecraftK4AutomaticFilterState() As Boolean
        Dim strWidth As String = ""
        If Not ReadAutomaticFilterAsciiSetting("BW;", "BW", strWidth, "Read DSP filter width") Then Return False
        ' The reply must be "BW", four digits and ";" exactly; anything else counts as a failed
        ' read.
        If Not Regex.IsMatch(strWidth, "^BW[0-9]{4};$") Then Return False

        strSavedAutomaticFilterAsciiWidth = strWidth
        blnAutomaticFilterStateSaved = True
        RadioLog("Saved Elecraft K4 DSP filter width")
        Return True
    End Function

    Private Function IsAutomaticFilterAsciiModel(strRadioModel As String) As Boolean
        Return strRadioModel = "Elecraft K3" OrElse strRadioModel = "Elecraft K4" OrElse
            strRadioModel = "Kenwood TS-890S" OrElse IsYaesuAutomaticFilterModel(strRadioModel)
    End Function

    Private Function IsYaesuAutomaticFilterModel(strRadioModel As String) As Boolean
        Return strRadioModel = "Yaesu FT-710" OrElse strRadioModel = "Yaesu FT-891" OrElse
            strRadioModel = "Yaesu FT-991" OrElse strRadioModel = "Yaesu FT-991/A" OrElse
            strRadioModel = "Yaesu FTDX10" OrElse strRadioModel = "Yaesu FTDX101D/MP"
    End Function

    Private Function SaveElecraftK3AutomaticFilterState() As Boolean
        ' DATA-A mode and submode are selected first, so the width and shift read below are those
        ' of the mode the radio will then use.
        If Not SendASCIICommand("MD6;", 100, "Select DATA-A mode before saving filter state", Nothing) Then Return False
        If Not SendASCIICommand("DT0;", 100, "Select DATA-A submode", Nothing) Then Return False

        Dim strWidth As String = ""
        Dim strInnerPbt As String = ""
        If Not ReadAutomaticFilterAsciiSetting("BW;", "BW", strWidth, "Read DSP filter width") OrElse Not Regex.IsMatch(strWidth, "^BW[0-9]{4};$") Then Return False
        ' The K3 shift reply has a space before its four digits, for example "IS 0150;".
        If Not ReadAutomaticFilterAsciiSetting("IS;", "IS", strInnerPbt, "Read I.F. shift") OrElse Not Regex.IsMatch(strInnerPbt, "^IS [0-9]{4};$") Then Return False

        strSavedAutomaticFilterAsciiWidth = strWidth
        strSavedAutomaticFilterAsciiPbt = strInnerPbt
        blnAutomaticFilterStateSaved = True
        RadioLog("Saved Elecraft K3/K3S DSP filter width and I.F. shift")
        ' "IS 9999;" is the command this code labels as centering the I.F. shift; if it fails, the
        ' saved width and shift are restored.
        If Not SendASCIICommand("IS 9999;", 100, "Center I.F. shift", Nothing) Then
            RestoreAutomaticFilterState()
            Return False
        End If

        Return True
    End Function

    Private Function SaveKenwoodTS890AutomaticFilterState() As Boolean
        ' USB-DATA is selected first, so every filter setting read below belongs to that mode.
        If Not SendASCIICommand("OM0D;", 100, "Select USB-DATA before saving filter state", Nothing) Then Return False

        Dim strControlMode As String = "EX00612;"
        Dim strSelectShiftWidthControl As String = "EX00612 001;"
        Dim strControlModeResponse As String = ""
        Dim strWidth As String = ""
        Dim strInnerPbt As String = ""

        ' The reply prefix is the first seven characters, "EX00612"; the pattern accepts menu 11
        ' or 12 with a value of 000 or 001.
        If Not ReadAutomaticFilterAsciiSetting(strControlMode, strControlMode.Substring(0, 7), strControlModeResponse, "Read filter control style") OrElse Not Regex.IsMatch(strControlModeResponse, "^EX0061[12] 00[01];$") Then Return False
        If Not ReadAutomaticFilterAsciiSetting("SL0;", "SL0", strWidth, "Read passband width") OrElse Not Regex.IsMatch(strWidth, "^SL0[0-9]{2};$") Then Return False
        Dim intWidthCode As Integer = 0
        ' The width code is the two digits after "SL0" and must be 0 to 35; for example "SL012;"
        ' gives 12.
        If Not Integer.TryParse(strWidth.Substring(3, 2), intWidthCode) OrElse intWidthCode < 0 OrElse intWidthCode > 35 Then Return False
        ' The shift may carry "+", "-" or a space before its four digits, for example "IS+0000;".
        If Not ReadAutomaticFilterAsciiSetting("IS;", "IS", strInnerPbt, "Read receive-filter shift") OrElse Not Regex.IsMatch(strInnerPbt, "^IS[ +\-][0-9]{4};$") Then Return False

        Dim strRoofingFilterCount As String = ""
        If Not ReadAutomaticFilterAsciiSetting("EX00610;", "EX00610", strRoofingFilterCount, "Read receive-filter count") OrElse Not Regex.IsMatch(strRoofingFilterCount, "^EX00610 00[01];$") Then Return False
        Dim intRoofingFilterCount As Integer
        ' The count reply sets how many receive filters get saved: "EX00610 001;" gives 3 and
        ' "EX00610 000;" gives 2.
        If strRoofingFilterCount.EndsWith("001;", StringComparison.Ordinal) Then
            intRoofingFilterCount = 3
        Else
            intRoofingFilterCount = 2
        End If
        ReDim strSavedAutomaticFilterAsciiRoofingFilters(intRoofingFilterCount - 1)
        ReDim strSavedAutomaticFilterAsciiShapes(intRoofingFilterCount - 1)
        For I As Integer = 0 To intRoofingFilterCount - 1
            Dim strRoofingFilter As String = ""
            Dim strShape As String = ""
            If Not ReadAutomaticFilterAsciiSetting("FL1" + I.ToString() + ";", "FL1" + I.ToString(), strRoofingFilter, "Read receive-filter roofing setting") OrElse Not Regex.IsMatch(strRoofingFilter, "^FL1[0-2][0-5][0-9]{4};$") Then Return False
            If Not ReadAutomaticFilterAsciiSetting("FL2" + I.ToString() + ";", "FL2" + I.ToString(), strShape, "Read receive-filter shape") OrElse Not Regex.IsMatch(strShape, "^FL2[0-2][0-2];$") Then Return False

            ' Only the first five characters are kept and ";" is added back; "FL1030500;" is saved
            ' as "FL103;".
            strSavedAutomaticFilterAsciiRoofingFilters(I) = strRoofingFilter.Substring(0, 5) + ";"
            strSavedAutomaticFilterAsciiShapes(I) = strShape
        Next

        strSavedAutomaticFilterAsciiControlMode = strControlModeResponse
        strSavedAutomaticFilterAsciiWidth = strWidth
        strSavedAutomaticFilterAsciiPbt = strInnerPbt
        blnAutomaticFilterStateSaved = True
        RadioLog("Saved Kenwood TS-890S filter control, width, shift, roofing filters, and shapes")

        ' Shift-and-width control is selected before the shift is centered, and any failure
        ' restores every setting saved above.
        If Not SendASCIICommand(strSelectShiftWidthControl, 100, "Select Shift and Width filter control", Nothing) OrElse
            Not SendASCIICommand("IS+0000;", 100, "Center receive-filter shift", Nothing) Then
            RestoreAutomaticFilterState()
            Return False
        End If

        ' Each receive filter is set to roofing value 0 and shape value 0, which the code labels
        ' automatic and Sharp.
        For I As Integer = 0 To intRoofingFilterCount - 1
            If Not SendASCIICommand("FL1" + I.ToString() + "0;", 100, "Select automatic roofing filter", Nothing) OrElse
                Not SendASCIICommand("FL2" + I.ToString() + "0;", 100, "Select Sharp receive-filter shape", Nothing) Then
                RestoreAutomaticFilterState()
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' A Yaesu save needs strSavedYaesuState to be non-empty; otherwise it returns False without
    ''' reading the radio.
    ''' </summary>
    Private Function SaveYaesuAutomaticFilterState() As Boolean
        If strSavedYaesuState = "" Then Return False

        Dim strNarrow As String = ""
        Dim strWidth As String = ""
        Dim strInnerPbt As String = ""

        If Not ReadAutomaticFilterAsciiSetting("NA0;", "NA0", strNarrow, "Read NARROW state") OrElse Not Regex.IsMatch(strNarrow, "^NA0[01];$") Then Return False
        If Not ReadAutomaticFilterAsciiSetting("SH0;", "SH0", strWidth, "Read filter width") Then Return False

        ' The width reply form differs by model: FT-891 "SH0" + 0 or 1 + two digits (for example
        ' "SH0115;"), FT-991 "SH0" + two digits ("SH015;"), and others "SH00" + two digits
        ' ("SH0015;").
        If strModel = "Yaesu FT-891" Then
            If Not Regex.IsMatch(strWidth, "^SH0[01][0-9]{2};$") Then Return False
        ElseIf strModel = "Yaesu FT-991" OrElse strModel = "Yaesu FT-991/A" Then
            If Not Regex.IsMatch(strWidth, "^SH0[0-9]{2};$") Then Return False
        Else
            If Not Regex.IsMatch(strWidth, "^SH00[0-9]{2};$") Then Return False
        End If

        If Not ReadAutomaticFilterAsciiSetting("IS0;", "IS0", strInnerPbt, "Read IF shift") Then Return False
        ' The shift reply follows the same split, with a sign and four digits, for example
        ' "IS00+0120;" for the models in the last branch.
        If strModel = "Yaesu FT-891" Then
            If Not Regex.IsMatch(strInnerPbt, "^IS0[01][+\-][0-9]{4};$") Then Return False
        ElseIf strModel = "Yaesu FT-991" OrElse strModel = "Yaesu FT-991/A" Then
            If Not Regex.IsMatch(strInnerPbt, "^IS0[+\-][0-9]{4};$") Then Return False
        Else
            If Not Regex.IsMatch(strInnerPbt, "^IS00[+\-][0-9]{4};$") Then Return False
        End If

        strSavedAutomaticFilterAsciiNarrow = strNarrow
        strSavedAutomaticFilterAsciiWidth = strWidth
        strSavedAutomaticFilterAsciiPbt = strInnerPbt
        ' Cleared first, so only the FTDX10 and FTDX101D/MP hold a roofing value; later steps
        ' check it before sending roofing commands.
        strSavedAutomaticFilterAsciiRoofing = ""
        If strModel = "Yaesu FTDX10" OrElse strModel = "Yaesu FTDX101D/MP" Then
            Dim strRoofingResponse As String = ""
            If Not ReadAutomaticFilterAsciiSetting("RF0;", "RF0", strRoofingResponse, "Read roofing filter") Then
                Return False
            End If
            ' An empty result from FixYaesuRoofing counts as a failed read, and the save stops
            ' before the saved flag is set.
            strSavedAutomaticFilterAsciiRoofing = FixYaesuRoofing(strRoofingResponse)
            If strSavedAutomaticFilterAsciiRoofing = "" Then Return False
        End If
        blnAutomaticFilterStateSaved = True
        RadioLog("Saved " + strModel + " filter width, NARROW state, IF shift, and applicable roofing filter")

        Dim strCenterCommand As String
        ' The FT-991 centers with "IS0+0000;" and every other model with "IS00+0000;".
        If strModel = "Yaesu FT-991" OrElse strModel = "Yaesu FT-991/A" Then
            strCenterCommand = "IS0+0000;"
        Else
            strCenterCommand = "IS00+0000;"
        End If
        ' "RF02;" is sent only when a roofing filter was saved; a failure in either command
        ' restores the saved state.
        If Not SendASCIICommand(strCenterCommand, 100, "Center IF shift", Nothing) OrElse
            (strSavedAutomaticFilterAsciiRoofing <> "" AndAlso
            Not SendASCIICommand("RF02;", 100, "Select 3 kHz roofing filter", Nothing)) Then
            RestoreAutomaticFilterState()
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the first width in intWidths that is at least the requested width, with intFirstCode
    ''' plus its index as the code; the widths must be in ascending order for this to be the
    ''' smallest fit. For example {1800, 2400, 3000} with first code 10 and a request of 2000 gives
    ''' code 11 and width 2400.
    ''' </summary>
    Private Function TryGetSmallestAutomaticFilterStep(intRequestedWidth As Integer, intWidths() As Integer,
        intFirstCode As Integer, ByRef intCode As Integer, ByRef intActualWidth As Integer) As Boolean
        intCode = -1
        intActualWidth = 0

        For I As Integer = 0 To intWidths.Length - 1
            If intWidths(I) >= intRequestedWidth Then
                intCode = intFirstCode + I
                intActualWidth = intWidths(I)
                Return True
            End If
        Next

        ' No wide enough step, or an empty table, leaves the code at -1 and the width at 0.
        Return False
    End Function
End Class

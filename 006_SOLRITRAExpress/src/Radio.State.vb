' Radio members in this file: the event delegates, the radio log, and the saving and restoring of
' the radio's own settings around a session.
Imports System.IO

Public Delegate Sub RadioCommandEventHandler(bytCommand() As Byte)
Public Delegate Sub RadioResponseEventHandler(bytResponse() As Byte)
Public Delegate Sub RadioResponseRequestEventHandler()
Public Delegate Sub ChannelBandwidthRequestEventHandler(ByRef intBandwidth As Integer)

Partial Public Class Radio

    ''' <summary>
    ''' Adds a line to the daily radio log when radio command logging is on.
    ''' </summary>
    Private Sub RadioLog(strText As String)
        If Not Globals.blnLogRadioCommands Then Exit Sub
        SyncLock objLogLock
            Try
                File.AppendAllText(strLogsDirectory & "Radio " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log", TimestampEx() & " " & strText.Trim & vbCrLf)
            Catch
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Shows bytes as two-digit hex values separated by spaces, for example "FE FE 94 E0 03 FD".
    ''' </summary>
    Private Function FormatHexBytes(bytData() As Byte) As String
        If bytData Is Nothing Then Return ""
        Return BitConverter.ToString(bytData).Replace("-", " ")
    End Function

    ''' <summary>
    ''' Reads the settings a session changes (frequency, mode, data state) from the radio models
    ''' that have a save routine, once after the control port opens.
    ''' </summary>
    Private Sub SaveRadioState()
        If strModel = "Icom HF Marine Radios" Or strModel.StartsWith("Icom M80") Then
            blnIcomMarineSavedState = SaveIcomMarineState()
        ElseIf IsIcom7300Family(strModel) Then
            SaveIcom7300State()
        ElseIf strModel = "Icom 7610" Then
            SaveIcom7610State()
        ElseIf strModel = "Icom IC-F8101" Then
            SaveIcomF8101State()
        ElseIf strModel.StartsWith("Icom") Then
            ReadFrequency()
            ReadOperatingMode()
            ReadDigitalState()
        ElseIf strModel = "Yaesu FT-891" Then
            SaveYaesuFT891State()
        ElseIf strModel = "Yaesu FT-991" Then
            SaveYaesuFT991State()
        ElseIf strModel = "Yaesu FT-991/A" Then
            SaveYaesuFT991AState()
        ElseIf strModel = "Yaesu FTDX10" Then
            SaveYaesuFTdx10State()
        ElseIf strModel = "Yaesu FTDX101D/MP" Then
            SaveYaesuFTdx101State()
        ElseIf strModel = "Yaesu FT-710" Then
            SaveYaesuFT710State()
        End If
        blnSavedRadioState = True
    End Sub

    ''' <summary>
    ''' Puts back the filter settings and then the radio settings that SaveRadioState read.
    ''' </summary>
    Public Sub RestoreRadioState()
        RestoreAutomaticFilterState()
        If strModel = "Icom HF Marine Radios" Or strModel.StartsWith("Icom M80") Then
            If blnIcomMarineSavedState Then RestoreIcomMarineRadioState()
        ElseIf IsIcom7300Family(strModel) Then
            RestoreIcom7300State()
        ElseIf strModel = "Icom 7610" Then
            RestoreIcom7610State()
        ElseIf strModel = "Icom IC-F8101" Then
            RestoreIcomF8101State()
        ElseIf strModel.StartsWith("Icom") Then
            RestoreOperatingMode()
            RestoreDigitalState()
            RestoreFrequency()
        ElseIf strModel.StartsWith("Yaesu") Then
            RestoreYaesuState()
        End If
        blnSavedRadioState = False
    End Sub

    ''' <summary>
    ''' Sends back the filter width, shift, shape and roofing settings that SaveAutomaticFilterState
    ''' read; the ASCII replies saved there are the commands that set them again.
    ''' </summary>
    Private Sub RestoreAutomaticFilterState()
        If Not blnAutomaticFilterStateSaved Then Exit Sub
        blnAutomaticFilterStateSaved = False

        If IsAutomaticFilterAsciiModel(strModel) Then
            If strSavedAutomaticFilterAsciiControlMode <> "" Then SendASCIICommand(strSavedAutomaticFilterAsciiControlMode, 100, "Restore filter control style", Nothing)
            If strSavedAutomaticFilterAsciiNarrow <> "" Then SendASCIICommand(strSavedAutomaticFilterAsciiNarrow, 100, "Restore NARROW state", Nothing)
            If strSavedAutomaticFilterAsciiWidth <> "" Then SendASCIICommand(strSavedAutomaticFilterAsciiWidth, 100, "Restore filter width", Nothing)
            If strSavedAutomaticFilterAsciiPbt <> "" Then SendASCIICommand(strSavedAutomaticFilterAsciiPbt, 100, "Restore filter shift", Nothing)
            If strSavedAutomaticFilterAsciiRoofing <> "" Then SendASCIICommand(strSavedAutomaticFilterAsciiRoofing, 100, "Restore roofing filter", Nothing)
            If strModel = "Kenwood TS-890S" AndAlso strSavedAutomaticFilterAsciiRoofingFilters IsNot Nothing Then
                For I As Integer = 0 To strSavedAutomaticFilterAsciiRoofingFilters.Length - 1
                    SendASCIICommand(strSavedAutomaticFilterAsciiRoofingFilters(I), 100, "Restore roofing filter", Nothing)
                    SendASCIICommand(strSavedAutomaticFilterAsciiShapes(I), 100, "Restore receive-filter shape", Nothing)
                Next
            End If
        Else
            SendAutomaticFilterCommand(26, GetIcomAutomaticFilterWidthSubcommand(), New Byte() {bytSavedAutomaticFilterWidth}, "Restore FIL1 width")
            SendAutomaticFilterCommand(20, 7, bytSavedAutomaticFilterPbtInner, "Restore inner Twin PBT")
            SendAutomaticFilterCommand(20, 8, bytSavedAutomaticFilterPbtOuter, "Restore outer Twin PBT")
            Dim bytFilterShapeSetting As Byte
            Dim intFilterShapeControl As Integer
            If blnAutomaticFilterShapeSaved AndAlso TryGetIcomAutomaticFilterShapeCommand(bytFilterShapeSetting, intFilterShapeControl) Then
                SendAutomaticFilterCommand(bytFilterShapeSetting, intFilterShapeControl, New Byte() {bytSavedAutomaticFilterShape}, "Restore FIL1 filter shape")
            End If
        End If
        RadioLog("Restored automatic filter settings")
    End Sub

    ''' <summary>
    ''' The settings-file section of the current session type, the same mapping WriteRadioSettings uses.
    ''' </summary>
    Friend Shared Function GetSessionType() As String
        If strCurrentSession.StartsWith("Vara") Or strCurrentSession.StartsWith("Mercury") Or strCurrentSession.StartsWith("Ultra") Then
            Return "Vara"
        ElseIf strCurrentSession.StartsWith("Ardop") Then
            Return "Ardop"
        ElseIf strCurrentSession.StartsWith("Timewave PK-Link") Or strCurrentSession.ToUpper.StartsWith("PK-LINK") Then
            Return "TwArdop TNC"
        ElseIf strCurrentSession.StartsWith("Packet") Then
            Return "Packet"
        ElseIf strCurrentSession.StartsWith("Pactor") Then
            Return "Pactor"
        ElseIf strCurrentSession.StartsWith("Robust Packet") Then
            Return "Robust PR"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Automatic filter width needs a control port and a model with filter save and set commands.
    ''' </summary>
    Private Function SupportsAutomaticFilterWidth(strRadioModel As String, blnDigital As Boolean, strPort As String) As Boolean
        If strPort = "" Or strPort = "None" Then Return False
        Select Case strRadioModel
            Case "Icom 7100", "Icom 7200", "Icom 7300", "Icom 7300MK2", "Icom 7600", "Icom 7610", "Icom 9100"
                Return True
        End Select
        Return IsAutomaticFilterAsciiModel(strRadioModel)
    End Function

    ''' <summary>
    ''' Enables the automatic filter width controls for the model and port shown on the form.
    ''' </summary>
    Private Sub UpdateAutomaticFilterControls()
        Dim blnSupported As Boolean = SupportsAutomaticFilterWidth(cmbModel.Text, rdoUSBDigital.Checked, cmbControlPort.Text)
        chkAutoRadioFilterWidth.Enabled = blnSupported
        lblAutoRadioFilterWidth.Enabled = blnSupported And chkAutoRadioFilterWidth.Checked
        txtAutoRadioFilterExtraWidth.Enabled = blnSupported And chkAutoRadioFilterWidth.Checked
    End Sub

    ''' <summary>
    ''' The Micom frame format is not in the program, so a Micom radio is tuned by hand: this logs
    ''' the dial frequency the session wants, then waits for the radio's acknowledgement (SizeofACK
    ''' bytes collected in bytMicomRcv) until MiTimer pops, and logs whether the radio answered.
    ''' </summary>
    Private Sub ProcessMicom(intHertz As Integer)
        RadioLog("Micom radio: set dial frequency by hand to " & ((intHertz - intOffset) / 1000).ToString("0.000") & " kHz")
        SyncLock objMiTimerLock
            If intMiTimerClosing = 1 Then Exit Sub
            If MiTimer Is Nothing Then MiTimer = New System.Timers.Timer(1000) With {.AutoReset = False}
            intMicomRcvIndex = 0
            Timer2Popped = False
            MiTimer.Stop()
            MiTimer.Start()
        End SyncLock
        Do While Not Timer2Popped AndAlso intMicomRcvIndex < SizeofACK
            Application.DoEvents()
            Threading.Thread.Sleep(15)
        Loop
        If intMicomRcvIndex >= SizeofACK Then
            RadioLog("Micom radio acknowledged")
        Else
            RadioLog("Micom radio did not answer")
        End If
    End Sub

    ''' <summary>
    ''' Ends the wait for a Micom acknowledgement; once the radio is closing it does nothing.
    ''' </summary>
    Private Sub MiTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles MiTimer.Elapsed
        If Threading.Interlocked.CompareExchange(intMiTimerClosing, 0, 0) = 1 Then Exit Sub
        Timer2Popped = True
    End Sub

End Class

Partial Public Module Globals

    ''' <summary>
    ''' The radio model and control port set up for the current session type, or "" when no radio
    ''' is set up (model Manual).
    ''' </summary>
    Public Function GetRadioDescription() As String
        Dim strSection As String = Radio.GetSessionType()
        Dim strModel As String = objINIFile.GetString(strSection, "Model", "Manual")
        If strModel = "" Or strModel = "Manual" Then Return ""
        Return strModel & " radio, control port " & objINIFile.GetString(strSection, "Control Port", "None")
    End Function

End Module

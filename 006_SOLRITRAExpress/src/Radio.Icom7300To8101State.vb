Option Compare Text

Imports System.Threading
Imports System.IO.Ports
Imports Ionic.Zip
Imports System.Net.Mail
Imports nsoftware

Partial Public Class Radio
    Inherits System.Windows.Forms.Form

#Region "Icom Radio State Save/Restore"

    ''' <summary>
    ''' Four reads run in a fixed order through ReadIcom7300State: frequency, operating mode, DATA
    ''' mode, then modulation source. Each read passes its expected command prefix. All earlier
    ''' results are cleared first, so a value from an earlier session cannot be restored. The method
    ''' returns True when at least one setting was verified.
    ''' </summary>
    Private Function SaveIcom7300State() As Boolean

        ' Validate and save the restorable Icom IC-7300 state. Each state
        ' section is independent so a malformed or unsupported reply does not
        ' prevent other valid settings from being restored.
        blnIcom7300SavedState = False
        blnIcom7300FrequencySaved = False
        blnIcom7300OperatingModeSaved = False
        blnIcom7300DigitalStateSaved = False
        blnIcom7300MuxSaved = False
        bytSavedIcom7300Frequency = Nothing
        bytSavedIcom7300Mode = &HFF
        bytSavedIcom7300ModeFilter = &HFF
        bytSavedIcom7300DataMode = &HFF
        bytSavedIcom7300DataFilter = &HFF
        ' The modulation category is chosen before any read and kept in a field, so the later
        ' restore writes the same category that was read.
        bytSavedIcom7300MuxCategory = GetIcom7300MuxCategory(blnUSBDigital)
        bytSavedIcom7300Mux = &HFF

        Dim bytAddress As Byte
        ' An unparsable address returns False before any flag is set, so there is nothing to
        ' restore.
        If Not TryGetIcom7300Address(bytAddress, "state save") Then Return False

        Dim strReply() As String
        Dim bytCommand() As Byte

        ' Save the current operating frequency.
        strReply = Nothing
        ' The frame is the FE FE preamble, the radio address, E0, the command, then the FD
        ' terminator. The reply is split into tokens in the same layout, so the data starts at
        ' token 5, after FE, FE, the two address tokens and the command.
        bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H3, &HFD}
        If ReadIcom7300State(bytCommand, "03", "Read " & strModel & " frequency", strReply) Then
            Dim bytFrequency(4) As Byte
            Dim blnParsedFrequency As Boolean = True
            ' Tokens 5 through 9 are the five frequency bytes. An unparsable token drops only the
            ' frequency; the later sections still run.
            For i = 0 To 4
                If Not TryParseIcomHexByte(strReply(i + 5), bytFrequency(i)) Then
                    blnParsedFrequency = False
                    Exit For
                End If
            Next
            If blnParsedFrequency AndAlso IsIcom7300RestorableFrequency(bytFrequency) Then
                bytSavedIcom7300Frequency = bytFrequency
                blnIcom7300FrequencySaved = True
            Else
                LogIcom7300StateSaveFailure("frequency", "the reply was malformed or outside the documented format.")
            End If
        Else
            LogIcom7300StateSaveFailure("frequency", "the radio did not return a valid reply.")
        End If

        ' Save the current operating mode and filter.
        bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H4, &HFD}
        ' The operating-mode reply carries the mode at token 5 and its filter at token 6.
        If ReadIcom7300State(bytCommand, "04", "Read " & strModel & " operating mode", strReply) Then
            Dim bytMode As Byte
            Dim bytModeFilter As Byte
            If TryParseIcomHexByte(strReply(5), bytMode) AndAlso TryParseIcomHexByte(strReply(6), bytModeFilter) AndAlso IsIcom7300RestorableMode(bytMode, bytModeFilter) Then
                bytSavedIcom7300Mode = bytMode
                bytSavedIcom7300ModeFilter = bytModeFilter
                blnIcom7300OperatingModeSaved = True
            Else
                LogIcom7300StateSaveFailure("operating mode", "the reply contained an unknown mode or filter.")
            End If
        Else
            LogIcom7300StateSaveFailure("operating mode", "the radio did not return a valid reply.")
        End If

        ' Save the DATA mode and its filter.
        bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H6, &HFD}
        ' The command here is two bytes (1A 06), so the data moves one place along: DATA mode at
        ' token 6 and its filter at token 7.
        If ReadIcom7300State(bytCommand, "1A06", "Read " & strModel & " DATA mode", strReply) Then
            Dim bytDataMode As Byte
            Dim bytDataModeFilter As Byte
            If TryParseIcomHexByte(strReply(6), bytDataMode) AndAlso TryParseIcomHexByte(strReply(7), bytDataModeFilter) AndAlso IsIcom7300RestorableDataState(bytDataMode, bytDataModeFilter) Then
                bytSavedIcom7300DataMode = bytDataMode
                bytSavedIcom7300DataFilter = bytDataModeFilter
                blnIcom7300DigitalStateSaved = True
            Else
                LogIcom7300StateSaveFailure("DATA mode", "the reply contained an invalid DATA mode and filter combination.")
            End If
        Else
            LogIcom7300StateSaveFailure("DATA mode", "the radio did not return a valid reply.")
        End If

        ' Save the transmit modulation source for the selected category.
        bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H5, &H0, bytSavedIcom7300MuxCategory, &HFD}
        ' The expected prefix is built from the category. Hex(&H67) gives "67", so the pattern
        ' becomes "1A050067". The source value is token 8, after FE, FE, two addresses, 1A, 05, 00
        ' and the category.
        Dim strMuxRead As String = "1A0500" & Hex(bytSavedIcom7300MuxCategory)
        ' Categories &H67 and &H85 are labelled DATA modulation in the logs, and any other
        ' category is labelled DATA OFF. Only the label changes; the command uses whatever
        ' category was chosen.
        Dim strMuxDescription As String = If(bytSavedIcom7300MuxCategory = &H67 OrElse bytSavedIcom7300MuxCategory = &H85, "DATA modulation", "DATA OFF modulation")
        If ReadIcom7300State(bytCommand, strMuxRead, "Read " & strModel & " " & strMuxDescription, strReply) Then
            Dim bytMux As Byte
            If TryParseIcomHexByte(strReply(8), bytMux) AndAlso IsIcom7300RestorableMux(bytMux) Then
                bytSavedIcom7300Mux = bytMux
                blnIcom7300MuxSaved = True
            Else
                LogIcom7300StateSaveFailure(strMuxDescription, "the reply contained an unknown source.")
            End If
        Else
            LogIcom7300StateSaveFailure(strMuxDescription, "the radio did not return a valid reply.")
        End If

        ' Example: if only the mode and DATA mode verified, this is True. Restore then sends those
        ' two settings and skips the frequency and modulation source.
        blnIcom7300SavedState = blnIcom7300FrequencySaved OrElse blnIcom7300OperatingModeSaved OrElse blnIcom7300DigitalStateSaved OrElse blnIcom7300MuxSaved
        If blnIcom7300SavedState Then
            RadioLog("Finished saving verified " & strModel & " radio state")
            Return True
        End If

        ' When nothing was saved, every flag stays False, so RestoreIcom7300State returns at once.
        Globals.EventsLog("No verified " & strModel & " radio state was saved; the session will continue without restoration.", True)
        Return False
    End Function

    ''' <summary>
    ''' Each setting is sent only if its flag is set and its stored value passes the same check used
    ''' at save time. A failed send is logged and the remaining settings are still tried. Nothing
    ''' here clears the saved flags, so a second call sends the same values again.
    ''' </summary>
    Private Sub RestoreIcom7300State()

        ' Restore only verified settings captured by SaveIcom7300State:
        ' operating mode, DATA mode, modulation source, then frequency.
        If Not blnIcom7300SavedState Then Return

        Dim bytAddress As Byte
        ' The address is parsed again here. If it has become unparsable since the save, the whole
        ' restore is skipped with a log entry.
        If Not TryGetIcom7300Address(bytAddress, "state restore") Then Return

        Dim bytCommand() As Byte

        If blnIcom7300OperatingModeSaved AndAlso IsIcom7300RestorableMode(bytSavedIcom7300Mode, bytSavedIcom7300ModeFilter) Then
            ' Command 06 writes back the mode and filter exactly as command 04 returned them.
            bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H6, bytSavedIcom7300Mode, bytSavedIcom7300ModeFilter, &HFD}
            If Not SendHybridCommand(bytCommand, -1, "Restore " & strModel & " operating mode") Then
                Globals.EventsLog("Unable to restore the " & strModel & " operating mode.", True)
            End If
        End If

        If blnIcom7300DigitalStateSaved AndAlso IsIcom7300RestorableDataState(bytSavedIcom7300DataMode, bytSavedIcom7300DataFilter) Then
            bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H6, bytSavedIcom7300DataMode, bytSavedIcom7300DataFilter, &HFD}
            If Not SendHybridCommand(bytCommand, -1, "Restore " & strModel & " DATA mode") Then
                Globals.EventsLog("Unable to restore the " & strModel & " DATA mode.", True)
            End If
        End If

        If blnIcom7300MuxSaved AndAlso IsIcom7300MuxCategory(bytSavedIcom7300MuxCategory) AndAlso IsIcom7300RestorableMux(bytSavedIcom7300Mux) Then
            ' The write uses the same 1A 05 00 category prefix as the read, with the saved source
            ' added before FD.
            bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H5, &H0, bytSavedIcom7300MuxCategory, bytSavedIcom7300Mux, &HFD}
            If Not SendHybridCommand(bytCommand, -1, "Restore " & strModel & " modulation source") Then
                Globals.EventsLog("Unable to restore the " & strModel & " modulation source.", True)
            End If
        End If

        ' Frequency is written last, in the order the method's own comment gives. Command 05 sends
        ' the five bytes in the order they were read.
        If blnIcom7300FrequencySaved AndAlso IsIcom7300RestorableFrequency(bytSavedIcom7300Frequency) Then
            bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H5, bytSavedIcom7300Frequency(0), bytSavedIcom7300Frequency(1), bytSavedIcom7300Frequency(2), bytSavedIcom7300Frequency(3), bytSavedIcom7300Frequency(4), &HFD}
            If Not SendHybridCommand(bytCommand, -1, "Restore " & strModel & " frequency") Then
                Globals.EventsLog("Unable to restore the " & strModel & " frequency.", True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Parses strIcomAddress as one hex byte. On failure it logs which operation was skipped and
    ''' the text that could not be parsed, then returns False.
    ''' </summary>
    Private Function TryGetIcom7610Address(ByRef bytAddress As Byte, ByVal strOperation As String) As Boolean

        If TryParseIcomHexByte(strIcomAddress, bytAddress) Then Return True
        Globals.EventsLog("The Icom 7610 " & strOperation & " was skipped because '" & strIcomAddress & "' is not a valid CI-V address.", True)
        Return False

    End Function

    Private Function IsIcom7610RestorableFrequency(ByVal bytFrequency() As Byte) As Boolean

        ' Validate the IC-7610 five-byte BCD frequency reply before it is
        ' trusted for restore.
        If bytFrequency Is Nothing OrElse bytFrequency.Length <> 5 Then Return False
        ' Every byte must pass IsIcomPackedBcdByte and the fifth must be &H00. For example,
        ' 00,50,07,14,00 passes, while a fifth byte of &H01 fails.
        For i = 0 To 4
            If Not IsIcomPackedBcdByte(bytFrequency(i)) Then Return False
        Next
        Return bytFrequency(4) = &H0

    End Function

    Private Function IsIcom7610RestorableMode(ByVal bytMode As Byte, ByVal bytFilter As Byte) As Boolean

        ' The filter must be 1 to 3 and the mode must be in the fixed list. (&H1,&H2) passes;
        ' (&H6,&H1) fails because &H6 is not listed; (&H1,&H0) fails on the filter.
        If bytFilter < 1 OrElse bytFilter > 3 Then Return False
        Select Case bytMode
            Case &H0, &H1, &H2, &H3, &H4, &H5, &H7, &H8, &H12, &H17
                Return True
            Case Else
                Return False
        End Select

    End Function

    Private Function IsIcom7610RestorableDataState(ByVal bytDataMode As Byte, ByVal bytFilter As Byte) As Boolean

        ' DATA mode 0 must come with filter 0, and DATA modes 1 to 3 need filter 1 to 3. (0,0) and
        ' (2,3) pass; (0,1), (1,0) and (4,1) fail.
        If bytDataMode = &H0 Then Return bytFilter = &H0
        Return bytDataMode >= &H1 AndAlso bytDataMode <= &H3 AndAlso bytFilter >= &H1 AndAlso bytFilter <= &H3

    End Function

    Private Function IsIcom7610RestorableMux(ByVal bytMux As Byte) As Boolean

        ' Byte is unsigned, so only 0 through 5 pass.
        Return bytMux <= &H5

    End Function

    Private Function IsIcom7610ResponseAddressedToController(ByVal strReply() As String) As Boolean

        ' A frame passes only if it has at least six tokens, begins FE FE, ends FD, has E0 as
        ' token 2 and the configured address as token 3. With strIcomAddress "98",
        ' "FE,FE,E0,98,03,FD" passes. An unparsable configured address makes every frame fail.
        If strReply Is Nothing OrElse strReply.Length < 6 Then Return False
        If strReply(0) <> "FE" OrElse strReply(1) <> "FE" OrElse strReply(strReply.Length - 1) <> "FD" Then Return False
        Dim bytSource, bytDestination, bytControllerAddress As Byte
        If Not TryParseIcomHexByte(strReply(2), bytSource) OrElse _
                Not TryParseIcomHexByte(strReply(3), bytDestination) OrElse _
                Not TryParseIcomHexByte(strIcomAddress, bytControllerAddress) Then Return False
        Return bytSource = &HE0 AndAlso bytDestination = bytControllerAddress

    End Function

    ''' <summary>
    ''' Sends one read, waits up to 1000 ms checking every 20 ms, and returns the reply split into
    ''' tokens. A failed send, a rejection or a timeout returns False and leaves strReply as
    ''' Nothing.
    ''' </summary>
    Private Function ReadIcom7610State(ByVal bytCommand() As Byte, ByVal strExpectedResponse As String, ByVal strDescription As String, ByRef strReply() As String) As Boolean

        ' Clearing both responses and the rejection flag before the send stops a reply or
        ' rejection left from an earlier read from ending this wait.
        strReply = Nothing
        strControlResponse = ""
        strMuxStateResponse = ""
        strIcom7610ExpectedResponse = strExpectedResponse
        blnIcom7610CommandRejected = False
        blnReadingIcomState = True

        ' On a failed send, the reading flag and expected pattern are reset at once, so later
        ' traffic is not taken as this read's reply.
        If Not SendHybridCommand(bytCommand, 0, strDescription) Then
            blnReadingIcomState = False
            strIcom7610ExpectedResponse = ""
            Return False
        End If

        Dim objStartTime As DateTime = Now
        ' Nothing in this method changes strMuxStateResponse or the rejection flag during the
        ' loop. An early exit therefore depends on them being set while blnReadingIcomState is
        ' True; otherwise the loop runs the full second. The loop blocks the calling thread.
        Do Until Now.Subtract(objStartTime).TotalMilliseconds >= 1000 OrElse strMuxStateResponse <> "" OrElse blnIcom7610CommandRejected
            Thread.Sleep(20)
        Loop

        blnReadingIcomState = False
        strIcom7610ExpectedResponse = ""
        ' A rejection wins over a reply: if both happened, the read returns False.
        If blnIcom7610CommandRejected OrElse strMuxStateResponse = "" Then Return False

        ' Example: "FE,FE,E0,98,04,01,02,FD" becomes eight tokens. Callers index this array
        ' directly by position.
        strReply = strMuxStateResponse.Split(","c)
        Return True

    End Function

    Private Sub LogIcom7610StateSaveFailure(ByVal strSetting As String, ByVal strReason As String)

        ' The message matches the per-setting flag staying False, so this setting will be skipped
        ' on restore.
        Globals.EventsLog("Unable to save the Icom 7610 " & strSetting & ": " & strReason & " It will not be restored.", True)
    End Sub

    ''' <summary>
    ''' Works like SaveIcom7300State, with each section independent. The IC-7610 reads both fixed
    ''' modulation categories, &amp;H91 for DATA OFF and &amp;H92 for DATA1, making five reads in
    ''' all. It returns True when any setting was verified.
    ''' </summary>
    Private Function SaveIcom7610State() As Boolean

        ' Everything is reset first, so a failed read cannot leave a value from an earlier session
        ' marked as saved.
        blnIcom7610SavedState = False
        blnIcom7610FrequencySaved = False
        blnIcom7610OperatingModeSaved = False
        blnIcom7610DigitalStateSaved = False
        blnIcom7610DataOffMuxSaved = False
        blnIcom7610Data1MuxSaved = False
        bytSavedIcom7610Frequency = Nothing
        bytSavedIcom7610Mode = &HFF
        bytSavedIcom7610ModeFilter = &HFF
        bytSavedIcom7610DataMode = &HFF
        bytSavedIcom7610DataFilter = &HFF
        bytSavedIcom7610DataOffMux = &HFF
        bytSavedIcom7610Data1Mux = &HFF

        Dim bytAddress As Byte
        ' An unparsable address ends the save before any read, and every flag stays False.
        If Not TryGetIcom7610Address(bytAddress, "state save") Then Return False

        Dim strReply() As String

        ' Save the current operating frequency.
        strReply = Nothing
        Dim bytCommand() As Byte = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H3, &HFD}
        If ReadIcom7610State(bytCommand, "03", "Read IC-7610 frequency", strReply) Then
            Dim bytFrequency(4) As Byte
            Dim blnParsedFrequency As Boolean = True
            For i = 0 To 4
                If Not TryParseIcomHexByte(strReply(i + 5), bytFrequency(i)) Then
                    blnParsedFrequency = False
                    Exit For
                End If
            Next
            If blnParsedFrequency AndAlso IsIcom7610RestorableFrequency(bytFrequency) Then
                bytSavedIcom7610Frequency = bytFrequency
                blnIcom7610FrequencySaved = True
            Else
                LogIcom7610StateSaveFailure("frequency", "the reply was malformed or outside the documented format.")
            End If
        Else
            LogIcom7610StateSaveFailure("frequency", "the radio did not return a valid reply.")
        End If

        ' Save the current operating mode and filter.
        bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H4, &HFD}
        ' Reply layout is the same as for the IC-7300: mode at token 5, filter at token 6.
        If ReadIcom7610State(bytCommand, "04", "Read IC-7610 operating mode", strReply) Then
            Dim bytMode As Byte
            Dim bytModeFilter As Byte
            If TryParseIcomHexByte(strReply(5), bytMode) AndAlso TryParseIcomHexByte(strReply(6), bytModeFilter) AndAlso IsIcom7610RestorableMode(bytMode, bytModeFilter) Then
                bytSavedIcom7610Mode = bytMode
                bytSavedIcom7610ModeFilter = bytModeFilter
                blnIcom7610OperatingModeSaved = True
            Else
                LogIcom7610StateSaveFailure("operating mode", "the reply contained an unknown mode or filter.")
            End If
        Else
            LogIcom7610StateSaveFailure("operating mode", "the radio did not return a valid reply.")
        End If

        ' Save the DATA mode and its filter.
        bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H6, &HFD}
        If ReadIcom7610State(bytCommand, "1A06", "Read IC-7610 DATA mode", strReply) Then
            Dim bytDataMode As Byte
            Dim bytDataModeFilter As Byte
            If TryParseIcomHexByte(strReply(6), bytDataMode) AndAlso TryParseIcomHexByte(strReply(7), bytDataModeFilter) AndAlso IsIcom7610RestorableDataState(bytDataMode, bytDataModeFilter) Then
                bytSavedIcom7610DataMode = bytDataMode
                bytSavedIcom7610DataFilter = bytDataModeFilter
                blnIcom7610DigitalStateSaved = True
            Else
                LogIcom7610StateSaveFailure("DATA mode", "the reply contained an unknown DATA mode or filter.")
            End If
        Else
            LogIcom7610StateSaveFailure("DATA mode", "the radio did not return a valid reply.")
        End If

        ' Save the two transmit modulation-source settings (DATA OFF and DATA1).
        bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H5, &H0, &H91, &HFD}
        ' The source is token 8, after FE, FE, two addresses, 1A, 05, 00 and 91.
        If ReadIcom7610State(bytCommand, "1A050091", "Read IC-7610 DATA OFF modulation", strReply) Then
            Dim bytMux As Byte
            If TryParseIcomHexByte(strReply(8), bytMux) AndAlso IsIcom7610RestorableMux(bytMux) Then
                bytSavedIcom7610DataOffMux = bytMux
                blnIcom7610DataOffMuxSaved = True
            Else
                LogIcom7610StateSaveFailure("DATA OFF modulation", "the reply contained an unknown source.")
            End If
        Else
            LogIcom7610StateSaveFailure("DATA OFF modulation", "the radio did not return a valid reply.")
        End If

        bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H5, &H0, &H92, &HFD}
        ' The DATA1 read is independent of the DATA OFF result, so a failure above does not stop
        ' it.
        If ReadIcom7610State(bytCommand, "1A050092", "Read IC-7610 DATA1 modulation", strReply) Then
            Dim bytMux As Byte
            If TryParseIcomHexByte(strReply(8), bytMux) AndAlso IsIcom7610RestorableMux(bytMux) Then
                bytSavedIcom7610Data1Mux = bytMux
                blnIcom7610Data1MuxSaved = True
            Else
                LogIcom7610StateSaveFailure("DATA1 modulation", "the reply contained an unknown source.")
            End If
        Else
            LogIcom7610StateSaveFailure("DATA1 modulation", "the radio did not return a valid reply.")
        End If

        ' Example: if only the DATA1 source verified, this is True, and restore sends only that
        ' setting.
        blnIcom7610SavedState = blnIcom7610FrequencySaved OrElse blnIcom7610OperatingModeSaved OrElse blnIcom7610DigitalStateSaved OrElse blnIcom7610DataOffMuxSaved OrElse blnIcom7610Data1MuxSaved
        If blnIcom7610SavedState Then
            RadioLog("Finished saving verified Icom 7610 radio state")
            Return True
        End If

        Globals.EventsLog("No verified Icom 7610 radio state was saved; the session will continue without restoration.", True)
        Return False
    End Function

    ''' <summary>
    ''' Restore order is operating mode, DATA mode, DATA OFF source, DATA1 source, then frequency
    ''' last. Each value is checked again before it is sent. A failed send is logged and the rest
    ''' continue; the saved flags are left as they are.
    ''' </summary>
    Private Sub RestoreIcom7610State()

        If Not blnIcom7610SavedState Then Return

        Dim bytAddress As Byte
        If Not TryGetIcom7610Address(bytAddress, "state restore") Then Return

        Dim bytCommand() As Byte

        If blnIcom7610OperatingModeSaved AndAlso IsIcom7610RestorableMode(bytSavedIcom7610Mode, bytSavedIcom7610ModeFilter) Then
            bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H6, bytSavedIcom7610Mode, bytSavedIcom7610ModeFilter, &HFD}
            If Not SendHybridCommand(bytCommand, -1, "Restore IC-7610 operating mode") Then
                Globals.EventsLog("Unable to restore the Icom 7610 operating mode.", True)
            End If
        End If

        If blnIcom7610DigitalStateSaved AndAlso IsIcom7610RestorableDataState(bytSavedIcom7610DataMode, bytSavedIcom7610DataFilter) Then
            bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H6, bytSavedIcom7610DataMode, bytSavedIcom7610DataFilter, &HFD}
            If Not SendHybridCommand(bytCommand, -1, "Restore IC-7610 DATA mode") Then
                Globals.EventsLog("Unable to restore the Icom 7610 DATA mode.", True)
            End If
        End If

        If blnIcom7610DataOffMuxSaved AndAlso IsIcom7610RestorableMux(bytSavedIcom7610DataOffMux) Then
            ' Category &H91 is written as a fixed value rather than stored, matching the fixed
            ' value used for the read.
            bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H5, &H0, &H91, bytSavedIcom7610DataOffMux, &HFD}
            If Not SendHybridCommand(bytCommand, -1, "Restore IC-7610 DATA OFF modulation") Then
                Globals.EventsLog("Unable to restore the Icom 7610 DATA OFF modulation source.", True)
            End If
        End If

        If blnIcom7610Data1MuxSaved AndAlso IsIcom7610RestorableMux(bytSavedIcom7610Data1Mux) Then
            bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H5, &H0, &H92, bytSavedIcom7610Data1Mux, &HFD}
            If Not SendHybridCommand(bytCommand, -1, "Restore IC-7610 DATA1 modulation") Then
                Globals.EventsLog("Unable to restore the Icom 7610 DATA1 modulation source.", True)
            End If
        End If

        If blnIcom7610FrequencySaved AndAlso IsIcom7610RestorableFrequency(bytSavedIcom7610Frequency) Then
            ' Frequency is written last with command 05, using the five bytes in the order they
            ' were read.
            bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H5, bytSavedIcom7610Frequency(0), bytSavedIcom7610Frequency(1), bytSavedIcom7610Frequency(2), bytSavedIcom7610Frequency(3), bytSavedIcom7610Frequency(4), &HFD}
            If Not SendHybridCommand(bytCommand, -1, "Restore IC-7610 frequency") Then
                Globals.EventsLog("Unable to restore the Icom 7610 frequency.", True)
            End If
        End If

    End Sub

    Private Function IsIcomF8101RestorableFrequency(ByVal bytFrequency() As Byte) As Boolean

        ' Accept only complete packed-BCD frequency fields that can be
        ' reproduced through the frequency-set command.
        If bytFrequency Is Nothing OrElse bytFrequency.Length <> 5 Then Return False
        ' Same rule as the IC-7610 check: every byte must pass IsIcomPackedBcdByte and the fifth
        ' must be &H00.
        For i = 0 To 4
            If Not IsIcomPackedBcdByte(bytFrequency(i)) Then Return False
        Next
        Return bytFrequency(4) = &H0

    End Function

    Private Function IsIcomF8101RestorableMode(ByVal bytMode() As Byte) As Boolean

        ' Restore only a two-byte mode value whose first byte is zero and whose
        ' second byte is one of the accepted mode values.
        If bytMode Is Nothing OrElse bytMode.Length <> 2 OrElse bytMode(0) <> &H0 Then Return False
        ' {&H0,&H19} passes; {&H1,&H19} fails on the first byte; {&H0,&H5} fails because &H5 is
        ' not listed.
        Select Case bytMode(1)
            Case &H0, &H1, &H2, &H3, &H4, &H18, &H19, &H20, &H21, &H22, &H23
                Return True
            Case Else
                Return False
        End Select

    End Function

    Private Function IsIcomF8101RestorableConnector(ByVal bytConnector() As Byte) As Boolean

        ' Modulation connector values must be 1 through 3.
        If bytConnector Is Nothing OrElse bytConnector.Length <> 2 Then Return False
        ' {0,2} passes; {0,0}, {0,4} and {1,2} fail.
        Return bytConnector(0) = &H0 AndAlso bytConnector(1) >= &H1 AndAlso bytConnector(1) <= &H3

    End Function

    Private Function IsIcomF8101ResponseAddressedToController(ByVal strReply() As String) As Boolean

        ' A state read must be a complete frame addressed from E0 to the
        ' configured CI-V address.
        If strReply Is Nothing OrElse strReply.Length < 6 Then Return False
        If strReply(0) <> "FE" OrElse strReply(1) <> "FE" OrElse strReply(strReply.Length - 1) <> "FD" Then Return False

        Dim bytSource, bytDestination, bytControllerAddress As Byte
        If Not TryParseIcomHexByte(strReply(2), bytSource) OrElse _
                Not TryParseIcomHexByte(strReply(3), bytDestination) OrElse _
                Not TryParseIcomHexByte(strIcomAddress, bytControllerAddress) Then Return False

        ' Same rule as IsIcom7610ResponseAddressedToController. An unparsable configured address
        ' rejects every frame.
        Return bytSource = &HE0 AndAlso bytDestination = bytControllerAddress

    End Function

    Private Function ReadIcomF8101State(ByVal bytCommand() As Byte, ByVal strExpectedResponse As String, ByVal strDescription As String, ByRef strReply() As String) As Boolean

        ' Send one state-read command, set the expected reply pattern, then
        ' wait up to one second for a reply or a rejection.

        strReply = Nothing
        strControlResponse = ""
        strMuxStateResponse = ""
        ' The IC-F8101 expected pattern has its own field. strMuxStateResponse, strControlResponse
        ' and blnReadingIcomState are shared with the IC-7610 reads, so only one read can be
        ' waiting at a time.
        strIcomF8101ExpectedResponse = strExpectedResponse
        blnIcomF8101CommandRejected = False
        blnReadingIcomState = True

        If Not SendHybridCommand(bytCommand, 0, strDescription) Then
            blnReadingIcomState = False
            strIcomF8101ExpectedResponse = ""
            Return False
        End If

        Dim objStartTime As DateTime = Now
        ' Same wait as ReadIcom7610State: up to 1000 ms, checked every 20 ms, ending early on a
        ' reply or a rejection.
        Do Until Now.Subtract(objStartTime).TotalMilliseconds >= 1000 OrElse strMuxStateResponse <> "" OrElse blnIcomF8101CommandRejected
            Thread.Sleep(20)
        Loop

        blnReadingIcomState = False
        strIcomF8101ExpectedResponse = ""

        If blnIcomF8101CommandRejected OrElse strMuxStateResponse = "" Then Return False

        strReply = strMuxStateResponse.Split(","c)
        Return True

    End Function

    ''' <summary>
    ''' Returns False so a caller can write Return IcomF8101StateSaveFailed(...) in one line.
    ''' Clearing the flag here means a partly filled set is never restored.
    ''' </summary>
    Private Function IcomF8101StateSaveFailed(ByVal strReason As String) As Boolean

        ' Log a save failure and continue without applying partial state.

        blnIcomF8101SavedState = False
        Globals.EventsLog("Unable to save the Icom IC-F8101 radio state: " & strReason & " The previous radio state will not be restored.", True)
        Return False

    End Function

    ''' <summary>
    ''' All-or-nothing: frequency, then mode, then connector, and the first failure stops the rest.
    ''' Arrays filled before a failure stay in place, but the flag stays False and restore checks
    ''' every value again.
    ''' </summary>
    Private Function SaveIcomF8101State() As Boolean

        blnIcomF8101SavedState = False
        bytSavedIcomFrequency = Nothing
        bytSavedIcomF8101Mode = Nothing
        bytSavedIcomF8101Connector = Nothing
        bytSavedIcomF8101ConnectorCategory = &HFF

        Dim bytAddress As Byte
        ' An address failure ends the save before any read is sent.
        If Not TryParseIcomHexByte(strIcomAddress, bytAddress) Then Return IcomF8101StateSaveFailed("the CI-V address is invalid.")

        Dim strReply() As String

        ' Save the current operating frequency.
        strReply = Nothing
        Dim bytCommand() As Byte = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H3, &HFD}
        If Not ReadIcomF8101State(bytCommand, "03", "Read IC-F8101 frequency", strReply) Then Return IcomF8101StateSaveFailed("the radio did not return its frequency.")

        Dim bytFrequency(4) As Byte
        For i = 0 To 4
            ' Tokens 5 through 9 hold the frequency. Any unparsable token aborts the whole save,
            ' not just the frequency.
            If Not TryParseIcomHexByte(strReply(i + 5), bytFrequency(i)) Then Return IcomF8101StateSaveFailed("the frequency reply was malformed.")
        Next
        If Not IsIcomF8101RestorableFrequency(bytFrequency) Then Return IcomF8101StateSaveFailed("the frequency reply was outside the documented format.")
        bytSavedIcomFrequency = bytFrequency

        ' The mode is read with 1A 34, and the reply carries its two bytes at tokens 6 and 7.
        bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H34, &HFD}
        If Not ReadIcomF8101State(bytCommand, "1A34", "Read IC-F8101 operating mode", strReply) Then Return IcomF8101StateSaveFailed("the radio did not return its operating mode.")

        Dim bytMode(1) As Byte
        If Not TryParseIcomHexByte(strReply(6), bytMode(0)) OrElse Not TryParseIcomHexByte(strReply(7), bytMode(1)) OrElse Not IsIcomF8101RestorableMode(bytMode) Then Return IcomF8101StateSaveFailed("the operating-mode reply was malformed or not restorable.")
        bytSavedIcomF8101Mode = bytMode

        ' If both flags are set, the digital category &H13 is chosen. If neither is set, the save
        ' fails here, after the frequency and mode were already read.
        If blnUSBDigital Then
            bytSavedIcomF8101ConnectorCategory = &H13
        ElseIf blnUSB Then
            bytSavedIcomF8101ConnectorCategory = &H8
        Else
            Return IcomF8101StateSaveFailed("no supported USB mode is selected.")
        End If

        ' The read is 1A 05 category 03. The reply pattern must follow the chosen category:
        ' "1A051303" for &H13 and "1A050803" for &H8. The connector bytes come back at tokens 8
        ' and 9.
        bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H5, bytSavedIcomF8101ConnectorCategory, &H3, &HFD}
        Dim strConnectorReplyPattern As String = If(bytSavedIcomF8101ConnectorCategory = &H13, "1A051303", "1A050803")
        If Not ReadIcomF8101State(bytCommand, strConnectorReplyPattern, "Read IC-F8101 modulation connector", strReply) Then Return IcomF8101StateSaveFailed("the radio did not return its modulation connector.")

        Dim bytConnector(1) As Byte
        If Not TryParseIcomHexByte(strReply(8), bytConnector(0)) OrElse Not TryParseIcomHexByte(strReply(9), bytConnector(1)) OrElse Not IsIcomF8101RestorableConnector(bytConnector) Then Return IcomF8101StateSaveFailed("the modulation-connector reply was malformed.")
        bytSavedIcomF8101Connector = bytConnector

        ' Set only after all three values passed their checks.
        blnIcomF8101SavedState = True
        RadioLog("Successfully saved the restorable Icom IC-F8101 radio state")
        Return True
    End Function

    Private Sub RestoreIcomF8101State()

        ' Restore mode and connector, then frequency last. Any incomplete
        ' saved set is ignored.

        If Not blnIcomF8101SavedState Then Return
        ' All three saved values and the category are checked again. If any fails, the flag is
        ' cleared so later calls return at once.
        If Not IsIcomF8101RestorableFrequency(bytSavedIcomFrequency) OrElse Not IsIcomF8101RestorableMode(bytSavedIcomF8101Mode) OrElse Not IsIcomF8101RestorableConnector(bytSavedIcomF8101Connector) OrElse (bytSavedIcomF8101ConnectorCategory <> &H8 AndAlso bytSavedIcomF8101ConnectorCategory <> &H13) Then
            Globals.EventsLog("The saved Icom IC-F8101 radio state is incomplete or invalid and will not be restored.", True)
            blnIcomF8101SavedState = False
            Return
        End If

        Dim bytAddress As Byte
        ' The address is parsed again, and if it fails the flag is cleared in the same way as an
        ' invalid saved set.
        If Not TryParseIcomHexByte(strIcomAddress, bytAddress) Then
            Globals.EventsLog("The saved Icom IC-F8101 radio state cannot be restored because the CI-V address is invalid.", True)
            blnIcomF8101SavedState = False
            Return
        End If

        Dim bytCommand() As Byte

        ' The mode is written with 1A 36, not the 1A 34 used to read it, followed by the two saved
        ' mode bytes.
        bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H36, bytSavedIcomF8101Mode(0), bytSavedIcomF8101Mode(1), &HFD}
        If Not SendHybridCommand(bytCommand, -1, "Restore IC-F8101 operating mode") Then Globals.EventsLog("Unable to restore the Icom IC-F8101 operating mode.", True)

        ' The connector write uses the saved category and the same 03 as the read, then the two
        ' saved connector bytes.
        bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H5, bytSavedIcomF8101ConnectorCategory, &H3, bytSavedIcomF8101Connector(0), bytSavedIcomF8101Connector(1), &HFD}
        If Not SendHybridCommand(bytCommand, -1, "Restore IC-F8101 modulation connector") Then Globals.EventsLog("Unable to restore the Icom IC-F8101 modulation connector.", True)

        ' The frequency is written with 1A 35, not the command 03 used to read it. A failed send
        ' is logged but the saved flag is not cleared.
        bytCommand = New Byte() {&HFE, &HFE, bytAddress, &HE0, &H1A, &H35, bytSavedIcomFrequency(0), bytSavedIcomFrequency(1), bytSavedIcomFrequency(2), bytSavedIcomFrequency(3), bytSavedIcomFrequency(4), &HFD}
        If Not SendHybridCommand(bytCommand, -1, "Restore IC-F8101 frequency") Then Globals.EventsLog("Unable to restore the Icom IC-F8101 frequency.", True)

    End Sub

#End Region

End Class

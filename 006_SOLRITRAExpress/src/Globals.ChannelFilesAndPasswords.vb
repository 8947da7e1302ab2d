Option Compare Text

Imports System.IO
Imports System.Threading
Imports TortatraInterop.Enumerations

Partial Public Module Globals
    ''' <summary>
    ''' Splits a pipe-delimited statistics line. It needs at least 8 fields: callsign, frequency,
    ''' successes, failures, three dates and a speed. The SNR count and total in fields 8 and 9 are
    ''' read only when 10 or more fields exist. Returns False, with the output left Nothing, if any
    ''' of the three counters is not an integer.
    ''' </summary>
    Public Function TryParseChannelStatsRecord(ByVal strLine As String, ByRef objChannelStats As ChannelStats) As Boolean
        Dim strParts() As String
        Dim intFrequency As Integer
        Dim intNumSuccess As Integer
        Dim intNumFail As Integer
        Dim intSNRcount As Integer
        Dim objStats As ChannelStats

        ' Cleared first so that every early False return leaves the caller holding Nothing rather
        ' than a stale object.
        objChannelStats = Nothing

        If strLine Is Nothing Then Return False
        strParts = strLine.Split("|"c)
        If strParts.Length < 8 Then Return False

        If Not Integer.TryParse(strParts(1), intFrequency) OrElse
                Not Integer.TryParse(strParts(2), intNumSuccess) OrElse
                Not Integer.TryParse(strParts(3), intNumFail) Then
            Return False
        End If

        intSNRcount = 0
        ' With exactly 9 fields, field 8 is never read and the SNR count stays 0. Only a 10-field
        ' line can fail here on a bad SNR count.
        If strParts.Length >= 10 AndAlso Not Integer.TryParse(strParts(8), intSNRcount) Then Return False

        objStats = New ChannelStats()
        objStats.strCallsign = strParts(0)
        objStats.intFrequency = intFrequency
        objStats.intNumSuccess = intNumSuccess
        objStats.intNumFail = intNumFail
        ' Unparseable dates fall back to 1 January 1990 instead of rejecting the record. Only the
        ' counters decide validity.
        objStats.dttLastCall = ParseNetworkDate(strParts(4), #1/1/1990#, "")
        objStats.dttLastSuccess = ParseNetworkDate(strParts(5), #1/1/1990#, "")
        objStats.dttLastFail = ParseNetworkDate(strParts(6), #1/1/1990#, "")
        ' The speed (and later the SNR total) goes through ConvertStringToDouble with the
        ' statistics file name, not through TryParse. A bad value here does not turn the result
        ' False.
        objStats.dblConnectionSpeed = ConvertStringToDouble(strParts(7), "StationStatistics.dat")
        If strParts.Length >= 10 Then
            objStats.intSNRcount = intSNRcount
            objStats.dblSNRtotal = ConvertStringToDouble(strParts(9), "StationStatistics.dat")
        End If
        ' Assigned only after every field is set, so callers never see a partly filled object.
        objChannelStats = objStats
        Return True

    End Function

    ''' <summary>
    ''' Runs the blocking server connect on a worker thread and polls for it on the UI thread.
    ''' Messages keep being pumped while it waits. Returns the connection, or Nothing if another
    ''' attempt is already running, the wait limit passes, or the program is closing.
    ''' </summary>
    Public Function ConnectToCMS(ByVal strHostAddress As String, ByVal intPort As Integer,
            ByVal blnSSL As Boolean, Optional ByVal intTimeout As Integer = 20) _
            As CMSconnection

        ' Connect to CMS server in its own thread
        ' Returns CMSConnection object (nothing if connection fails)

        Dim objConnectCMSManager As ConnectCMSArgs
        Dim dttAbort As Date

        ' Rejects overlapping attempts outright instead of queuing them. The caller gets Nothing
        ' exactly as it would for a failed connect.
        If thrConnectCMS IsNot Nothing AndAlso thrConnectCMS.IsAlive Then Return Nothing

        ' Only raises the timeout, never lowers it. With satellite-phone mode on, a caller's 20
        ' becomes the satellite value whenever that value is larger.
        If blnSatPhoneMode And intTimeout < intSatPhoneTimeout Then intTimeout = intSatPhoneTimeout

        objConnectCMSManager = New ConnectCMSArgs
        objConnectCMSManager.strHostAddress = strHostAddress
        objConnectCMSManager.intPort = intPort
        objConnectCMSManager.blnSSL = blnSSL
        objConnectCMSManager.intTimeout = intTimeout
        objConnectCMSManager.objCMSConnection = Nothing
        ' Set before the thread starts so the wait loop cannot see False before the worker has
        ' run. Only the worker clears it.
        objConnectCMSManager.blnConnectionPending = True

        thrConnectCMS = New Threading.Thread(AddressOf ConnectCMSThread)
        ' A background thread does not keep the process alive if the program exits while a connect
        ' is still blocked.
        thrConnectCMS.IsBackground = True
        thrConnectCMS.Priority = Threading.ThreadPriority.Normal
        thrConnectCMS.Start(objConnectCMSManager)

        ' Wait for the CMS thread to complete

        dttAbort = Date.UtcNow.AddSeconds(5 * intTimeout + 5)

        ' Polls every 100 ms and calls DoEvents so the form stays responsive. The deadline is 5 *
        ' timeout + 5 seconds. For example, the default 20 gives 105 seconds, well beyond the
        ' interop's own timeout.
        While objConnectCMSManager.blnConnectionPending And Date.UtcNow < dttAbort And Not blnProgramClosing
            Thread.Sleep(100)
            Application.DoEvents()
        End While

        ' A flag still pending means the deadline passed or the program is closing. The worker is
        ' aborted and the shared reference cleared so the next call is not blocked by it.
        If objConnectCMSManager.blnConnectionPending Or blnProgramClosing Then
            ' connection attempt failed
            Try
                ' Any exception from Abort is swallowed, so shutdown and timeout paths proceed
                ' even if the thread has already ended.
                thrConnectCMS.Abort()
            Catch
            End Try
            thrConnectCMS = Nothing
        End If

        ' Holds whatever the worker stored. After a timeout this is normally Nothing, because the
        ' worker never reached its assignment.
        ConnectToCMS = objConnectCMSManager.objCMSConnection

    End Function

    ''' <summary>
    ''' Worker body for ConnectToCMS. It receives the shared ConnectCMSArgs object and reports back
    ''' only through its fields.
    ''' </summary>
    Private Sub ConnectCMSThread(objInfo As Object)

        ' Routine runs as a parallel thread to allow Express to remain responsive
        ' when a connection attempt times out.

        Dim objManager As ConnectCMSArgs

        objManager = CType(objInfo, ConnectCMSArgs)

        ' Blocks this thread for up to the interop timeout. The UI thread keeps polling meanwhile.
        objManager.objCMSConnection = objSELSALORInterop.ConnectToServer(objManager.strHostAddress,
            objManager.intPort, objManager.blnSSL, objManager.intTimeout)

        ' Must follow the connection assignment. Clearing the flag first could let ConnectToCMS
        ' read the result while it is still Nothing.
        objManager.blnConnectionPending = False
        ' Releases the single-attempt guard so a later ConnectToCMS call can start a new worker
        ' without waiting for abort handling.
        thrConnectCMS = Nothing

    End Sub

    ''' <summary>
    ''' Stores the bounds as "top|left|width|height", for example "100|200|900|400", under the given
    ''' name. Minimized and maximized windows are skipped, so their non-normal bounds never
    ''' overwrite a good saved position.
    ''' </summary>
    Public Sub SaveFormPosition(ByVal objForm As Form, ByVal strName As String)

        Dim strFormPosition As String

        ' Saves the form's current position to an INI field

        If objForm.WindowState = FormWindowState.Normal AndAlso objINIFile IsNot Nothing Then
            strFormPosition = objForm.Top.ToString & "|" & objForm.Left.ToString & "|" &
                    objForm.Width.ToString & "|" & objForm.Height.ToString
            objINIFile.WriteString("Form location and size", strName, strFormPosition)
        End If

    End Sub

    ''' <summary>
    ''' Reads the saved "top|left|width|height" string, falling back to strDefSize when no value is
    ''' stored. It replaces implausible values, then applies the bounds only if the whole rectangle
    ''' fits inside one screen. Any parse error is swallowed and the form keeps its current bounds.
    ''' </summary>
    Public Sub RestoreFormPosition(ByVal objForm As Form, ByVal strScreenName As String, Optional strDefSize As String = "")

        Dim strFormPosition As String
        Dim strParts() As String
        Dim intTop As Integer
        Dim intLeft As Integer
        Dim intWidth As Integer
        Dim intHeight As Integer

        Try
            ' Gets the form's previous position from the INI file.  Verifies that the form is
            ' inside the visible space

            strFormPosition = objINIFile.GetString("Form location and size", strScreenName, strDefSize)

            If strFormPosition = "" Then Exit Sub

            strParts = strFormPosition.Split("|"c)
            ' Exactly four parts are required. Anything else leaves the form where the designer or
            ' caller put it.
            If strParts.Length <> 4 Then Exit Sub

            ' CInt throws on non-numeric text. The outer Catch turns that into a silent no-op.
            intTop = CInt(strParts(0))
            intLeft = CInt(strParts(1))
            intWidth = CInt(strParts(2))
            intHeight = CInt(strParts(3))

            ' A negative coordinate becomes 100, and a dimension under 100 becomes 900 wide or 400
            ' high. For example, "-5|20|50|300" becomes top 100, left 20, width 900, height 300.
            If intTop < 0 Then intTop = 100
            If intLeft < 0 Then intLeft = 100
            If intWidth < 100 Then intWidth = 900
            If intHeight < 100 Then intHeight = 400

            ' The rectangle must be fully contained in a single screen's bounds. A window spanning
            ' two monitors, or one left on a disconnected monitor, is not restored.
            For Each objScreen As Screen In Screen.AllScreens
                If objScreen.Bounds.Top <= intTop Then
                    If objScreen.Bounds.Bottom >= intTop + intHeight Then
                        If objScreen.Bounds.Left <= intLeft Then
                            If objScreen.Bounds.Right >= intLeft + intWidth Then
                                objForm.Top = intTop
                                objForm.Left = intLeft
                                objForm.Width = intWidth
                                objForm.Height = intHeight
                                ' The first screen that contains the rectangle wins. No further
                                ' screens are checked once the form has been moved.
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            Next

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Validates without returning the number. On a blank or invalid entry, it resets the cursor,
    ''' shows a message naming the field, focuses the box and returns False. The field name comes
    ''' from the control name: a leading "txt" is dropped and a space is inserted wherever an
    ''' uppercase letter follows a non-uppercase one.
    ''' </summary>
    Public Function CheckNumericField(ByVal objForm As Form, objTextBox As TextBox,
            Optional blnDouble As Boolean = False) As Boolean

        Dim strName As String

        ' Checks text in a text box; returns true if it is a valid integer, else returns False

        strName = objTextBox.Name
        If strName.StartsWith("txt") Then strName = strName.Substring(3)

        ' Insert spaces between consecutive upper case letters within name
        Dim sb As New System.Text.StringBuilder
        ' Starting the flag from the first character stops a space from being inserted before it.
        Dim prevUpper As Boolean = Char.IsUpper(strName(0))
        sb.Append(strName(0))

        For i As Integer = 1 To strName.Length - 1
            Dim c As Char = strName(i)
            ' Only a lower-to-upper transition gets a space, so runs of capitals stay together.
            ' For example, "MaxRetryCount" becomes "Max Retry Count", while "TCPPort" stays
            ' "TCPPort".
            If Char.IsUpper(c) And Not prevUpper Then sb.Append(" ")
            prevUpper = Char.IsUpper(c)
            sb.Append(c)
        Next

        strName = sb.ToString()

        If objTextBox.Text.Trim = "" Then
            ' The cursor is reset before the modal message so a busy cursor set by the caller does
            ' not stay visible during the prompt.
            objForm.Cursor = Cursors.Default
            MessageBox.Show("Missing numeric value for " & strName, "Missing value",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            objTextBox.Focus()
            Return False
        End If

        Try
            If blnDouble Then
                ' Both separators are mapped to the local decimal separator before parsing with
                ' the current culture. With a comma separator, "1.5" becomes "1,5" and parses.
                Convert.ToDouble(objTextBox.Text.Trim.Replace(".", strDecimalSeparator).Replace(",", strDecimalSeparator))
            Else
                ' Must fit Int32. Text such as "3.0" or "99999999999" throws and is reported as
                ' invalid.
                Convert.ToInt32(objTextBox.Text.Trim)
            End If
        Catch
            objForm.Cursor = Cursors.Default
            MessageBox.Show("Invalid numeric value for " & strName, "Invalid number",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            objTextBox.Focus()
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Decrypts with the interop's own routine. Empty or Nothing input returns "" without calling
    ''' it. A decryption failure is logged with the description and also returns "", so callers
    ''' cannot tell a failure from an empty value.
    ''' </summary>
    Public Function DecryptStoredString(ByVal strEncrypted As String, ByVal strKey As String, ByVal strDescription As String) As String

        ' Decrypts string to be used as an encryption key

        If strEncrypted Is Nothing OrElse strEncrypted = "" Then Return ""

        Try
            Return objSELSALORInterop.DecryptString(strEncrypted, strKey)
        Catch ex As Exception
            Exceptions("[DecryptStoredString] Unable to decrypt " & strDescription & ": " & ex.Message, True)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Loads the seed from the INI file, or generates and saves one. A fresh reader confirms the
    ''' save took effect, and the key derived from the seed must be 32 bytes. Returns True on
    ''' success. Any of the four caught exception types are logged and leave the seed empty with a
    ''' False result; other exception types propagate to the caller.
    ''' </summary>
    Public Function InitializeExpressPasswordEncryptionSeed() As Boolean

        Try

            strPasswordEncryptionSeed = (objINIFile.GetString("Properties", "Network Version", "")).Trim()

            If strPasswordEncryptionSeed = "" Then
                Dim blnGuidGenerationUnavailable As Boolean
                strPasswordEncryptionSeed = objEncryption.GeneratePasswordEncryptionSeed(
                        "Tortatra Express", blnGuidGenerationUnavailable)
                ' Persist the local seed before use.
                objINIFile.WriteString("Properties", "Network Version", strPasswordEncryptionSeed)
                ' Flushed before the verification read, because the second reader sees only what
                ' has reached the file on disk.
                objINIFile.Flush()

                Dim objSeedFileReader As New INIFile(Path.Combine(strExecutionDirectory, "SOLRITRA Express.ini"),
                        True, True)
                ' A mismatch means the seed did not reach the file, so later launches would
                ' produce a different seed. It is raised as IOException so the persistence handler
                ' logs it.
                If objSeedFileReader.GetString("Properties", "Network Version", "").Trim() <> strPasswordEncryptionSeed Then
                    Throw New System.IO.IOException("The password-encryption seed could not be saved in SOLRITRA Express.ini.")
                End If

                ' A reduced-entropy seed is logged but still accepted. The method continues and
                ' can still return True.
                If blnGuidGenerationUnavailable Then
                    Exceptions("[InitializeExpressPasswordEncryptionSeed] GUID generation unavailable; using reduced-entropy compatibility seed", True)
                End If
            End If

            Dim bytPasswordEncryptionKey() As Byte
            ' The key is derived here only to prove the seed is usable. It is not kept.
            bytPasswordEncryptionKey = objEncryption.PasswordSeedToEncryptionKey(strPasswordEncryptionSeed)

            Try
                If bytPasswordEncryptionKey Is Nothing OrElse bytPasswordEncryptionKey.Length <> 32 Then
                    Throw New FormatException("The password-encryption seed did not produce a 32-byte key.")
                End If
            Finally
                ' The Finally block zeroes the key bytes whether the length check passes or
                ' throws, so the key does not linger in memory.
                If bytPasswordEncryptionKey IsNot Nothing Then Array.Clear(bytPasswordEncryptionKey, 0, bytPasswordEncryptionKey.Length)
            End Try

            Return True

        Catch ex As FormatException
            Exceptions("[InitializeExpressPasswordEncryptionSeed] The stored seed has an invalid format: " & ex.Message, True)

        Catch ex As ArgumentException
            Exceptions("[InitializeExpressPasswordEncryptionSeed] The stored seed is invalid: " & ex.Message, True)

        Catch ex As InvalidOperationException
            Exceptions("[InitializeExpressPasswordEncryptionSeed] Unable to generate the seed: " & ex.Message, True)

        Catch ex As System.IO.IOException
            Exceptions("[InitializeExpressPasswordEncryptionSeed] Unable to persist the seed: " & ex.Message, True)
        End Try

        ' Reached only through one of the handled exceptions. An empty seed then marks
        ' initialization as failed.
        strPasswordEncryptionSeed = ""
        Return False

    End Function

    ''' <summary>
    ''' Passes Nothing through unchanged. Any other value is encrypted with the current seed, so
    ''' InitializeExpressPasswordEncryptionSeed must have succeeded first.
    ''' </summary>
    Public Function EncryptExpressStoredString(strPlainText As String) As String

        ' Encrypts a plain text value stored in Express's local INI file.

        If strPlainText Is Nothing Then Return Nothing
        Return objEncryption.EncryptStoredString(strPlainText, strPasswordEncryptionSeed)

    End Function

    ''' <summary>
    ''' Nothing passes through unchanged. The stored value itself is handed to the encryption
    ''' library with the current seed.
    ''' </summary>
    Public Function DecryptExpressStoredString(strStoredValue As String) As String

        ' Decrypts a value whose current encrypted representation identifies the seed/key version.

        If strStoredValue Is Nothing Then Return Nothing
        Return objEncryption.DecryptStoredString(strStoredValue, strPasswordEncryptionSeed)

    End Function

    ''' <summary>
    ''' An ordinal, case-sensitive prefix test. Only values carrying the marker count as
    ''' current-format encrypted; legacy and cleartext values do not.
    ''' </summary>
    Public Function IsExpressEncryptedStoredString(strStoredValue As String) As Boolean

        If strStoredValue Is Nothing Then Return False
        Return strStoredValue.StartsWith("WLENC", StringComparison.Ordinal)

    End Function

    ''' <summary>
    ''' Encrypts, then writes without flushing. Callers that need the value on disk immediately must
    ''' flush, as ReadEncryptedINIString does.
    ''' </summary>
    Public Sub WriteEncryptedINIString(strSection As String, strKey As String, strPlainText As String)

        Dim strStoredValue As String

        strStoredValue = EncryptExpressStoredString(strPlainText)
        objINIFile.WriteString(strSection, strKey, strStoredValue)

    End Sub

    ''' <summary>
    ''' Returns strDefault when the key is missing or empty. Otherwise it decodes the stored value.
    ''' A value found without the encryption marker is re-saved in encrypted form and flushed, so
    ''' cleartext settings are migrated the first time they are read.
    ''' </summary>
    Public Function ReadEncryptedINIString(strSection As String, strKey As String, strDefault As String) As String

        Dim strStoredValue As String
        Dim blnWasPlaintext As Boolean
        Dim strPlainText As String

        strStoredValue = objINIFile.GetString(strSection, strKey, "")
        If strStoredValue = "" Then Return strDefault

        ' Checked before decrypting because the rewrite decision depends on the stored form, not
        ' on the decrypted result.
        blnWasPlaintext = Not IsExpressEncryptedStoredString(strStoredValue)
        strPlainText = DecryptExpressStoredString(strStoredValue)

        ' A cleartext value is stored again in encrypted form.
        If blnWasPlaintext Then
            ' After this rewrite the value carries the marker, so later reads skip the migration
            ' and do not flush again.
            WriteEncryptedINIString(strSection, strKey, strPlainText)
            objINIFile.Flush()
        End If

        Return strPlainText

    End Function

    ''' <summary>
    ''' Picks the decoder from the stored form. Marked values use the current seed; anything else
    ''' goes to the interop with the supplied legacy key. Unlike DecryptStoredString, a failure here
    ''' is not caught.
    ''' </summary>
    Public Function DecryptExpressOrLegacyStoredString(strStoredValue As String, strLegacyKey As String) As String

        If strStoredValue Is Nothing Then Return Nothing
        If strStoredValue = "" Then Return ""

        If IsExpressEncryptedStoredString(strStoredValue) Then Return DecryptExpressStoredString(strStoredValue)

        Return objSELSALORInterop.DecryptString(strStoredValue, strLegacyKey)

    End Function

    ''' <summary>
    ''' Discards the cleaned text and the counts, keeping only the verdict. A result of "" means the
    ''' HF list is acceptable.
    ''' </summary>
    Public Function ValidateChannelsFile(ByVal strChannels As String) As String

        Dim strCleanedChannels As String = ""
        Dim intAcceptedRecords, intRejectedRecords As Integer

        Return CleanChannelsFile(strChannels, strCleanedChannels, intAcceptedRecords, intRejectedRecords)

    End Function

    ''' <summary>
    ''' The VHF counterpart of ValidateChannelsFile: it returns only the rejection message, or "".
    ''' </summary>
    Public Function ValidateVHFChannelsFile(ByVal strChannels As String) As String

        Dim strCleanedChannels As String = ""
        Dim intAcceptedRecords, intRejectedRecords As Integer

        Return CleanVHFChannelsFile(strChannels, strCleanedChannels, intAcceptedRecords, intRejectedRecords)

    End Function

    ''' <summary>
    ''' HF entry point: runs the shared cleaner with HF record rules.
    ''' </summary>
    Public Function CleanChannelsFile(ByVal strChannels As String, ByRef strCleanedChannels As String,
            ByRef intAcceptedRecords As Integer, ByRef intRejectedRecords As Integer) As String

        Return CleanSOLRITRAChannelsFile(strChannels, False, strCleanedChannels, intAcceptedRecords, intRejectedRecords)

    End Function

    ''' <summary>
    ''' VHF entry point: runs the same cleaner with VHF record rules.
    ''' </summary>
    Public Function CleanVHFChannelsFile(ByVal strChannels As String, ByRef strCleanedChannels As String,
            ByRef intAcceptedRecords As Integer, ByRef intRejectedRecords As Integer) As String

        Return CleanSOLRITRAChannelsFile(strChannels, True, strCleanedChannels, intAcceptedRecords, intRejectedRecords)

    End Function

    ''' <summary>
    ''' Keeps valid nonblank lines, each ending in CRLF, and counts accepted and rejected records.
    ''' If more than 10% of nonblank lines are rejected, it returns a message with the first reason
    ''' and leaves the cleaned text "". For example, with 20 records, 2 rejections pass (20 is not
    ''' over 20) but 3 fail (30 &gt; 20).
    ''' </summary>
    Private Function CleanSOLRITRAChannelsFile(ByVal strChannels As String, ByVal blnVHF As Boolean,
            ByRef strCleanedChannels As String, ByRef intAcceptedRecords As Integer,
            ByRef intRejectedRecords As Integer) As String

        Dim strChannelType As String
        Dim intLineNumber As Integer
        Dim intCandidateRecords As Integer
        Dim strFirstReason As String
        Dim sb As Text.StringBuilder

        strCleanedChannels = ""
        intAcceptedRecords = 0
        intRejectedRecords = 0
        strChannelType = If(blnVHF, "VHF", "HF")

        ' Nothing is treated like an empty file. Outputs were already reset above.
        If strChannels Is Nothing Then Return "Empty SOLRITRA " & strChannelType & " channels file."

        ' Remove a UTF-8 BOM and leading separators.
        strChannels = strChannels.TrimStart(ChrW(&HFEFF), " "c, ControlChars.Cr, ControlChars.Lf)

        intLineNumber = 0
        intCandidateRecords = 0
        strFirstReason = ""
        sb = New Text.StringBuilder()

        Using objReader As New StringReader(strChannels)
            Dim strChannelsLine As String

            Do
                strChannelsLine = objReader.ReadLine()
                If strChannelsLine Is Nothing Then Exit Do

                intLineNumber += 1

                ' Whitespace-only lines still advance the line number but are neither counted as
                ' candidates nor copied.
                If strChannelsLine.Trim() = "" Then Continue Do
                intCandidateRecords += 1

                Dim strInvalidReason As String
                If blnVHF Then
                    strInvalidReason = ValidateVHFChannelRecord(strChannelsLine, intLineNumber)
                Else
                    strInvalidReason = ValidateHFChannelRecord(strChannelsLine, intLineNumber)
                End If

                If strInvalidReason = "" Then
                    sb.Append(strChannelsLine)
                    sb.Append(vbCrLf)
                    intAcceptedRecords += 1
                Else
                    intRejectedRecords += 1
                    If strFirstReason = "" Then strFirstReason = strInvalidReason
                End If
            Loop
        End Using

        If intCandidateRecords = 0 Then Return "Empty SOLRITRA " & strChannelType & " channels file."

        ' The multiplication is widened to Long so it cannot overflow Integer however many lines
        ' are rejected.
        If CLng(intRejectedRecords) * 10 > intCandidateRecords Then
            Return "Rejected " & intRejectedRecords.ToString() & " of " &
                   intCandidateRecords.ToString() & " SOLRITRA " & strChannelType & " channels records (more than 10%). " &
                   strFirstReason
        End If

        ' Set only when the rejection rate is acceptable, so a failed clean always leaves "".
        strCleanedChannels = sb.ToString()

        Return ""

    End Function

    ''' <summary>
    ''' Expects 6 or 7 pipe fields: station, grid, frequency, mode, operating hours (may be empty),
    ''' service code (must not be empty) and an optional integer group. Numbers are checked only for
    ''' parseability, not range. Returns the first failure's message, or "".
    ''' </summary>
    Private Function ValidateHFChannelRecord(ByVal strLine As String, ByVal intRecordNumber As Integer) As String

        Dim strFields() As String
        Dim strInvalidFieldReason As String
        Dim intFrequency, intMode, intGroup As Integer

        ' The length limit is checked before splitting, so an oversized line is never split.
        If strLine.Length > intMaximumCatalogLineLength Then _
            Return "SOLRITRA HF channels record " & intRecordNumber.ToString() & " is longer than 1024 characters."

        strFields = strLine.Split("|"c)

        ' An embedded pipe in any field adds a field. For example, a 7-field line with one extra
        ' pipe becomes 8 fields and is rejected.
        If strFields.Length < 6 OrElse strFields.Length > 7 Then _
            Return "SOLRITRA HF channels record " & intRecordNumber.ToString() & " does not contain six or seven fields."

        strInvalidFieldReason = ValidateChannelStationAndGrid(strFields, intRecordNumber, "HF")
        If strInvalidFieldReason <> "" Then Return strInvalidFieldReason

        ' Integer.TryParse accepts surrounding whitespace and a sign. The parsed value is
        ' discarded.
        If Not Integer.TryParse(strFields(2), intFrequency) Then _
            Return "SOLRITRA HF channels record " & intRecordNumber.ToString() & " has an invalid frequency."

        If Not Integer.TryParse(strFields(3), intMode) Then _
            Return "SOLRITRA HF channels record " & intRecordNumber.ToString() & " has an invalid mode."

        ' The group is parsed only to prove it is numeric. A 6-field line skips this check.
        If strFields.Length = 7 AndAlso Not Integer.TryParse(strFields(6), intGroup) Then _
            Return "SOLRITRA HF channels record " & intRecordNumber.ToString() & " has an invalid deprecated group."

        If Not IsValidChannelTextField(strFields(4), True) Then _
            Return "SOLRITRA HF channels record " & intRecordNumber.ToString() &
                   " has unsafe operating-hours text."

        If Not IsValidChannelTextField(strFields(5), False) Then _
            Return "SOLRITRA HF channels record " & intRecordNumber.ToString() &
                   " has unsafe service-code text."

        Return ""

    End Function

    ''' <summary>
    ''' Expects 6 or 7 pipe fields: station, grid, frequency, baud, optional mode, service code and
    ''' an optional integer group. An empty service code is allowed only when the group field is
    ''' present. For example, a 7-field line with an empty service code passes, but a 6-field one
    ''' fails.
    ''' </summary>
    Private Function ValidateVHFChannelRecord(ByVal strLine As String, ByVal intRecordNumber As Integer) As String

        Dim strFields() As String
        Dim strInvalidFieldReason As String
        Dim intFrequency, intBaud, intMode, intGroup As Integer

        If strLine.Length > intMaximumCatalogLineLength Then _
            Return "SOLRITRA VHF channels record " & intRecordNumber.ToString() & " is longer than 1024 characters."

        strFields = strLine.Split("|"c)

        If strFields.Length < 6 OrElse strFields.Length > 7 Then _
            Return "SOLRITRA VHF channels record " & intRecordNumber.ToString() &
                   " does not contain six or seven fields."

        strInvalidFieldReason = ValidateChannelStationAndGrid(strFields, intRecordNumber, "VHF")
        If strInvalidFieldReason <> "" Then Return strInvalidFieldReason

        If Not Integer.TryParse(strFields(2), intFrequency) Then _
            Return "SOLRITRA VHF channels record " & intRecordNumber.ToString() & " has an invalid frequency."

        If Not Integer.TryParse(strFields(3), intBaud) Then _
            Return "SOLRITRA VHF channels record " & intRecordNumber.ToString() & " has an invalid baud rate."

        ' A nonempty mode field must be an integer.
        If strFields(4) <> "" AndAlso Not Integer.TryParse(strFields(4), intMode) Then _
            Return "SOLRITRA VHF channels record " & intRecordNumber.ToString() & " has an invalid mode."

        If strFields.Length = 7 AndAlso Not Integer.TryParse(strFields(6), intGroup) Then _
            Return "SOLRITRA VHF channels record " & intRecordNumber.ToString() &
                   " has an invalid legacy group."

        If strFields(5) = "" Then
            ' Returns before the text check, because an empty service code would fail
            ' IsValidChannelTextField with empty values disallowed.
            If strFields.Length = 7 Then Return ""
            Return "SOLRITRA VHF channels record " & intRecordNumber.ToString() &
                   " has no service code or legacy group."
        End If

        If Not IsValidChannelTextField(strFields(5), False) Then _
            Return "SOLRITRA VHF channels record " & intRecordNumber.ToString() &
                   " has unsafe service-code text."

        Return ""

    End Function

    ''' <summary>
    ''' Shared by both channel validators. Station and grid must both be nonblank, at most 256
    ''' characters, and free of control characters.
    ''' </summary>
    Private Function ValidateChannelStationAndGrid(ByVal strFields() As String, ByVal intRecordNumber As Integer,
            ByVal strChannelType As String) As String

        If Not IsValidChannelTextField(strFields(0), False) Then _
            Return "SOLRITRA " & strChannelType & " channels record " & intRecordNumber.ToString() &
                   " has an invalid station identifier."

        If Not IsValidChannelTextField(strFields(1), False) Then _
            Return "SOLRITRA " & strChannelType & " channels record " & intRecordNumber.ToString() &
                   " has unsafe grid-square text."

        Return ""

    End Function

    ''' <summary>
    ''' Nothing or "" returns blnAllowEmpty. Whitespace-only text always fails, even when empty
    ''' values are allowed. Otherwise the value passes if it is at most 256 characters and has no
    ''' control characters; leading or trailing spaces around real text are kept.
    ''' </summary>
    Private Function IsValidChannelTextField(ByVal strValue As String, ByVal blnAllowEmpty As Boolean) As Boolean

        If strValue Is Nothing Then Return blnAllowEmpty
        If strValue.Length = 0 Then Return blnAllowEmpty
        If strValue.Trim() = "" Then Return False
        If strValue.Length > 256 Then Return False
        ' Char.IsControl also matches tab, CR and LF, so tab-separated text inside a field is
        ' rejected.
        If strValue.Any(AddressOf Char.IsControl) Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Works on tokens the caller has already split. strLine is used only in the logged message.
    ''' Unlike ValidateHFChannelRecord, it sets no upper limit on the token count. A failed mode
    ''' parse leaves the frequency already written to the ByRef argument.
    ''' </summary>
    Public Function TryParseSOLRITRAChannelRecord(ByVal strLine As String, ByVal strTokens() As String,
            ByRef intFrequency As Integer, ByRef intMode As Integer) As Boolean

        If strTokens Is Nothing OrElse strTokens.Length < 6 OrElse
                Not Integer.TryParse(strTokens(2), intFrequency) OrElse
                Not Integer.TryParse(strTokens(3), intMode) Then

            Exceptions("Invalid SOLRITRA channel record: " & strLine, True)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Needs exactly two semicolon-separated integers. For example, "85;90" gives 85 and 90, while
    ''' "85;90;1" or "85" returns False. AndAlso stops at the first failure, so intReliability is
    ''' untouched if the quality field is bad.
    ''' </summary>
    Public Function TryParsePathQualityValues(ByVal strValues As String, ByRef intQuality As Integer,
            ByRef intReliability As Integer) As Boolean

        If strValues Is Nothing Then Return False

        Dim strFields() As String = strValues.Split(";"c)
        Return strFields.Length = 2 AndAlso
               Integer.TryParse(strFields(0), intQuality) AndAlso
               Integer.TryParse(strFields(1), intReliability)

    End Function

    ''' <summary>
    ''' Works in two phases. Lines up to and including the first one starting with "CATEGORY" (any
    ''' case) are copied verbatim as the preamble. Every later nonblank line is validated as a
    ''' fixed-width record. Exceeding the size, line or record limits, a missing header, no records,
    ''' or over 10% rejections all return a message and leave the cleaned text "".
    ''' </summary>
    Public Function CleanCatalogUpdateMessage(ByVal strUpdate As String, ByRef strCleanedUpdate As String,
            ByRef intAcceptedRecords As Integer, ByRef intRejectedRecords As Integer) As String

        Dim blnCategoryFound As Boolean
        Dim intLineNumber As Integer
        Dim intCandidateRecords As Integer
        Dim strFirstReason As String
        Dim sb As Text.StringBuilder

        strCleanedUpdate = ""
        intAcceptedRecords = 0
        intRejectedRecords = 0

        If String.IsNullOrEmpty(strUpdate) Then Return "Empty SELSALOR catalog update."
        ' The byte limit is checked before any line is read, so characters outside ASCII count
        ' more than once toward 16 MiB.
        If Text.Encoding.UTF8.GetByteCount(strUpdate) > intMaximumCatalogUpdateBytes Then
            Return "The SELSALOR catalog update is larger than 16 MiB."
        End If

        blnCategoryFound = False
        intLineNumber = 0
        intCandidateRecords = 0
        strFirstReason = ""
        sb = New Text.StringBuilder()

        Using objReader As New StringReader(strUpdate)
            Dim strCatLine As String

            Do
                strCatLine = objReader.ReadLine()
                If strCatLine Is Nothing Then Exit Do

                intLineNumber += 1
                ' Every line counts here, including preamble and blank lines, so a padded file can
                ' hit this before the record limit.
                If intLineNumber > intMaximumCatalogLines Then
                    Return "The SELSALOR catalog update contains more than 55,000 lines."
                End If

                If Not blnCategoryFound Then
                    ' Copy the preamble lines up to and including the CATEGORY header.
                    If strCatLine.Length > intMaximumCatalogLineLength Then
                        Return "SELSALOR catalog preamble line " & intLineNumber.ToString() &
                               " is longer than 1,024 characters."
                    End If

                    Dim strCleanPreambleLine As String = strCatLine
                    If intLineNumber = 1 Then strCleanPreambleLine = strCleanPreambleLine.TrimStart(ChrW(&HFEFF))
                    sb.Append(strCleanPreambleLine)
                    sb.Append(vbCrLf)

                    If strCleanPreambleLine.StartsWith("CATEGORY", StringComparison.OrdinalIgnoreCase) Then
                        blnCategoryFound = True
                    End If

                    ' Preamble lines, blank ones included, skip record counting and validation.
                    Continue Do
                End If

                ' After the header, blank lines are dropped from the output rather than preserved.
                If strCatLine.Trim() = "" Then Continue Do
                intCandidateRecords += 1

                If intCandidateRecords > intMaximumCatalogRecords Then
                    Return "The SELSALOR catalog update contains more than 50,000 records."
                End If

                Dim strInvalidReason As String = ValidateFixedCatalogRecord(strCatLine, intLineNumber)
                If strInvalidReason = "" Then
                    sb.Append(strCatLine)
                    sb.Append(vbCrLf)
                    intAcceptedRecords += 1
                Else
                    intRejectedRecords += 1
                    If strFirstReason = "" Then strFirstReason = strInvalidReason
                End If
            Loop
        End Using

        ' Without a header, every line was treated as preamble, so this check must come before the
        ' empty-records check to report the real cause.
        If Not blnCategoryFound Then Return "The SELSALOR catalog update has no CATEGORY header."
        If intCandidateRecords = 0 Then Return "The SELSALOR catalog update contains no records."

        If CLng(intRejectedRecords) * 10 > intCandidateRecords Then
            Return "Rejected " & intRejectedRecords.ToString() & " of " &
                   intCandidateRecords.ToString() & " SELSALOR catalog records (more than 10%). " &
                   strFirstReason
        End If

        strCleanedUpdate = sb.ToString()

        Return ""

    End Function

    ''' <summary>
    ''' The fixed layout is category in columns 0–11, a whitespace separator at column 12, the
    ''' inquiry name in columns 13–28, and the size and date from column 91. Checks run in order and
    ''' return the first failure's message, or "".
    ''' </summary>
    Private Function ValidateFixedCatalogRecord(ByVal strLine As String, ByVal intLineNumber As Integer) As String

        Dim strCategory, strInquiryName, strSize As String
        Dim strDate As String

        If strLine.Length < intMinimumFixedCatalogRecordLength Then
            Return "SELSALOR catalog record on line " & intLineNumber.ToString() & " is shorter than 109 characters."
        End If

        ' Oversized records are rejected rather than truncated.
        If strLine.Length > intMaximumCatalogLineLength Then
            Return "SELSALOR catalog record on line " & intLineNumber.ToString() &
                   " is longer than 1,024 characters."
        End If

        ' The category field must be followed by a separator before the inquiry field.
        If Not Char.IsWhiteSpace(strLine(12)) Then
            Return "SELSALOR catalog record on line " & intLineNumber.ToString() &
                   " has no separator after the category field."
        End If

        If strLine.Any(AddressOf Char.IsControl) Then
            Return "SELSALOR catalog record on line " & intLineNumber.ToString() & " contains a control character."
        End If

        strCategory = strLine.Substring(0, 12).Trim()
        ' Columns 13–28, trimmed. Padding spaces in the fixed-width field do not count against the
        ' text checks.
        strInquiryName = strLine.Substring(13, 16).Trim()
        If Not IsSafeCatalogText(strCategory, False, False) Then
            Return "SELSALOR catalog record on line " & intLineNumber.ToString() &
                   " has an unsafe or empty category."
        End If

        If Not IsSafeCatalogText(strInquiryName, False, False) Then
            Return "SELSALOR catalog record on line " & intLineNumber.ToString() &
                   " has an unsafe or empty inquiry identifier."
        End If

        strSize = ""
        strDate = ""
        ' Any parse failure, including a suffixed line whose size width falls outside 8–11, is
        ' reported with this nonnumeric-size message.
        If Not TryParseFixedCatalogSizeAndDate(strLine, strSize, strDate) Then
            Return "SELSALOR catalog record on line " & intLineNumber.ToString() & " has a nonnumeric size."
        End If

        ' A date containing the pipe delimiter would shift the fields of a pipe-delimited record.
        If strDate.Contains("|") Then
            Return "SELSALOR catalog record on line " & intLineNumber.ToString() &
                   " contains a field delimiter in its date."
        End If

        Return ""

    End Function

    ''' <summary>
    ''' With the default width, the size is columns 91–98 and the date columns 99–108. For a line
    ''' ending in [G] or [L] at least 121 characters long (91 + 22 + 8), the size width is the
    ''' length minus 113. For example, length 122 gives width 9 and a date at columns 100–109, while
    ''' length 125 gives width 12 and returns False. strDate is filled even when the size parse
    ''' fails.
    ''' </summary>
    Public Function TryParseFixedCatalogSizeAndDate(ByVal strLine As String, ByRef strSize As String,
            ByRef strDate As String) As Boolean

        ' The size field starts at column 91 and is normally eight characters wide, followed
        ' by a ten-character date. Lines ending in [G] or [L] carry a 22-character suffix
        ' after the size, which then takes up the remaining width (8 to 11 characters).
        Dim intSuffixLength As Integer = 8

        strSize = ""
        strDate = ""

        If strLine Is Nothing OrElse strLine.Length < intMinimumFixedCatalogRecordLength Then Return False

        If strLine.EndsWith("[G]", StringComparison.Ordinal) OrElse
                strLine.EndsWith("[L]", StringComparison.Ordinal) Then
            ' Shorter suffixed lines keep the default 8-character width, so the suffix rule
            ' applies only from 121 characters up.
            If strLine.Length >= intFixedCatalogSizeStart + intFixedCatalogCurrentSuffixLength + 8 Then
                Dim intCurrentSuffixLength As Integer = strLine.Length - intFixedCatalogSizeStart -
                                                       intFixedCatalogCurrentSuffixLength
                If intCurrentSuffixLength < 8 OrElse intCurrentSuffixLength > intFixedCatalogMaximumInt32Width Then
                    Return False
                End If
                intSuffixLength = intCurrentSuffixLength
            End If
        End If

        Dim intDateStart As Integer = intFixedCatalogSizeStart + intSuffixLength
        If strLine.Length < intDateStart + 10 Then Return False

        ' The size is trimmed before parsing, but the date is taken untrimmed at exactly 10
        ' characters.
        strSize = strLine.Substring(intFixedCatalogSizeStart, intSuffixLength).Trim()
        strDate = strLine.Substring(intDateStart, 10)

        Dim lngSize As Long
        ' Invariant-culture Long parsing accepts surrounding spaces and a leading sign, and
        ' tolerates sizes larger than Int32.
        Return Long.TryParse(strSize, Globalization.NumberStyles.Integer,
                Globalization.CultureInfo.InvariantCulture, lngSize)

    End Function

    ''' <summary>
    ''' Validates a whole catalog with no preamble, using ValidateDelimitedCatalogRecord on each
    ''' nonblank line. It applies the same 16 MiB, 55,000-line and 50,000-record limits and the same
    ''' over-10% rejection rule as the update cleaner. The cleaned text is set only on success.
    ''' </summary>
    Public Function CleanCatalogFile(ByVal strFile As String, ByRef strCleanedCatalog As String,
            ByRef intAcceptedRecords As Integer, ByRef intRejectedRecords As Integer) As String

        Dim intLineNumber As Integer
        ' Counts every nonblank line, accepted or rejected. It drives both the record limit and
        ' the 10% ratio.
        Dim intAcceptedLines As Integer
        Dim strFirstReason As String
        Dim blnBOMStripped As Boolean
        Dim sb As Text.StringBuilder

        strCleanedCatalog = ""
        intAcceptedRecords = 0
        intRejectedRecords = 0

        If String.IsNullOrEmpty(strFile) Then Return "Empty catalog file."
        If Text.Encoding.UTF8.GetByteCount(strFile) > intMaximumCatalogUpdateBytes Then
            Return "The catalog file is larger than 16 MiB."
        End If

        intLineNumber = 0
        intAcceptedLines = 0
        strFirstReason = ""
        blnBOMStripped = False
        sb = New Text.StringBuilder()

        Using objReader As New StringReader(strFile)
            Dim strCatLine As String

            Do
                strCatLine = objReader.ReadLine()
                If strCatLine Is Nothing Then Exit Do

                intLineNumber += 1

                If intLineNumber > intMaximumCatalogLines Then
                    Return "The catalog file contains more than 55,000 lines."
                End If
                If strCatLine.Trim() = "" Then Continue Do

                ' The byte-order mark is removed only from the first nonblank line. Leading blank
                ' lines are skipped before this step.
                If Not blnBOMStripped Then
                    strCatLine = strCatLine.TrimStart(ChrW(&HFEFF))
                    blnBOMStripped = True
                End If

                intAcceptedLines += 1
                If intAcceptedLines > intMaximumCatalogRecords Then
                    Return "The catalog file contains more than 50,000 records."
                End If

                Dim strInvalidReason As String = ValidateDelimitedCatalogRecord(strCatLine, intLineNumber)
                If strInvalidReason = "" Then
                    sb.Append(strCatLine)
                    sb.Append(vbCrLf)
                    intAcceptedRecords += 1
                Else
                    intRejectedRecords += 1
                    If strFirstReason = "" Then strFirstReason = strInvalidReason
                End If
            Loop
        End Using

        ' A file of only blank lines reaches here with no records and reports empty.
        If intAcceptedLines = 0 Then Return "Empty catalog file."

        ' Widened to Long as in the other cleaners. For example, 100 lines with 11 rejected fails
        ' (110 > 100), while 10 rejected passes.
        If CLng(intRejectedRecords) * 10 > intAcceptedLines Then
            Return "Rejected " & intRejectedRecords.ToString() & " of " &
                   intAcceptedLines.ToString() & " catalog records (more than 10%). " &
                   strFirstReason
        End If

        strCleanedCatalog = sb.ToString()

        Return ""

    End Function
End Module

Option Compare Text
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.Text
Imports nsoftware.IPWorks
Imports TortatraInterop
Imports TortatraServiceClasses
Imports System.Web

Partial Public Module Globals

    ' SOLRITRA Express globals

    ' Defines global variables and subs for use in project

    ' External functions needed by several classes

    'Logging
    'Tortatra


    '   Enables or disables debugging of Pactor modem and TncKissInterface
    '   If true, all date-times are treated as UTC. Otherwise, they are treated as local time.

    ' Gridsquare lookup

    ' Our auxiliary callsigns


    ' General lock for the log file

    ' Notification of new messages from the Tortatra Router

    ' Environment settings

    ''' <summary>
    ''' Returns an empty string when the record is acceptable, otherwise one message naming the line
    ''' and the first failed check. The checks run in this order: length, control characters, at
    ''' least four pipe-separated fields, a nonblank category and inquiry identifier, then a numeric
    ''' size in the fourth field. The third field is never examined, and any fields past the fourth
    ''' are allowed. For example, "A|B|text|12" passes, while "A|B|text|x" fails on size.
    ''' </summary>
    Private Function ValidateDelimitedCatalogRecord(ByVal strLine As String, ByVal intLineNumber As Integer) As String

        ' Validation must happen before delimited fields are trimmed or rewritten

        If strLine.Length > intMaximumCatalogLineLength Then Return "Catalog record on line " & intLineNumber.ToString & " is longer than 1,024 characters."

        ' Tab, CR and LF count as control characters, so callers must remove line endings before
        ' passing the record in.
        For Each chrLineCharacter As Char In strLine
            If Char.IsControl(chrLineCharacter) Then Return "Catalog record on line " & intLineNumber.ToString & " contains a control character."
        Next

        ' The split does no trimming, so "A|B|C" gives three fields and is rejected.
        Dim strFields As String() = strLine.Split("|"c)
        If strFields.Length < 4 Then Return "Catalog record on line " & intLineNumber.ToString & " contains fewer than four fields."

        ' Split fields can never contain a pipe, so in practice this rejects only empty,
        ' whitespace-only or control-character values.
        If Not IsSafeCatalogText(strFields(0), False, False) Then Return "Catalog record on line " & intLineNumber.ToString & " has an unsafe or empty category."
        If Not IsSafeCatalogText(strFields(1), False, False) Then Return "Catalog record on line " & intLineNumber.ToString & " has an unsafe or empty inquiry identifier."

        Dim lngSize As Long
        ' Only the size field is trimmed. With invariant culture and NumberStyles.Integer, " 42 "
        ' parses to 42 and a leading sign such as "-5" is also accepted.
        If Not Long.TryParse(strFields(3).Trim, NumberStyles.Integer, CultureInfo.InvariantCulture, lngSize) Then Return "Catalog record on line " & intLineNumber.ToString & " has a nonnumeric size."

        Return ""

    End Function


    ''' <summary>
    ''' Nothing and whitespace-only values both return blnAllowEmpty. Any other value fails if it
    ''' contains a control character, or a pipe when blnAllowPipe is False.
    ''' </summary>
    Private Function IsSafeCatalogText(ByVal strValue As String, ByVal blnAllowEmpty As Boolean, ByVal blnAllowPipe As Boolean) As Boolean

        If strValue Is Nothing Then Return blnAllowEmpty

        If strValue.Trim = "" Then Return blnAllowEmpty

        If Not blnAllowPipe AndAlso strValue.Contains("|") Then Return False

        For Each chrValue As Char In strValue
            If Char.IsControl(chrValue) Then Return False
        Next

        Return True

    End Function

    ''' <summary>
    ''' Returns whatever CleanCatalogFile returns. The message and the two line counts it receives
    ''' are local variables, so the caller never sees them.
    ''' </summary>
    Public Function ValidateCatalogFile(ByVal strFile As String) As String

        Dim strMessage As String = ""
        Dim intCorrectedLineCount As Integer
        Dim intInvalidLineCount As Integer

        Return CleanCatalogFile(strFile, strMessage, intCorrectedLineCount, intInvalidLineCount)

    End Function

    ''' <summary>
    ''' Builds the folder tree under strExecutionDirectory, which must end with a separator.
    ''' Existing folders are left as they are, so calling this again for a known callsign is
    ''' harmless. Creating the first folder also creates any missing parents.
    ''' </summary>
    Public Sub CreateCallsignFolders(ByVal strNewCallsign As String)

        ' Create whatever folders are needed for a new callsign

        Dim strTempDirectory As String = strExecutionDirectory & strNewCallsign & "\"
        ' There is one Try around all the folders, so a failure on one skips every folder after
        ' it. The failure is written to the exceptions log rather than raised to the caller.
        Try
            If Not Directory.Exists(strTempDirectory) Then Directory.CreateDirectory(strTempDirectory)
            If Not Directory.Exists(strTempDirectory & "Data") Then Directory.CreateDirectory(strTempDirectory & "Data")
            If Not Directory.Exists(strTempDirectory & "Logs") Then Directory.CreateDirectory(strTempDirectory & "Logs")
            If Not Directory.Exists(strTempDirectory & "Messages") Then Directory.CreateDirectory(strTempDirectory & "Messages")
            If Not Directory.Exists(strTempDirectory & "MessagesBackup") Then Directory.CreateDirectory(strTempDirectory & "MessagesBackup")
            If Not Directory.Exists(strTempDirectory & "Partials") Then Directory.CreateDirectory(strTempDirectory & "Partials")
            If Not Directory.Exists(strTempDirectory & "Templates") Then Directory.CreateDirectory(strTempDirectory & "Templates")
        Catch
            Exceptions("[CreateCallsignFolders] Exception creating folders for " & strTempDirectory & " : " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' A callsign "W1AW" with qualifier "A" gives "W1AW.A". In Visual Basic a Nothing string equals
    ''' "", so a qualifier that was never set also returns the bare callsign.
    ''' </summary>
    Public Function CallsignAndQualifier() As String

        If strMyCallsignQualifier = "" Then Return strMyCallsign

        Return strMyCallsign & "." & strMyCallsignQualifier

    End Function

    ''' <summary>
    ''' Parentheses are removed before validation, so "(FN42)" is stored as "FN42". Entries with an
    ''' invalid callsign or grid square are dropped without any message. A valid entry replaces any
    ''' earlier grid square for that callsign, and the key is stored in upper case.
    ''' </summary>
    Public Sub AddGridSquare(ByVal strCallsign As String, ByVal strGridSquare As String)

        strGridSquare = strGridSquare.Replace("(", "")
        strGridSquare = strGridSquare.Replace(")", "")
        ' ValidateGridSquare returns an empty string for a valid square. It is given the trimmed,
        ' upper-cased form.
        If objSELSALORInterop.IsValidCallsign(strCallsign) AndAlso ValidateGridSquare(strGridSquare.Trim.ToUpper) = "" Then
            SyncLock objGridSquaresLock
                If dicGridSquares.ContainsKey(strCallsign) Then dicGridSquares.Remove(strCallsign)
                dicGridSquares.Add(strCallsign.ToUpper, strGridSquare.Trim.ToUpper)
            End SyncLock
        End If

    End Sub


    ''' <summary>
    ''' Nothing is converted here. The caller must pass a UTC value, because "+0000" is always
    ''' appended. Day and month names come from fixed packed strings rather than the current
    ''' culture, so the output is English under every locale.
    ''' </summary>
    Public Function DateToRFC822Date(ByVal dtUTCDate As Date) As String

        ' Returns the given date in RFC822 format, i.e. like this: "Sun, 28 Aug 2016 20:15:00 +0000"

        Dim strDaysOfWeek As String = "SunMonTueWedThuFriSat"
        Dim strMonthNames As String = "JanFebMarAprMayJunJulAugSepOctNovDec"

        ' The DayOfWeek enum runs from Sunday = 0 to Saturday = 6, and each name is three
        ' characters wide. Wednesday (3) reads from offset 9 and gives "Wed".
        Dim strDayOfWeek As String = strDaysOfWeek.Substring(3 * dtUTCDate.DayOfWeek, 3) & ", "
        ' Month runs from 1 to 12, so one is subtracted before scaling. December (12) reads from
        ' offset 33 and gives "Dec".
        Dim strMonthName As String = " " & strMonthNames.Substring(3 * (dtUTCDate.Month - 1), 3) & " "

        ' The escaped colons force a literal ':' whatever the culture's time separator is. "dd"
        ' zero-pads the day, so the 5th becomes "05".
        Return strDayOfWeek & Format(dtUTCDate, "dd") & strMonthName & Format(dtUTCDate, "yyyy") & " " & Format(dtUTCDate, "HH\:mm\:ss") & " +0000"

    End Function

    ''' <summary>
    ''' Each byte becomes two upper-case hex digits followed by a space, including after the last
    ''' byte. The bytes 10 and 255 give "0A FF ", and an empty array gives "".
    ''' </summary>
    Public Function BinaryToHex(ByVal bytData() As Byte) As String
        Dim sb As New StringBuilder
        For Each b As Byte In bytData
            sb.Append(b.ToString("X2") + " ")
        Next
        Return sb.ToString
    End Function

#Region "  Auxilliary Callsigns  "


    Public Sub ClearAuxCallsigns()

        SyncLock objAuxCallsignsLock
            dicMyAuxCallsigns.Clear()
        End SyncLock

    End Sub

    ''' <summary>
    ''' Builds a new AuxCallsign for every entry, so a caller can edit, add or remove entries in the
    ''' copy without touching the live dictionary. The copy is keyed by each entry's strCallsign.
    ''' </summary>
    Public Function CopyAuxCallsigns() As SortedDictionary(Of String, AuxCallsign)

        ' Create copy because callers need to move items back and forth within dictionary

        Dim dicUserCallsigns As New SortedDictionary(Of String, AuxCallsign)

        SyncLock objAuxCallsignsLock
            For Each objItem As KeyValuePair(Of String, AuxCallsign) In dicMyAuxCallsigns
                Dim objCallsign As AuxCallsign = objItem.Value
                Dim objNewCallsign As New AuxCallsign
                objNewCallsign.strCallsign = objCallsign.strCallsign
                objNewCallsign.strPassword = objCallsign.strPassword
                ' strOldPassword is deliberately seeded from the current password. If the user
                ' later edits strPassword in the copy, the two values differ and
                ' AddOneTacticalAddress sends a password change.
                objNewCallsign.strOldPassword = objCallsign.strPassword
                objNewCallsign.blnEnabled = objCallsign.blnEnabled
                ' Add throws if two live entries share the same strCallsign.
                dicUserCallsigns.Add(objNewCallsign.strCallsign, objNewCallsign)
            Next
        End SyncLock

        Return dicUserCallsigns

    End Function


    ''' <summary>
    ''' Stores the caller's dictionary itself rather than a copy. Later changes the caller makes to
    ''' that object therefore change the live set.
    ''' </summary>
    Public Sub SetAuxCallsigns(ByVal dicAuxCallsigns As SortedDictionary(Of String, AuxCallsign))

        SyncLock objAuxCallsignsLock
            dicMyAuxCallsigns = dicAuxCallsigns
        End SyncLock

    End Sub

    ''' <summary>
    ''' Adds or updates an entry. An existing entry is changed in place and keeps its
    ''' strOldPassword, so a password edit made here is still detected at registration. The function
    ''' always returns True.
    ''' </summary>
    Public Function AddAuxCallsign(ByVal dicAuxCallsigns As SortedDictionary(Of String, AuxCallsign),
                                   ByVal strCallsign As String,
                                   ByVal strPassword As String,
                                   ByVal blnEnabled As Boolean) As Boolean

        SyncLock objAuxCallsignsLock
            Dim objCallsign As AuxCallsign
            Dim blnNewCallsign As Boolean = False
            If dicAuxCallsigns.ContainsKey(strCallsign) Then
                objCallsign = dicAuxCallsigns(strCallsign)
            Else
                blnNewCallsign = True
                objCallsign = New AuxCallsign
            End If
            objCallsign.strCallsign = strCallsign
            objCallsign.strPassword = strPassword
            objCallsign.blnEnabled = blnEnabled
            If blnNewCallsign Then dicAuxCallsigns.Add(strCallsign, objCallsign)
        End SyncLock

        Return True

    End Function

    ''' <summary>
    ''' Returns True only when an entry with that key existed and was removed.
    ''' </summary>
    Public Function RemoveAuxCallsign(ByVal dicAuxCallsigns As SortedDictionary(Of String, AuxCallsign),
                                      ByVal strCallsign As String) As Boolean
        SyncLock objAuxCallsignsLock
            If dicAuxCallsigns.ContainsKey(strCallsign) Then
                dicAuxCallsigns.Remove(strCallsign)
                Return True
            Else
                Return False
            End If
        End SyncLock

    End Function

    ''' <summary>
    ''' Returns the stored object itself, so changes to it alter the dictionary entry. Returns
    ''' Nothing when the key is absent. No lock is taken here.
    ''' </summary>
    Public Function FindAuxCallsign(ByVal dicAuxCallsigns As SortedDictionary(Of String, AuxCallsign),
                                    ByVal strCallsign As String) As AuxCallsign

        If dicAuxCallsigns.ContainsKey(strCallsign) Then
            Return dicAuxCallsigns(strCallsign)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Serialises entries as space-separated "callsign|password|True" (or "False") records. Two
    ''' entries would give "AAA|x|True BBB|y|False". The format relies on callsigns and passwords
    ''' containing no space or pipe.
    ''' </summary>
    Public Sub StoreAuxCallsigns(ByVal dicAuxCallsigns As SortedDictionary(Of String, AuxCallsign))

        ' Write auxiliary call signs to file

        Dim strAuxCallsigns As String = ""

        SyncLock objAuxCallsignsLock
            For Each objItem As KeyValuePair(Of String, AuxCallsign) In dicAuxCallsigns
                Dim objCallsign As AuxCallsign = objItem.Value
                If strAuxCallsigns <> "" Then strAuxCallsigns = strAuxCallsigns & " "
                strAuxCallsigns = strAuxCallsigns & objCallsign.strCallsign & "|" & objCallsign.strPassword & "|" & objCallsign.blnEnabled.ToString
            Next
        End SyncLock
        ' Encryption and the INI write happen after the lock is released, using the finished
        ' string.
        Dim strEncryptedCallsigns As String = EncryptExpressStoredString(strAuxCallsigns)
        ' Each callsign-and-qualifier identity has its own INI section, so switching identity
        ' switches its auxiliary list.
        objINIFile.WriteString(CallsignAndQualifier(), "AuxCallsignsEnc", strEncryptedCallsigns)

    End Sub

    ''' <summary>
    ''' Calls AddOneTacticalAddress for every entry with the password check turned on, and keeps
    ''' going after a failure. Only the last non-empty error is returned; earlier errors reach only
    ''' the exceptions log. The lock is held for all the server calls, so other auxiliary-callsign
    ''' routines wait until registration finishes.
    ''' </summary>
    Public Function RegisterAuxCallsigns(ByVal dicAuxCallsigns As SortedDictionary(Of String, AuxCallsign)) As String

        ' Registers first verifies the auxiliary callsign if it hasn't already been registered,
        ' then checks whether its password has changed.

        ' Return last error message, if any.

        Dim strLastMessage As String = ""
        Dim strThisMessage As String

        SyncLock objAuxCallsignsLock

            For Each objItem As KeyValuePair(Of String, AuxCallsign) In dicAuxCallsigns
                strThisMessage = AddOneTacticalAddress(objItem.Value, True)
                If strThisMessage <> "" Then strLastMessage = strThisMessage
            Next

        End SyncLock

        Return strLastMessage

    End Function

    ''' <summary>
    ''' Existence is checked with TacticalAddressExists for tactical addresses and with
    ''' AccountRegistered for everything else. A missing address is created with AccountAdd using
    ''' its current password. An existing one gets SetPassword(old, new) when the check is requested
    ''' and the passwords differ. Every server error is logged and then returned at once, skipping
    ''' the remaining steps.
    ''' </summary>
    Public Function AddOneTacticalAddress(ByVal objAuxCallsign As AuxCallsign, ByVal blnNeedToCheckPassword As Boolean) As String

        ' This function registers a tactical address or auxiliary callsign with the Tortatra server.

        ' When the callsign does not exist yet, call AccountAdd with its password.

        ' The return string is an error message, or empty on success.

        ' We need to handle three cases:
        ' 1.  New callsign
        ' 2.  Existing callsign, same as before
        ' 3.  Existing callsign, changing passwords. We will identify this by comparing the old and new passwords.

        Dim blnTacticalAddress As Boolean = objSELSALORInterop.IsTacticalAddress(objAuxCallsign.strCallsign)
        Dim blnAddressExists As Boolean = False
        Dim strReturnMessage As String

        If blnTacticalAddress Then
            blnAddressExists = objSELSALORInterop.TacticalAddressExists(objAuxCallsign.strCallsign, "")
        Else
            blnAddressExists = objSELSALORInterop.AccountRegistered(objAuxCallsign.strCallsign)
        End If

        ' A newly added account already has the current password, so the change step is turned off
        ' for it.
        If Not blnAddressExists Then blnNeedToCheckPassword = False    ' Register will set the password for us initially

        If Not blnAddressExists Then
            strReturnMessage = objSELSALORInterop.AccountAdd(objAuxCallsign.strCallsign, objAuxCallsign.strPassword)
            If strReturnMessage <> "" Then
                Exceptions(strReturnMessage)
                Return strReturnMessage
            End If
        End If

        ' Check whether the password has been changed

        If blnNeedToCheckPassword And String.Compare(objAuxCallsign.strOldPassword, objAuxCallsign.strPassword, False) <> 0 Then
            ' The comparison is case-sensitive, so a change in letter case alone still counts as a
            ' new password.
            strReturnMessage = objSELSALORInterop.SetPassword(objAuxCallsign.strCallsign, objAuxCallsign.strOldPassword, objAuxCallsign.strPassword)
            If strReturnMessage <> "" Then
                Exceptions(strReturnMessage)
                Return strReturnMessage
            End If
        End If

        ' An existing address whose password did not change also ends here, after only the
        ' existence check.
        Return ""

    End Function
#End Region

    ''' <summary>
    ''' Only the message ID is queued. The message itself is found again later, once the session has
    ''' ended.
    ''' </summary>
    Public Sub NewIncomingMessage(ByVal objMessage As Message)

        ' Find messages after the session is over

        SyncLock objNewMessageSync
            queNewMessage.Enqueue(objMessage.MessageId)
        End SyncLock

    End Sub

    ''' <summary>
    ''' The message ID is ignored; the only effect is to raise the pending flag.
    ''' </summary>
    Public Sub NewOutgoingMessage(ByVal strMessageId As String)

        blnOutgoingMessagePending = True

    End Sub
    ''' <summary>
    ''' EventsLog trims its text, so the appended vbCr is removed and EventsLog's own CRLF ends the
    ''' line instead.
    ''' </summary>
    Public Sub DebugLog(ByVal strText As String)
        '   Adds item to Debug log, if requested
        If blnDebugPactor Then EventsLog("Pactor: " & strText & vbCr)
    End Sub

    ''' <summary>
    ''' The flag is tested before ByteArrayToString runs, so no conversion is done when tracing is
    ''' off.
    ''' </summary>
    Public Sub IoTrace(ByVal strHeader As String, ByVal bytData() As Byte)

        If Not blnDoIoTrace Then Exit Sub

        IoTrace(strHeader, ByteArrayToString(bytData))

    End Sub

    ''' <summary>
    ''' No line break is added here, so callers must include their own. The file is named by UTC
    ''' date in yyyyMMdd form, which starts a new file each UTC day.
    ''' </summary>
    Public Sub IoTrace(ByVal strHeader As String, ByVal strText As String)

        'Add item to Trace log, if requested

        If Not blnDoIoTrace Then Exit Sub

        If strHeader <> "" Then strText = strHeader & ": " & strText
        strText = TimestampEx() & " " & strText

        ' All logs share objLogLock, so writes from different threads never interleave. Write
        ' failures are swallowed so that logging cannot raise an error.
        SyncLock objLogLock
            Try
                File.AppendAllText(strLogsDirectory & "IoTrace_Express " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log", strText)
            Catch
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Writes to the same daily events log as EventsLog, with identical formatting.
    ''' </summary>
    Public Sub MessageEventLog(ByVal strText As String, Optional ByVal blnAddCrLf As Boolean = True)
        EventsLog(strText, blnAddCrLf)
    End Sub

    ''' <summary>
    ''' Each entry is the timestamp, the product version, then the trimmed text. Trimming removes
    ''' any line break the caller supplied, so with blnAddCrLf set to False the next entry continues
    ''' on the same line.
    ''' </summary>
    Public Sub EventsLog(ByVal strText As String, Optional ByVal blnAddCrLf As Boolean = True)

        SyncLock objLogLock
            Try
                If blnAddCrLf Then
                    My.Computer.FileSystem.WriteAllText(strLogsDirectory & "SOLRITRA Express " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log", TimestampEx() & " " & Application.ProductVersion & " " & strText.Trim & vbCrLf, True)
                Else
                    My.Computer.FileSystem.WriteAllText(strLogsDirectory & "SOLRITRA Express " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log", TimestampEx() & " " & Application.ProductVersion & " " & strText.Trim, True)
                End If
            Catch
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' The log file name starts with strTNCname, so each TNC name gets its own daily file. After
    ''' Trim the text never ends in CRLF, so the CRLF is always added when requested.
    ''' </summary>
    Public Sub VaraLog(ByVal strTNCname As String, ByVal strText As String, Optional ByVal blnAddCrLf As Boolean = True)

        If Not blnVaraLog Then Exit Sub

        SyncLock objLogLock

            strText = strText.Trim
            If blnAddCrLf And Not strText.EndsWith(vbCrLf) Then
                strText = strText & vbCrLf
            End If

            Try
                My.Computer.FileSystem.WriteAllText(strLogsDirectory & strTNCname & " " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log", TimestampEx() & " " & strText, True)
            Catch
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Follows the same trimming and line-ending rules as VaraLog, but writes to a fixed ARDOP file
    ''' per UTC day.
    ''' </summary>
    Public Sub ArdopLog(ByVal strText As String, Optional ByVal blnAddCrLf As Boolean = True)

        If Not blnArdopLog Then Exit Sub

        SyncLock objLogLock

            strText = strText.Trim
            If blnAddCrLf And Not strText.EndsWith(vbCrLf) Then
                strText = strText & vbCrLf
            End If

            Try
                My.Computer.FileSystem.WriteAllText(strLogsDirectory & "ARDOP " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log", TimestampEx() & " " & strText, True)
            Catch
            End Try

        End SyncLock

    End Sub


    ''' <summary>
    ''' Copies an inclusive index range into a new array. For a four-element array, indexes 1 to 2
    ''' return elements 1 and 2. A Nothing source returns an empty array, and fromIndex greater than
    ''' toIndex also returns an empty one.
    ''' </summary>
    Public Function SubArray(Of T)(sourceArray() As T, ByVal fromIndex As Integer, ByVal toIndex As Integer) As T()

        Dim newArray As New List(Of T)

        If sourceArray IsNot Nothing Then

            ' Both indexes must lie inside the array bounds, even when the resulting range would
            ' be empty. Otherwise IndexOutOfRangeException is thrown.
            If (fromIndex < sourceArray.GetLowerBound(0)) Or (fromIndex > sourceArray.GetUpperBound(0)) Or
               (toIndex < sourceArray.GetLowerBound(0)) Or (toIndex > sourceArray.GetUpperBound(0)) Then
                Throw New IndexOutOfRangeException()
            End If

            For iPosition As Integer = fromIndex To toIndex Step 1
                newArray.Add(sourceArray(iPosition))
            Next

        End If

        Return newArray.ToArray

    End Function

    ''' <summary>
    ''' The result is upper-cased and cut at the last hyphen. "com3-usb serial" becomes "COM3". A
    ''' name with no hyphen, or with one only at the first position, is returned whole after
    ''' trimming.
    ''' </summary>
    Public Function CleanDeviceName(ByVal strDevice As String) As String

        ' Certain Windows devices (e.g. virtual COM ports) carry additional identifying text suffixes.

        ' This function removes those suffixes so we can use a standard naming convention like COM1 … COM999

        strDevice = strDevice.Trim.ToUpper
        Dim intNameLength As Integer = strDevice.Length - 5
        If intNameLength < 0 Then intNameLength = 0
        intNameLength = strDevice.LastIndexOf("-"c)
        If intNameLength > 0 Then strDevice = strDevice.Substring(0, intNameLength)

        Return strDevice

    End Function


    ''' <summary>
    ''' Strips every non-letter, non-digit character from both ends and leaves the inside untouched.
    ''' "**AB-1!!" becomes "AB-1", and a string made only of symbols becomes "".
    ''' </summary>
    Public Function CleanTrashCharacters(ByVal strInput As String) As String

        ' Cleans leading and trailing symbol characters from a string

        Dim intStart As Integer = 0
        Do While intStart < strInput.Length AndAlso Not Char.IsLetterOrDigit(strInput(intStart))
            intStart += 1
        Loop
        Dim intEnd As Integer = strInput.Length
        ' Stopping at intStart keeps the two scans from crossing, so the Substring length is never
        ' negative.
        Do While intEnd > intStart AndAlso Not Char.IsLetterOrDigit(strInput(intEnd - 1))
            intEnd -= 1
        Loop

        Return strInput.Substring(intStart, intEnd - intStart).Trim

    End Function

    ''' <summary>
    ''' This is the same version string stamped on each events and exceptions log line.
    ''' </summary>
    Public Function GetProductVersion() As String
        Return Application.ProductVersion
    End Function

    Public Sub SetSatPhoneMode(ByVal blnSatPhone As Boolean)
        blnSatPhoneMode = blnSatPhone
        objSELSALORInterop.SetSatPhoneMode(blnSatPhone)
    End Sub

    ''' <summary>
    ''' Thread aborts are ignored. Otherwise the stack trace is flattened into one line, the
    ''' messages of the exception and its inner exceptions are joined with "$", and both are sent
    ''' through ReportGeneralException. CloseSysLog then gets a moment to flush. Everything is
    ''' inside Try because a failure while reporting must not raise a second unhandled exception.
    ''' </summary>
    Public Sub ReportUnhandledException(ByVal ex As Exception)

        If IsThreadAbortException(ex) Then Exit Sub

        Try

            Dim strStackTrace As String = ""
            Dim strReportedStackTrace As String = GetExceptionStackTrace(ex)

            ' Line breaks become "$" and each "   at " becomes one space. A frame such as "   at
            ' A.B(Int32 x)" is reduced to " A.B(Int32 x)" before the parameter lists are removed.
            If strReportedStackTrace <> "" Then strStackTrace = strReportedStackTrace.Replace(vbCrLf, "$").Replace("   at ", " ")

            ' Removes one parenthesised parameter list per pass, from the first "(" to the next
            ' ")", with at most 100 passes. "A.B(Int32 x)$ C.D()" becomes "A.B$ C.D".
            For intLoop As Integer = 1 To 100
                Dim intStartBracket As Integer = strStackTrace.IndexOf("("c)
                If intStartBracket < 0 Then Exit For
                Dim intEndBracket As Integer = strStackTrace.IndexOf(")"c, intStartBracket)
                If intEndBracket < 0 Then Exit For
                strStackTrace = strStackTrace.Substring(0, intStartBracket) & strStackTrace.Substring(intEndBracket + 1)
            Next intLoop

            strStackTrace = strStackTrace.Replace("  ", " ").Trim

            ' Frames before the first SOLRITRA_Express frame are dropped, so the report starts at
            ' application code.
            Dim intNamespaceLen As Integer = strStackTrace.IndexOf("SOLRITRA_Express.")
            If intNamespaceLen > 0 Then strStackTrace = strStackTrace.Substring(intNamespaceLen)
            strStackTrace = strStackTrace.Replace("SOLRITRA_Express.", "RE.").Replace("System.Windows.Forms.", "SWF.")

            ' Walks the inner-exception chain and skips blank messages, so the result looks like
            ' "outer$inner$innermost".
            Dim ex2 As Exception = ex
            Dim strErrMsg As String = ex2.Message.Trim
            Do While Not IsNothing(ex2.InnerException)
                ex2 = ex2.InnerException
                If Not String.IsNullOrWhiteSpace(ex2.Message) Then
                    strErrMsg &= "$" & ex2.Message.Trim
                End If
            Loop
            strErrMsg = strErrMsg.Trim.Replace(vbCrLf, "$")
            If strStackTrace.Length > 700 Then
                'truncate stack trace to 700 characters.
                strStackTrace = strStackTrace.Substring(0, 700)
            End If

            ' SerialPortExceptionDiagnostic is given the raw multi-line trace, not the flattened
            ' and shortened one.
            ReportGeneralException(True, "UnhandledException", strErrMsg & SerialPortExceptionDiagnostic(strReportedStackTrace) & " Closing=" & blnProgramClosing.ToString & " Session=" & ExceptionSessionDescription(), strStackTrace, "")

            ' allow a moment for the above exception report to be sent
            ' before shutting down gracefully, closing the syslog instance. 

            CloseSysLog(5)
        Catch
            'don't allow an exception here to crash the app
        End Try

    End Sub

    ''' <summary>
    ''' Joins the traces of the exception and each inner exception, marking every inner one with its
    ''' depth. A level with no trace is skipped but still counted. If only the outer exception and
    ''' the second inner one have traces, the second is labelled "[Inner stack 2]".
    ''' </summary>
    Public Function GetExceptionStackTrace(ByVal ex As Exception) As String

        Dim sbStack As New StringBuilder()
        Dim exCurrent As Exception = ex
        Dim intLevel As Integer = 0

        While Not exCurrent Is Nothing
            If Not String.IsNullOrWhiteSpace(exCurrent.StackTrace) Then
                If sbStack.Length > 0 Then sbStack.AppendLine()
                If intLevel > 0 Then sbStack.AppendLine("[Inner stack " & intLevel.ToString & "]")
                sbStack.AppendLine(exCurrent.StackTrace)
            End If
            exCurrent = exCurrent.InnerException
            intLevel += 1
        End While

        Return sbStack.ToString

    End Function

    ''' <summary>
    ''' Checks the whole inner chain, so an abort wrapped in another exception is still caught.
    ''' </summary>
    Public Function IsThreadAbortException(ByVal ex As Exception) As Boolean

        Dim exCurrent As Exception = ex

        While Not exCurrent Is Nothing
            If TypeOf exCurrent Is Threading.ThreadAbortException Then Return True
            exCurrent = exCurrent.InnerException
        End While

        Return False

    End Function

    ''' <summary>
    ''' Exceptions receives only text, so thread aborts are recognised by these two phrases, matched
    ''' without regard to case.
    ''' </summary>
    Private Function IsThreadAbortExceptionText(ByVal strText As String) As Boolean

        If String.IsNullOrWhiteSpace(strText) Then Return False

        If strText.IndexOf("ThreadAbortException", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If strText.IndexOf("Thread was being aborted", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Every call is written to the daily exceptions log. Syslog is used only when blnReportToLog
    ''' is True and the text differs from the last text sent there.
    ''' </summary>
    Public Sub Exceptions(ByVal strText As String, Optional ByVal blnReportToLog As Boolean = True)

        If IsThreadAbortExceptionText(strText) Then Exit Sub

        ' The Static value lasts for the life of the process and is shared by all threads. It is
        ' read and written only inside objLogLock.
        Static strPreviousException As String = ""

        SyncLock objLogLock
            Try
                My.Computer.FileSystem.WriteAllText(strLogsDirectory & "SOLRITRA Express Exceptions " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log", TimestampEx() & " [" & Application.ProductVersion & "] " & strText.Trim & vbCrLf, True)
            Catch
            End Try

            ' Option Compare Text makes this "<>" ignore case, so repeats differing only in case
            ' are suppressed too. Only consecutive repeats are skipped: the sequence A, B, A sends
            ' all three.
            If blnReportToLog AndAlso strText <> strPreviousException Then
                strPreviousException = strText
                QueueSysLog("Exception:" & strText, SyslogLib.SyslogSeverity.Warning)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' The default Date value, meaning one that was never set, is shown as "(never)". The escaped
    ''' separators give "yyyy/MM/dd HH:mm" under every culture.
    ''' </summary>
    Public Function FormatDate(ByVal dttDate As Date) As String

        If dttDate = New Date Then Return "(never)"
        Return Format(dttDate, "yyyy\/MM\/dd HH\:mm")

    End Function

    Public Function FormatLocalDate(ByVal dttDate As Date) As String

        If dttDate = New Date Then Return "(never)"

        ' The value is converted only when blnTimeLocal is True. ToLocalTime treats a value of
        ' Unspecified kind as UTC.
        If blnTimeLocal Then dttDate = dttDate.ToLocalTime
        Return Format(dttDate, "yyyy\/MM\/dd HH\:mm")

    End Function


    ''' <summary>
    ''' Also shows "(never)" for the default Date value. The date part uses dashes, and seconds are
    ''' appended only when blnSeconds is True.
    ''' </summary>
    Public Function FormatDateDash(ByVal dttDate As Date, Optional ByVal blnSeconds As Boolean = False) As String

        ' Needed in places where the result is used in a filename

        If dttDate = New Date Then
            Return "(never)"
        ElseIf blnSeconds Then
            Return Format(dttDate, "yyyy-MM-dd HH\:mm\:ss")
        Else
            Return Format(dttDate, "yyyy-MM-dd HH\:mm")
        End If

    End Function
    ''' <summary>
    ''' Parsed as ParseTortatraDate does, so "." and ":" are both accepted whatever the culture.
    ''' </summary>
    Public Function FormatDate(ByVal strDate As String) As String

        Return FormatDate(ParseTortatraDate(strDate))

    End Function

    ''' <summary>
    ''' No time-zone conversion is done, so the caller must pass UTC. The month abbreviation comes
    ''' from the current culture and is then upper-cased.
    ''' </summary>
    Public Function FormatDTG(ByVal dttDate As Date) As String

        ' Formats UTC date and time in Defense Department Time Group (DTG) format, e.g. "121535Z JUL 2020"
        ' DTG Time is to the minute.

        Return (dttDate.ToString("ddHHmmZ MMM yyyy").ToUpper)

    End Function

    Public Function ParseDTG(ByVal strDate As String) As Date

        ' Parse a date in Defense Department Time Group (DTG) format, e.g. "121535Z JUL 2020"
        ' DTG Time is always UTC.

        ' tag: Changes to this routine may require updates in the two services class libraries.

        Dim strFormats As String() = {"yyyy\/MM\/dd HH\:mm",
                                      "yyyy\.MM\.dd HH\:mm",
                                      "yyyy\-MM\-dd HH\:mm",
                                      "yyyy\.dd\.MM HH\:mm",
                                      "yyyy\.MM\.dd HH\.mm"}

        Try
            Dim dttDate As Date
            ' A Nothing provider means the current culture, so the month abbreviation must match
            ' that culture's names. A successful parse returns a value of Unspecified kind.
            If Date.TryParseExact(strDate, "ddHHmmZ MMM yyyy", Nothing, DateTimeStyles.None, dttDate) Then Return dttDate
        Catch
        End Try

        ' Always return Minimum date on parse error.

        Return New Date

    End Function

    ''' <summary>
    ''' Dots are replaced with colons before parsing, so a time written "15.35" reads as 15:35. The
    ''' date part must still use slashes. On failure the error is logged, and the function returns
    ''' the current UTC time if the default was left at 1990, otherwise the caller's default.
    ''' </summary>
    Public Function ParseTortatraDate(ByVal strDate As String, Optional ByVal dttDefaultDate As Date = #1/1/1990#) As Date

        ' Tortatra dates are always UTC. Times are to the minute.

        Dim culInvariant As CultureInfo = CultureInfo.InvariantCulture

        Try
            Return Date.ParseExact(strDate.Replace("."c, ":"c), "yyyy\/MM\/dd HH\:mm", culInvariant)
        Catch
            Call Exceptions("[ParseTortatraDate] Error parsing " & strDate & ", " & Err.Description)
            ' A caller that explicitly passes the 1990 default cannot be told apart from one that
            ' omitted it, so both get UtcNow.
            If dttDefaultDate = #1/1/1990# Then
                Return Date.UtcNow
            Else
                Return dttDefaultDate
            End If
        End Try

    End Function

    ''' <summary>
    ''' Takes the date from the first argument and the time from the second, and writes them as
    ''' yyyyMMddHHmmss with zero padding: month 7 becomes "07" and minute 5 becomes "05". The time's
    ''' sub-second part is dropped.
    ''' </summary>
    Public Function CombineDateTime(ByVal dttDate As Date, ByVal dttTime As Date) As Date

        ' Used when merging Tortatra catalog data and call sign address data.

        Dim strDT As String = dttDate.Year.ToString("d4") & dttDate.Month.ToString("d2") & dttDate.Day.ToString("d2") & dttTime.Hour.ToString("d2") & dttTime.Minute.ToString("d2") & dttTime.Second.ToString("d2")

        ' ParseNetworkDate receives the 14-digit string, with 1990 as its default date and an
        ' empty final argument.
        Return ParseNetworkDate(strDT, #1/1/1990#, "")

    End Function

End Module

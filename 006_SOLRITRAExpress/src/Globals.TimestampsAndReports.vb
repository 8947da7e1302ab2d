Option Compare Text

Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports TortatraInterop
Imports TortatraMQTT

Partial Public Module Globals

    ''' <summary>
    ''' Produces a UTC round-trip style stamp with seven fractional-second digits; the trailing Z is
    ''' copied literally and matches the UTC source.
    ''' </summary>
    Public Function TimeStampISO() As String
        Return DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ")
    End Function

    ''' <summary>
    ''' Fourteen digits, year first, with no separators; ParseNetworkDate reads back exactly this
    ''' layout.
    ''' </summary>
    Public Function TimeStampNetwork() As String
        Return DateTime.UtcNow.ToString("yyyyMMddHHmmss")
    End Function

    ''' <summary>
    ''' The argument is formatted as given, with no conversion to UTC, so the caller decides which
    ''' clock the stamp reflects.
    ''' </summary>
    Public Function FormatNetworkDate(dttDate As DateTime) As String
        Return Format(dttDate, "yyyyMMddHHmmss")
    End Function

    ''' <summary>
    ''' Returns the default, without logging, when the text is Nothing or not exactly 14 characters.
    ''' Only a parse failure on 14-character text is logged and falls back.
    ''' </summary>
    Public Function ParseNetworkDate(strDate As String,
                                     Optional dttDefaultDate As DateTime = #1/1/1990#,
                                     Optional strComment As String = "") As DateTime
        ' This accomodates the fact that .NET returns 2/12/2000 as "2000/02/12" in the United States but 
        ' "12/02/2000" in other countries.  Obviously this is a source of problems... whoever decided
        ' that the next generation of the ".net" (mumble) version of VB should not be able to parse
        ' the dates it issues should think again.

        Dim dttTemp As DateTime = dttDefaultDate

        ' The length test also rejects strings with separators, such as a 19-character display
        ' date, before ParseExact is tried.
        If strDate Is Nothing OrElse strDate.Length <> 14 Then Return dttDefaultDate

        ' Parsing against the invariant culture makes the fixed digit layout independent of the
        ' user's regional settings.
        Dim ciInvariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Try
            dttTemp = DateTime.ParseExact(strDate, "yyyyMMddHHmmss", ciInvariant)
        Catch
            ' The optional comment is placed in the log text so the caller whose date failed can
            ' be identified.
            If strComment <> "" Then
                Exceptions("[ParseNetworkDate] ( " & strComment & ") Error parsing " & strDate & ", " & Err.Description, True)
            Else
                Exceptions("[ParseNetworkDate] Error parsing " & strDate & ", " & Err.Description, True)
            End If
            ' The 1990 default serves as a marker: when the caller left it in place, a bad date
            ' becomes the current UTC time instead. A caller that passes 1990 explicitly therefore
            ' also gets UtcNow.
            If dttDefaultDate = #1/1/1990# Then
                dttTemp = DateTime.UtcNow
            Else
                dttTemp = dttDefaultDate
            End If
        End Try

        Return dttTemp

    End Function

    Public Function FormatAge(dttDate As Date) As String

        ' Return a string that has the age of a date.  If the date is less than 24 hours
        ' old, return "x.x hours" (where x.x is hours).  Otherwise, return "x.x days

        Dim sngHours As Double, strReturn As String

        ' The age is measured against UtcNow, so a local-time argument is off by the UTC offset,
        ' and a future date gives a negative hour count in the first branch.
        sngHours = (DateTime.UtcNow - dttDate).TotalHours
        If sngHours < 24 Then
            strReturn = sngHours.ToString("F1") & " hours"
        Else
            ' Whole hours are divided by 24 before rounding. For example, 50.7 hours becomes 50 /
            ' 24 = 2.083, shown as "2.1 days".
            strReturn = (Math.Floor(sngHours) / 24D).ToString("F1") & " days"
        End If

        Return strReturn

    End Function

    ''' <summary>
    ''' The format name is matched in lower case, so the caller's capitalisation does not matter.
    ''' Each case maps to the matching .NET pattern, with MM for month and MMM for the abbreviated
    ''' month name.
    ''' </summary>
    Public Function FormatCSVDate(strDateformat As String, blnUTCtime As Boolean, dttDate As Date, blnTime As Boolean) As String

        ' Return a date based on one of the following supported date formats.

        Dim strReturn As String

        ' Conversion happens before formatting, so both the date part and the optional time suffix
        ' reflect UTC when requested.
        If blnUTCtime Then dttDate = dttDate.ToUniversalTime

        Select Case strDateformat.ToLower
            Case "mm/dd/yyyy"
                strReturn = dttDate.ToString("MM/dd/yyyy")
            Case "mm/dd/yy"
                strReturn = dttDate.ToString("MM/dd/yy")
            Case "yyyy-mm-dd"
                strReturn = dttDate.ToString("yyyy-MM-dd")
            Case "yyyy/mm/dd"
                strReturn = dttDate.ToString("yyyy/MM/dd")
            Case "dd-mmm-yyyy"
                strReturn = dttDate.ToString("dd-MMM-yyyy")
            Case "dd-mmm-yy"
                strReturn = dttDate.ToString("dd-MMM-yy")
            Case "dd.mm.yyyy"
                strReturn = dttDate.ToString("dd.MM.yyyy")
            Case "dd.mm.yy"
                strReturn = dttDate.ToString("dd.MM.yy")
        End Select

        ' The colon is escaped so the time separator is a literal colon rather than the culture's
        ' separator, giving for example " 14:05".
        If blnTime Then strReturn &= dttDate.ToString(" HH\:mm")

        Return strReturn

    End Function

    Public Function FormatHFChannel(objChan As HFChannel, Optional blnIncludePathQuality As Boolean = True,
                                    Optional blnIncludeModes As Boolean = False) As String

        Dim strReturn As String, strFreq As String

        ' The frequency integer is converted to Double and divided by 1000, then shown with
        ' exactly three decimals.
        strFreq = Format(ConvertIntToDouble(objChan.Frequency) / 1000, "0.000")
        strReturn = objChan.Callsign & " (" & strFreq & ")"
        ' The mode list is added only on request; the path quality is included by default.
        If blnIncludeModes Then strReturn &= "  [" & ModeToString(objChan.ModeCode) & "] "
        If blnIncludePathQuality Then strReturn &= " Path quality " & objChan.PathQuality.ToString

        Return strReturn

    End Function

    ''' <summary>
    ''' Returns seconds despite the variable name. "2 HOURS" gives 2*60*60 = 7200, "15 MINUTES"
    ''' gives 900 and "30 SECONDS" gives 30.
    ''' </summary>
    Public Function ParseInterval(strText As String) As Integer

        ' Parse an interval of the form "xxxx [HOURS|MINUTES]", where there is a single blank space
        ' between the number and units. Return the number of seconds.

        Dim intMinutes As Integer

        ' Upper-casing lets the unit tests below match any capitalisation, including "disabled".
        strText = strText.Trim.ToUpper
        If strText.Contains("DISABLE") Then Return 0

        Dim strSplit() As String = strText.Split(CChar(" "))
        ' Anything other than exactly one space between two parts, such as "5" or "5  MINUTES",
        ' yields 0, the same value as disabled.
        If strSplit.Count <> 2 Then Return 0
        ' CInt is not guarded, so a non-numeric count throws to the caller.
        intMinutes = CInt(strSplit(0))
        ' The hour multiplication stacks with the general one on the next line, turning hours into
        ' minutes and then into seconds.
        If strSplit(1).StartsWith("HOUR") Then intMinutes *= 60
        ' Any unit that is not SECOND, including MINUTE and HOUR, is scaled by 60 here.
        If Not strSplit(1).StartsWith("SECOND") Then intMinutes *= 60

        Return intMinutes

    End Function

    ''' <summary>
    ''' With blnFormatZero set, zero is formatted normally as "00:00" rather than "Disabled".
    ''' </summary>
    Public Function FormatInterval(intInterval As Integer, Optional blnFormatZero As Boolean = False) As String

        ' Given an interval (in seconds), convert it to a time duration.  If the
        ' interval is 0, then assume the function is disabled.

        Dim intHours As Integer, intMinutes As Integer, intSeconds As Integer

        If intInterval = 0 And Not blnFormatZero Then Return "Disabled"

        ' For example, 3725 seconds gives 5 seconds and 62 minutes, which the next branch splits
        ' into 1 hour and 2 minutes, producing "01:02:05".
        intSeconds = intInterval Mod 60
        intMinutes = intInterval \ 60
        If intMinutes >= 60 Then
            intHours = intMinutes \ 60
            intMinutes -= (60 * intHours)
        Else : intHours = 0
        End If

        If intHours > 0 Then
            Return Format(intHours, "00") & ":" & Format(intMinutes, "00") & ":" & Format(intSeconds, "00")
        Else
            ' Intervals under an hour omit the hour field. For example, 125 seconds gives "02:05".
            Return Format(intMinutes, "00") & ":" & Format(intSeconds, "00")
        End If

    End Function

    ''' <summary>
    ''' Integer division truncates at each step, so 5400 seconds (90 minutes) reports as "1 Hour",
    ''' and 59 seconds reports as "0 Minutes".
    ''' </summary>
    Public Function FormatIntervalText(intInterval As Integer) As String

        ' Given an interval (in seconds), convert it to text of the form xx Hours/Minutes

        If intInterval = 0 Then Return "Disabled"

        intInterval \= 60
        If intInterval >= 60 Then
            If intInterval \ 60 = 1 Then
                Return "1 Hour"
            Else
                Return ((intInterval \ 60).ToString & " Hours")
            End If
        ElseIf intInterval = 1 Then
            Return "1 Minute"
        Else : Return (intInterval.ToString & " Minutes")
        End If

    End Function

    ''' <summary>
    ''' Only the first two colon-separated fields are used. "07:30" gives 450 and "07:30:15" also
    ''' gives 450. No range check is made, so "25:99" gives 1599.
    ''' </summary>
    Public Function ParseTimeOfDay(strTime As String) As Integer

        ' Parse a string of the form hh:mm and return the number of minutes past midnight

        ' If an error occurs, return 0.

        Try
            Dim strSplit() As String = strTime.Trim.Split(CChar(":"))
            ' Text without a colon, such as "7", returns 0, the same as midnight.
            If strSplit.Length < 2 Then Return 0

            ' A non-numeric field throws inside the Try, and the Catch turns that into 0.
            Dim intHours As Integer = Convert.ToInt32(strSplit(0)), intMinutes As Integer = Convert.ToInt32(strSplit(1))

            Return (60 * intHours + intMinutes)
        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Returns a seven-slot array. Slots 0 to 4 hold the first five space-delimited tokens and slot
    ''' 5 holds everything after the fifth space.
    ''' </summary>
    Public Function ParsePendingMessageList(strMessageLine As String) As String()

        ' Parse one line from the Pending SELSALOR message list.  See page 187 of the KPC-3 manual.

        ' Each line will be one of the following:
        ' FC EM BXCHYTPPUZ7K  352 57 <callsign>
        ' FC EM KPGBGBTPUZ7K 199919 25 325 MAIL1 <callsign>
        ' FC EM KPRLGSO4H8I9  24039 54 325 MAIL1 SMTP:<address>
        ' When the last parameter starts with SMTP:, remove that substring.

        ' The result is either:
        ' Nothing (if the parse is unsuccessful), or
        ' An array of strings with these contents:
        ' 0=FC
        ' 1=EM
        ' 2=Message identifier ("BXCHYTPPUZ7K")
        ' 3=Message size in bytes ("352")
        ' 4=Message uncompressed size in bytes ("57")
        ' 5=Mailbox (optional)
        ' 6=Remainder of the line, which might be "MAIL1 <callsign>" or "MAIL1 SMTP:<address>"

        Dim strTokens(6) As String

        ' Any exception, such as a Nothing line or an empty fourth token reaching Char.IsNumber,
        ' is caught and turned into a Nothing result.
        Try

            ' Since the last parameter is variable length and might include spaces, we can't easily use the
            ' String.Split method to find the tokens.  Instead, find the start positions of the first five
            ' tokens and extract them into the return array.  Then the remainder of the string gets stuffed
            ' into the return array.

            Dim intStartPos As Integer = 0, intEndPos As Integer = 0, J As Integer = 0

            Do
                ' Each pass finds the next space after the previous one. For "FC EM ABC 352 57
                ' MAIL1 X", the tokens are FC, EM, ABC, 352 and 57, and the loop stops after the
                ' fifth.
                intEndPos = strMessageLine.IndexOf(" ", intEndPos + 1)
                If intEndPos < 0 Then Exit Do
                strTokens(J) = strMessageLine.Substring(intStartPos, intEndPos - intStartPos)
                intStartPos = intEndPos + 1
                J += 1
                If J > 4 Then Exit Do
            Loop

            ' Fewer than five spaces means the fixed fields are incomplete, so the line is
            ' rejected.
            If J < 5 Then Return Nothing

            ' The fourth token must start with a digit.

            If Not Char.IsNumber(strTokens(3), 0) Then Return Nothing

            ' The last token is variable length.

            strTokens(5) = strMessageLine.Substring(intStartPos, strMessageLine.Length - intStartPos)
            ' The prefix test applies to the last parameter within the remainder held in slot 5.
            Dim intSmtpPos As Integer = strTokens(5).IndexOf("SMTP:")
            If intSmtpPos = 0 OrElse (intSmtpPos > 0 AndAlso strTokens(5).Chars(intSmtpPos - 1) = " "c) Then
                strTokens(5) = strTokens(5).Remove(intSmtpPos, 5)
            End If

        Catch
            Return Nothing
        End Try

        Return strTokens

    End Function

    ''' <summary>
    ''' Reduces the call to its base form first, so suffixed variants of our callsign or of an
    ''' auxiliary callsign still match. The = comparison is case-insensitive under Option Compare
    ''' Text.
    ''' </summary>
    Public Function IsOurCallsignOrTactical(strCall As String) As Boolean

        strCall = GetBaseCallsign(strCall)
        If strCall = strMyCallsign Then Return True

        ' Returning from inside SyncLock still releases the lock, so the early True cannot leave
        ' it held.
        SyncLock objAuxCallsignsLock
            If dicMyAuxCallsigns.ContainsKey(strCall) Then Return True
        End SyncLock

        Return False

    End Function

    Public Function GetCallsignArray() As String()
        ' Splits on single spaces only, so consecutive spaces in strCallSigns produce empty
        ' entries in the result.
        Return strCallSigns.Split(CChar(" "))
    End Function

    ''' <summary>
    ''' Round-trips the string through UTF-8 bytes. The constructor's True flag affects only the
    ''' preamble, not GetBytes, so no byte-order mark is added. Unpaired surrogates come back as the
    ''' replacement character.
    ''' </summary>
    Public Function encodeUTF8(str As String) As String

        Dim utf8 As New UTF8Encoding(True)

        Dim utf8Bytes As Byte() = utf8.GetBytes(str)

        Return utf8.GetString(utf8Bytes)

    End Function
    ''' <summary>
    ''' Performs the same UTF-8 round trip as encodeUTF8, decoding through ByteArrayToUTF8String, so
    ''' the result is a .NET string rather than raw bytes.
    ''' </summary>
    Public Function UnicodeToUTF8(ByVal strUnicode As String) As String

        Dim strUTF8 As String = ByteArrayToUTF8String(New UTF8Encoding().GetBytes(strUnicode))

        Return (strUTF8)

    End Function

    Public Function GetBytes(strText As String) As Byte()
        Return objISOEncoder.GetBytes(strText)
    End Function

    Public Function GetString(bytBuffer() As Byte, Optional intFirst As Integer = 0, Optional intLast As Integer = -1) As String

        Dim strReturn As String

        ' An empty buffer has upper bound -1, so any start index, including 0, returns an empty
        ' string here.
        If intFirst > bytBuffer.GetUpperBound(0) Then Return ""

        ' intLast is inclusive. With a 10-byte buffer, arguments 2 and 4 decode bytes 2, 3 and 4,
        ' while -1 or any value past the end is clamped to index 9.
        If (intLast = -1) Or (intLast > bytBuffer.GetUpperBound(0)) Then intLast = bytBuffer.GetUpperBound(0)

        strReturn = objISOEncoder.GetString(bytBuffer, intFirst, intLast - intFirst + 1)

        Return (strReturn)

    End Function

    ''' <summary>
    ''' On success, both outputs are strings of degrees with a hemisphere letter, such as "41.50N"
    ''' and "073.00W" style values, not signed numbers. blnFixedLen left-pads them to 6 and 7
    ''' characters.
    ''' </summary>
    Public Function GridSquareToDecimalDegrees(strGridSquare As String, ByRef strLatitude As String,
                                               ByRef strLongitude As String, Optional ByRef blnFixedLen As Boolean = False) As Boolean

        ' Convert a Grid Square string to the corresponding decimal latitude and longitude.
        ' Variable strLatitude will be positive for North and negative for South.
        ' Variable strLongitude will be positive for East and negative for West.
        ' Return True if everything works.

        Dim strReturn As String

        ' These early returns happen before the Try, so the ByRef outputs keep whatever the caller
        ' passed in.
        If strGridSquare Is Nothing Then Return False
        If strGridSquare.Trim = "" Then Return False

        ' A non-empty result from ValidateGridSquare is the error text. It is logged without the
        ' second flag the Catch path uses, and the conversion is abandoned.
        strReturn = ValidateGridSquare(strGridSquare)
        If strReturn <> "" Then
            Exceptions("[GridSquareToDecimalDegrees] " & strReturn & ". Gridsquare = " & strGridSquare, False)
            Return False
        End If

        Try

            ' Defaults are assigned before the format checks, so every later False return inside
            ' the Try leaves the outputs at 00.00N and 000.00W.
            strLatitude = "00.00N"          ' Defaults
            strLongitude = "000.00W"

            ' Decode the first two digits

            Dim strUpperlookup As String, sngLatitude As Double, sngLongitude As Double,
                strGrid As String = strGridSquare.Trim.ToUpper

            ' XX11 and XX11XX formats are the only formats currently allowed.

            If strGrid.Length < 4 Then
                ' Fewer than four characters cannot supply the field and square pairs the
                ' arithmetic below indexes into.
                Exceptions("[GridSquareToDecimalDegrees] GridSquare < 4 char. Gridsquare = " & strGridSquare, False)
                Return False
            End If

            ' Length is at least 4 chars.

            If Not (Char.IsLetter(strGrid.Chars(0)) And
                Char.IsLetter(strGrid.Chars(1)) And
                Char.IsDigit(strGrid.Chars(2)) And
                Char.IsDigit(strGrid.Chars(3))) Then
                Exceptions("[GridSquareToDecimalDegrees] Invalid GridSquare. Gridsquare = " & strGridSquare, False)
                Return False
            End If

            ' Five characters are rejected. Seven or more pass if characters 5 and 6 are letters,
            ' but then take the four-character branch below, so only the first four characters
            ' place them.
            If strGrid.Length > 4 Then
                If strGrid.Length < 6 Then
                    Exceptions("[GridSquareToDecimalDegrees] GridSquare < 6 char. Gridsquare = " & strGridSquare, False)
                    Return False
                End If
                If Not (Char.IsLetter(strGrid.Chars(4)) And Char.IsLetter(strGrid.Chars(5))) Then
                    Exceptions("[GridSquareToDecimalDegrees] Invalid GridSquare. Gridsquare = " & strGridSquare, False)
                    Return False
                End If
            End If

            ' Letter position in this string is the index for both field and subsquare letters.
            ' Only A to X are valid, and any other letter gives IndexOf -1.
            strUpperlookup = "ABCDEFGHIJKLMNOPQRSTUVWX"
            ' Second letter gives 10-degree latitude bands from -90 and the second digit adds
            ' single degrees. For FN31, N is index 13, so -100 + 10*14 + 1 = 41.
            sngLatitude = -100 + (10 * (1 + strUpperlookup.IndexOf(strGrid.Substring(1, 1))) + CInt(strGrid.Substring(3, 1)))
            ' Either branch evaluates -200 + 20*(index+1) + 2*digit. For FN31, F is index 5 and
            ' the digit is 3, so -200 + 120 + 6 = -74.
            If strUpperlookup.IndexOf(strGrid.Substring(0, 1)) < 9 Then
                sngLongitude = -200 + (20 * (1 + strUpperlookup.IndexOf(strGrid.Substring(0, 1))) + 2 * CInt(strGrid.Substring(2, 1)))
            Else
                sngLongitude = 20 * (1 + strUpperlookup.IndexOf(strGrid.Substring(0, 1))) - 200 + 2 * CInt(strGrid.Substring(2, 1))
            End If

            ' A four-character square spans 1 degree of latitude by 2 of longitude, so half of
            ' each is added to reach its centre. FN31 becomes 41.5 and -73, shown as 41.50N and
            ' 73.00W.
            If strGrid.Length <> 6 Then

                ' Move to center of grid

                sngLatitude += 0.5
                sngLongitude += 1
            Else
                ' Grid is extended to 6 places... more precise location

                ' Convert next two characters

                sngLatitude += (2.5 * (1 + strUpperlookup.IndexOf(strGrid.Substring(5, 1))) - 1.25) / 60
                ' Subsquares are 2.5 by 5 minutes, and each term lands on the subsquare centre.
                ' For FN31PR, R (index 17) adds 43.75/60 = 0.729 and P (index 15) adds 77.5/60 =
                ' 1.292, giving 41.73N and 72.71W.
                sngLongitude += (-2.5 + 5 * (1 + strUpperlookup.IndexOf(strGrid.Substring(4, 1)))) / 60

            End If
            ' The sign is turned into a hemisphere letter and the magnitude is formatted, so
            ' negative latitudes read S and negative longitudes read W.
            If sngLatitude < 0 Then strLatitude = ConvertDoubleToString(-sngLatitude, "#0.00") & "S" Else strLatitude = ConvertDoubleToString(sngLatitude, "#0.00") & "N"
            If sngLongitude < 0 Then strLongitude = ConvertDoubleToString(-sngLongitude, "##0.00") & "W" Else strLongitude = ConvertDoubleToString(sngLongitude, "##0.00") & "E"
            If blnFixedLen Then
                strLatitude = strLatitude.PadLeft(6)
                strLongitude = strLongitude.PadLeft(7)
            End If
            Return True

        Catch ex As Exception
            Exceptions("[GridSquareToDecimalDegrees] (" & strGridSquare & ") " & ex.Message, True)

            ' The outputs are reset because the exception may have struck after a partial
            ' assignment.
            strLatitude = "00.00N"
            strLongitude = "000.00W"
            Return False
        End Try

    End Function

    ' Compact telemetry for unexpected Serial Port IO exceptions.
    ' Keep this to a few events before the exception; later COM events can be unrelated background traffic.

    ''' <summary>
    ''' Builds a short code from owner, port and result. For example, "modem", "COM12" and "ok"
    ''' become "MODE12OK". The result keeps only the eight most recent codes.
    ''' </summary>
    Public Sub RecordSerialPortDiagnostic(strOwner As String, strPortName As String, strResult As String)

        Try
            ' Concatenating with "" turns a Nothing argument into an empty string, so Trim cannot
            ' throw.
            Dim strOwnerSafe As String = (strOwner & "").Trim.ToUpperInvariant
            Dim strPortSafe As String = (strPortName & "").Trim.ToUpperInvariant
            Dim strResultSafe As String = (strResult & "").Trim.ToUpperInvariant

            ' The COM prefix is dropped so the code stores only the port number, leaving more of
            ' the six-character port limit for it.
            If strPortSafe.StartsWith("COM", StringComparison.OrdinalIgnoreCase) Then strPortSafe = strPortSafe.Substring(3)
            strOwnerSafe = Text.RegularExpressions.Regex.Replace(strOwnerSafe, "[^A-Z0-9]", "")
            strPortSafe = Text.RegularExpressions.Regex.Replace(strPortSafe, "[^A-Z0-9]", "")
            ' The result field also keeps +, ?, ! and -, so a status character can appear
            ' alongside letters and digits.
            strResultSafe = Text.RegularExpressions.Regex.Replace(strResultSafe, "[^A-Z0-9+?!-]", "")

            If strOwnerSafe.Length > 4 Then strOwnerSafe = strOwnerSafe.Substring(0, 4)
            If strPortSafe.Length > 6 Then strPortSafe = strPortSafe.Substring(0, 6)
            If strResultSafe.Length > 3 Then strResultSafe = strResultSafe.Substring(0, 3)

            ' If any field ends up empty after filtering, the event is skipped entirely rather
            ' than recorded as a partial code.
            If strOwnerSafe = "" OrElse strPortSafe = "" OrElse strResultSafe = "" Then Return

            SyncLock objSerialPortDiagnosticLock
                queSerialPortDiagnostics.Enqueue(strOwnerSafe & strPortSafe & strResultSafe)
                ' Trimming to eight after each add keeps only events just before a failure, as the
                ' field's note requires.
                While queSerialPortDiagnostics.Count > 8
                    queSerialPortDiagnostics.Dequeue()
                End While
            End SyncLock

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Returns a suffix only when the stack trace passes through SerialStream. For example, it may
    ''' return " SP=MODE12OK,MODE12ER"; otherwise it returns an empty string.
    ''' </summary>
    Public Function SerialPortExceptionDiagnostic(strStack As String) As String

        ' Returns a compact diagnostic suffix only for Serial Port Exceptions.

        Try
            If String.IsNullOrWhiteSpace(strStack) OrElse
            strStack.IndexOf("System.IO.Ports.SerialStream", StringComparison.Ordinal) < 0 Then
                Return ""
            End If

            Dim strEvents() As String

            SyncLock objSerialPortDiagnosticLock
                ' The snapshot is copied under the lock, so the join below runs on a stable array
                ' while recording continues.
                strEvents = queSerialPortDiagnostics.ToArray()
            End SyncLock

            If strEvents.Length = 0 Then Return ""
            Return " SP=" & String.Join(",", strEvents)
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' With blnImmediate set, the report is published on the calling thread and bypasses the retry
    ''' queue. Otherwise it is queued for MQTTwork.
    ''' </summary>
    Public Sub ReportGeneralException(blnImmediate As Boolean, strType As String,
                                      strExceptionMessage As String,
                                      Optional strStack As String = "",
                                      Optional strOtherInformation As String = "")

        ' Try to silently report the exception... silently because any exceptions encountered are ignored.

        ' if the reported information is not just a thread abort (which sometimes is normal when trying 
        ' to shut down diferent tasks) send the information up.

        If IsThreadAbortExceptionText(strExceptionMessage) Then Return
        ' A thread abort in either the message or the stack suppresses the report.
        If IsThreadAbortExceptionText(strStack) Then Return

        Try

            ' Build up a string and send it out

            Dim objReport As New TortatraMQTT.ExceptionReport With
            {
                .Timestamp = DateTime.UtcNow.ToString("yyyyMMddHHmmssff"),
                .Callsign = strMyCallsign,
                .Gridsquare = strMyGridSquare,
                .Program = Application.ProductName,
                .Version = Application.ProductVersion,
                .ExceptionType = strType,
                .Message = strExceptionMessage,
                .Stack = strStack,
                .OtherInformation = strOtherInformation
            }
            ' The timestamp carries hundredths of a second after the 14 date-time digits, and
            ' program name and version come from the running application.
            Dim strJson As String = TortatraInterop.JsonSerializer(Of TortatraMQTT.ExceptionReport).Serialize(objReport)
            If blnImmediate Then
                Dim objMQTT As New TortatraMQTT.MQTT(objINIFile.GetString("Properties", "MQTT Host", "mqtt.example"), 1883, "<mqtt-user>", "<mqtt-password>")
                objMQTT.Publish("tortatra/programs/exception", strJson)
            Else
                SendMQTTReport("tortatra/programs/exception", strJson)
            End If
        Catch
            ' Any failure, whether building the JSON or publishing immediately, is swallowed here
            ' and only recorded by clearing blnReportViaMQTT.
            blnReportViaMQTT = False
        End Try

    End Sub
    ''' <summary>
    ''' Adds our position from GetOurPosition alongside callsign and grid, and always goes through
    ''' the queue, never an immediate publish.
    ''' </summary>
    Public Sub ReportEvent(strEvent As String, Optional strOtherInfo As String = "")

        ' Report an event.

        Try

            ' Build up a string and send it out

            Dim objReport As New TortatraMQTT.EventReport With
            {
                .Timestamp = DateTime.UtcNow.ToString("yyyyMMddHHmmssff"),
                .Event = strEvent,
                .Callsign = strMyCallsign,
                .Gridsquare = strMyGridSquare,
                .Latitude = GetOurPosition.dblLatitude,
                .Longitude = GetOurPosition.dblLongitude,
                .Program = Application.ProductName,
                .Version = Application.ProductVersion,
                .OtherInformation = strOtherInfo
            }

            Dim strJSON As String = TortatraInterop.JsonSerializer(Of TortatraMQTT.EventReport).Serialize(objReport)

            SendMQTTReport("tortatra/programs/event", strJSON)

        Catch
            blnReportViaMQTT = False
        End Try

    End Sub
    ''' <summary>
    ''' Only enqueues the report, so it returns at once; MQTTwork publishes it later when a
    ''' connection is available.
    ''' </summary>
    Private Sub SendMQTTReport(strTopic As String, strJson As String)
        Dim objMQTTparmas As New MQTTparams
        objMQTTparmas.strTopic = strTopic
        objMQTTparmas.strJson = strJson
        queMQTT.Enqueue(objMQTTparmas)

    End Sub
    ''' <summary>
    ''' Worker loop meant to run on its own thread until blnProgramClosing is set. It drains the
    ''' queue while an internet connection is reported, then waits about five seconds before trying
    ''' again.
    ''' </summary>
    Public Sub MQTTwork()
        Dim objMQTTparams As New MQTTparams
        Do While Not blnProgramClosing
            ' The connection test is repeated before every dequeue, so a lost connection pauses
            ' sending with items left in the queue.
            Do While queMQTT.Count > 0 AndAlso objSELSALORInterop.HaveInternetConnection("MQTTreport", False)

                If blnProgramClosing Then Exit Do

                ' TryDequeue overwrites the variable declared above, so each pass works on the
                ' item just removed.
                If queMQTT.TryDequeue(objMQTTparams) Then
                    Dim blnOK As Boolean = False

                    Try
                        Dim objMQTT As New TortatraMQTT.MQTT(objINIFile.GetString("Properties", "MQTT Host", "mqtt.example"), 1883, "<mqtt-user>", "<mqtt-password>")
                        ' The Publish result is treated as an error text, so only an empty return
                        ' counts as delivered.
                        blnOK = (objMQTT.Publish(objMQTTparams.strTopic, objMQTTparams.strJson) = "")
                    Catch
                        ' Eat the exception
                    End Try
                    If Not blnOK Then
                        objMQTTparams.intRetryCount += 1
                        ' A failed item goes to the back of the queue until its twentieth failure,
                        ' after which it is dropped. Exiting the inner loop makes the next attempt
                        ' wait for the sleep below.
                        If objMQTTparams.intRetryCount < 20 Then queMQTT.Enqueue(objMQTTparams)
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop
            ' Ten half-second naps instead of one long sleep let shutdown end the worker within
            ' about half a second.
            For J = 1 To 10
                If blnProgramClosing Then Exit For
                Threading.Thread.Sleep(500)
            Next
        Loop
    End Sub
    ''' <summary>
    ''' Adds the closing flag and the current session description to the message, then queues the
    ''' report through the non-immediate path.
    ''' </summary>
    Public Sub ReportException(strExceptionMessage As String, Optional strStack As String = "", Optional strOtherInformation As String = "")
        If blnProgramClosing Then Return

        If IsThreadAbortExceptionText(strExceptionMessage) Then Return
        If IsThreadAbortExceptionText(strStack) Then Return

        ReportGeneralException(False, "Exception", strExceptionMessage & " Closing=" & blnProgramClosing.ToString & " Session=" & ExceptionSessionDescription(), strStack, strOtherInformation)
    End Sub

    ''' <summary>
    ''' For a packet session the packet type is appended, so "Packet" with packet type "Direct"
    ''' gives "Packet Direct"; other session types are returned trimmed.
    ''' </summary>
    Public Function ExceptionSessionDescription() As String

        Dim strSession As String = (strSessionType & "").Trim

        If strSession.StartsWith("Packet", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(strPacketType) Then
            strSession = strSession & " " & strPacketType.Trim
        End If

        Return strSession

    End Function
    ''' <summary>
    ''' Publishes the program and version given by the caller, not this application's own, together
    ''' with callsign, grid and position.
    ''' </summary>
    Public Sub ReportVersionMQTT(strProgram As String, strVersion As String, Optional strOtherInfo As String = "")
        Try
            ' Build up a string and send it out

            Dim objReport As New TortatraMQTT.VersionReport With
            {
                .Timestamp = DateTime.UtcNow.ToString("yyyyMMddHHmmssff"),
                .Callsign = strMyCallsign,
                .Gridsquare = strMyGridSquare,
                .Latitude = GetOurPosition.dblLatitude,
                .Longitude = GetOurPosition.dblLongitude,
                .Program = strProgram,
                .Version = strVersion,
                .OtherInformation = strOtherInfo
            }
            Dim strJson As String = TortatraInterop.JsonSerializer(Of TortatraMQTT.VersionReport).Serialize(objReport)

            SendMQTTReport("tortatra/programs/version", strJson)

        Catch
            blnReportViaMQTT = False
        End Try

    End Sub

    ''' <summary>
    ''' Upper-cases the callsign and strips a period suffix and then a dash suffix, so "n0call-7.x"
    ''' gives "N0CALL". A Nothing argument throws at Trim.
    ''' </summary>
    Public Function GetBaseCallsign(strCallsign As String) As String

        ' Return the callsign without any SSID or anything following a period.

        Dim strSplit(), strReturn As String

        strCallsign = strCallsign.Trim.ToUpper
        If strCallsign = "" Then Return ""

        ' Tactical addresses are returned as they are
        If objSELSALORInterop.IsTacticalAddress(strCallsign) Then Return strCallsign

        ' get rid of anything following a period
        strSplit = strCallsign.Trim.Split(CChar("."))
        ' Only the text before the first period is kept.
        If strSplit.Count > 1 Then strCallsign = strSplit(0)

        ' get rid of trailing ssid 
        strSplit = strCallsign.Trim.Split(CChar("-"))
        ' The part before the first dash is kept, so a tactical address never reaches this step
        ' because it was returned unchanged above.
        strReturn = strSplit(0).Trim

        Return strReturn

    End Function

    ''' <summary>
    ''' Reads lines of the form callsign followed by grid square. Lines whose callsign or grid fails
    ''' validation are skipped, and reading stops at the first blank line as well as at end of file.
    ''' </summary>
    Public Sub GetGridSquares()

        ' Populate the gridsquares dictionary by reading a text file.  
        dicGridSquares.Clear()

        Dim strText As String

        ' The file name is appended directly, so strDataDirectory is expected to end with a path
        ' separator. A missing file leaves the dictionary empty without any message.
        If My.Computer.FileSystem.FileExists(strDataDirectory & "Grid Squares.txt") = False Then Return
        Try
            strText = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Grid Squares.txt")
        Catch
            Exceptions("Globals.GetGridSquares exception on accessing file: " & Err.Description, True)
            MessageBox.Show("Error opening Grid Squares.txt file: " & Err.Description, "Error opening file",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        Dim objReader As StringReader, strLine As String

        objReader = New StringReader(strText)

        Do
            strLine = objReader.ReadLine
            If IsNothing(strLine) Then Exit Sub
            If strLine = "" Then Exit Sub
            Dim strSplit() As String = strLine.Split(CChar(" "))
            If strSplit.Length > 1 Then
                If objSELSALORInterop.IsValidCallsign(strSplit(0)) Then
                    If ValidateGridSquare(strSplit(1)) = "" Then
                        ' A repeated callsign replaces the earlier entry.
                        dicGridSquares(strSplit(0)) = strSplit(1)
                    End If
                End If
            End If

        Loop

    End Sub
    ''' <summary>
    ''' ASCII decoding turns any byte above 127 into a question mark.
    ''' </summary>
    Public Function ByteArrayToString(bytEncoded As Byte()) As String

        ' Convert a byte array to ASCII characters, including control characters

        Return Encoding.ASCII.GetString(bytEncoded)

    End Function
    ''' <summary>
    ''' intLength works as an end index, not a count: the number of bytes taken is intLength -
    ''' intStart, so arguments 2 and 5 decode bytes 2 to 4. The default runs to the end of the
    ''' array.
    ''' </summary>
    Public Function ByteArrayToString(bytEncoded As Byte(), intStart As Integer, Optional intLength As Integer = -1) As String

        ' Convert a byte array to ASCII characters, including control characters

        ' If no length is given, convert from intStart to the end of the array.

        If intLength < 0 Then intLength = bytEncoded.Length
        Dim intN As Integer = intLength - intStart
        Return Encoding.ASCII.GetString(bytEncoded, intStart, intN)

    End Function

    ''' <summary>
    ''' For example, bytes 72, 10 and 105 become "H_i". The replacement character must fit in a
    ''' byte, or Convert.ToByte throws.
    ''' </summary>
    Public Function ByteArrayToStringPrintable(bytEncoded As Byte(), Optional chrReplace As Char = "_"c) As String

        ' Convert a byte() to characters.  Unprintable (chars < 32 or >= 127) are replaced with chrReplace.

        Dim intSize As Integer = bytEncoded.Length
        Dim bytPrintable(intSize - 1) As Byte, J As Integer

        For J = 0 To intSize - 1
            If (bytEncoded(J) >= 32) And (bytEncoded(J) < 127) Then bytPrintable(J) = bytEncoded(J) Else bytPrintable(J) = Convert.ToByte(chrReplace)
        Next

        Return (Encoding.ASCII.GetString(bytPrintable))

    End Function

    ''' <summary>
    ''' Uses the same end-index convention as the ByteArrayToString overload, and an empty or
    ''' reversed range returns an empty string before any copying.
    ''' </summary>
    Public Function ByteArrayToStringPrintable(bytEncoded As Byte(), intStart As Integer, Optional intLength As Integer = -1, Optional chrReplace As Char = "_"c) As String

        ' Convert a byte() to characters.  Unprintable (chars < 32 or >= 127) are replaced with chrReplace.

        If intLength < 0 Then intLength = bytEncoded.Length
        Dim intSize As Integer = intLength - intStart

        If intSize <= 0 Then Return ""

        Dim bytBuff(intSize) As Byte
        ' The selected range is copied out first so the filter below can index from zero.
        Array.Copy(bytEncoded, intStart, bytBuff, 0, intSize)
        Dim bytPrintable(intSize - 1) As Byte, J As Integer

        For J = 0 To intSize - 1
            If (bytBuff(J) >= 32) And (bytBuff(J) < 127) Then bytPrintable(J) = bytBuff(J) Else bytPrintable(J) = Convert.ToByte(chrReplace)
        Next

        Return Encoding.ASCII.GetString(bytPrintable)

    End Function

    ''' <summary>
    ''' Decodes up to, but not including, the first zero byte, so 65, 66, 0, 67 gives "AB". Without
    ''' a zero the whole array is used, and a leading zero gives an empty string.
    ''' </summary>
    Public Function ByteArrayToStringNullTerminated(bytEncoded As Byte()) As String

        ' Convert a byte array to ASCII characters, assuming that the string is terminated by a null

        Dim intPos As Integer, bytString() As Byte

        ' If no null is found, the for-next loops will exit with intPos = bytEncoded.Length

        For intPos = 0 To bytEncoded.Length - 1
            If bytEncoded(intPos) = 0 Then Exit For
        Next
        ' With intPos = 0 this ReDim creates an empty array, which Array.Copy and GetString
        ' accept.
        ReDim bytString(intPos - 1)
        Array.Copy(bytEncoded, bytString, intPos)

        Return Encoding.ASCII.GetString(bytString)

    End Function
    ''' <summary>
    ''' The default UTF8Encoding replaces invalid byte sequences with the replacement character
    ''' instead of throwing.
    ''' </summary>
    Public Function ByteArrayToUTF8String(input As Byte()) As String

        ' Convert a byte array to UTF8 encoded string, including control characters

        Return New UTF8Encoding().GetString(input)

    End Function

End Module

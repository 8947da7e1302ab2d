Option Compare Text

Partial Public Module Globals

    'true if a .bin file needs to be created

    'reference to the INI file object

    ''' <summary>
    ''' Do we have the callsign to grid square dictionary loaded?
    ''' </summary>
    Public Sub CheckCallsignToGridSquare()
        'Do we have the callsign to grid square dictionary loaded?
        SyncLock objCallsignToGridSquareLock
            ' The test and the load sit together inside the lock, so concurrent callers load the
            ' file once. The flag is raised only after SetupCallsignToGridSquare returns. If that
            ' call throws, the flag stays False and the next call tries again.
            If blnHaveCallsignToGridSquare = False Then
                SetupCallsignToGridSquare()
                blnHaveCallsignToGridSquare = True
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Set up the callsign to grid square dictionary
    ''' </summary>
    Public Sub SetupCallsignToGridSquare()
        Dim strSOLRITRACallsign As String
        Dim strGridSquare As String
        Dim strBuffer As String
        Dim strFields As String()
        Dim sr As IO.StringReader

        ' CheckSOLRITRAChannelsFile extracts both .dat files from the default zip when either one is
        ' missing. Extraction can fail, so the file is tested again before it is read.
        CheckSOLRITRAChannelsFile()       'recreate file if it doesn't exist

        ' Clearing first means a reload never keeps entries from an earlier version of the file.
        dicCallsignToGridSquare.Clear()

        If My.Computer.FileSystem.FileExists(Globals.strDataDirectory + "SOLRITRA Channels.dat") Then
            'load grid square and frequency into the dictionary
            strBuffer = My.Computer.FileSystem.ReadAllText(Globals.strDataDirectory + "SOLRITRA Channels.dat")
            'Read in the file.
            sr = New IO.StringReader(strBuffer)
            ' Reads one line per pass from the text that was loaded into memory in a single read.
            Do
                strBuffer = sr.ReadLine()
                ' Only the end of the text ends the loop. A blank line splits to a single field
                ' and is skipped below, so later lines are still read.
                If strBuffer Is Nothing Then Exit Do
                ' Expected layout is callsign|gridsquare, optionally followed by more fields,
                ' which are ignored. Lines with fewer than two fields are skipped.
                strFields = strBuffer.Split("|"c)
                If strFields.Length >= 2 Then
                    'enough fields
                    strSOLRITRACallsign = strFields(0)     'get the callsign
                    strGridSquare = strFields(1)            'get the grid square
                    ' An empty result from ValidateGridSquare is taken as valid. Any other result
                    ' drops the line, so callers never get back a grid square that failed
                    ' validation.
                    If ValidateGridSquare(strGridSquare) = "" Then 'is it OK?
                        ' The duplicate check keeps the first occurrence and stops Add from
                        ' throwing on a repeated key.
                        If dicCallsignToGridSquare.ContainsKey(strSOLRITRACallsign) = False Then 'no key yet, need to add
                            dicCallsignToGridSquare.Add(strSOLRITRACallsign, strGridSquare) 'add it
                        End If
                    End If

                End If
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Lowering the flag makes the next CheckCallsignToGridSquare reread the file.
    ''' ForcePropagationUpdate relies on this.
    ''' </summary>
    Public Sub ResetCallsignToGridSquare()
        dicCallsignToGridSquare.Clear()
        blnHaveCallsignToGridSquare = False
    End Sub

    ''' <summary>
    ''' Convert a callsign to Gridsquare using the current SOLRITRA list
    ''' </summary>
    ''' <param name="strCallsign"></param>
    ''' <returns></returns>
    Public Function CallsignToGridSquare(ByVal strCallsign As String) As String
        ' Looks only at what is already loaded, so callers must run CheckCallsignToGridSquare
        ' first. An unknown callsign gives "" rather than an exception.
        If dicCallsignToGridSquare.ContainsKey(strCallsign) Then
            Return dicCallsignToGridSquare(strCallsign)        'found
        Else
            Return ""                           'not found
        End If
    End Function

    ''' <summary>
    ''' Escape characters for SQL
    ''' </summary>
    ''' <param name="strText"></param>
    ''' <returns></returns>
    Function StringToSQL(ByVal strText As String) As String
        ' Function: StringToSQL
        ' Description: This function escapes a string for SQL.
        '
        ' Parameters:
        '    strText - input string (not SQL escaped)
        ' Returns:
        '    The input string is returned, with the SQL escape characters
        '    ', ‘, ’ and \ escaped
        Dim objBuilder As New Text.StringBuilder
        ' Builds the result one character at a time. Any character not matched below is copied
        ' unchanged. For example, O'Neil becomes O\'Neil and a\b becomes a\\b.
        For Each element As Char In strText
            Select Case element
                ' The backslash is doubled before anything else, because it is the escape
                ' character itself.
                Case "\"
                    objBuilder.Append("\\")  ' SQL
                Case "'"c
                    objBuilder.Append("\'")  ' SQL
                ' Both characters in this Chr range become the same escaped straight quote as a
                ' plain apostrophe, so the output holds only one kind of quote.
                Case Chr(145) To Chr(146)
                    objBuilder.Append("\'")  ' SQL
                Case Else
                    objBuilder.Append(element)    ' output
            End Select
        Next
        Return objBuilder.ToString     ' return result
    End Function

    ''' <summary>
    ''' Convert a normal VB format time to SOLRITRA Express format
    ''' </summary>
    ''' <param name="dttTime"></param>
    ''' <returns></returns>
    Public Function FormatTime(ByVal dttTime As Date) As String
        ' This function converts a date and time into the format needed
        ' for a Tortatra CMS command. Some people change the format
        ' to yyyy-MM-dd. This periodically causes trouble when the CMS
        ' is having problems and may send partial messages.
        ' into the format needed
        Try
            ' The backslashes make "/" and ":" literal, so the current culture's separators cannot
            ' replace them. Any "." that still appears becomes "/". The result is a four-digit
            ' year, two-digit month and day, then 24-hour hours and minutes, for example "…
            ' 14:07".
            Return Format(dttTime, "yyyy\/MM\/dd HH\:mm").Replace(".", "/")
        Catch
            ' Returns a fixed string of the same shape when Format throws, so callers always get
            ' parsable text.
            Return "2000/01/01 00:00"
        End Try
    End Function

    ''' <summary>
    ''' Return the current UTC timestamp in the standard SOLRITRA Express format
    ''' </summary>
    ''' <returns></returns>
    Function Timestamp() As String
        ' Same layout as FormatTime, but always taken from the current UTC clock.
        Return Format(System.DateTime.UtcNow, "yyyy\/MM\/dd HH\:mm").Replace(".", "/")
    End Function

    ''' <summary>
    ''' Return the current UTC timestamp in another format
    ''' </summary>
    ''' <returns></returns>
    Function TimestampEx() As String
        Dim dttD As DateTime
        dttD = System.DateTime.UtcNow
        ' Adds seconds to the FormatTime layout, for example "… 14:07:33".
        Return Format(dttD, "yyyy\/MM\/dd HH\:mm\:ss").Replace(".", "/")
    End Function

    ''' <summary>
    ''' Return current time as a string
    ''' </summary>
    ''' <param name="blnUTC">time is UTC</param>
    ''' <returns></returns>
    Function TimeStampText(Optional ByVal blnUTC As Boolean = True) As String
        Dim dttD As DateTime
        If blnUTC Then
            dttD = System.DateTime.UtcNow
        Else
            dttD = System.DateTime.Now
        End If

        ' The only stamp here that can use local time, and the only one without the dot
        ' replacement. It gives the seconds layout of TimestampEx.
        Return Format(dttD, "yyyy\/MM\/dd HH\:mm\:ss")
    End Function

    ''' <summary>
    ''' Return Standard Timestamp
    ''' </summary>
    ''' <returns></returns>
    Function TimestampStandard() As String
        ' Uses dashes between the date parts instead of slashes. The time part matches Timestamp.
        Return Format(System.DateTime.UtcNow, "yyyy\-MM\-dd HH\:mm").Replace(".", "/")
    End Function

    ''' <summary>
    ''' Return Standard Timestamp EX
    ''' </summary>
    ''' <returns></returns>
    Function TimestampExStandard() As String
        ' Dash-separated date plus seconds, in UTC.
        Return Format(System.DateTime.UtcNow, "yyyy\-MM\-dd HH\:mm\:ss").Replace(".", "/")
    End Function
    Function FormatNetTime() As String
        ' Fourteen digits with no separators, year down to seconds, in UTC. Every field is a
        ' digit, so the culture cannot alter it.
        Return Date.UtcNow.ToString("yyyyMMddHHmmss")
    End Function

    ''' <summary>
    ''' Format an integer
    ''' </summary>
    ''' <param name="intValue">value to format</param>
    ''' <param name="intTotalWidth">total fixed width</param>
    ''' <returns></returns>
    Function FormatInt(ByVal intValue As Integer, ByVal intTotalWidth As Integer) As String
        ' Left-pads with spaces up to intTotalWidth. A number already that wide or wider is
        ' returned whole and never cut. For example, 42 with width 5 gives "   42", and 123456
        ' with width 3 stays "123456".
        Dim strBuffer As String
        strBuffer = Convert.ToString(intValue)
        While strBuffer.Length < intTotalWidth
            strBuffer = " " + strBuffer
        End While
        Return strBuffer
    End Function

    ''' <summary>
    ''' Format a float value, uses current locale
    ''' </summary>
    ''' <param name="dblValue">value to format</param>
    ''' <param name="intTotalWidth">total width</param>
    ''' <param name="intDecimalPlaces">number of decimal places</param>
    ''' <returns></returns>
    Function FormatFloat(ByVal dblValue As Double, ByVal intTotalWidth As Integer, ByVal intDecimalPlaces As Integer) As String
        Dim strBuffer As String
        ' Convert.ToString uses the current culture, which is why the separator is normalised to
        ' "." on the next line before the digits are counted.
        strBuffer = Convert.ToString(dblValue)
        strBuffer = strBuffer.Replace(Globals.strDecimalSeparator, ".")
        ' An integral value gets a trailing point so the digit counting below always has a "." to
        ' measure from. For example, 5 becomes "5.".
        If Not strBuffer.Contains(".") Then
            strBuffer = strBuffer + "."     'make it look like there are decimal places
        End If
        Dim intDecPoint As Integer = strBuffer.IndexOf("."c)
        ' With zero places the point is counted as one of the digits after it, so the truncation
        ' below removes the "." as well. For example, 12.7 with 0 places gives "12.7" with point
        ' index 1, and intDec 2 removes two characters, leaving "12".
        If intDecimalPlaces = 0 Then
            intDecPoint = intDecPoint - 1
        End If
        ' Counts the characters after the point. For example, "3.14159" has point index 1 and
        ' length 7, so intDec is 5.
        Dim intDec As Integer = strBuffer.Length - intDecPoint - 1
        If intDec > intDecimalPlaces Then
            ' Cuts off extra digits without rounding. For example, 3.14159 with 2 places gives
            ' "3.14", and 2.999 gives "2.99".
            strBuffer = strBuffer.Substring(0, strBuffer.Length - (intDec - intDecimalPlaces)) 'truncate
        Else
            ' Pads with zeros when there are too few digits. For example, 5 with 2 places goes
            ' from "5." to "5.00".
            While intDec < intDecimalPlaces
                'It is less than needed
                strBuffer = strBuffer + "0"
                intDec = intDec + 1
            End While
        End If

        ' Pads on the left to the total width after the decimals are fixed. For example, "3.14"
        ' with width 8 gives "    3.14".
        While strBuffer.Length < intTotalWidth
            strBuffer = " " + strBuffer
        End While
        Return strBuffer.Replace(Globals.strDecimalSeparator, ".")    'return the string
    End Function

    ''' <summary>
    ''' Format float value
    ''' </summary>
    ''' <param name="dblValue">value to format</param>
    ''' <param name="strFormat">string format</param>
    ''' <returns></returns>
    Function FormatFloat(ByVal dblValue As Double, Optional ByVal strFormat As String = "") As String
        ' With no format string the value uses the default ToString. Otherwise strFormat is
        ' applied, for example "0.00". In both cases the locale separator is then replaced with
        ' ".".
        Dim strBuffer As String
        If strFormat = "" Then
            strBuffer = dblValue.ToString()
        Else
            strBuffer = dblValue.ToString(strFormat)
        End If
        Return strBuffer.Replace(Globals.strDecimalSeparator, ".")
    End Function

    ''' <summary>
    ''' Compatibility routine.  Formats the double according to the format string and normalizes the decimal point in case it came from
    ''' a locale that needed something else.  Returns the string.
    ''' </summary>
    ''' <param name="d">double</param>
    ''' <param name="f">format string</param>
    ''' <returns>String formatted double</returns>
    Function ConvertDoubleToString(ByVal d As Double, ByVal f As String) As String
        Dim s As String
        ' VB Format uses the current culture, so the locale separator it produces is turned into
        ' "." on the next line.
        s = Format(d, f)              'use VB format
        s = s.Replace(Globals.strDecimalSeparator, ".")                    'make a simple decimal point
        Return s
    End Function

    ''' <summary>
    ''' Convert a string to a double
    ''' </summary>
    ''' <param name="s">string</param>
    ''' <returns>double or 0 if not possible</returns>
    Function ConvertStringToDouble(ByVal s As String, Optional ByVal strCaller As String = "") As Double
        ' Null input is logged with the caller's tag and gives 0, the same result as a real zero.
        If s Is Nothing Then
            Exceptions("[ConvertStringToDouble] (" + strCaller + ") called with null string.", True)
            Return 0
        End If
        s = s.Trim
        ' Whitespace-only input is also logged and gives 0.
        If s = "" Then
            Exceptions("[ConvertStringToDouble] (" + strCaller + ") called with empty string.", True)
            Return 0
        End If
        Dim d As Double = 0
        ' Both "." and "," are mapped to the locale separator, so "3.5" and "3,5" both parse as
        ' 3.5 in any locale. Text that holds both characters, such as "1,234.5", ends up with two
        ' separators and falls into the logged failure path, returning 0.
        s = s.Replace(".", Globals.strDecimalSeparator) ' etc.: replace comma with current decimal or decimal with comma
        s = s.Replace(",", Globals.strDecimalSeparator) ' decimal point possibility
        Try
            d = Convert.ToDouble(s)
        Catch ex As Exception
            Exceptions("[ConvertStringToDouble] (" + strCaller + ") exception " + ex.Message, True)
        End Try
        Return d
    End Function

    ''' <summary>
    ''' Convert an integer to double
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    Function ConvertIntToDouble(ByVal s As Integer) As Double
        Dim d As Double = 0

        Try
            ' Every Integer converts to Double exactly, so the result always equals s.
            d = CDbl(s)
        Catch ex As Exception
            Exceptions("[ConvertDouble.Integer] " & ex.Message, True)
        End Try
        Return d
    End Function

    ''' <summary>
    ''' Convert an object to double
    ''' </summary>
    ''' <param name="s">the object</param>
    ''' <returns>double or 0 if not possible</returns>
    Function ConvertObjToDouble(ByVal s As Object) As Double
        Dim d As Double = 0

        Try
            ' On a failed conversion the error is logged and the initial 0 is returned.
            d = CDbl(s)      'this statement throws if the object cannot be converted
        Catch ex As Exception
            Exceptions("[ConvertDouble.Object] " & ex.Message, True)
        End Try
        Return d
    End Function

    ''' <summary>
    ''' String to Integer with default
    ''' </summary>
    ''' <param name="strValue">string value</param>
    ''' <param name="intDefault">default if not conversion possible</param>
    ''' <returns></returns>
    Function StringToInt(ByVal strValue As String, Optional ByVal intDefault As Integer = 0) As Integer
        ' Any exception gives intDefault. That includes a null strValue at Trim, a decimal such as
        ' "3.5" that passes IsNumeric but not Convert.ToInt32, and a number too large for Int32.
        Try
            If IsNumeric(strValue.Trim) Then
                Return Convert.ToInt32(strValue.Trim)
            Else
                Return intDefault
            End If
        Catch
            Return intDefault
        End Try
    End Function

    ''' <summary>
    ''' Updates restore to default.
    ''' </summary>
    ''' <param name="strSection">Section of the ini file to be read or, if necessary, updated with the restore to default.</param>
    ''' <param name="strKey">Key to be read or, if necessary, updated with the restore to default.</param>
    ''' <param name="intDefault">Default value to be set if out of bounds from ini file or not read in from ini.</param>
    ''' <param name="intMinimum">Minimum value accepted for the ini file variable.</param>
    ''' <param name="intMaximum">Maximum value accepted for the ini file value.</param>
    ''' <returns></returns>
    Public Function GetBoundedINIInteger(ByVal strSection As String, ByVal strKey As String,
                                         ByVal intDefault As Integer, ByVal intMinimum As Integer,
                                         ByVal intMaximum As Integer) As Integer
        ' intDefault is passed to GetInteger as the value to use when the key is absent.
        Dim intValue = objINIFile.GetInteger(strSection, strKey, intDefault)
        ' Both bounds are inclusive. For example, with a range of 1 to 10, a stored 0 or 11 is
        ' logged, replaced by intDefault in the INI file, flushed at once and returned. intDefault
        ' itself is not checked against the range.
        If intValue < intMinimum OrElse intValue > intMaximum Then
            EventsLog("*** Invalid INI value [" & strSection & "] " & strKey & "=" & intValue.ToString() &
                    " is outside the supported range " & _
                      intMinimum.ToString() & "-" & intMaximum.ToString() & ". Restoring default " &
                      intDefault.ToString() & ".", True)
            objINIFile.WriteInteger(strSection, strKey, intDefault)
            objINIFile.Flush()
            Return intDefault
        Else
            Return intValue
        End If
    End Function

    ''' <summary>
    ''' Check string to see if it contains a number
    ''' </summary>
    ''' <param name="strValue">a string</param>
    ''' <returns>true if numeric</returns>
    Function CheckNumeric(ByVal strValue As String) As Boolean
        Dim strBuffer As String
        ' Null, blank and a lone "-" are rejected before IsNumeric sees them.
        If strValue Is Nothing Then Return False
        strBuffer = strValue.Trim
        If strBuffer = "" Or strBuffer = "-" Then Return False
        ' Uses the same separator mapping as ConvertStringToDouble, so a string this function
        ' accepts is normally one that function can also parse.
        strBuffer = strBuffer.Replace(".", Globals.strDecimalSeparator)
        strBuffer = strBuffer.Replace(",", Globals.strDecimalSeparator)
        Try
            Return IsNumeric(strBuffer)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Convert a byte array into the ASCII representation of that hex
    ''' </summary>
    ''' <param name="byteIn">byte array</param>
    ''' <param name="strCharDelim">optional character delimiter</param>
    ''' <param name="intLength">optional length</param>
    ''' <returns></returns>
    Public Function ByteArrayToHexString(ByVal byteIn As Byte(), Optional ByVal strCharDelim As String = "", Optional ByVal intLength As Integer = 0) As String
        ' A length of 0 means the whole array. A length larger than the array just stops at the
        ' array's end, because the loop walks the array itself.
        If intLength = 0 Then
            intLength = byteIn.Length      'use passed length
        End If

        Dim intPosition As Integer = 0
        Dim hex As New Text.StringBuilder(intLength * 2)
        For Each myByte As Byte In byteIn
            If intPosition >= intLength Then Exit For
            ' Testing hex.Length puts the delimiter only between bytes, never before the first.
            ' For example, bytes 10 and 255 with ":" give "0A:FF".
            If strCharDelim <> "" And hex.Length > 0 Then
                hex.Append(strCharDelim)
            End If
            ' X2 gives exactly two uppercase hex digits per byte, including a leading zero.
            hex.AppendFormat("{0:X2}", myByte)
            intPosition = intPosition + 1
        Next
        Return hex.ToString()     'returns hexadecimal
    End Function

    ''' <summary>
    ''' Convert a string to an ASCII byte array
    ''' </summary>
    ''' <param name="strText"></param>
    ''' <returns></returns>
    Public Function StringToByteArray(ByVal strText As String) _
        As Byte()
        ' Encoding.ASCII turns each character outside 7-bit ASCII into "?", so the output has one
        ' byte per input character.
        Return Text.Encoding.ASCII.GetBytes(strText)
    End Function

    ''' <summary>
    ''' Convert a Hex string to a byte array
    ''' </summary>
    ''' <param name="hexString">the hex string</param>
    ''' <returns>byte array</returns>
    Public Function HexStringToByteArray(ByVal hexString As String) As Byte()
        ' An odd-length string cannot form whole byte pairs, so the result is Nothing. Callers
        ' must check for Nothing before using the array.
        If hexString.Length Mod 2 <> 0 Then
            Return Nothing
        End If

        Dim bytes As Byte() = New Byte(hexString.Length \ 2 - 1) {}
        For i As Integer = 0 To bytes.Length - 1
            Dim hex As String = hexString.Substring(i * 2, 2)
            ' Each two-character slice is parsed as hex in either letter case. For example, "0AFF"
            ' gives bytes 10 and 255. A pair that is not hex throws, and this method does not
            ' catch it.
            bytes(i) = Byte.Parse(hex, Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture)
        Next
        Return bytes
    End Function

    ''' <summary>
    ''' Remove extra empty lines at the end of a message
    ''' </summary>
    ''' <param name="strMessageBody"></param>
    ''' <returns></returns>
    Public Function RemoveExtraLines(ByVal strMessageBody As String) As String
        ' Trim removes leading and trailing line breaks as well as spaces, so the body never ends
        ' with empty lines.
        strMessageBody = strMessageBody.Trim
        ' Dropping every LF and then expanding every CR makes CRLF breaks and lone-CR breaks both
        ' come out as CRLF, which the collapsing below depends on.
        strMessageBody = strMessageBody.Replace(vbLf, "")
        strMessageBody = strMessageBody.Replace(vbCr, vbCrLf)
        Dim s1 As String = vbCrLf + vbCrLf + vbCrLf
        Dim s2 As String = vbCrLf + vbCrLf
        ' One Replace pass is not enough, because matches do not overlap. Four CRLFs in a row
        ' become three after the first pass and two after the second. The loop ends with at most
        ' one blank line between paragraphs.
        While strMessageBody.Contains(s1)
            strMessageBody = strMessageBody.Replace(s1, s2)
        End While

        Return strMessageBody
    End Function

    ''' <summary>
    ''' Returns true if the user has the MARS service code
    ''' </summary>
    ''' <see cref="IsMARS()"></see>
    ''' <returns></returns>
    Public Function IsMARS() As Boolean
        ' True only when strMARSServiceCode is one of the user's space-separated codes. The same
        ' test picks the MARS archive in ExtractDefaultSOLRITRAChannels.
        Return VerifyServiceCode(strMARSServiceCode)
    End Function

    ''' <summary>
    ''' Returns true if the user has the SHARES service code
    ''' </summary>
    ''' <see cref="IsSHARES()"></see>
    ''' <returns></returns>
    Public Function IsSHARES() As Boolean
        ' True only when strSHARESServiceCode is one of the user's codes.
        ' ExtractDefaultSOLRITRAChannels checks it after MARS.
        Return VerifyServiceCode(strSHARESServiceCode)
    End Function

    ''' <summary>
    ''' Returns true if the user is allowed to use auto connect.
    ''' </summary>
    ''' <see cref="AllowHFAutoConnect()"></see>
    ''' <returns>True if we are allowed to use HF automated connection features</returns>
    Public Function AllowHFAutoConnect() As Boolean
        Dim blnAllowed As Boolean = False
        Try
            ' Needs the auto-connect code, plus either the SHARES code or a True result from
            ' WDTcallsign for strMyCallsign. And and Or do not short-circuit, so every test runs.
            ' Any exception is logged and leaves the result False.
            blnAllowed = VerifyServiceCode(strAutoConnectServiceCode) And (IsSHARES() Or WDTcallsign(strMyCallsign))
        Catch ex As Exception
            Exceptions("Exception in AllowHFAutoConnect: " & ex.Message, True)
        End Try
        Return blnAllowed
    End Function

    ''' <summary>
    ''' Returns true if user is allowed to use any MPS even if we are connecting directly.
    ''' </summary>
    ''' <see cref="AllowAnyMPS()"></see>
    ''' <returns></returns>
    Public Function AllowAnyMPS() As Boolean
        Return VerifyServiceCode(strAllowAnyMPSServiceCode)
    End Function

    ''' <summary>
    ''' Returns true if user is allowed to use multi-ping.
    ''' </summary>
    ''' <see cref="AllowMultiPing()"></see>
    ''' <returns></returns>
    Public Function AllowMultiPing() As Boolean
        ' Allowed either by the service code or by WDTcallsign for the user's callsign,
        ' independently of each other.
        Return VerifyServiceCode(strMultiPingServiceCode) Or WDTcallsign(strMyCallsign)
    End Function

    ''' <summary>
    ''' Returns true if user is allowed to send an auto message.
    ''' </summary>
    ''' <see cref="AllowAutoSend()"></see>
    ''' <returns></returns>
    Public Function AllowAutoSend() As Boolean
        Return VerifyServiceCode(strAutoSendServiceCode)
    End Function

    ''' <summary>
    ''' Returns true if user is a ham user.
    ''' </summary>
    ''' <see cref="HamUser()"></see>
    ''' <returns></returns>
    Public Function HamUser() As Boolean
        ' Uses the literal codes "PUBLIC" and "EMCOMM" rather than the configurable fields.
        ' IsUSham on the user's callsign is a third way to qualify.
        If VerifyServiceCode("PUBLIC") OrElse (VerifyServiceCode("EMCOMM") Or IsUSham(strMyCallsign)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns true if the user is authenticated for the required service code.
    ''' </summary>
    ''' <see cref="VerifyServiceCode(String)"></see>
    ''' <param name="strTestCode">item to be tested</param>
    ''' <returns>True if allowed, false if not allowed</returns>
    Public Function VerifyServiceCode(ByVal strTestCode As String) As Boolean
        Dim strCodes() As String
        Dim strCode As String
        ' A null or empty code is rejected before the split, so the empty entries that repeated
        ' spaces leave in the list can never match.
        If strTestCode Is Nothing Then Return False
        If strTestCode = "" Then Return False
        Try
            ' If strServiceCodes is Nothing, Split throws here. The catch logs it and the method
            ' returns False.
            strCodes = strServiceCodes.Split(" "c)
            ' Under Option Compare Text the "=" below ignores case anyway. For example, "emcomm"
            ' matches "EMCOMM" in "PUBLIC EMCOMM".
            strTestCode = strTestCode.ToUpper
            For Each strCode In strCodes
                If strTestCode = strCode Then
                    Return True     'yes, found the service code in their list
                End If
            Next
        Catch ex As Exception
            Exceptions("Exception in VerifyServiceCode: " + ex.Message, True)
        End Try
        Return False            'not found
    End Function

    ''' <summary>
    ''' Map a service code to upper case
    ''' </summary>
    ''' <see cref="MapServiceCode(String)"></see>
    ''' <param name="strCode"></param>
    ''' <returns></returns>
    Public Function MapServiceCode(ByVal strCode As String) As String
        ' Upper-cases with the current culture. A null code throws.
        strCode = strCode.ToUpper      'ALL CAPS
        Return strCode
    End Function

    ''' <summary>
    ''' Build a SQL WHERE clause selecting the given service codes
    ''' </summary>
    ''' <param name="strCodes">string with list of codes separated by spaces</param>
    ''' <returns></returns>
    Public Function SelectServiceCodes(ByVal strCodes As String) As String
        Dim strWhere As String, strParts() As String, strPart As String
        strWhere = ""
        ' A blank or whitespace-only list gives a fixed PUBLIC clause without the surrounding
        ' parentheses.
        If strCodes.Trim = "" Then
            Return "ServiceCode = 'PUBLIC' OR ServiceCode = 'public'"
        End If
        ' Each token becomes one equality term. Repeated spaces give empty tokens, which become
        ' ServiceCode = '' terms. For example, "PUBLIC MARS" gives "(ServiceCode = 'PUBLIC' OR
        ' ServiceCode = 'MARS')".
        strParts = strCodes.Split(" "c)
        For Each strPart In strParts
            If strWhere = "" Then
                strWhere = "("
            Else
                strWhere = strWhere + " OR "
            End If
            ' Embedded quotes are doubled, the standard SQL escape, unlike the backslash escape in
            ' StringToSQL.
            strWhere = strWhere + "ServiceCode = '" + strPart.Replace("'", "''") + "'"   'add one code
        Next
        strWhere = strWhere + ")"
        Return strWhere
    End Function

    ''' <summary>
    ''' Map Group Reference (indicator from propagation DB) to short term to use (clear text text abbreviated service code).
    ''' </summary>
    ''' <param name="intGroup">integer value</param>
    ''' <returns></returns>
    Public Function GroupReferenceToServiceCode(ByVal intGroup As Integer) As String
        ' Groups 0 and 1 both map to the ham code. Any other number gives "", which
        ' VerifyServiceCode never accepts.
        Select Case intGroup
            Case 0 : Return strHamServiceCode        'public
            Case 1 : Return strHamServiceCode        'high
            Case 2 : Return strEmCommServiceCode     'medium
            Case 3 : Return strMARSServiceCode       'low
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Delete subfolder 
    ''' </summary>
    ''' <param name="StartPath">path</param>
    Public Sub DeleteAllSubFolders(ByVal StartPath As String)
        ' Walks depth-first and removes StartPath itself at the end, not just its children.
        Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(StartPath)
        Dim diar1 As IO.DirectoryInfo() = di.GetDirectories()
        Dim dra As IO.FileInfo() = di.GetFiles()

        Dim dri As IO.DirectoryInfo

        For Each dri In diar1
            ' Each child folder is emptied and removed before this folder's own files are deleted.
            DeleteAllSubFolders(dri.FullName)
        Next

        Dim fi As IO.FileInfo

        For Each fi In dra
            ' An exception from deleting a file is not caught here, so it stops the walk and
            ' reaches the caller.
            fi.Delete()
        Next
        Try
            ' Directory.Delete without the recursive flag succeeds only on an empty folder. Its
            ' failures are ignored.
            IO.Directory.Delete(StartPath)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Gets the SSN based upon the SFI
    ''' </summary>
    ''' <param name="SFI"></param>
    ''' <returns></returns>
    Public Function SFItoSSN(SFI As Double) As Double
        ' Inverse of SSNtoSFI. For example, SFI 70 gives 33.52 × √155.12 − 408.99, about 8.5. An
        ' input below −85.12 gives a negative square root, which Math.Sqrt returns as NaN.
        Return 33.52 * Math.Sqrt(85.12 + SFI) - 408.99
    End Function

    ''' <summary>
    ''' Gets the SFI from the SSN
    ''' </summary>
    ''' <param name="SSN"></param>
    ''' <returns></returns>
    Public Function SSNtoSFI(SSN As Integer) As Double
        ' Solves the SFItoSSN formula for SFI. For example, SSN 0 gives (408.99 / 33.52)², about
        ' 148.87, minus 85.12, which is about 63.75. SSN is an Integer here, so a fractional
        ' result from SFItoSSN must be converted before a round trip.
        Dim d As Double = (SSN + 408.99) / 33.52
        Return (d * d - 85.12)
    End Function

    ''' <summary>
    ''' Delete a partial message file
    ''' </summary>
    ''' <param name="strMessageID">the Message ID</param>
    Public Sub DeletePartialMessage(strMessageID As String)
        If blnStorePartialMessages = False Then Exit Sub ' we don't have a path to use if we are not storing partials
        If blnDebugPartialMessages Then Exit Sub ' we are debugging and want to keep files
        ' Uses the same naming as the files the purge routine scans for: CleanMID of the ID, plus
        ' ".bin", in the partials folder.
        Dim strPath As String = strPartialsDirectory + CleanMID(strMessageID) + ".bin"
        Try
            ' File.Delete does not throw when the file is already gone. Any other failure is
            ' ignored, so this call never raises.
            IO.File.Delete(strPath)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Purge any old partial inbound files
    ''' </summary>
    Public Sub PurgeOldPartialInboundFiles()
        If blnStorePartialMessages = False Then Exit Sub ' we don't have a path to use if we are not storing partials
        If blnDebugPartialMessages Then Exit Sub ' we are debugging and want to keep files
        Dim di As IO.DirectoryInfo
        Dim afi() As IO.FileInfo, fi As IO.FileInfo
        Try
            di = New IO.DirectoryInfo(strPartialsDirectory)
            ' Only ".bin" files are considered. Other files in the folder are never purged.
            afi = di.GetFiles("*.bin")
            For Each fi In afi
                ' LastWriteTime is local time, so it is compared with local Now. A file is removed
                ' only when it is strictly more than 24 hours old. Errors on one file, or on a
                ' missing folder, are ignored.
                If Now.Subtract(fi.LastWriteTime).TotalHours > 24 Then
                    'more than 24 hours old, lets delete it
                    Try
                        IO.File.Delete(fi.FullName)
                    Catch
                    End Try
                End If
            Next
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Make the default SOLRITRA channels file
    ''' </summary>
    ''' <param name="strServiceCode">The service code we are supposed to use to encrypt the resulting file.</param>
    ''' <returns>Returns a string that gives the result of the operation.</returns>
    Public Function MakeDefaultSOLRITRAChannelsFile(ByVal strServiceCode As String) As String
        Dim strZipFileName As String
        Dim strDefaultChannelsPath As String = strDataDirectory + "SOLRITRA Channels.dat"
        '2.7.5.9 fixes a bug that had the current user's SOLRITRA channel dat as the one in the data directory and overwrote the default with the
        'current one; the fix is to copy the current SOLRITRA channels.dat to a different file and use the name of that one as "SOLRITRA Channels.dat"
        Dim strCurrentChannelsPath As String = strDataDirectory + "MPS Available.dat"
        Dim strTortatraQueriesFilePath As String = strDataDirectory + "SELSALOR Catalog.txt"   'the catalog UpdateCatalogListViaInternet writes
        Dim strPassword As String
        Dim strError As String = ""
        ' Both list updates run before the archive is built. The text they return is replaced by
        ' the result set below.
        strError = UpdateMPSListViaInternet()
        strError = UpdateCatalogListViaInternet()
        ' String.Contains is an ordinal substring test that Option Compare Text does not affect.
        ' MARS is tested first, so a list holding both codes gets the MARS archive.
        If strMARSServiceCode <> "" AndAlso strServiceCode.Contains(strMARSServiceCode) Then
            strZipFileName = strExecutionDirectory + "Def_SOLRITRA_Channels_MARS.zip"
            ' The service code doubles as the archive password, matching what
            ' ExtractDefaultSOLRITRAChannels uses to open it. The ham archive gets no password.
            strPassword = strMARSServiceCode
        ElseIf strSHARESServiceCode <> "" AndAlso strServiceCode.Contains(strSHARESServiceCode) Then
            strZipFileName = strExecutionDirectory + "Def_SOLRITRA_Channels_SHARES.zip"
            strPassword = strSHARESServiceCode
        Else
            strZipFileName = strExecutionDirectory + "Def_SOLRITRA_Channels_Ham.zip"
            strPassword = ""
        End If

        ' Any earlier archive is removed first, so Save always writes a new file.
        If IO.File.Exists(strZipFileName) Then IO.File.Delete(strZipFileName)

        Try
            Dim archive As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile()
            archive.FlattenFoldersOnExtract = True
            ' In DotNetZip the password applies to entries added after it is set, so it must be
            ' set before the AddFile calls.
            If strPassword <> "" Then archive.Password = strPassword
            ' The three data files are packed from the data directory. If any of them is missing,
            ' AddFile throws and the catch below reports the failure.
            archive.AddFile(strDefaultChannelsPath)
            archive.AddFile(strCurrentChannelsPath)
            archive.AddFile(strTortatraQueriesFilePath)
            archive.Save(strZipFileName)
            archive.Dispose()
            ' The method reports its outcome as display text, not as a status flag.
            strError = "Created " & strZipFileName
        Catch
            strError = "Exception while creating the file"
        End Try
        Return strError
    End Function

    ''' <summary>
    ''' Check to see if the SOLRITRA Channels.dat file exists
    ''' </summary>
    ''' <returns>True if the file exists</returns>
    Public Function CheckSOLRITRAChannelsFile() As Boolean

        'check if the required files are there
        If My.Computer.FileSystem.FileExists(Globals.strDataDirectory + "SOLRITRA Channels.dat") And
            My.Computer.FileSystem.FileExists(Globals.strDataDirectory + "MPS Available.dat") Then
            ' Both .dat files must exist. If either is missing, the whole default set is extracted
            ' again.
            Return True     'its there
        Else
            ' Extraction overwrites both files, so any existing copy is replaced by the default.
            Dim blnResult As Boolean = ExtractDefaultSOLRITRAChannels()   'create it from the default file
            EventsLog("SOLRITRA Channels.dat file does not exist.  Extracted channels from default channels file.  Success = " + blnResult.ToString, True) 'log it
            Return blnResult                  'typically true
        End If
    End Function

    ''' <summary>
    ''' Extract the SOLRITRA Channels.dat file 
    ''' </summary>
    ''' <returns>True if successful</returns>
    Public Function ExtractDefaultSOLRITRAChannels() As Boolean
        Dim strZipFileName As String
        Dim blnResult As Boolean = True
        Dim strPassword As String
        ' Chooses the archive from the user's own service codes, checking MARS before SHARES, in
        ' the same order and with the same passwords as MakeDefaultSOLRITRAChannelsFile.
        If IsMARS() Then
            strZipFileName = strExecutionDirectory + "Def_SOLRITRA_Channels_MARS.zip"
            strPassword = strMARSServiceCode
        ElseIf IsSHARES() Then
            strZipFileName = strExecutionDirectory + "Def_SOLRITRA_Channels_SHARES.zip"
            strPassword = strSHARESServiceCode
        Else
            strZipFileName = strExecutionDirectory + "Def_SOLRITRA_Channels_Ham.zip"
            strPassword = ""
        End If
        ' A missing archive returns False without logging here. CheckSOLRITRAChannelsFile logs the
        ' result.
        If IO.File.Exists(strZipFileName) = False Then Return False 'the required file does not exist
        Try
            Using archive As New Ionic.Zip.ZipFile(strZipFileName)
                If strPassword <> "" Then archive.Password = strPassword
                archive.FlattenFoldersOnExtract = True
                ' Flattening puts every entry directly in the data directory, whatever folders were
                ' stored. A wrong password or a damaged archive throws and gives False.
                archive.ExtractAll(strDataDirectory, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
            End Using
        Catch
            blnResult = False
        End Try
        Return blnResult
    End Function
    ''' <summary>
    ''' Create a composite callsign for Systemstate
    ''' </summary>
    ''' <returns></returns>
    Public Function PacketCallsign() As String
        Dim strCallsign As String
        strCallsign = strMyCallsign
        ' When set, the shortened callsign replaces the full one before any SSID handling.
        If strMyShortenedCallsign <> "" Then
            strCallsign = strMyShortenedCallsign
        End If

        'handle SSID options
        If blnPostOfficeSession Or blnRadioOnlySession Then
            Dim intSSID As Integer                  'location of SSID separator
            ' Only a "-" after the first character counts as the SSID separator. For example,
            ' "CALL-7" is cut to "CALL".
            intSSID = strCallsign.IndexOf("-"c)     'find begin of SSID
            If intSSID > 0 Then
                strCallsign = strCallsign.Substring(0, intSSID)            'remove SSID
            End If
            ' If both session flags are set, the post-office SSID wins. The SSID string is
            ' appended directly, so any separator must be part of it.
            If blnPostOfficeSession Then
                strCallsign = strCallsign + strPacketSSIDPostOffice   'add postoffice SSID
            ElseIf blnRadioOnlySession Then
                strCallsign = strCallsign + strPacketSSIDRadioOnly    'add radio only SSID
            End If
        End If
        Return strCallsign
    End Function
    ''' <summary>
    ''' Get the favorite channels list
    ''' </summary>
    ''' <param name="strFileName">file name</param>
    ''' <param name="blnPathQuality">true to add path quality</param>
    ''' <returns>array of formatted channels</returns>
    Public Function GetFavoriteChannels(ByVal strFileName As String, ByVal blnPathQuality As Boolean) As String()
        Dim intPathQuality As Integer, arrFields() As String, strFrequency As String
        Dim intBandwidth As Integer, strBuffer As String, sr As IO.StringReader, strReport() As String
        Dim intReport As Integer, strRelay1 As String, strRelay2 As String
        strRelay1 = ""
        strRelay2 = ""
        ReDim strReport(-1)
        ' A missing file gives an empty array, not Nothing, so callers can loop without checking.
        If My.Computer.FileSystem.FileExists(strDataDirectory + strFileName) = False Then Return strReport 'file does not exist
        Dim strData As String = My.Computer.FileSystem.ReadAllText(strDataDirectory + strFileName)
        sr = New IO.StringReader(strData)
        intReport = 0
        Do
            strBuffer = sr.ReadLine()
            ' As in the grid-square loader, only the true end of the text stops this loop. A
            ' blank line splits to a single field and is skipped.
            If strBuffer Is Nothing Then Exit Do
            arrFields = strBuffer.Split("|"c)
            If arrFields.Count >= 2 Then
                'determine if this channel is possible right now
                ReDim Preserve strReport(0 To intReport)           'make an element for it
                intBandwidth = 0
                ' The file layout is callsign|frequency[/bandwidth]|relay1|relay2. This field may
                ' carry a bandwidth after a slash.
                strFrequency = arrFields(1)                  'get the frequency
                Dim strFields() As String = strFrequency.Split("/"c)
                If strFields.Count >= 2 Then
                    strFrequency = strFields(0)
                    ' A bandwidth that is not numeric throws, and the exception leaves this
                    ' function uncaught.
                    intBandwidth = Convert.ToInt32(strFields(1))
                End If
                If blnPathQuality Then                       'if we want the path quality
                    ' The value -1 from the else branch tells FormatFavoriteChannel to leave the
                    ' quality out.
                    intPathQuality = LookupChannelPathQuality(arrFields(0), strFrequency) 'see if we can get quality
                Else
                    intPathQuality = -1                'not used
                End If
                strRelay1 = ""
                strRelay2 = ""
                If arrFields.Length >= 3 Then
                    strRelay1 = arrFields(2)                 'get the relays
                    If arrFields.Length >= 4 Then
                        strRelay2 = arrFields(3)
                    End If
                End If

                ' For example, the line "CALL|7101.0/500|R1" without quality becomes "CALL  @
                ' 7101.0 [500] > R1".
                strReport(intReport) = FormatFavoriteChannel(arrFields(0), strFrequency, intBandwidth, intPathQuality, strRelay1, strRelay2)
                intReport = intReport + 1     'next
            End If
        Loop
        Return strReport                    'return result
    End Function

    ''' <summary>
    ''' Store Favorites
    ''' </summary>
    ''' <param name="cmbFavoriteChannels">combo box with formatted entries</param>
    ''' <param name="strFilename">file name to write</param>
    Public Sub StoreFavorites(ByVal cmbFavoriteChannels As ToolStripComboBox, ByVal strFilename As String)
        Dim strEntry As String, i As Integer, arrReport() As String
        Dim strCallsign As String, strFrequency As String, intBandwidth As Integer, intPathQuality As Integer
        Dim strRelay1 As String, strRelay2 As String
        Dim sb As New System.Text.StringBuilder
        ReDim arrReport(-1)
        Try
            Dim intCount As Integer = cmbFavoriteChannels.Items.Count
            ' With no items this is an empty array, and both loops below are skipped.
            ReDim arrReport(0 To intCount - 1)
            For i = 0 To intCount - 1
                ' An item that fails to parse leaves Nothing in its slot. Sorting puts nulls first
                ' and AppendLine writes them as empty lines, which GetFavoriteChannels later
                ' skips.
                If ParseFavoriteChannel(cmbFavoriteChannels.Items(i).ToString, strCallsign, strFrequency, intBandwidth, intPathQuality,
                   strRelay1, strRelay2) = True Then
                    strEntry = strCallsign + "|" + strFrequency 'put data together
                    ' A bandwidth of 0 is left out, matching GetFavoriteChannels, which reads a
                    ' missing "/" part as 0.
                    If intBandwidth > 0 Then
                        strEntry = strEntry + "/" + intBandwidth.ToString  'add bandwidth if not PUBLIC data
                    End If
                    If strRelay1 <> "" Then
                        strEntry = strEntry + "|" + strRelay1 'add relay stations
                        If strRelay2 <> "" Then
                            strEntry = strEntry + "|" + strRelay2 'add relay stations
                        End If
                    End If
                    arrReport(i) = strEntry                 'save it
                End If
            Next
            ' Array.Sort with the default string comparer orders the lines by their leading
            ' callsign text.
            Array.Sort(arrReport)        'make sure it is in the right order
            For i = 0 To intCount - 1
                sb.AppendLine(arrReport(i))  'gather into StringBuilder
            Next

            Dim strPath As String = strDataDirectory + strFilename
            Try
                ' Replaces the whole file. A write failure shows a message box instead of
                ' throwing.
                IO.File.WriteAllText(strPath, sb.ToString)
            Catch
                MsgBox("Unable to create the favorites file: " + strPath, MsgBoxStyle.Exclamation)
            End Try
        Catch
            Exceptions("Globals.StoreFavorites exception: " + Err().Description, True)
        End Try
    End Sub


    ''' <summary>
    ''' Format favorite channel
    ''' </summary>
    ''' <param name="strCallsign"></param>
    ''' <param name="strFrequency"></param>
    ''' <param name="intBandwidth"></param>
    ''' <param name="intPathQuality">use -1 to not display</param>
    ''' <param name="strRelay1"></param>
    ''' <param name="strRelay2"></param>
    ''' <returns></returns>
    Public Function FormatFavoriteChannel(ByVal strCallsign As String, ByVal strFrequency As String, ByVal intBandwidth As Integer,
                                          Optional ByVal intPathQuality As Integer = -1, Optional ByVal strRelay1 As String = "",
                                          Optional ByVal strRelay2 As String = "") As String
        ' Builds the layout that ParseFavoriteChannel reads back. For example, ("CALL", "7101.0",
        ' 500, 3, "R1") gives "CALL  @  7101.0 [500]  (3) > R1".
        Dim strReport As String = strCallsign + "  @  " + strFrequency
        If intBandwidth > 0 Then
            strReport = strReport + " [" + intBandwidth.ToString + "]"        'add bandwidth
        End If
        ' Any negative quality hides the "(n)" part. Zero is shown.
        If intPathQuality >= 0 Then
            strReport += "  (" + intPathQuality.ToString + ")"
        End If
        ' A second relay is shown only when there is a first one.
        If strRelay1 <> "" Then
            strReport += " > " + strRelay1
            If strRelay2 <> "" Then
                strReport += " > " + strRelay2
            End If
        End If
        Return strReport
    End Function

    ''' <summary>
    ''' Parse a formatted favorite channel
    ''' </summary>
    ''' <param name="strFavoriteEntry"></param>
    ''' <param name="strCallsign"></param>
    ''' <param name="strFrequency"></param>
    ''' <param name="intBandwidth"></param>
    ''' <param name="intPathQuality"></param>
    ''' <returns>false if the entry is not properly formatted or there is an exception</returns>
    Public Function ParseFavoriteChannel(ByVal strFavoriteEntry As String, ByRef strCallsign As String, ByRef strFrequency As String,
                                           ByRef intBandwidth As Integer, ByRef intPathQuality As Integer,
                                           ByRef strRelay1 As String, ByRef strRelay2 As String) As Boolean
        Dim arrFields() As String, i As Integer, j As Integer

        If strFavoriteEntry Is Nothing Then Return False
        If strFavoriteEntry = "" Then Return False
        Try
            strFavoriteEntry = strFavoriteEntry.Trim
            ' Splitting on ">" first takes the relays off before the brackets and parentheses are
            ' searched.
            arrFields = strFavoriteEntry.Split(">"c)      'break into central element and relays if present
            strFavoriteEntry = arrFields(0)      'get main element
            strCallsign = ""
            strFrequency = ""
            intBandwidth = 2300                  'default bandwidth
            intPathQuality = 0                   'default path quality
            strRelay1 = ""
            strRelay2 = ""

            If arrFields.Length >= 2 Then
                strRelay1 = arrFields(1).Trim
                If arrFields.Length >= 3 Then
                    strRelay2 = arrFields(2).Trim
                End If
            End If

            ' Only a "[" after the first character counts. If "]" is missing, j is −1, Substring
            ' throws, and the catch returns False.
            i = strFavoriteEntry.IndexOf("["c)           'find bandwidth
            If i > 0 Then
                j = strFavoriteEntry.IndexOf("]"c)        'find end
                ' Reads the digits between the brackets, then removes the brackets and their
                ' contents. For example, "CALL  @  7101.0 [500]  (3) " becomes "CALL  @  7101.0
                ' (3) ".
                intBandwidth = Convert.ToInt32(strFavoriteEntry.Substring(i + 1, j - i - 1))
                strFavoriteEntry = Globals.RemoveStringPortion(strFavoriteEntry, i, j)
            Else
                ' No brackets gives bandwidth 0, which FormatFavoriteChannel and StoreFavorites
                ' both treat as no bandwidth.
                intBandwidth = 0                 'force to public
            End If
            ' The position is searched again in the already shortened string, so the earlier
            ' bracket removal cannot throw off the indices.
            i = strFavoriteEntry.IndexOf("("c)           'find quality
            If i > 0 Then
                j = strFavoriteEntry.IndexOf(")"c)        'find end
                intPathQuality = Convert.ToInt32(strFavoriteEntry.Substring(i + 1, j - i - 1))
                strFavoriteEntry = Globals.RemoveStringPortion(strFavoriteEntry, i, j)
            Else
                ' With no parentheses the quality is −1, the same "not shown" value
                ' FormatFavoriteChannel uses.
                intPathQuality = -1                'not used
            End If
            ' The callsign and frequency sit on either side of "@". Text without "@" still returns
            ' True, but with both fields empty.
            arrFields = strFavoriteEntry.Split("@"c)
            If arrFields.Length >= 2 Then
                strCallsign = arrFields(0).Trim
                strFrequency = arrFields(1).Trim
            Else
                strCallsign = ""
                strFrequency = ""
            End If
        Catch ex As Exception
            Exceptions("Globals.ParseFavoriteChannel Exception: " + Err().Description, True)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Check for a given favorite entry.  Returns True if the entry has been found.
    ''' </summary>
    ''' <param name="cmbFavoriteChannels">combo box</param>
    ''' <param name="strFavoriteEntry">entry to look for</param>
    ''' <returns></returns>
    Public Function CheckFavoriteEntry(ByVal cmbFavoriteChannels As ToolStripComboBox, ByVal strFavoriteEntry As String) As Boolean
        Dim i As Integer
        Dim strChannel As String
        ' Path quality is stripped from both sides, so an entry matches whatever quality figure it
        ' currently shows.
        strFavoriteEntry = Globals.StripPathQuality(strFavoriteEntry)
        For i = 0 To cmbFavoriteChannels.Items.Count - 1
            strChannel = Globals.StripPathQuality(cmbFavoriteChannels.Items(i).ToString)
            ' Under Option Compare Text this comparison ignores case. Everything after the "(" is
            ' dropped, including any relays, so it is not compared.
            If strFavoriteEntry = strChannel Then
                Return True         'yes
            End If
        Next
        Return False                'not found
    End Function

    ''' <summary>
    ''' Get the channel without the path quality
    ''' </summary>
    ''' <param name="strFavoriteEntry"></param>
    ''' <returns></returns>
    Public Function StripPathQuality(ByVal strFavoriteEntry As String) As String
        Dim i As Integer = strFavoriteEntry.IndexOf("("c)
        If i > 0 Then
            ' Cuts one character before "(" as well, normally the space, then trims. For example,
            ' "CALL  @  7101.0 [500]  (3)" gives "CALL  @  7101.0 [500]". Null input throws.
            Return strFavoriteEntry.Substring(0, i - 1).Trim
        Else
            Return strFavoriteEntry
        End If
    End Function

    ''' <summary>
    ''' Remove a portion of a string
    ''' </summary>
    ''' <param name="strInput"></param>
    ''' <param name="intStart"></param>
    ''' <param name="intEnd"></param>
    ''' <returns></returns>
    Public Function RemoveStringPortion(ByVal strInput As String, ByVal intStart As Integer, ByVal intEnd As Integer) As String
        Dim strMiddle As String = ""
        ' Removes the characters from intStart to intEnd, both ends included. For example,
        ' ("ab[5]cd", 2, 4) gives "abcd".
        If intStart > 0 Then
            strMiddle = strInput.Substring(0, intStart)
        End If
        ' When intEnd is the last index, nothing follows it, so only the left part is returned.
        If intEnd < strInput.Length - 1 Then
            strMiddle = strMiddle + strInput.Substring(intEnd + 1)
        End If
        Return strMiddle
    End Function

    ''' <summary>
    ''' Force a propagation analysis update
    ''' </summary>
    Public Sub ForcePropagationUpdate()
        ' Clears the grid-square table, so the next CheckCallsignToGridSquare reloads it from the
        ' file.
        Globals.ResetCallsignToGridSquare()          'zero this out
        blnNeedHfIndices = True   'force an update
        ' The flag is written to the INI file under the callsign section, so the rebuild request
        ' survives a restart.
        objINIFile.WriteBoolean(Globals.CallsignAndQualifier, "Need HF Indices", True)  'this will cause recreation of the .bin file
        ' DateTime.MinValue makes the last update as old as possible, so any age check sees it as
        ' due.
        objINIFile.WriteDateTime(Globals.CallsignAndQualifier, "Last propagation update", DateTime.MinValue)  'always update
        ' Also clears the record of a declined update, so the user is not skipped because of an
        ' earlier refusal.
        Globals.dttLastPropUpdateDeclined = DateTime.MinValue  'zero out the decline data
        ' Flushing now writes the changed INI values to disk at once.
        objINIFile.Flush()  'save this now
    End Sub

End Module

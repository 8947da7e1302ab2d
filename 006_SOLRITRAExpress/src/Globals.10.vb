Option Compare Text

Imports System.IO
Imports System.Text

Partial Public Module Globals

	'Physical storage settings

	Public Sub CreateCallsignFolders(strNewCallsign As String)
		' strExecutionDirectory must end with a backslash. A failure stops the remaining folders
		' and is logged.
		Dim strFolderPath As String = Globals.strExecutionDirectory & strNewCallsign & "\"

		Try
			If Not Directory.Exists(strFolderPath) Then Directory.CreateDirectory(strFolderPath)
			If Not Directory.Exists(strFolderPath & "Data") Then Directory.CreateDirectory(strFolderPath & "Data")
			If Not Directory.Exists(strFolderPath & "Logs") Then Directory.CreateDirectory(strFolderPath & "Logs")
			If Not Directory.Exists(strFolderPath & "Messages") Then Directory.CreateDirectory(strFolderPath & "Messages")
			If Not Directory.Exists(strFolderPath & "MessagesBackup") Then Directory.CreateDirectory(strFolderPath & "MessagesBackup")
			If Not Directory.Exists(strFolderPath & "Partials") Then Directory.CreateDirectory(strFolderPath & "Partials")
			If Not Directory.Exists(strFolderPath & "Templates") Then Directory.CreateDirectory(strFolderPath & "Templates")
		Catch
			Exceptions("[CreateCallsignFolders] Exception creating folders for " & strFolderPath & " : " & Err.Description, True)
		End Try

	End Sub

	Public Function CallsignAndQualifier() As String
		' Option Compare Text makes a Nothing qualifier equal "", so only the callsign is
		' returned.
		If strMyCallsignQualifier = "" Then
			Return strMyCallsign
		Else
			Return strMyCallsign & "." & strMyCallsignQualifier
		End If
	End Function

	Public Sub AddGridSquare(strCallsign As String, strGridSquare As String)
		' Parentheses are stripped so "(FN42)" is accepted.
		strGridSquare = strGridSquare.Replace("(", "")
		strGridSquare = strGridSquare.Replace(")", "")

		If Not objSELSALORInterop.IsValidCallsign(strCallsign) Then Exit Sub
		' A non-empty result from ValidateGridSquare rejects the square.
		If ValidateGridSquare(strGridSquare.Trim.ToUpper) <> "" Then Exit Sub

		'If it already exists, remove it then add it
		If dicGridSquares.ContainsKey(strCallsign) Then dicGridSquares.Remove(strCallsign)
		dicGridSquares.Add(strCallsign.ToUpper, strGridSquare.Trim.ToUpper)

	End Sub

	''' <summary>
	''' Converts the specified date/time to RFC822 format in UTC
	''' </summary>
	''' <param name="dtUTCDate">The specified date/time (UTC)</param>
	''' <returns>String in RFC822 format</returns>
	Public Function DateToRFC822Date(ByVal dtUTCDate As Date) As String

		Dim strDays As String = "SunMonTueWedThuFriSat"
		Dim strMonths As String = "JanFebMarAprMayJunJulAugSepOctNovDec"
		' DayOfWeek runs from Sunday = 0, so 3 * DayOfWeek picks the abbreviation; Wednesday = 3
		' gives offset 9, "Wed". Month 3 gives offset 6, "Mar". Names are taken from these strings
		' so they stay English under any culture.
		Dim strDay As String = strDays.Substring(3 * dtUTCDate.DayOfWeek, 3) & ", "
		Dim strMonth As String = " " & strMonths.Substring(3 * (dtUTCDate.Month - 1), 3) & " "

		' No conversion is made; the input must already be UTC for the fixed "+0000" to be true.
		' The escaped colons stay ":" whatever the culture's time separator.
		Return strDay & Format(dtUTCDate, "dd") & strMonth & Format(dtUTCDate, "yyyy") & " " & _
			Format(dtUTCDate, "HH\:mm\:ss") & " +0000"

	End Function

	''' <summary>
	''' Converts binary data to formatted hexadecimal string
	''' </summary>
	''' <param name="bytData">Binary data to convert</param>
	''' <returns>Data as a formatted hex string</returns>
	Public Function BinaryToHex(ByVal bytData As Byte()) As String
		Dim sb As New StringBuilder()
		For Each b As Byte In bytData
			' Each byte becomes two upper-case digits plus a space: {10, 255} gives "0A FF ". An
			' empty array gives "".
			sb.Append(b.ToString("X2") & " ")
		Next

		Return sb.ToString()
	End Function 'BinaryToHex

	''' <summary>
	''' Clear the list of auxiliary call signs
	''' </summary>
	Public Sub ClearAuxCallsigns()
		dicMyAuxCallsigns.Clear()
	End Sub

	''' <summary>
	''' Copy and return the auxiliary callsign list
	''' </summary>
	Public Function CopyAuxCallsigns() As SortedDictionary(Of String, AuxCallsign)
		Dim dicOut As New SortedDictionary(Of String, AuxCallsign)

		For Each kvp As KeyValuePair(Of String, AuxCallsign) In dicMyAuxCallsigns
			Dim objIn As AuxCallsign = kvp.Value
			' Each entry is a new object, so edits to the copy leave dicMyAuxCallsigns untouched
			' until SetAuxCallsigns is called.
			Dim objOut As New AuxCallsign
			objOut.strCallsign = objIn.strCallsign
			objOut.strPassword = objIn.strPassword
			objOut.strOldPassword = objIn.strPassword 'This comes in so it doesn't trigger a change in AddOneTacticalAddress
			objOut.blnEnabled = objIn.blnEnabled
			dicOut.Add(objOut.strCallsign, objOut)
		Next

		Return dicOut
	End Function

	''' <summary>
	''' Set (replace) the list of auxiliary calllsigns
	''' </summary>
	''' <param name="dicAuxCallsigns"></param>
	Public Sub SetAuxCallsigns(dicAuxCallsigns As SortedDictionary(Of String, AuxCallsign))
		' The caller's dictionary itself becomes the live list; nothing is copied, so later
		' changes to it are seen here.
		dicMyAuxCallsigns = dicAuxCallsigns
	End Sub

	''' <summary>
	''' Add or change characteristics of an auxiliary call sign
	''' </summary>
	''' <param name="strCallsign">Auxiliary call sign</param>
	''' <param name="strPassword">Password for the auxiliary call sign</param>
	Public Function AddAuxCallsign(dicAuxCallsigns As SortedDictionary(Of String, AuxCallsign), strCallsign As String, strPassword As String, blnEnabled As Boolean) As Boolean
		' An existing entry is updated in place rather than replaced, so its strOldPassword keeps
		' the last stored value and AddOneTacticalAddress can still detect a password change.
		SyncLock objAuxCallsignsLock
			Dim objCall As AuxCallsign
			Dim blnAdd As Boolean = False

			If dicAuxCallsigns.ContainsKey(strCallsign) Then
				objCall = dicAuxCallsigns(strCallsign)
			Else
				blnAdd = True
				objCall = New AuxCallsign
			End If

			objCall.strCallsign = strCallsign
			objCall.strPassword = strPassword
			objCall.blnEnabled = blnEnabled

			If blnAdd Then dicAuxCallsigns.Add(strCallsign, objCall)

		End SyncLock

		' True is always returned.
		Return True
	End Function

	''' <summary>
	''' Delete an auxiliary call sign from the list
	''' </summary>
	''' <param name="strCallsign"></param>
	Public Function RemoveAuxCallsign(dicAuxCallsigns As SortedDictionary(Of String, AuxCallsign), strCallsign As String) As Boolean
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
	''' Finds an auxiliary callsign
	''' </summary>
	''' <param name="strCallsign">The callsign key, may or may not have a suffix</param>
	''' <returns>Matching AuxCallsign object or Nothing</returns>
	Public Function FindAuxCallsign(dicAuxCallsigns As SortedDictionary(Of String, AuxCallsign), strCallsign As String) As AuxCallsign
		If dicAuxCallsigns.ContainsKey(strCallsign) Then
			Return dicAuxCallsigns(strCallsign)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Saves auxiliary call signs to the ini file
	''' </summary>
	Public Sub StoreAuxCallsigns(dicAuxCallsigns As SortedDictionary(Of String, AuxCallsign))
		'Create a string with | delimiters
		Dim strOut As String = ""
		Dim strEncrypted As String

		' The lock covers only building the string; encryption and the file write happen after it
		' is released.
		SyncLock objAuxCallsignsLock
			For Each kvp As KeyValuePair(Of String, AuxCallsign) In dicAuxCallsigns
				Dim objAux As AuxCallsign = kvp.Value
				If strOut <> "" Then strOut = strOut & " "
				' Entries are joined by spaces and fields by "|", e.g. "AB1CD|secret|True
				' XY2Z|pw|False"; blnEnabled is written as "True" or "False".
				strOut = strOut & objAux.strCallsign & "|" & objAux.strPassword & "|" & objAux.blnEnabled.ToString
			Next
		End SyncLock

		' The key joins strPasswordKey with the current callsign and qualifier, and the result is
		' stored under that same section, so a different callsign or qualifier needs its own
		' stored value.
		strEncrypted = objSELSALORInterop.EncryptString(strOut, strPasswordKey & CallsignAndQualifier())
		objINIFile.WriteString(CallsignAndQualifier(), "AuxCallsignsEnc", strEncrypted)
	End Sub

	''' <summary>
	''' Registers and adds each auxiliary call sign that is not yet on the server
	''' </summary>
	Public Function RegisterAuxCallsigns(dicAuxCallsigns As SortedDictionary(Of String, AuxCallsign)) As String

		Dim strError As String = ""

		SyncLock objAuxCallsignsLock

			For Each kvp As KeyValuePair(Of String, AuxCallsign) In dicAuxCallsigns
				Dim strResult As String

				' Every entry is tried even after a failure; only the last non-empty error is
				' returned.
				strResult = AddOneTacticalAddress(kvp.Value, True)
				If strResult <> "" Then strError = strResult
			Next

		End SyncLock

		Return strError
	End Function

	Public Function AddOneTacticalAddress(objAuxCallsign As AuxCallsign, blnNeedToCheckPassword As Boolean) As String
		Dim blnTactical As Boolean = objSELSALORInterop.IsTacticalAddress(objAuxCallsign.strCallsign)
		Dim blnExists As Boolean = False
		Dim strError As String

		If blnTactical Then
			blnExists = objSELSALORInterop.TacticalAddressExists(objAuxCallsign.strCallsign, "")
		Else
			blnExists = objSELSALORInterop.AccountRegistered(objAuxCallsign.strCallsign)
		End If

		' A new account is created with the current password just below, so no password change
		' follows it.
		If Not blnExists Then blnNeedToCheckPassword = False

		If Not blnExists Then
			strError = objSELSALORInterop.AccountAdd(objAuxCallsign.strCallsign, objAuxCallsign.strPassword)
			If strError <> "" Then
				Exceptions(strError, True)
				Return strError
			End If
		End If

		' String.Compare with ignoreCase False keeps this test case-sensitive, so a password that
		' differs only in letter case still counts as changed; Option Compare Text would ignore
		' case here. SetPassword needs the old password, so strOldPassword must still hold the
		' last value known to the server.
		If blnNeedToCheckPassword And String.Compare(objAuxCallsign.strOldPassword, objAuxCallsign.strPassword, False) <> 0 Then
			'We need to check the password. If error, assume it is done and stop checking.
			strError = objSELSALORInterop.SetPassword(objAuxCallsign.strCallsign, objAuxCallsign.strOldPassword, objAuxCallsign.strPassword)
			If strError <> "" Then
				Exceptions(strError, True)
				Return strError
			End If
		End If

		Return ""
	End Function

	Public Sub NewIncomingMessage(objMessage As Message)
		'Queue the message to the new message pumps
		SyncLock objNewMessageSync
			' Only the message ID is queued; readers must take objNewMessageSync too.
			queNewMessage.Enqueue(objMessage.MessageId)
		End SyncLock
	End Sub

	''' <summary>
	''' Flag indicating we have outbound messages to send
	''' </summary>
	''' <param name="strMessageId"></param>
	Public Sub NewOutgoingMessage(strMessageId As String)
		blnOutgoingMessagePending = True
	End Sub

	''' <summary>
	''' Adds text to the debug log
	''' </summary>
	''' <param name="strText"></param>
	Public Sub DebugLog(strText As String)
		' EventsLog trims the text, which removes this vbCr; the line ends with the CrLf added
		' there.
		If blnDebugPactor Then EventsLog("Pactor: " & strText & vbCr)
	End Sub

	''' <summary>
	''' Adds to the iotrace log
	''' </summary>
	''' <param name="strHeader">Optional header</param>
	''' <param name="bytData">Data to log (bytes)</param>
	Public Sub IoTrace(strHeader As String, ByVal bytData As Byte())
		If Not blnDoIoTrace Then Exit Sub

		IoTrace(strHeader, ByteArrayToString(bytData))
	End Sub
	''' <summary>
	''' Adds to the iotrace log
	''' </summary>
	''' <param name="strHeader">Optional header</param>
	''' <param name="strText">Data to log (text)</param>
	Public Sub IoTrace(strHeader As String, ByVal strText As String)

		If Not blnDoIoTrace Then Exit Sub

		If strHeader <> "" Then
			strText = strHeader & ": " & strText
		End If
		strText = TimestampEx() & " " & strText

		SyncLock objLogLock
			Try
				' One file per UTC day. No line ending is added, and write failures are swallowed
				' so logging never throws.
				File.AppendAllText(strLogsDirectory & "IoTrace_Express " & Format(Date.UtcNow, "yyyyMMdd") & ".log", strText)
			Catch
			End Try
		End SyncLock
	End Sub

	''' <summary>
	''' Write to the messages event log
	''' </summary>
	''' <param name="strText"></param>
	''' <param name="blnAddCrLf"></param>
	''' <remarks>This goes in Events, but once upon a time it was a separate log.
	''' Just a shorthand way to specify that something is a Message log event.</remarks>
	Public Sub MessageEventLog(strText As String, Optional blnAddCrLf As Boolean = True)
		EventsLog(strText, blnAddCrLf)
	End Sub

	''' <summary>
	''' Add to the events log
	''' </summary>
	''' <param name="strText">Text to add</param>
	''' <param name="blnAddCrLf">TRUE if we are to add a trailing carriage return and linefeed</param>
	Public Sub EventsLog(strText As String, Optional blnAddCrLf As Boolean = True)

		SyncLock objLogLock
			Try
				If blnAddCrLf Then
					' The text is trimmed, so leading and trailing whitespace passed in never
					' reaches the file.
					My.Computer.FileSystem.WriteAllText(strLogsDirectory & "SOLRITRA Express " & Format(Date.UtcNow, "yyyyMMdd") & ".log",
													TimestampEx() & " " & Application.ProductVersion & " " & strText.Trim & vbCrLf,
												   True)
				Else
					My.Computer.FileSystem.WriteAllText(strLogsDirectory & "SOLRITRA Express " & Format(Date.UtcNow, "yyyyMMdd") & ".log",
								TimestampEx() & " " & Application.ProductVersion & " " & strText.Trim,
								True)
				End If
			Catch
			End Try
		End SyncLock
	End Sub

	''' <summary>
	''' Add to the VARA log
	''' </summary>
	''' <param name="strText">Text to add</param>
	''' <param name="blnAddCrLf">TRUE to add final CRLF</param>
	Public Sub VaraLog(strText As String, Optional blnAddCrLf As Boolean = True)
		If Not blnVaraLog Then Exit Sub

		SyncLock objLogLock
			' Trimming removes any trailing CRLF, so with blnAddCrLf exactly one is appended, and
			' without it the line has none.
			strText = strText.Trim()
			If blnAddCrLf And Not strText.EndsWith(vbCrLf) Then
				strText = strText & vbCrLf
			End If
			Try
				My.Computer.FileSystem.WriteAllText(strLogsDirectory & "Vara " & Format(Date.UtcNow, "yyyyMMdd") & ".log",
								TimestampEx() & " " & strText, True)
			Catch
			End Try
		End SyncLock
	End Sub

	''' <summary>
	''' Add to the ARDOP log
	''' </summary>
	''' <param name="strText">Text to add</param>
	''' <param name="blnAddCrLf">TRUE to add final CRLF</param>
	Public Sub ArdopLog(strText As String, Optional blnAddCrLf As Boolean = True)
		If Not blnArdopLog Then Exit Sub

		SyncLock objLogLock
			strText = strText.Trim()
			If blnAddCrLf And Not strText.EndsWith(vbCrLf) Then
				strText = strText & vbCrLf
			End If
			Try
				My.Computer.FileSystem.WriteAllText(strLogsDirectory & "ARDOP " & Format(Date.UtcNow, "yyyyMMdd") & ".log",
								TimestampEx() & " " & strText, True)
			Catch
			End Try
		End SyncLock
	End Sub

	Public Function SubArray(Of T)(ByVal sourceArray As T(), ByVal fromIndex As Integer, ByVal toIndex As Integer) As T()
		Dim lstOut As New List(Of T)
		If sourceArray IsNot Nothing Then

			If fromIndex < sourceArray.GetLowerBound(0) _
			Or fromIndex > sourceArray.GetUpperBound(0) _
			Or toIndex < sourceArray.GetLowerBound(0) _
			Or toIndex > sourceArray.GetUpperBound(0) Then Throw New IndexOutOfRangeException

			' The range is inclusive: ({a,b,c,d}, 1, 2) gives {b,c}. fromIndex greater than
			' toIndex, or a Nothing array, gives an empty array.
			For i As Integer = fromIndex To toIndex
				lstOut.Add(sourceArray(i))
			Next
		End If

		Return lstOut.ToArray()

	End Function

	Public Function CleanDeviceName(strDevice As String) As String
		strDevice = strDevice.Trim.ToUpper

		Dim intStart As Integer = strDevice.Length - 5
		If intStart < 0 Then intStart = 0

		' The last "-" and everything after it are removed, e.g. " RADIO-12 " gives "RADIO". A
		' dash only at position 0 leaves the name whole.
		intStart = strDevice.LastIndexOf("-"c)
		If intStart > 0 Then strDevice = strDevice.Substring(0, intStart)

		Return strDevice

	End Function

	Public Function CleanTrashCharacters(strInput As String) As String
		Dim intStart As Integer, intEnd As Integer

		intStart = 0
		' Only characters that are not letters or digits are trimmed from each end; inner ones
		' stay, and input with no letters or digits returns "".
		Do While intStart < strInput.Length AndAlso Not Char.IsLetterOrDigit(strInput.Chars(intStart))
			intStart = intStart + 1
		Loop

		intEnd = strInput.Length
		Do While intEnd > intStart AndAlso Not Char.IsLetterOrDigit(strInput.Chars(intEnd - 1))
			intEnd = intEnd - 1
		Loop

		Return strInput.Substring(intStart, intEnd - intStart).Trim

	End Function

	Public Function GetProductVersion() As String
		Return Application.ProductVersion
	End Function

	Public Sub SetSatPhoneMode(blnSatPhone As Boolean)
		blnSatPhoneMode = blnSatPhone
		' The local flag and the interop setting are changed together so they stay in step.
		objSELSALORInterop.SetSatPhoneMode(blnSatPhone)
	End Sub

	Public Sub ReportUnhandledException(ex As Exception)

		' Any failure while reporting is swallowed so this handler never throws.
		Try
			' Frames are joined with "$" so the trace fits on one line.
			Dim strStack As String = ex.StackTrace.Replace(vbCrLf, "$").Replace("   at ", " ")
			Dim intPtr As Integer

			'Strip anything in parentheses
			For i As Integer = 1 To 100
				Dim intOpen As Integer = strStack.IndexOf("("c)
				If intOpen < 0 Then Exit For
				Dim intEnd As Integer = strStack.IndexOf(")"c, intOpen)
				If intEnd < 0 Then Exit For
				strStack = strStack.Substring(0, intOpen) & strStack.Substring(intEnd + 1)
			Next
			strStack = strStack.Replace("  ", " ").Trim

			' Frames before the first SOLRITRA_Express entry are dropped; at position 0 there is
			' nothing to cut.
			intPtr = strStack.IndexOf("SOLRITRA_Express.")
			If intPtr > 0 Then strStack = strStack.Substring(intPtr)
			strStack = strStack.Replace("SOLRITRA_Express.", "RE.").Replace("System.Windows.Forms.", "SWF.")

			'Take the first 500 characters
			If strStack.Length > 500 Then strStack = strStack.Substring(0, 500)

			ReportGeneralException("UnhandledException", ex.Message, strStack, "")
			CloseSysLog(5)
		Catch
		End Try

	End Sub

	Public Sub Exceptions(strText As String, Optional blnReportToLog As Boolean = True)
		' Static keeps the last text between calls. Only the syslog report is suppressed for a
		' repeat; the file is written every time. Under Option Compare Text the repeat test
		' ignores case.
		Static strPrevExc As String = ""

		SyncLock objLogLock
			Try
				My.Computer.FileSystem.WriteAllText(strLogsDirectory & "SOLRITRA Express Exceptions " & Format(Date.UtcNow, "yyyyMMdd") & ".log",
								TimestampEx() & " [" & Application.ProductVersion & "] " & strText.Trim & vbCrLf,
												   True)
			Catch
			End Try

			'Don't show the same exception twice in a row
			If blnReportToLog AndAlso strText <> strPrevExc Then
				strPrevExc = strText
				QueueSysLog("Exception:" & strText, SyslogLib.SyslogSeverity.Warning)
			End If
		End SyncLock

	End Sub

	'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	' "Timestamps" - a set of consistent functions to deal with output formats
	' and input parsing for date/time in Tortatra Express

	''' <summary>
	''' "Format Date", in the ISO8601 format (minute precision)
	''' </summary>
	''' <param name="dttDate">Datetime in UTC to be formatted</param>
	''' <returns>String representation in ISO8601 format</returns>
	Public Function FormatDate(dttDate As DateTime) As String
		' Nothing for a Date is DateTime.MinValue, which is also what ParseDTG returns on failure;
		' both show as "(never)".
		If dttDate = Nothing Then Return "(never)"

		'Format to ISO8601 with a space rather than a 'T' in the middle
		Return Format(dttDate, "yyyy\/MM\/dd HH\:mm")
	End Function

	''' <summary>
	''' "Format Date", in the ISO8601 format (minute precision), in local time
	''' </summary>
	''' <param name="dttDate">Datetime in UTC to be formatted</param>
	''' <returns>String representation in ISO8601 format</returns>
	Public Function FormatLocalDate(dttDate As DateTime) As String
		If dttDate = Nothing Then Return "(never)"
		' ToLocalTime treats a value of Unspecified kind as UTC.
		If blnTimeLocal Then dttDate = dttDate.ToLocalTime()

		'Format to ISO8601 with a space rather than a 'T' in the middle, no 'Z'
		Return Format(dttDate, "yyyy\/MM\/dd HH\:mm")
	End Function

	''' <summary>
	''' "Format Date with Dashes", in the same as ISO8601 format (minute precision), except with dashes
	''' between the year, month, and day, to suit certain third party tools. The same as formatdate(), but 
	''' dashes instead of slashes.
	''' </summary>
	''' <param name="dttDate">Datetime in UTC to be formatted</param>
	''' <returns>String representation in ISO8601 format, with dashes</returns>
	Public Function FormatDateDash(dttDate As DateTime, Optional blnSeconds As Boolean = False) As String
		If dttDate = Nothing Then Return "(never)"
		If blnSeconds Then
			Return Format(dttDate, "yyyy-MM-dd HH\:mm\:ss")
		Else
			Return Format(dttDate, "yyyy-MM-dd HH\:mm")
		End If
	End Function

	''' <summary>
	''' Convert a string in ISO8601 format to a formatted date string
	''' </summary>
	''' <param name="strDate">ISO8601 date/time string</param>
	''' <returns>Formatted date/time string suitable for the user</returns>
	''' <remarks>Use when we get a date in Tortatra2000 notation and we just want
	''' to format it for output. This is equivalent to calling ParseTortatraDate and
	''' then FormatDate with the result</remarks>
	Public Function FormatDate(strDate As String) As String
		' Parsed as ParseTortatraDate does, so "." and ":" are both accepted whatever the culture.
		Return FormatDate(ParseTortatraDate(strDate))
	End Function

	''' <summary>
	''' Format a date in ICS DateTime Grid (DTG) format, as defined by ICS-216 forms
	''' </summary>
	''' <param name="dttDate">Datetime in UTC to be formatted</param>
	''' <returns>String representation in ddHHmmZ MMM yyyy format, upper case</returns>
	Public Function FormatDTG(dttDate As Date) As String
		' "Z" is copied as a literal. MMM follows the current culture, as does ParseDTG, so both
		' must run under the same culture.
		Return dttDate.ToString("ddHHmmZ MMM yyyy").ToUpper
	End Function

	''' <summary>
	''' Parse a DTG (ICS-216 style) and return a datetime
	''' </summary>
	''' <param name="strDate">DTG date string</param>
	''' <returns>Datetime in UTC</returns>
	Public Function ParseDTG(strDate As String) As Date
		Dim dttReturn As Date
		Try
			If Date.TryParseExact(strDate, "ddHHmmZ MMM yyyy", Nothing, Globalization.DateTimeStyles.None, dttReturn) Then Return dttReturn
		Catch
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Parse a date in the format prescribed by the Tortatra2000 P2P protocol.
	''' </summary>
	''' <param name="strDate"></param>
	Public Function ParseTortatraDate(strDate As String, Optional dttDefaultDate As DateTime = #1/1/1990#) As DateTime
		Dim dttReturnDate As DateTime
		' Dates look like 2015/01/01 01.23, treat . and : as equivalent
		Dim provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
		Try
			' Replacing "." with ":" lets "yyyy/MM/dd HH.mm" parse as well. The escaped separators
			' and InvariantCulture keep parsing independent of the user's locale.
			dttReturnDate = DateTime.ParseExact(strDate.Replace("."c, ":"c), "yyyy\/MM\/dd HH\:mm", provider)
		Catch
			Exceptions("[ParseTortatraDate] Error parsing " & strDate & ", " & Err.Description, True)
			' #1/1/1990# means that no default was given, so a parse failure then returns the
			' current UTC time; a caller cannot get 1990 back from a failed parse.
			If dttDefaultDate = #1/1/1990# Then
				dttReturnDate = Date.UtcNow
			Else
				dttReturnDate = dttDefaultDate
			End If
		End Try
		Return dttReturnDate
	End Function

	''' <summary>
	''' Combines dates in the network format (yyyyMMddHHmmss) with first the date and then the time
	''' portions from the passed datetimes
	''' </summary>
	''' <param name="dttDate">Datetime with the desired date portion</param>
	''' <param name="dttTime">Datetime with the desired time portion</param>
	''' <returns>Datetime in network format with the desired portions</returns>
	Public Function CombineDateTime(dttDate As DateTime, dttTime As DateTime) As DateTime
		' Zero padding always yields the 14 digits ParseNetworkDate requires; milliseconds are
		' dropped.
		Return ParseNetworkDate(dttDate.Year.ToString("d4") & dttDate.Month.ToString("d2") & dttDate.Day.ToString("d2") &
										dttTime.Hour.ToString("d2") & dttTime.Minute.ToString("d2") & dttTime.Second.ToString("d2"))
	End Function

	''' <summary>
	''' Form an ISO 8601 timestamp string for right now
	''' </summary>
	''' <returns>A string in the format yyyy-MM-ddTHH:mm:ss.fffffffZ</returns>
	Public Function TimeStampISO() As String
		Return Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ")
	End Function

	''' <summary>
	''' Form a Networking/Debugging compliant timestamp string for right now
	''' </summary>
	''' <returns>A string in the format yyyyMMddHHmmss</returns>
	Public Function TimeStampNetwork() As String
		Return Date.UtcNow.ToString("yyyyMMddHHmmss")
	End Function

	''' <summary>
	''' Format a date into the standard network format
	''' </summary>
	''' <param name="dttDate">A datetime to be converted</param>
	''' <returns>A string in the format yyyyMMddHHmmss</returns>
	Public Function FormatNetworkDate(dttDate As DateTime) As String
		Return Format(dttDate, "yyyyMMddHHmmss")
	End Function

	''' <summary>
	''' Parse a date in the networking format (yyyyMMddHHmmss).
	''' </summary>
	''' <param name="strDate">String in the network format to be converted</param>
	''' <returns>A datetime</returns>
	''' <remarks>This parsing routine is not "Tortatra2000 garbage safe".</remarks>
	Public Function ParseNetworkDate(strDate As String,
									 Optional dttDefaultDate As DateTime = #1/1/1990#,
									 Optional strComment As String = "") As DateTime

		Dim dttReturnDate As DateTime
		dttReturnDate = dttDefaultDate

		' A wrong length returns dttDefaultDate as it is, even the 1990 value, and logs nothing;
		' only a failed ParseExact falls back to UtcNow.
		If strDate Is Nothing OrElse strDate.Length <> 14 Then
			Return dttDefaultDate
		End If

		Dim provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
		Try
			dttReturnDate = DateTime.ParseExact(strDate, "yyyyMMddHHmmss", provider)
		Catch
			If strComment <> "" Then
				Exceptions("[ParseNetworkDate] ( " & strComment & ") Error parsing " & strDate & ", " & Err.Description, True)
			Else
				Exceptions("[ParseNetworkDate] Error parsing " & strDate & ", " & Err.Description, True)
			End If
			If dttDefaultDate = #1/1/1990# Then
				dttReturnDate = DateTime.UtcNow
			Else
				dttReturnDate = dttDefaultDate
			End If
		End Try
		Return dttReturnDate
	End Function

	''' <summary>
	''' Format an age (time from/to a past/future event) for display
	''' </summary>
	''' <param name="dttDate">Datetime of an event</param>
	''' <returns>Formatted description</returns>
	Public Function FormatAge(dttDate As DateTime) As String
		Dim dblHours As Double = (DateTime.UtcNow - dttDate).TotalHours

		If dblHours < 24 Then
			Return dblHours.ToString("F1") & " hours"
		End If
		' Hours are floored before dividing, so 36.9 hours gives 36 / 24 = "1.5 days". A future
		' date gives negative hours.
		Return ((Math.Floor(dblHours) / 24).ToString("F1") & " days")
	End Function


	''' <summary>
	''' Parse an interval from the winmor ini file into seconds. Legal values are disabled, n minutes, n hours
	''' </summary>
	''' <param name="strText">Interval from the ini file</param>
	''' <returns>Interval in seconds</returns>
	Public Function ParseInterval(strText As String) As Integer
		Dim strParts() As String

		strText = strText.Trim.ToUpper
		If strText.Contains("DISABLE") Then Return 0

		strParts = strText.Split(" "c)
		' Exactly one space must separate the number and the unit; "5  minutes" splits into three
		' parts and gives 0.
		If strParts.Count <> 2 Then Return 0

		' CInt throws when the first part is not numeric.
		Dim intSeconds As Integer = CInt(strParts(0))
		' The two tests combine: an hours value is multiplied by 60 twice, seconds are left as
		' they are, and any other unit counts as minutes. For example, "2 hours" gives 7200, "5
		' minutes" gives 300 and "30 seconds" gives 30.
		If strParts(1).StartsWith("HOUR") Then intSeconds = intSeconds * 60
		If Not strParts(1).StartsWith("SECOND") Then intSeconds = intSeconds * 60
		Return intSeconds
	End Function

	''' <summary>
	''' Format a date in the format that applies ot the CSV being parsed, in either local or UTC time
	''' </summary>
	''' <param name="strDateformat">Format to be used MM/dd/yyyy, mm.dd.yyyy, etc (case sensitive)</param>
	''' <param name="blnUTCtime">True if UTC time, eLSE in LOCAL time</param>
	''' <returns>Date to be appended to CSV file line</returns>
	Public Function FormatCSVDate(strDateformat As String, blnUTCtime As Boolean, dttDate As DateTime, blnTime As Boolean) As String
		If blnUTCtime Then
			' Without blnUTCtime the date is used as passed, with no conversion.
			dttDate = dttDate.ToUniversalTime
		End If

		Dim strReturn As String
		' The format name is matched ignoring case. An unlisted format leaves strReturn Nothing,
		' so only the time is returned when blnTime is set.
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

		If blnTime Then strReturn = strReturn & dttDate.ToString(" HH\:mm")

		Return strReturn
	End Function

	Public Function FormatHFChannel(objChan As HFChannel, Optional blnIncludePathQuality As Boolean = True, Optional blnIncludeModes As Boolean = False) As String
		Dim strFreq As String = Format(ConvertIntToDouble(objChan.Frequency) / 1000, "0.000")

		Dim strReturn As String = objChan.Callsign & " (" & strFreq & ")"
		If blnIncludeModes Then strReturn = strReturn & "  [" & ModeToString(objChan.ModeCode) & "] "
		If blnIncludePathQuality Then strReturn = strReturn & " Path quality " & objChan.PathQuality.ToString
		Return strReturn
	End Function

End Module

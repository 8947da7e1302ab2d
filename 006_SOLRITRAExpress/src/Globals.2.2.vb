' Shared helpers for favorite HF channels, propagation lookups, saved settings, account
' registration, GPS position and map selection. Favorite entries are built by
' FormatFavoriteChannel, broken apart by ParseFavoriteChannel and written to disk by
' StoreFavorites in a separate pipe-delimited layout. Channel lookups read two data files from
' strDataDirectory into module dictionaries on first use; each Check routine loads its dictionary
' once behind a flag, and the matching Reset routine clears it so the next lookup reloads.
' Settings, passwords and the SFI are kept through objINIFile, and most writes are followed by
' Flush. Option Compare Text makes every = and <> string comparison in this file case-insensitive,
' but not Array.Sort, List.Sort or String.Compare.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Web
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports nsoftware.IPWorks
Imports TortatraInterop
Imports Ionic.Zip
Imports System.Text
Imports System.Threading

Partial Module Globals


    'GPS

    Public Sub StoreFavorites(ByVal cmbFavoriteChannels As ToolStripComboBox, ByVal strFilename As String)
        ' Writes the combo box entries to strDataDirectory & strFilename, one per line, as
        ' "callsign|frequency[/bandwidth][|relay1[|relay2]]". Path quality is not saved.
        Dim strLine As String
        Try
            Dim sb As New StringBuilder
            Dim strAllLines() As String = {}

            ' With no items the array is sized to -1, which gives an empty array, so an empty file
            ' is written.
            Dim intCount As Integer = cmbFavoriteChannels.Items.Count
            ReDim strAllLines(intCount - 1)

            Dim strCallsign As String
            Dim intBandwidth As Integer
            Dim strRelay1 As String
            Dim strRelay2 As String
            Dim strFrequency As String
            Dim intPathQuality As Integer
            For i = 0 To intCount - 1
                ' An entry that fails to parse leaves its slot Nothing; Array.Sort puts Nothing
                ' first and AppendLine writes it as an empty line.
                If ParseFavoriteChannel(cmbFavoriteChannels.Items(i).ToString, strCallsign, strFrequency, intBandwidth, intPathQuality, strRelay1, strRelay2) Then
                    strLine = strCallsign & "|" & strFrequency
                    ' ParseFavoriteChannel reports 0 when there is no "[...]", so the "/bandwidth"
                    ' part appears only when one was shown. Example: "W1AW  @  7103.5 [500]" is
                    ' stored as "W1AW|7103.5/500".
                    If intBandwidth > 0 Then strLine = strLine & "/" & intBandwidth.ToString
                    If strRelay1 <> "" Then
                        strLine = strLine & "|" & strRelay1
                        If strRelay2 <> "" Then strLine = strLine & "|" & strRelay2
                    End If
                    strAllLines(i) = strLine
                End If
            Next
            ' Array.Sort uses the default culture comparison rather than Option Compare Text.
            Array.Sort(strAllLines)
            For i = 0 To intCount - 1
                sb.AppendLine(strAllLines(i))
            Next
            ' A failed write only shows a message box; anything else that throws is passed to
            ' Exceptions.
            Dim strFavorites As String = strDataDirectory & strFilename
            Try
                System.IO.File.WriteAllText(strFavorites, sb.ToString)
            Catch ex As Exception
                MsgBox("Unable to create the favorites file: " & strFavorites, MsgBoxStyle.Exclamation)
            End Try
        Catch ex As Exception
            Exceptions("Globals.StoreFavorites exception: " & Err.Description, True)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the display text "CALL  @  freq [bw]  (pq) &gt; relay1 &gt; relay2" that
    ''' ParseFavoriteChannel reads back. Example: ("W1AW", "7103.5", 500, 72, "R1") gives "W1AW  @
    ''' 7103.5 [500]  (72) &gt; R1".
    ''' </summary>
    Public Function FormatFavoriteChannel(ByVal strCallsign As String, ByVal strFrequency As String, ByVal intBandwidth As Integer, _
     Optional ByVal intPathQuality As Integer = -1, Optional ByVal strRelay1 As String = "", Optional ByVal strRelay2 As String = "") As String
        'Global function to generate a favorite channel string for ARQ/WINMOR/PacketChannelSelection
        Dim strChannel As String = strCallsign & "  @  " & strFrequency
        ' A bandwidth of 0 or less is left out of the text, and ParseFavoriteChannel then reads
        ' the bandwidth as 0.
        If intBandwidth > 0 Then
            strChannel = strChannel & " [" & intBandwidth.ToString & "]"
        End If
        ' The default of -1 leaves out the path quality; 0 is shown as "(0)".
        If intPathQuality >= 0 Then
            strChannel = strChannel & "  (" & intPathQuality.ToString & ")"
        End If
        ' strRelay2 is written only when strRelay1 is present.
        If strRelay1 <> "" Then
            strChannel = strChannel & " > " & strRelay1
            If strRelay2 <> "" Then
                strChannel = strChannel & " > " & strRelay2
            End If
        End If
        Return strChannel
    End Function
    ''' <summary>
    ''' Reverses FormatFavoriteChannel. It returns False for Nothing, an empty string, or any
    ''' exception (for example "[" with no "]", or a non-numeric bandwidth). It returns True even
    ''' when no "@" is found, in which case callsign and frequency come back empty.
    ''' </summary>
    Public Function ParseFavoriteChannel(ByVal strFavoriteEntry As String, ByRef strCallsign As String, ByRef strFrequency As String, ByRef intBandwidth As Integer, ByRef intPathQuality As Integer, _
     ByRef strRelay1 As String, ByRef strRelay2 As String) As Boolean
        'This global method parses the string for a favorite channel into its composite parts

        If strFavoriteEntry Is Nothing OrElse strFavoriteEntry = "" Then Return False

        Try
            Dim intStart As Integer
            Dim intEnd As Integer
            Dim strTokens() As String
            Dim strRelays() As String
            strFavoriteEntry = strFavoriteEntry.Trim

            'Start with the relay stations
            strRelays = strFavoriteEntry.Split(">"c)
            ' The text is cut at every ">": field 0 holds callsign, frequency, bandwidth and path
            ' quality, fields 1 and 2 hold the relays, and any further fields are ignored.
            strFavoriteEntry = strRelays(0)
            strCallsign = ""
            strFrequency = ""
            ' These defaults are overwritten below: bandwidth becomes 0 and path quality becomes
            ' -1 when their brackets are absent.
            intBandwidth = 2300
            intPathQuality = 0
            strRelay1 = ""
            strRelay2 = ""
            If strRelays.Length >= 2 Then
                strRelay1 = strRelays(1).Trim
                If strRelays.Length >= 3 Then strRelay2 = strRelays(2).Trim
            End If
            'Now get the bandwidth--if it is there
            intStart = strFavoriteEntry.IndexOf("["c)
            ' The test is > 0 rather than >= 0, so a "[" in the first position is not treated as a
            ' bandwidth.
            If intStart > 0 Then
                intEnd = strFavoriteEntry.IndexOf("]"c)
                ' Takes the text strictly between the brackets. In "W1AW  @  7103.5 [500]" the "["
                ' is at 16 and the "]" at 20, so Substring(17, 3) is "500".
                intBandwidth = Convert.ToInt32(strFavoriteEntry.Substring(intStart + 1, intEnd - intStart - 1))
                ' Removes the bracketed part, brackets included, so the later "(" search and the
                ' "@" split never see it.
                strFavoriteEntry = RemoveStringPortion(strFavoriteEntry, intStart, intEnd)
            Else
                intBandwidth = 0
            End If
            'Get the path quality--if it is there
            intStart = strFavoriteEntry.IndexOf("("c)
            ' The "(" search runs on the text with the bandwidth already removed, and, like the
            ' bandwidth, must come after position 0.
            If intStart > 0 Then
                intEnd = strFavoriteEntry.IndexOf(")"c)
                intPathQuality = Convert.ToInt32(strFavoriteEntry.Substring(intStart + 1, intEnd - intStart - 1))
                strFavoriteEntry = RemoveStringPortion(strFavoriteEntry, intStart, intEnd)
            Else
                intPathQuality = -1
            End If

            'Now get the callsign and the frequency
            strTokens = strFavoriteEntry.Split("@"c)
            ' Only the first two "@" fields are used, and each is trimmed of the double spaces
            ' FormatFavoriteChannel puts around "@".
            If strTokens.Length >= 2 Then
                strCallsign = strTokens(0).Trim
                strFrequency = strTokens(1).Trim
            Else
                strCallsign = ""
                strFrequency = ""
            End If
        Catch ex As Exception
            Exceptions("Globals.ParseFavoriteChannel Exception: " & Err.Description, True)

            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' True when an entry equal to strFavoriteEntry, ignoring path quality and letter case, is
    ''' already in the list.
    ''' </summary>
    Public Function CheckFavoriteEntry(ByVal cmbFavoriteChannels As System.Windows.Forms.ToolStripComboBox, ByVal strFavoriteEntry As String) As Boolean
        Dim strTrimmedEntry As String = StripPathQuality(strFavoriteEntry)

        For intIndex = 0 To cmbFavoriteChannels.Items.Count - 1
            If strTrimmedEntry = StripPathQuality(cmbFavoriteChannels.Items(intIndex).ToString) Then
                Return True
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Keeps only the text before the first "(" that is past position 0. Anything after that point,
    ''' including relays, is not part of the comparison.
    ''' </summary>
    Public Function StripPathQuality(ByVal strFavoriteEntry As String) As String
        'This strips the path quality from an entry since we don't want it for comparison

        Dim intPathPosition As Integer = strFavoriteEntry.IndexOf("("c)
        If intPathPosition > 0 Then
            ' The length is intPathPosition - 1, so the character just before "(" (the padding
            ' space in formatted entries) is dropped too. Example: "W1AW  @  7103.5  (72)" becomes
            ' "W1AW  @  7103.5".
            Return strFavoriteEntry.Substring(0, intPathPosition - 1).Trim
        Else
            Return strFavoriteEntry
        End If
    End Function
    ''' <summary>
    ''' Removes the characters from intStart through intEnd, both inclusive. Example: ("ab[5]cd", 2,
    ''' 4) gives "ab" &amp; "cd" = "abcd".
    ''' </summary>
    Public Function RemoveStringPortion(ByVal strInput As String, ByVal intStart As Integer, ByVal intEnd As Integer) As String
        'Removes a portion from the input string by concatenating the first part of the string and the part after the end of the part to be removed

        Dim strOutput As String = ""
        ' When intStart is 0 there is no prefix to keep.
        If intStart > 0 Then
            strOutput = strInput.Substring(0, intStart)
        End If
        ' When intEnd is the last index there is no suffix to keep.
        If intEnd < strInput.Length - 1 Then
            strOutput = strOutput & strInput.Substring(intEnd + 1)
        End If

        Return strOutput
    End Function
    ''' <summary>
    ''' Loads the callsign table only once; ResetCallsignToGridSquare clears the flag so the next
    ''' call reloads it.
    ''' </summary>
    Public Sub CheckCallsignToGridSquare()
        'Make sure the callsign-to-grid square database is set up

        If blnHaveCallsignToGridSquare = False Then
            SetupCallsignToGridSquare()
            blnHaveCallsignToGridSquare = True
        End If
    End Sub
    ''' <summary>
    ''' Fills dicCallsignToGridSquare from "SOLRITRA Channels.dat", whose lines start with
    ''' "callsign|gridsquare". If the file is absent, the dictionary is left empty.
    ''' </summary>
    Public Sub SetupCallsignToGridSquare()
        'Create a dictionary to use for looking up gridsquares by callsign
        'Clear the dictionary since we may be calling this after a successful SOLRITRA update
        Dim strGridSquare As String
        Dim strCallsign As String
        Dim strAllChannels As String

        ' This runs before the dictionary is cleared and before the existence test on the channels
        ' file.
        CheckSOLRITRAChannelsFile()

        dicCallsignToGridSquare.Clear()
        If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Channels.dat") Then
            strAllChannels = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Channels.dat")
            Dim srReader As New StringReader(strAllChannels)
            While (True)
                Dim strLine As String = srReader.ReadLine()
                ' Only the end of the text stops reading; a blank line has one field and is skipped below.
                If strLine Is Nothing Then
                    Exit While
                End If
                ' Fields after the second are ignored.
                Dim items() As String = strLine.Split("|"c)
                If items.Length >= 2 Then
                    strCallsign = items(0)
                    strGridSquare = items(1)
                    ' ValidateGridSquare returns "" for an accepted grid square; lines with any
                    ' other result are skipped.
                    If ValidateGridSquare(strGridSquare) = "" Then
                        ' When a callsign appears more than once, the first line wins.
                        If dicCallsignToGridSquare.ContainsKey(strCallsign) = False Then
                            dicCallsignToGridSquare.Add(strCallsign, strGridSquare)
                        End If
                    End If
                End If
            End While
        End If
    End Sub
    Public Sub ResetCallsignToGridSquare()
        dicCallsignToGridSquare.Clear()
        blnHaveCallsignToGridSquare = False
    End Sub
    ''' <summary>
    ''' Returns "" for an unknown callsign. Callers test the result with ValidateGridSquare before
    ''' using it.
    ''' </summary>
    Public Function CallsignToGridSquare(ByVal strCallsign As String) As String
        'This looks up the gridsquare for a channel callsign

        If dicCallsignToGridSquare.ContainsKey(strCallsign) Then
            Return dicCallsignToGridSquare(strCallsign)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Marks propagation data as stale: the callsign table reloads on next use, and the INI records
    ''' that HF indices are needed and clears the last update date.
    ''' </summary>
    Public Sub ForcePropagationUpdate()
        ResetCallsignToGridSquare()
        blnNeedHfIndices = True
        objINIFile.WriteBoolean(CallsignAndQualifier, "Need HF Indices", True)
        objINIFile.WriteDateTime(CallsignAndQualifier, "Last propagation update", Nothing)
        dttLastPropUpdateDeclined = Nothing
        objINIFile.Flush()
    End Sub
    ''' <summary>
    ''' Loads the path index table only once, in the same way as CheckCallsignToGridSquare.
    ''' </summary>
    Public Sub CheckPathQualityIndices()
        If blnHavePathQualityIndices = False Then
            SetupPathQualityIndices()
            blnHavePathQualityIndices = True
        End If
    End Sub
    ''' <summary>
    ''' Fills dicPathIndices from "SOLRITRA Path Indices.dat". Each line holds a key, a tab, then
    ''' the value; extra tab fields are ignored, and the first line for a key wins.
    ''' </summary>
    Public Sub SetupPathQualityIndices()
        'Create a dictionary to use for looking up path quality indices by gridsquare and channel
        'Clear the dictionary since we may be calling this after a successful SOLRITRA update
        Dim strLine As String
        Dim strTokens() As String
        Dim strAllIndices As String

        dicPathIndices.Clear()
        If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Path Indices.dat") Then
            strAllIndices = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Path Indices.dat")
            Dim srReader As New StringReader(strAllIndices)
            While (True)
                strLine = srReader.ReadLine()
                ' Comparing a String with = Nothing is also true for "", so reading stops at the
                ' first blank line as well as at the end of the text.
                If strLine = Nothing Then
                    Exit While
                End If
                strTokens = strLine.Split(vbTab)
                If strTokens.Count >= 2 Then
                    If dicPathIndices.ContainsKey(strTokens(0)) = False Then dicPathIndices.Add(strTokens(0), strTokens(1))
                End If
            End While
        End If
    End Sub
    Public Sub ResetPathQualityIndices()
        dicPathIndices.Clear()
        blnHavePathQualityIndices = False
    End Sub
    ''' <summary>
    ''' Returns -1 when there is no index data, when the callsign has no valid grid square, or when
    ''' no entry matches; otherwise it returns a quality value.
    ''' </summary>
    Public Function LookupChannelPathQuality(ByVal strCallsign As String, ByVal strFrequency As String) As Integer
        'This looks up the path quality index for a channel
        Dim intPathQuality As Integer = -1
        ' Both tables must be loaded before any lookup, and this call loads either one on first
        ' use.
        CheckCallsignToGridSquare()
        CheckPathQualityIndices()
        Dim strKey As String
        If dicPathIndices.Count > 0 Then
            Dim strGridSquare As String = CallsignToGridSquare(strCallsign)
            ' An unknown callsign gives "" from CallsignToGridSquare, which fails validation here.
            If ValidateGridSquare(strGridSquare) <> "" Then Return -1
            Dim rb As RangeBearing = RangeAndBearing(strGridSquare)
            Dim dblFrequency As Double = ConvertStringToDouble(strFrequency, "LookupChannelPathQuality 1")
            Dim blnLowBand As Boolean = False
            ' Below 10000 in the units of strFrequency, a range under 50 counts as low band; at
            ' any frequency, a range under 30 does. rb.intRange comes from RangeAndBearing with
            ' only the grid square.
            If dblFrequency < 10000.0# And rb.intRange < 50 Then
                blnLowBand = True
            ElseIf rb.intRange < 30 Then
                blnLowBand = True
            End If
            ' Low-band quality is 101 - CInt(f / 1500), with CInt rounding half to even. Example:
            ' 3585 gives 3585 / 1500 = 2.39, which rounds to 2, so the quality is 99.
            If blnLowBand Then
                'Return path quality based on frequency alone--lower frequencies have better path w/o sunspots
                intPathQuality = 101 - CInt(dblFrequency / 1500)
            Else
                ' The key is "grid.frequency*1000". Example: "FN42" at 14100 gives
                ' "FN42.14100000".
                strKey = (ConvertStringToDouble(strFrequency, "LookupChannelPathQuality 2") * 1000).ToString 'convert the frequency from kHz to Hz
                If dicPathIndices.ContainsKey(strGridSquare & "." & strKey) Then
                    ' The value holds "|"-separated fields indexed by the current UTC hour. The
                    ' first ";" part of that field is the quality. A value with fewer fields than
                    ' hour+1 makes this line throw.
                    intPathQuality = CInt(dicPathIndices(strGridSquare & "." & strKey).Split("|"c)(NearestHour).Split(";"c)(0))
                End If
            End If
        End If

        Return intPathQuality
    End Function
    ''' <summary>
    ''' Returns the bearing from GetOurPosition to the channel's grid square as three digits (45
    ''' becomes "045"), or "" when the callsign or its grid square is unknown.
    ''' </summary>
    Public Function LookupChannelBearing(ByVal strCallsign As String) As String
        If strCallsign Is Nothing OrElse strCallsign = "" Then Return ""

        CheckCallsignToGridSquare()

        If dicCallsignToGridSquare.Count > 0 Then
            Dim strGridSquare As String = CallsignToGridSquare(strCallsign)
            If ValidateGridSquare(strGridSquare) <> "" Then Return ""

            Dim llOurPosition As LatitudeLongitude = GridSquareToLatitudeLongitude(strGridSquare)
            ' The variable named llOurPosition holds the channel's position; GetOurPosition is the
            ' starting point.
            Return Format(RangeAndBearing(GetOurPosition, llOurPosition).intBearing, "000")
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Same lookup as LookupChannelBearing, but returns ConvertToMiles of the range as text, or "".
    ''' </summary>
    Public Function LookupChannelDistance(ByVal strCallsign As String) As String
        If strCallsign Is Nothing OrElse strCallsign = "" Then Return ""

        CheckCallsignToGridSquare()

        If dicCallsignToGridSquare.Count > 0 Then
            Dim strGridSquare As String = CallsignToGridSquare(strCallsign)
            If ValidateGridSquare(strGridSquare) <> "" Then Return ""

            Dim llOurPosition As LatitudeLongitude = GridSquareToLatitudeLongitude(strGridSquare)
            Return (ConvertToMiles(RangeAndBearing(GetOurPosition, llOurPosition).dblRange)).ToString
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Scales the Double range by dblKmToMiles. The implicit conversion to Integer rounds half to
    ''' even, and an unknown callsign gives 0.
    ''' </summary>
    Public Function LookupChannelRangeMiles(ByVal strCallsign As String) As Integer
        Return LookupChannelRangeDouble(strCallsign) * dblKmToMiles
    End Function
    ''' <summary>
    ''' Returns the unscaled range rounded to Integer.
    ''' </summary>
    Public Function LookupChannelRange(ByVal strCallsign As String) As Integer
        Return LookupChannelRangeDouble(strCallsign)
    End Function
    ''' <summary>
    ''' Returns 0.0 for an empty or unknown callsign and for a grid square that fails validation, so
    ''' 0 does not tell a missing channel from a zero range.
    ''' </summary>
    Public Function LookupChannelRangeDouble(ByVal strCallsign As String) As Double
        If strCallsign Is Nothing OrElse strCallsign = "" Then Return 0.0

        CheckCallsignToGridSquare()

        If dicCallsignToGridSquare.Count > 0 Then
            Dim strGridSquare As String = CallsignToGridSquare(strCallsign)
            If ValidateGridSquare(strGridSquare) <> "" Then Return 0.0

            Dim llOurPosition As LatitudeLongitude = GridSquareToLatitudeLongitude(strGridSquare)
            Return RangeAndBearing(GetOurPosition, llOurPosition).dblRange
        Else
            Return 0.0
        End If
    End Function
    ''' <summary>
    ''' Scans backward for the last digit and drops anything after it. Example: "COM12 x" keeps
    ''' index 0-4, giving "COM12".
    ''' </summary>
    Public Function CleanSerialPort(ByVal strPortName As String) As String
        'INI data file is expected to end with a digit
        'Strip any trash at the end of the serial port name from the INI file

        Dim intLastDigit As Integer = strPortName.Length - 1
        ' The scan stops at index 1, so a name whose only digit is at index 0, or that has no
        ' digits at all, comes back unchanged.
        While intLastDigit > 0
            If Char.IsDigit(strPortName.Chars(intLastDigit)) Then Exit While
            intLastDigit -= 1
        End While
        ' When the last character is already a digit, intLastDigit + 1 equals the length and
        ' nothing is cut.
        If intLastDigit > 0 And intLastDigit + 1 < strPortName.Length Then
            strPortName = strPortName.Substring(0, intLastDigit + 1)
        End If

        Return strPortName
    End Function

    ''' <summary>
    ''' Returns full file paths ordered by creation time in UTC, oldest first unless blnDescending
    ''' is set. A missing directory gives an empty list.
    ''' </summary>
    Public Function GetFilesSortedByDate(ByVal strBackupDirectory As String, Optional ByVal blnDescending As Boolean = False) As List(Of String)
        Dim listResult As New List(Of String)
        If Not Directory.Exists(strBackupDirectory) Then Return listResult
        Dim dirInfo As New DirectoryInfo(strBackupDirectory)
        Dim files As FileInfo() = dirInfo.GetFiles()
        Dim list As New List(Of String)
        For Each fi As FileInfo In files
            ' The fixed-width "yyyyMMddHHmmss" prefix makes an ordinal string sort chronological
            ' to the second; files created in the same second are ordered by path.
            Dim strDate As String = fi.CreationTimeUtc.ToString("yyyyMMddHHmmss")
            list.Add(strDate & "|" & fi.FullName)
        Next
        list.Sort()
        If blnDescending Then
            list.Reverse()
        End If
        For Each strValue As String In list
            ' Windows paths cannot contain "|", so field 1 is the whole path.
            Dim items() As String = strValue.Split("|"c)
            listResult.Add(items(1))
        Next

        Return listResult
    End Function
    ''' <summary>
    ''' Returns True only when an SFI was fetched, parsed as an integer and saved to the INI under
    ''' "Propagation"/"SFI"; satellite phone mode and a failed Internet check return False at once.
    ''' </summary>
    Public Function UpdateSFI(Optional ByVal dblMaxWaitSeconds As Double = 15.0) As Boolean
        'This gets the current SFI value

        If blnSatPhoneMode Then Return False
        If objSELSALORInterop.HaveInternetConnection("Update SFI", False) = False Then Return False

        Dim blnResult As Boolean = False
        Dim strSFI As String

        ' A new SFIhelper is created on each call and is closed and released at the end, whatever
        ' the result.
        objSFI = New SFIhelper
        strSFI = objSFI.GetSFI(strExecutionDirectory, dblMaxWaitSeconds)
        If strSFI <> "" Then
            Call EventsLog("*** SFI = " & strSFI & " from " & objSFI.GetSFIsite, True)
            Try
                ' A non-numeric reply throws here and is reported through Exceptions; the new
                ' value is stored in intSFI only after a successful parse.
                intSFI = Convert.ToInt32(strSFI)
                objINIFile.WriteInteger("Propagation", "SFI", intSFI)
                objINIFile.Flush()
                blnResult = True
            Catch ex As Exception
                Exceptions("[UpdateSFI] exception: " & ex.Message, True)
                blnResult = False
            End Try
        Else
            Call objSFI.GetErrorMessage()
            Exceptions("[UpdateSFI] Unable to get SFI value: " & objSFI.GetErrorMessage, True)
        End If
        objSFI.Close()
        objSFI = Nothing
        Return blnResult

    End Function
    ''' <summary>
    ''' Restores a window from keys "&lt;strName&gt; top/left/width/height" in the "Session Form"
    ''' section, which SaveSessionWindow writes. The same values are also kept in the intSession*
    ''' globals.
    ''' </summary>
    Public Sub SetSessionWindow(ByVal objSession As Control, ByVal strName As String, Optional ByVal intWidth As Integer = 800, Optional ByVal intHeight As Integer = 400)
        'Sets an open session window to the correct dimensions and location

        Dim intTop As Integer = objINIFile.GetInteger("Session Form", strName & " top", -1)
        Dim intLeft As Integer = objINIFile.GetInteger("Session Form", strName & " left", -1)
        intSessionWidth = objINIFile.GetInteger("Session Form", strName & " width", intWidth)
        intSessionHeight = objINIFile.GetInteger("Session Form", strName & " height", intHeight)
        ' A stored -1 (the default) means no position was saved, so the control keeps its current
        ' Top or Left.
        If intTop >= 0 Then
            intSessionTop = intTop
            objSession.Top = intTop
        End If
        If intLeft >= 0 Then
            intSessionLeft = intLeft
            objSession.Left = intLeft
        End If
        ' The size is always applied, using the saved value or the given default (800 x 400 unless
        ' other values are passed).
        objSession.Width = intSessionWidth
        objSession.Height = intSessionHeight

    End Sub
    ''' <summary>
    ''' Writes the control's bounds to the same keys SetSessionWindow reads and updates the
    ''' intSession* globals.
    ''' </summary>
    Public Sub SaveSessionWindow(ByVal objSession As Control, ByVal strName As String)

        intSessionTop = objSession.Top
        intSessionLeft = objSession.Left
        intSessionWidth = objSession.Width
        intSessionHeight = objSession.Height
        objINIFile.WriteInteger("Session Form", strName & " top", intSessionTop)
        objINIFile.WriteInteger("Session Form", strName & " left", intSessionLeft)
        objINIFile.WriteInteger("Session Form", strName & " width", intSessionWidth)
        objINIFile.WriteInteger("Session Form", strName & " height", intSessionHeight)
        objINIFile.Flush()

    End Sub
    ''' <summary>
    ''' Returns the password for strCallsign, or "" when none is stored or decryption gives "". The
    ''' encryption key is strPasswordKey followed by the callsign.
    ''' </summary>
    Public Function GetPassword(ByVal strCallsign As String) As String
        'This function gets the appropriate password
        Dim strPassword As String = objINIFile.GetString(strCallsign, "Password", "")
        ' A plain "Password" value takes priority; it is moved to the encrypted "Password2" key
        ' and is deleted only when StorePassword reports success.
        If strPassword <> "" Then
            'This upgrades storage of passwords (all passwords will be converted from the Password key to the Password2 key as they are used) 
            If StorePassword(strCallsign, strPassword) Then
                objINIFile.DeleteKey(strCallsign, "Password")
            End If
        Else
            Dim strEncrypted As String = objINIFile.GetString(strCallsign, "Password2", "")
            If strEncrypted <> "" Then
                Dim strDecrypted As String = objSELSALORInterop.DecryptString(strEncrypted, strPasswordKey & strCallsign)
                If strDecrypted <> "" Then
                    strPassword = strDecrypted
                End If
            End If

        End If

        Return strPassword
    End Function
    ''' <summary>
    ''' Returns False only when a non-empty password could not be encrypted. An empty password is
    ''' stored as an encrypted empty value and returns True.
    ''' </summary>
    Public Function StorePassword(ByVal strCallsign As String, ByVal strPassword As String) As Boolean
        'This function stores the password in encrypted form
        Dim strEncrypted As String = objSELSALORInterop.EncryptString(strPassword, strPasswordKey & strCallsign)
        If strEncrypted = "" And strPassword <> "" Then
            'This should not happen
            'Default to insecure storage if encryption failed
            objINIFile.WriteString(strCallsign, "Password", strPassword)
            objINIFile.Flush()
            Return False
        Else
            objINIFile.WriteString(strCallsign, "Password2", strEncrypted)
            objINIFile.Flush()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Runs RegisterCallsignNow(True) on a below-normal priority background thread; the text it
    ''' returns is not used.
    ''' </summary>
    Public Sub RegisterCallsign()
        If objSELSALORInterop.HaveInternetConnection("Register callsign task", False) = False Then Exit Sub
        thrRegisterCallsign = New System.Threading.Thread(AddressOf RegisterCallsignThread)
        thrRegisterCallsign.Priority = ThreadPriority.BelowNormal
        thrRegisterCallsign.Start()
    End Sub
    ''' <summary>
    ''' Clears thrRegisterCallsign once the work has finished.
    ''' </summary>
    Private Sub RegisterCallsignThread()
        Call RegisterCallsignNow(True)
        thrRegisterCallsign = Nothing
    End Sub


    ''' <summary>
    ''' Returns "" on success or a message describing the first step that failed. The SyncLock keeps
    ''' concurrent callers from interleaving INI changes; each Return inside the block releases the
    ''' lock.
    ''' </summary>
    Public Function RegisterCallsignNow(ByVal blnNeedToCheckPassword As Boolean) As String
        'This routine checks to see that the callsign is registered on the SELSALOR system, and the password is correct
        SyncLock objRegisterCallsignLock
            'Prevent our auxiliary threads from causing corruption in the INI file
            System.Threading.Thread.Sleep(5000)

            'Try to wait for Internet connection
            For intRetryCount As Integer = 0 To 5
                ' Up to six checks two seconds apart (about 12 seconds), followed by a final check
                ' that decides.
                If objSELSALORInterop.HaveInternetConnection("RegisterCallsignNow1", True) Then Exit For
                System.Threading.Thread.Sleep(2000)
            Next
            If objSELSALORInterop.HaveInternetConnection("RegisterCallsignNow2", True) = False Then Return "No Internet connection available"

            'Make sure the callsign isn't in a penalty box
            If objSELSALORInterop.AccountLockedOut(strMyCallsign, strMyCallsign, True) = Enumerations.AccountValidationCodes.LockedOut Then
                Return "The callsign " & strMyCallsign & " has been locked by the Tortatra system administrators."
            End If

            Dim strResult As String = ""
            ' For a callsign that was not registered, the account is created with strMyPassword,
            ' so no old password is needed.
            Dim blnRegistered As Boolean = objSELSALORInterop.AccountRegistered(strMyCallsign)
            If blnRegistered = False Then
                'Don't bother to check if the password is correct.  It would be better to check if the account is NOT registered
                blnNeedToCheckPassword = False
                'Register the callsign if it is not already registered
                strResult = objSELSALORInterop.AccountAdd(strMyCallsign, strMyPassword)
                If strResult <> "" Then
                    Exceptions("[RegisterCallsign] Error registering account: " & strResult, True)
                    Return "Error registering account: " & strResult
                End If
            End If

            'Change the password if it is registered and we know the password
            'Get the old password for the callsign in the radio configuration, if this is the first run, the old password should be the same as the ExpressSetup password
            Dim strOldPassword As String = ""
            Dim strBaseCallsign As String = GetBaseCallsign(strMyCallsign)
            ' Moves any plain "Previous Password" to the encrypted "Previous Password2" key before
            ' that key is read below.
            Call EncryptOldPassword(CallsignAndQualifier)

            If blnRegistered = True Then
                Dim strEncryptedOldPassword As String = objINIFile.GetString(CallsignAndQualifier, "Previous Password2", "")
                If strEncryptedOldPassword <> "" Then
                    ' The old password is encrypted with strPasswordKey alone, without the
                    ' callsign that GetPassword and StorePassword add, so this key must match
                    ' EncryptOldPassword.
                    strOldPassword = objSELSALORInterop.DecryptString(strEncryptedOldPassword, strPasswordKey)
                Else
                    strOldPassword = objINIFile.GetString(CallsignAndQualifier, "Previous Password", "")
                End If
                ' The password is changed only when the old and current values differ by
                ' case-sensitive comparison, since Option Compare Text would otherwise ignore
                ' case.
                If String.Compare(strOldPassword, strMyPassword, False) <> 0 Then 'case sensitive compare
                    strResult = objSELSALORInterop.SetPassword(strMyCallsign, strOldPassword, strMyPassword)
                    If strResult <> "" Then
                        Exceptions(strResult, True)
                        Return "Error setting password: " & strResult
                    End If
                End If
            End If

            'We just managed to set up our password to the value known, so we no longer need to store the old password in the INI file
            objINIFile.DeleteKey(CallsignAndQualifier, "Previous Password2")
            objINIFile.DeleteKey(CallsignAndQualifier, "Previous Password")

            'Add sysop information
            Call AddSysopInfo()

            'Set recovery password and email for the base callsign if we have it
            Dim strRecoveryEmail As String = objINIFile.GetString(strBaseCallsign, "Password Recovery Email", "")
            ' Recovery details are stored under the base callsign's INI section.
            ' blnNeedToCheckPassword is False when the account was just created above.
            If strRecoveryEmail <> "" Then
                strResult = objSELSALORInterop.AccountPasswordRecoveryEmailSet(strBaseCallsign, strMyPassword, strRecoveryEmail, blnNeedToCheckPassword)
                If strResult <> "" Then
                    Exceptions("[RegisterCallsign] Error registering recovery password: " & strResult, True)
                    Return "Error registering recovery password: " & strResult
                End If
            End If

            ' These steps run only after every earlier step succeeded. Success is recorded as a
            ' UTC time stamp, and the "Need Account Update" flag is removed.
            Call RegisterAuxCallsigns(dicMyAuxCallsigns)

            objINIFile.WriteString(CallsignAndQualifier, "Last Password Check", FormatNetworkDate(Date.UtcNow))
            objINIFile.DeleteKey(CallsignAndQualifier, "Need Account Update")

            objINIFile.Flush()
        End SyncLock

        Return ""
    End Function

    ''' <summary>
    ''' The plain key is removed only after encryption returned a non-empty value, so a failed
    ''' encryption leaves the old value in place.
    ''' </summary>
    Public Sub EncryptOldPassword(ByVal strCallsign As String)
        Dim strOldPassword As String = objINIFile.GetString(strCallsign, "Previous Password", "")
        If strOldPassword <> "" Then
            Dim strEncryptedOldPassword As String = objSELSALORInterop.EncryptString(strOldPassword, strPasswordKey)
            If strEncryptedOldPassword <> "" Then
                objINIFile.WriteString(strCallsign, "Previous Password2", strEncryptedOldPassword)
                objINIFile.DeleteKey(strCallsign, "Previous Password")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sends profile fields from the base callsign's INI section, each passed through CleanArg(...,
    ''' False), together with strMyGridSquare. Returns whatever SetSysopInfo returns.
    ''' </summary>
    Private Function AddSysopInfo() As String
        'Set sysop user's information
        Dim strBaseCallsign As String = GetBaseCallsign(strMyCallsign)
        Return objSELSALORInterop.SetSysopInfo(strBaseCallsign, strMyPassword, _
         CleanArg(objINIFile.GetString(strBaseCallsign, "City", ""), False), CleanArg(objINIFile.GetString(strBaseCallsign, "Additional Data", ""), False), _
         CleanArg(objINIFile.GetString(strBaseCallsign, "Country", ""), False), CleanArg(objINIFile.GetString(strBaseCallsign, "Email", ""), False), _
         strMyGridSquare, CleanArg(objINIFile.GetString(strBaseCallsign, "Phone Number", ""), False), CleanArg(objINIFile.GetString(strBaseCallsign, "Postal Code", ""), False), _
         CleanArg(objINIFile.GetString(strBaseCallsign, "State", ""), False), CleanArg(objINIFile.GetString(strBaseCallsign, "Street Address 1", ""), False), _
         CleanArg(objINIFile.GetString(strBaseCallsign, "Street Address 2", ""), False), CleanArg(objINIFile.GetString(strBaseCallsign, "Name", ""), False), _
         CleanArg(objINIFile.GetString(strBaseCallsign, "Web Site URL", ""), False))
    End Function
    Public Function GetLocalIP() As String
        Dim strIPv4 As String
        Dim strList As New List(Of String)
        For Each netInterface As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            Dim ipInterfaceProperties As System.Net.NetworkInformation.IPInterfaceProperties = netInterface.GetIPProperties()
            If ipInterfaceProperties.UnicastAddresses.Count > 0 Then
                For Each IPX As System.Net.NetworkInformation.UnicastIPAddressInformation In ipInterfaceProperties.UnicastAddresses
                    Dim ipAdd As System.Net.IPAddress = IPX.Address
                    If (ipAdd.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork) Then
                        ' You can change the Base Filtering to all IPV4
                        ' use System.Net.Sockets.AddressFamily.InterNetworkV6
                        ' for IPV6
                        strList.Add(ipAdd.ToString())
                    End If
                Next IPX
            End If
        Next netInterface
        strIPv4 = String.Join(",", strList.ToArray())
        Return strIPv4
    End Function
    ''' <summary>
    ''' Returns the current UTC hour, 0-23, truncated rather than rounded (14:50 gives 14). It is
    ''' used as a field index into path index values.
    ''' </summary>
    Public Function NearestHour() As Integer
        Return Date.UtcNow.Hour
    End Function

    ''' <summary>
    ''' Returns True only when grid square updates from GPS are enabled and the computed grid square
    ''' differs from strMyGridSquare, which is then saved to the INI.
    ''' </summary>
    Public Function SetGPSPosition(ByVal dblLatitude As Double, ByVal dblLongitude As Double, Optional ByVal dblSpeed As Double = (-1), Optional ByVal intCourse As Integer = (-1)) As Boolean
        'Sets the global variables that correspond to the current GPS position and related values
        'Udates grid square in the INI file and form display if necessary due to a change in the GPS position
        'Sets the GPS position display text as a side effect

        Dim blnGridSquareChanged As Boolean = False
        dblGPSLatitude = dblLatitude
        dblGPSLongitude = dblLongitude
        ' The default -1 means "not supplied", so the previous speed or course is kept.
        If dblSpeed >= 0 Then dblGPSSpeed = dblSpeed
        If intCourse >= 0 Then intGPSCourse = intCourse

        If blnUpdateGridSquareFromGPS Then
            'Update the grid square if the user is interested
            Dim strGridSquare As String = LatitudeLongitudeToGridSquare(dblGPSLatitude, dblGPSLongitude)
            ' The result is checked only for a leading "*"; in that case the grid square is left
            ' unchanged.
            If strGridSquare(0) = "*" Then
                'Error in Grid Square 
            Else
                strGridSquare = strGridSquare.ToUpper
                ' Because of Option Compare Text, a grid square that differs from the stored one
                ' only in letter case is not treated as a change.
                If strGridSquare <> strMyGridSquare Then
                    blnGridSquareChanged = True
                    strMyGridSquare = strGridSquare
                    objINIFile.WriteString(CallsignAndQualifier, "Grid Square", strMyGridSquare)
                    objINIFile.Flush()
                End If
            End If
        End If


        If dblSpeed >= 0 Then
            strGPSSpeed = ConvertDoubleToString(dblSpeed, "0.0")
        End If
        If intCourse >= 0 Then strGPSCourse = intCourse.ToString

        ' Hemisphere letters are taken from the signs, and the values are made positive for the
        ' text built below.
        Dim strDirection As String = "E"
        If dblLongitude < 0 Then
            strDirection = "W"
            dblLongitude = -dblLongitude
        End If
        ' The 0.00001 keeps a value a hair below a whole degree, such as 44.9999999, from being
        ' floored to 44.
        Dim intDegrees As Integer = CInt(Int(dblLongitude + 0.00001))
        Dim dblMinutes As Double = (dblLongitude - intDegrees) * 60
        Dim strNorthSouth As String = "N"
        If dblLatitude < 0 Then
            strNorthSouth = "S"
            dblLatitude = -dblLatitude
        End If
        Dim intLatitudeDegrees As Integer = CInt(Int(dblLatitude + 0.00001))
        Dim dblLatitudeMinutes As Double = (dblLatitude - intLatitudeDegrees) * 60
        ' Example: latitude -33.8688 and longitude 151.2093 give "33-52.13S 151-12.56E", since
        ' 0.8688 x 60 = 52.128 and 0.2093 x 60 = 12.558.
        strGPSLocation = Format(intLatitudeDegrees, "00") & "-" & ConvertDoubleToString(dblLatitudeMinutes, "00.00") & strNorthSouth & " " & _
         Format(intDegrees, "000") & "-" & ConvertDoubleToString(dblMinutes, "00.00") & strDirection
        ' Example: "33.868800S, 151.209300E" for the same fix.
        strGPSLocationDecimal = ConvertDoubleToString(dblLatitude, "0.000000") & strNorthSouth & ", " & ConvertDoubleToString(dblLongitude, "0.000000") & strDirection

        dttLastGPSFix = Date.UtcNow
        strGPSFix = FormatDateEx(dttLastGPSFix)

        strGPSStatus = "Last fix at " & FormatDateEx(dttLastGPSFix) & " UTC"
        ' Every call counts as a valid fix with the current UTC time, and the main form's GPS icon
        ' is refreshed.
        blnGPSPositionValid = True
        'Update the GPS position icon
        objMain.SetGPSPositionIcon()

        Return blnGridSquareChanged
    End Function
    ''' <summary>
    ''' Shows one of two map dialogs modally and returns the channel chosen in it.
    ''' </summary>
    Public Function ShowSOLRITRAMap(ByVal strTitle As String, ByVal blnRadioOnlySession As Boolean, ByVal strMode As String, ByVal strRemoteCallsign As String) As HFChannel
        ' When the no-Internet map provider is selected, the offline map is shown without any
        ' network or cache test.
        If strMapProvider = strNoInternetMap Then
            Dim solritra As New SOLRITRAMap(strTitle, blnRadioOnlySession, strMode, strRemoteCallsign)
            solritra.ShowDialog()
            Return solritra.GetSelectedChannel
        End If

        If Not GetMapProvider(strMapProvider) Is Nothing Then
            ' The GMap form is used only if the provider resolves and either a MapCache folder
            ' exists or the Internet test passes. Otherwise the offline SOLRITRAMap below is shown.
            If Directory.Exists(strExecutionDirectory & "MapCache") OrElse objSELSALORInterop.TestInternet("Map cache", False) Then
                Dim solritra As New RMSGMap(strTitle, blnRadioOnlySession, strMode, strRemoteCallsign)
                solritra.ShowDialog()
                Return solritra.GetSelectedChannel
            End If
        End If

        ' Reached when GetMapProvider gives Nothing or when neither the cache folder nor the
        ' Internet test is available.
        Dim solritra2 As New SOLRITRAMap(strTitle, blnRadioOnlySession, strMode, strRemoteCallsign)
        solritra2.ShowDialog()
        Return solritra2.GetSelectedChannel

    End Function

    ''' <summary>
    ''' Returns the first pin in aryPinColor whose strColor matches, ignoring case because of Option
    ''' Compare Text.
    ''' </summary>
    Public Function GetMarkerPin(ByVal strColor As String) As PinColorClass
        Dim pinDefault As PinColorClass = Nothing
        Dim pinOld As PinColorClass = Nothing
        For Each pin As PinColorClass In aryPinColor
            If strColor = pin.strColor Then Return pin
        Next
        ' pinDefault and pinOld are never assigned anything else, so Nothing is returned when no
        ' color matches.
        If pinDefault Is Nothing Then pinDefault = pinOld
        Return pinDefault

    End Function

End Module

Option Compare Text

Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports nsoftware.IPWorks
Imports SyslogLib
Imports System.IO

Partial Public Module Globals
    'These are variables normally used in this application to hold commonly-used information.

#Region "Externally Visible SELSALOR user settings variables"

    'GPS location

    'Location to use for reporting position

    'Setting for changes in Telnet sessions.

    'Settings for Connect Scripts

    'List of words that terminate the connect script.

    'Directory settings.

#End Region

    'Settings file and interop objects

    'Service code definitions

    'Delivery notices

    'Viewfax references

    'Flags for Mode


    'Last GPS fix timestamp

    'Note - 60 Meter ham frequencies are dial (USB) frequencies, 1.5 kHz below the channel center


    ''' <summary>
    ''' String.Contains is ordinal and ignores Option Compare Text, so the ack texts must match case
    ''' exactly. A Nothing strText throws.
    ''' </summary>
    Public Function CheckForReadAckRequest(strText As String) As Boolean

        'Checks for request for an Delivery or Read Notifiction
        'Note - strReadAckText and strDeliveryAckText are read into the calling program.
        'Initialized in Initialize Global Variables.

        Return strText.Contains(strReadAckText) Or strText.Contains(strDeliveryAckText)

    End Function


    ''' <summary>
    ''' Example: "a, b;c" becomes "A_B_C". Commas, semicolons and runs of spaces each collapse to
    ''' one underscore.
    ''' </summary>
    Public Function CleanGroupName(strGroupName As String) As String

        'Clean up a group name, removing spaces and setting all to upper case.

        Return CleanSpaces(strGroupName.Replace(",", " ").Replace(";", " ").Trim(),).ToUpper.Replace(" ", "_")

    End Function

    ''' <summary>
    ''' The three service codes must be non-empty, because String.Replace throws ArgumentException
    ''' for an empty search string. Removal is case-sensitive and also strikes the code inside a
    ''' longer word.
    ''' </summary>
    Public Function CleanServiceCodes(strCodes As String, blnSpaceToPlus As Boolean) As String

        'Removes auto-connection and continue codes and converts blanks to + for requesting MPS
        'Converts all strings to upper case with no leading or trailing spaces
        'Also removes blanks (allowed in text windows) into + (required for python)

        strCodes = strCodes.Replace(strAutoConnectServiceCode, "")
        strCodes = strCodes.Replace(strAllowAnyMPSServiceCode, "")
        strCodes = strCodes.Replace(strMultiPingServiceCode, "")
        strCodes = CleanSpaces(strCodes, True)
        If blnSpaceToPlus Then strCodes = strCodes.Replace(" ", "+")
        Return strCodes
    End Function


    Public Function GetWindowsVersion() As String

        'Returns the Windows version number as a string
        Dim strWinVer As String = ""
        Try
            strWinVer = Environment.OSVersion.Version.ToString
        Catch ex As Exception
            strWinVer = "(Error)"
        End Try
        Return strWinVer
    End Function


    ''' <summary>
    ''' Option Compare Text makes these = tests case-insensitive, so "ptc-dr7800" also matches.
    ''' Return 0 converts to False.
    ''' </summary>
    Public Function P4modem(strTNCtype As String) As Boolean
        'Returns true for a type of modem we know is P4 capable

        If strTNCtype = "PTC-DR7800" Or strTNCtype = "PTC-DR7400" Or strTNCtype = "PTC-DR9400" _
            Then
            Return True
        Else
            Return 0
        End If

    End Function

    Public Sub CountScriptLines(ByRef intConnectLines As Int32, ByRef intCommandLines As Int32)

        'Counts the number of non-blank connect and command lines in the connect script
        Dim strLine As String
        intConnectLines = 0
        intCommandLines = 0
        For intLine As Int32 = 0 To intConnectScriptLines - 1
            ' Every index below intConnectScriptLines must hold a line, since .ToString on a
            ' Nothing entry throws. A line of only spaces counts as a connect line.
            strLine = strConnectScript(intLine).ToString
            If strLine.Length > 0 Then
                If strLine.Substring(0, 1) = "!" Then
                    intCommandLines += 1
                Else
                    intConnectLines += 1
                End If
            End If
        Next

    End Sub

    Public Function CheckScriptCommand() As Boolean

        'This function will check the current line of the script. return false if not a command or not
        'a valid command.
        If intConnectScriptLines = 0 Or intConnectScriptPtr >= intConnectScriptLines Then Return 0
        'Next, if it is a blank, just return to skip (=TRUE)
        If strConnectScript(intConnectScriptPtr) = "" Then Return True

        'Next check for a command (must be !command
        Dim strLine As String = strConnectScript(intConnectScriptPtr).ToString
        ' VB treats Nothing as equal to "", so a Nothing entry has already returned True above and
        ' only lines with at least one character get here.
        If strLine.Length < 1 Then Return 0
        If strLine.Substring(0, 1) <> "!" Then Return 0


        'WAITFOR commands are not handled here

        'This is a command. What is it?
        If strLine.Length > 9 Then
            ' A line of exactly "!WAITFOR " (nine characters) fails the length test and is handled
            ' as an ordinary command here.
            If strLine.Substring(0, 9).ToUpper = "!WAITFOR " Then Return 0
        End If

        'Split out the command
        Dim strCmds As String() = strLine.Substring(1).Split(" ")
        ' Split uses single spaces, so exactly one space must separate a command from its value.
        ' "!CONNECTTIME  60" leaves an empty value, and a missing or non-numeric value throws on
        ' conversion.
        If strCmds.Length > 0 Then
            Dim strCmd As String = strCmds(0).Trim.ToUpper
            If strCmd = "CONNECTTIME" Then
                'Set a new connect time
                intConnectScriptTimelimit = strCmds(1).ToString
            ElseIf strCmd = "TOTALTIME" Then
                intConnectScriptTotalTime = strCmds(1).ToString
            ElseIf strCmd = "ABORTWORDS" Then
                'The word is changing dynamically
                'Allow comma delimited list from script

                lstUserScriptAbortWords = New List(Of String)
                ' Only the first space-separated token is read, so a word containing a space is
                ' cut: "!ABORTWORDS BUSY;NO CARRIER" yields BUSY and NO. Each ABORTWORDS line
                ' replaces the whole list rather than adding to it.
                For Each strWord As String In strCmds(1).Replace(";"c, ","c).Split(",")
                    lstUserScriptAbortWords.Add(strWord.Trim)
                Next
            End If
        End If
        ' Any line starting with "!" other than WAITFOR returns True, including command names not
        ' listed above, which change nothing.
        Return True

    End Function


    Public Function GetConnectTarget(Script As String, ByRef strVia As String, ByRef strVia2 As String) As String
        'This routine extracts the target and optional via info from a connect script

        'Init the via fields
        strVia = ""
        strVia2 = ""

        'Extracts the target callsign for the station
        Dim strTarget As String = Script.Trim.ToUpper
        ' A first word of "C", or any first word starting with CO such as CONNECT, is accepted.
        ' Example: "c w1aw via k1abc,k2xyz" gives W1AW with vias K1ABC and K2XYZ.
        If strTarget.StartsWith("C ") Then
            strTarget = strTarget.Substring(2).Trim
        ElseIf strTarget.StartsWith("CO") Then
            Dim intPtr As Int32 = strTarget.IndexOf(" "c)
            If intPtr < 0 Or intPtr >= strTarget.Length Then Return ""
            strTarget = strTarget.Substring(intPtr + 1).Trim
        Else
            Return ""
        End If
        ' " VIA " needs a space on each side, so VIA inside a callsign does not split it.
        Dim intVia As Int32 = strTarget.IndexOf(" VIA ")
        If intVia > 0 Then
            'Split into target and Via string
            Dim strTgt = strTarget.Substring(0, intVia).Trim
            strVia = strTarget.Substring(intVia + 5).Trim
            'A second stage specified?
            If strVia.Contains(",") Then
                ' Only the first two comma-separated via stations are kept, and any further ones
                ' are dropped.
                Dim strStations As String() = strVia.Split(",")
                strVia = strStations(0).Trim
                strVia2 = strStations(1).Trim
            End If
            Return strTgt
        Else
            Return strTarget.Trim
        End If
    End Function


    Public Function ModeToFlags(intMode As Int32) As Int32
        'Convert mode (Telnet or Packet) to bit relevant bit field for session Mode
        'Intended for logging, etc.

        Dim intReturn As Int32 = 0

        'First gather together "combined" modes to simplify logic
        Select Case intMode
            ' After this remap, 11 and 12 arrive below as 14, 13 as 15, and 17 and 31 as 18. The
            ' later cases for those numbers see the remapped value.
            Case 11 : intMode = 14
            Case 12 : intMode = 14
            Case 13 : intMode = 15
            Case 31 : intMode = 18
            Case 17 : intMode = 18
            Case 14 : 'Keep as is
            Case 15 : 'Keep as is
            Case 16 : 'Keep as is
        End Select


        'Pactor, ARDOP and VARA modes
        Select Case intMode
            Case 11 : intReturn = intReturn Or bitModePactor
            Case 12 : intReturn = intReturn Or bitModePactor
            Case 13 : intReturn = intReturn Or bitModePactor
            Case 31 : intReturn = intReturn Or bitModePactor
            Case 14 : intReturn = intReturn Or bitModePactor
            Case 15 : intReturn = intReturn Or bitModePactor
            Case 16 : intReturn = intReturn Or bitModePactor
            Case 17 : intReturn = intReturn Or bitModePactor
            Case 18 : intReturn = intReturn Or bitModePactor
            Case 19 : intReturn = intReturn Or bitModePactor
            Case 20 : intReturn = intReturn Or bitModePactor

            Case 40 : intReturn = intReturn Or bitModeARDOP
            Case 41 : intReturn = intReturn Or bitModeARDOP
            Case 42 : intReturn = intReturn Or bitModeARDOP
            Case 43 : If blnArdop2 Then intReturn = intReturn Or bitModeARDOP Else intReturn = intReturn Or bitModeARDOP

            Case 50 : intReturn = intReturn Or bitModeVara
            Case 53 : intReturn = intReturn Or bitModeVara
            ' The match uses the current intVara2750 after the fixed cases above, so a value equal
            ' to 50 or 53 is caught by those first.
            Case intVara2750 : intReturn = intReturn Or bitModeVara
        End Select

        Return intReturn

    End Function

    Public Function ModeToString(intMode As Int32) As String

        'Mode to High-level string uset either in Session or Polling dialogs

        'First gather together "combined" modes to simplify logic
        Select Case intMode
            ' This is the same remap as ModeToFlags, so an input of 11 reports "P2" and 31 reports
            ' "P4, P3, P2".
            Case 11 : intMode = 14
            Case 12 : intMode = 14
            Case 13 : intMode = 15
            Case 31 : intMode = 18
            Case 17 : intMode = 18
            Case 14 : 'Keep as is
            Case 15 : 'Keep as is
            Case 16 : 'Keep as is
        End Select

        'If one of the P4 multi-modes, Specify the mode we can use
        'Pactor modes

        Select Case intMode

            Case 11 : Return "P1"
            Case 12 : Return "P2, P1"
            Case 13 : Return "P3, P2, P1"
            Case 31 : Return "P4, P3, P2, P1"
            Case 14 : Return "P2"
            Case 15 : Return "P3, P2"
            Case 16 : Return "P3"

            Case 17 : Return "P4, P3, P2, P1"
            Case 18 : Return "P4, P3, P2"
            Case 19 : Return "P4, P3"
            Case 20 : Return "P4"

            ' The leading space keeps these four characters wide, like "1600".
            Case 21 : Return " 500"
            Case 22 : Return "1600"

            Case 40 : Return " 200"
            Case 41 : Return " 500"
            Case 42 : Return "1000"
            Case 43
                If blnArdop2 Then Return "2500" Else Return "2000"
            Case 44 : Return "2000FM"


            Case 50
                ModeToString = "Vara"
                ModeToString = "V2300"
            Case 53 : Return "V500"
            Case intVara2750 : Return "V2750"

            Case Else : Return "-----"

        End Select

    End Function


    Public Function MinPactorModes(intMinLevel As Int32) As Int32()


        'This function returns an array of acceptable Pactor modes for the
        'specified minramum level.  (Only includes effective modes)

        '1 = P1
        '2 = P2 or higher
        '3 = P3 or higher
        '4 = P4


        Select Case intMinLevel
            ' Levels outside 1 to 4 fall out of the Select and return Nothing, not an empty array.
            Case 1 : Return {11, 12, 13, 14, 15, 16, 17, 18, 19, 20}

            Case 2 : Return {14, 15, 16, 17, 18, 19, 20}

            Case 3 : Return {13, 15, 16, 17, 18, 19, 20}

            Case 4 : Return {17, 18, 19, 20}

        End Select

    End Function


    Public Function MinArdopModes(strMinBW As String) As Int32()


        'This function returns an array of acceptable ARDOP modes for the
        'specified mimimum bandwidth.


        Select Case strMinBW
            ' Any other string, including "2000", returns Nothing.
            Case "500" : Return {40, 41, 42, 43}

            Case "2300" : Return {43}

            Case "2750" : Return {43}

        End Select

    End Function

    Public Function VaraModes(strMinBW As String) As Int32()
        'Returns an array of acceptable VARA modes for the specified minimum bandwidth.

        Select Case strMinBW
            ' Any other string returns Nothing.
            Case "500" : Return {50, 53, 54}
            Case "2300" : Return {50, 54}
            Case "2750" : Return {54}

        End Select

    End Function


    Public Function CheckLegalUSFrequency(dblChannelFreq As Double, intChannelBandwidth As Integer, blnPeerToPeer As Boolean) As String

        'This function checks to see if a specified frequencies and bandwidth are within
        'USA regulations.  It returns "" if legal and a warning message for the user if not.
        Dim dblHalfwidth As Double

        ' A zero frequency returns a message rather than "", so it reads as not legal.
        If dblChannelFreq = 0 Then Return ("Invalid frequency")

        'First compute the channel edges 
        dblHalfwidth = intChannelBandwidth / 2000.0   'Divided by 2 (one-sided bandwidth) and by 1000 (kHz)=2000
        If 0 And intChannelBandwidth > 500 And Not blnPeerToPeer Then

            'NOTE: WE currently disable this new code due to the fact that the commercial operators have put pressure
            'on the FCC to relax the rules, and it is likely they will begin to allow normal packet sessions on the
            'commercial band soon.

            For Each objSegment In aryACDSSegments
                If dblChannelFreq - dblHalfwidth >= objSegment.dblLower And dblChannelFreq + dblHalfwidth <= objSegment.dblUpper Then Return "" 'A legal frequency
            Next

        Else
            'Non-commercial band checks - Checks if we are in one of the US ham bands 
            For Each objSegment In aryUSHamSegments
                ' Frequencies are in kHz and bandwidth in Hz. A 500 Hz signal at 14100.0 has edges
                ' 14099.75 and 14100.25, and both edges must lie inside one segment. A signal
                ' straddling two adjacent segments fails.
                If dblChannelFreq - dblHalfwidth >= objSegment.dblLower And dblChannelFreq + dblHalfwidth <= objSegment.dblUpper Then Return "" 'A legal frequency
            Next

            '60 meter channels: the center frequency is 1.5 kHz above the listed dial frequency
            For Each f As Double In ary60MeterHam
                ' The 60 m check ignores bandwidth. The centre must lie within 0.001 kHz of a
                ' listed dial frequency plus 1.5 kHz.
                If Math.Abs(dblChannelFreq - 1.5 - f) <= 0.001 Then Return "" 'A legal frequency
            Next

        End If

        'None of the legal ham bands
        Return ("WARNING! Center frequency " & ConvertDoubleToString(dblChannelFreq, "0.000") & " with bandwidth " & intChannelBandwidth.ToString & " Hz will result in all or part of your signal falling outside the legal U.S. frequencies allowed for digital operation." & vbCrLf & vbCrLf & "Operating on this frequency will violate FCC rules." & vbCrLf & vbCrLf & "Do you want to connect to this station?")
    End Function


    Public Function FormatPathQuality(intQuality As Int32) As String


        'This formats a path quality report as a string, which is either 0-99 (two digits)
        'or blank for "unknown."
        If intQuality >= 0 Then
            'Does not expect to see anything above 99, but will limit to this
            If intQuality > 99 Then intQuality = 99
            ' Negative values mean unknown and give "". Values above 99 show as "99". Single
            ' digits are not padded, so 5 gives "5".
            Return intQuality.ToString
        Else
            Return ""
        End If

    End Function

    Public Function LoadAvailableMPS(Optional blnBaseCallsigns As Boolean = False) As SortedDictionary(Of String, MPSinfo)

        'This routine loads the MPS stations available (known at the reference station) as a dictionary
        'Keyed by the callsign.

        Dim strLine As String
        Dim strCallsign As String
        Dim aryFields() As String
        Dim objMPS As MPSinfo
        Dim sdic As SortedDictionary(Of String, MPSinfo)
        Dim strData As String

        sdic = New SortedDictionary(Of String, MPSinfo)

        'Load the file if it exists.
        If File.Exists(strDataDirectory & "MPS Available.dat") Then
            Try
                ' strDataDirectory is concatenated directly, so it must end with a path separator.
                strData = My.Computer.FileSystem.ReadAllText(strDataDirectory & "MPS Available.dat")
            Catch ex As Exception
                Exceptions("LoadAvailableMPS exception: " & Err.Description, True)
                Return sdic 'We are toast
            End Try
            Dim objReader As StringReader
            objReader = New StringReader(strData)
            Do
                strLine = objReader.ReadLine
                ' An empty line compares equal to Nothing under VB string rules, so a blank line
                ' ends the load just as the end of the text does, and lines after it are not read.
                If strLine = Nothing Then Exit Do

                objMPS = New MPSinfo  'Default (no specified grid square)
                ' Each line is callsign|grid square|mode flags, and the last two fields are
                ' optional. A non-numeric flags field throws outside the Try and is not caught in
                ' this function.
                aryFields = strLine.Split("|"c)
                strCallsign = aryFields(0)
                objMPS.strCallsign = strCallsign
                If aryFields.Length >= 2 Then
                    objMPS.strGridSquare = aryFields(1)
                    If aryFields.Length >= 3 Then objMPS.intModeFlags = CInt(aryFields(2))
                End If

                If blnBaseCallsigns Then
                    strCallsign = GetBaseCallsign(strCallsign)
                End If

                ' The first line for a key wins. With blnBaseCallsigns, several full callsigns
                ' share one base key, and the stored entry keeps the full callsign of the first.
                If Not sdic.ContainsKey(strCallsign) Then sdic.Add(strCallsign, objMPS)

            Loop

        End If
        Return sdic

    End Function

    Public Function LoadPactorPollEntries(strMode As String) As AutoPollEntry()

        'This loads the Pactor polling entries

        Dim strIniEntry As String
        Dim strPolls As String
        Dim aryPolls() As String
        Dim aryPoll() As String
        Dim aryChunks As AutoPollEntry()
        Dim intPtr As Int32

        'Retrieve if existing
        strIniEntry = "Auto" & strMode & "Polling"
        ' Entries are stored under the CallsignAndQualifier section, so each callsign keeps its
        ' own polling list.
        strPolls = objINIFile.GetString(CallsignAndQualifier(), strIniEntry, "")
        If strPolls = "" Then
            ' ReDim to -1 gives a zero-length array, not Nothing.
            ReDim aryChunks(-1)
            Return aryChunks
        End If

        'If found, break into individual polls
        aryPolls = strPolls.Split("|"c)
        intPtr = aryPolls.Length
        ' The array is sized for every "|" piece, but pieces with fewer than four fields are
        ' skipped. Trailing slots then stay at their default value.
        ReDim aryChunks(intPtr - 1)
        intPtr = 0

        For Each strPoll In aryPolls
            aryPoll = strPoll.Split("^"c)
            ' Records of 4, 6 or 8 fields are read in the order written by FormatAutoPollEntry.
            ' The fourth field converts from the "True"/"False" text of Boolean.ToString, and
            ' non-numeric counts throw FormatException.
            If aryPoll.Length >= 4 Then
                Dim pollItem As New AutoPollEntry
                pollItem.strCallsign = aryPoll(0)
                pollItem.strFrequency = aryPoll(1)
                pollItem.intInterval = Convert.ToInt32(aryPoll(2))
                pollItem.blnRadioOnly = aryPoll(3)
                If aryPoll.Length >= 6 Then
                    pollItem.dttLastTry = ParseNetworkDate(aryPoll(4), #1/1/1990#, "")
                    pollItem.dttLastSuccess = ParseNetworkDate(aryPoll(5), #1/1/1990#, "")
                    If aryPoll.Length >= 8 Then
                        pollItem.intNumTries = Convert.ToInt32(aryPoll(6))
                        pollItem.intNumConnections = Convert.ToInt32(aryPoll(7))
                    End If
                End If
                aryChunks(intPtr) = pollItem
                intPtr += 1
            End If
        Next

        Return aryChunks
    End Function

    Public Sub WriteAutoPollingEntries(strMode As String, aryPolling As AutoPollEntry())

        'Writes all of the polling entries

        Dim strBlock As String
        Dim strFull As String = ""
        Dim strIniEntry As String

        ' A Nothing or empty array writes an empty value, which LoadPactorPollEntries reads back
        ' as an empty list.
        If Not aryPolling Is Nothing Then
            For Each objEntry In aryPolling
                strBlock = FormatAutoPollEntry(objEntry)
                If strFull <> "" Then strFull &= "|"
                strFull &= strBlock
            Next
        End If

        strIniEntry = "Auto" & strMode & "Polling"
        objINIFile.WriteString(CallsignAndQualifier(), strIniEntry, strFull)
        objINIFile.Flush()

    End Sub

    ''' <summary>
    ''' Fields are joined with "^" and records with "|" without escaping, so neither character may
    ''' appear in a callsign or frequency. Field order must stay in step with LoadPactorPollEntries.
    ''' A Nothing strFrequency throws at Trim.
    ''' </summary>
    Public Function FormatAutoPollEntry(objPoll As AutoPollEntry) As String

        'This formats an AutoPoll entry
        Dim strText As String
        strText = objPoll.strCallsign & "^"
        strText &= objPoll.strFrequency.Trim & "^"
        strText &= objPoll.intInterval.ToString & "^"
        strText &= objPoll.blnRadioOnly.ToString & "^"
        strText &= FormatNetworkDate(objPoll.dttLastTry) & "^"
        strText &= FormatNetworkDate(objPoll.dttLastSuccess) & "^"
        strText &= objPoll.intNumTries.ToString & "^"
        strText &= objPoll.intNumConnections.ToString
        Return strText
    End Function

    Public Sub InitializeLocalIPAddresses()

        'Gets a list of local IP assignments

        Try

            Dim objIpInfo As New Ipinfo  'IPWorks function
            Dim intCount As Int32 = 0
            Dim intCount2 As Int32

            'To select our connection, we need to know the number of active adapters...
            For X As Int32 = 0 To objIpInfo.AdapterCount - 1
                objIpInfo.AdapterIndex = X 'Set the adapter index
                If Not objIpInfo.AdapterIPAddress Is Nothing Then
                    If objIpInfo.AdapterIPAddress <> "" Then intCount += 1
                End If
            Next

            ' Slot 0 is reserved for "Default", so the array holds one more entry than adapters
            ' with addresses: two addresses give {"Default", ip1, ip2}. With none, the single slot
            ' is left as Nothing.
            ReDim strLocalIPAddresses(intCount)


            'Populate list of available IP addresses
            If intCount > 0 Then
                strLocalIPAddresses(0) = "Default"
            Else
                'IP number in list is "Default" so no adapter choice is given
                Exceptions("[InitializeLocalIPAddresses] No network or local IP interface found on this computer", True)
                Try
                    objIpInfo.Dispose()
                Catch
                End Try
                Return
            End If

            ' The second pass selects adapters with the same test as the first, so the entries fit
            ' the slots counted there.
            intCount2 = 1
            For X As Int32 = 0 To objIpInfo.AdapterCount - 1
                objIpInfo.AdapterIndex = X 'Set the adapter index
                If Not objIpInfo.AdapterIPAddress Is Nothing Then
                    If objIpInfo.AdapterIPAddress <> "" Then
                        strLocalIPAddresses(intCount2) = objIpInfo.AdapterIPAddress
                        intCount2 += 1
                    End If
                End If
            Next

        Catch
            Exceptions("[InitializeLocalIPAddresses] " & Err.Description, True)
            Return
        End Try

    End Sub

    Public Function SetLocalIPAddress(blnP2P As Boolean) As String

        'Sets our preferred IP address.  Falls back to default if not present.
        Dim strAddress As String
        Dim blnFound As Boolean

        If blnP2P Then
            strAddress = objINIFile.GetString("Telnet P2P", "Listening IP Address", "Default")
        Else
            strAddress = objINIFile.GetString("Telnet P2P", "Local IP Address", "Default")
        End If


        'Ensure present
        blnFound = False
        If Not strLocalIPAddresses Is Nothing Then

            For Each strTest In strLocalIPAddresses
                If strTest = strAddress Then
                    blnFound = True
                    Exit For
                End If
            Next
        End If

        'Fall back to default 
        If Not blnFound Then strAddress = "Default"

        ' A saved address not found on any current adapter falls back to "Default", as does any
        ' address when the list is Nothing.
        Return strAddress


    End Function

    Public Function CleanSpaces(strLine As String, Optional ByVal blnTrim As Boolean = False) As String

        'Remove leading and trailing spaces and eliminate duplicate spaces

        If blnTrim Then strLine = strLine.Trim
        ' This repeats until no double space remains: four spaces become two, then one. Tabs are
        ' left alone, and the result is always trimmed.
        Do While strLine.Contains("  ")
            strLine = strLine.Replace("  ", " ")
        Loop
        Return strLine.Trim

    End Function


    ''' <summary>
    ''' Only exact matches count, with no trimming. Option Compare Text makes the comparison
    ''' case-insensitive.
    ''' </summary>
    Public Function WDTcallsign(strCallsign As String) As Boolean

        'Checks if a Tortatra callsign is allowed to use WDT.

        If strCallsign = "IXNOVAN" Or strCallsign = "NNS4UR" Or strCallsign = "NNA4SU" _
            Or strCallsign = "NCS398" Or strCallsign = "NCS396" Then Return True

        Return False
    End Function

    Public Function IsUSham(strCallsign As String) As Boolean
        ' objSELSALORInterop must be created before this is called.
        Return objSELSALORInterop.IsUSHAMCallSign(strCallsign)
    End Function


    Public Function PermissibleMARScallsign(strCallsign As String) As Boolean

        'Checks if a station is permitted to use a MARS callsign

        strCallsign = strCallsign.Trim.ToUpper

        'All letters
        Dim X As Int32
        For X = 0 To strCallsign.Length - 1
            If Char.IsLetter(strCallsign(X)) = False Then Exit For
        Next
        ' Reaching the end means every character is a letter. An empty string also returns True
        ' here.
        If X >= strCallsign.Length Then Return True

        ' Apart from all-letter callsigns, anything starting with M is refused.
        If strCallsign.StartsWith("M") Then Return False

        If strCallsign.Length < 5 Then Return False


        Dim objRegex As Regex = New Regex("^[A-Z][A-Z][0-9][0-9][A-Z][A-Z]")

        ' The pattern anchors only the start, so "AB12CD" and "AB12CDX" both match. Otherwise
        ' three letters and a digit are needed: "ABC1D" passes, while "W1AW" already failed on
        ' length.
        If strCallsign.Length >= 6 AndAlso objRegex.IsMatch(strCallsign) Then Return True

        objRegex = New Regex("^[A-Z][A-Z][A-Z][0-9]")

        Return objRegex.IsMatch(strCallsign)

    End Function

    Public Function SetupViewfax() As Boolean

        'This function attempts to set up to view fax. It will:
        'a) return True immediately if .tif or .grb file associations are set up
        'b) Setup fax file associations if viewfax folder exists
        'c) show a dialog requiring viewfax

        If GetFileOpenAssociation(".grb") <> "" Then Return True
        ' Any program registered for .grb or .tif counts here, not only Viewfax.
        If GetFileOpenAssociation(".tif") <> "" Then Return True

        'Viewfax associations not set up. If so, try to fix

        If strViewfaxFolder <> "" AndAlso IO.File.Exists(strViewfaxFolder & "ViewFax.exe") Then 'All set, set the associations
            ' strViewfaxFolder must end with a backslash because the file name is appended
            ' directly. Both extensions are registered under the same "GribFile" type.
            SetFileAssociation(".grb", "GribFile", strViewfaxFolder & "Viewfax.exe")
            SetFileAssociation(".tif", "GribFile", strViewfaxFolder & "Viewfax.exe")
            Return True
        End If

        ' Viewfax folder not defined. Check the Airmail folder and the program folder.
        If IO.File.Exists("C:\Program files (x86)\Airmail\Viewfax.exe") Then
            strViewfaxFolder = "C:\Program files (x86)\Airmail\"
            ' Saving the found folder lets the next call take the configured-folder branch above.
            objINIFile.WriteString("Properties", "Viewfax Folder", strViewfaxFolder)
            SetFileAssociation(".grb", "GribFile", "C:\Program files (x86)\Airmail\Viewfax.exe")
            SetFileAssociation(".tif", "GribFile", "C:\Program files (x86)\Airmail\Viewfax.exe")
            Return True

        ElseIf IO.File.Exists(strExecutionDirectory & "Viewfax.exe") Then
            strViewfaxFolder = strExecutionDirectory
            objINIFile.WriteString("Properties", "Viewfax Folder", strExecutionDirectory)
            SetFileAssociation(".grb", "GribFile", strExecutionDirectory & "Viewfax.exe")
            SetFileAssociation(".tif", "GribFile", strExecutionDirectory & "Viewfax.exe")
            Return True
        End If

        'Ask the user unless the prompt is inhibited
        If Not objINIFile.GetBoolean("Properties", "Inhibit Viewfax Prompt", False) Then
            'Note - this is a persistent setting.
            If New DialogNeedViewfax().ShowDialog = DialogResult.OK Then
                ' After the dialog returns OK, the folder is checked again, and a missing
                ' ViewFax.exe still ends in False.
                If strViewfaxFolder <> "" AndAlso IO.File.Exists(strViewfaxFolder & "ViewFax.exe") Then 'All set, set the associations
                    SetFileAssociation(".grb", "GribFile", strViewfaxFolder & "Viewfax.exe")
                    SetFileAssociation(".tif", "GribFile", strViewfaxFolder & "Viewfax.exe")
                    Return True
                End If
            End If
        End If

        Return False

    End Function


End Module

Option Compare Text
Imports System.Collections.Generic
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports Ionic.Zip
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.ServiceModel
Partial Public Module Globals



#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Returns the centre of the four- or six-character square. Worked example: FN31 gives lat
    ''' -100+10*(1+13)+3 = 43 and long -200+20*(1+5)+2*3 = -74, plus half a square, 43.5 and -73.
    ''' FN31PR adds (2.5*18-1.25)/60 to lat and (-2.5+5*16)/60 to long, giving about 43.729 and
    ''' -72.708.
    ''' </summary>
    Public Function GridSquareToLatitudeLongitude(strGridSquare As String) As LatitudeLongitude
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
        ' Convert Maidenhead grid square to lat longi center of grid

        Dim strAlphabet As String
        Dim dblLat As Double
        Dim dblLong As Double
        Dim strGrid As String
        Dim objValue As New LatitudeLongitude(False)

        ' Empty or blank input returns the object built with New LatitudeLongitude(False), with no
        ' fields set here.
        If strGridSquare Is Nothing OrElse strGridSquare.Trim = "" Then
            Return objValue
        End If

        ' ValidateGridSquare returns "" when objSELSALORInterop is Nothing, so in that case the checks
        ' below are the only guard on the format.
        Dim strErr = ValidateGridSquare(strGridSquare)
        If strErr <> "" Then
            Exceptions("[GridSquareToLatitudeLongitude] " & strErr & ". Gridsquare = " & strGridSquare, False)
            Return objValue
        End If


        Try
            ' Uppercasing matters because strAlphabet holds only capitals; a lowercase subsquare
            ' letter would give IndexOf -1.
            strGrid = strGridSquare.Trim.ToUpper
            'test for lenght less than 4 repeats check in validateGridsquare
            If strGrid.Length < 4 Then
                Exceptions("[GridSquareToLatitudeLongitude] GridSquare < 4 char. Gridsquare = " & strGridSquare, False)
                Return objValue
            End If

            'This should already have been handled in ValidateGridsquare.
            'leave here in case they change it.
            If Not Char.IsLetter(strGrid(0)) Or Not Char.IsLetter(strGrid(1)) Or _
                    Not Char.IsDigit(strGrid(2)) Or Not Char.IsDigit(strGrid(3)) Then
                Exceptions("[GridSquareToLatitudeLongitude] Invalid GridSquare. Gridsquare = " & strGridSquare, False)
                Return objValue
            End If

            ' A five-character grid is rejected; lengths of six or more need letters in positions
            ' five and six.
            If strGrid.Length > 4 Then
                If strGrid.Length < 6 Then
                    Exceptions("[GridSquareToLatitudeLongitude] GridSquare < 6 char. Gridsquare = " & strGridSquare, False)
                    Return objValue
                End If

                'This should already have been handled in ValidateGridsquare.
                'In tests 9k-AM13 was allowed, leave in case they change it.
                If Not Char.IsLetter(strGrid(4)) Or Not Char.IsLetter(strGrid(5)) Then
                    Exceptions("[GridSquareToLatitudeLongitude] Invalid GridSquare. Gridsquare = " & strGridSquare, False)
                    Return objValue
                End If
            End If

            ' Twenty-four letters A to X; IndexOf is zero-based, so each formula adds 1 before
            ' scaling.
            strAlphabet = "ABCDEFGHIJKLMNOPQRSTUVWX"
            ' Calculate corner of grid with first four Grid characters
            dblLat = -100 + (10 * (1 + strAlphabet.IndexOf(strGrid.Substring(1, 1))) + CInt(strGrid.Substring(3, 1)))
            ' Both branches reduce to the same arithmetic, -200 + 20*(index+1) + 2*digit, so the
            ' field letter gives 20-degree steps and the square digit 2-degree steps.
            If strAlphabet.IndexOf(strGrid.Substring(0, 1)) < 9 Then
                dblLong = -200 + (20 * (1 + _
                                        strAlphabet.IndexOf(strGrid.Substring(0, 1))) + _
                                        2 * CInt(strGrid.Substring(2, 1)))
            Else
                dblLong = 20 * (1 + strAlphabet.IndexOf(strGrid.Substring(0, 1))) - 200 + _
                           2 * CInt(strGrid.Substring(2, 1))
            End If

            ' Adjust lat long for extria characters
            If strGrid.Length <> 6 Then
                dblLat += 0.5
                dblLong = dblLong + 1
            Else
                ' Subsquares are 2.5 minutes of latitude and 5 minutes of longitude; the -1.25 and
                ' -2.5 move from the far edge of the subsquare back to its centre, and /60 turns
                ' minutes into degrees.
                dblLat = dblLat + (2.5 * (1 + strAlphabet.IndexOf(strGrid.Substring(5, 1))) - 1.25) / 60
                dblLong = dblLong + (-2.5 + 5 * (1 + strAlphabet.IndexOf(strGrid.Substring(4, 1)))) / 60
            End If

            objValue.dblLatitude = dblLat
            objValue.dblLongitude = dblLong
            objValue.enmLocSource = LocationSource.GridSquare
            objValue.blnValid = True

            Return objValue

        Catch ex As Exception
            Exceptions("[GridSquareToLatitudeLongitude] (" & strGridSquare & ") " & ex.Message, True)
            Return objValue
        End Try
    End Function


    ''' <summary>
    ''' Three input forms are tried in turn: a plain number, a decimal with a hemisphere letter such
    ''' as 110.234W giving -110.234, and hyphen-separated degrees-minutes[-seconds] ending in a
    ''' hemisphere letter. Any form that cannot be parsed returns 360, outside the valid range.
    ''' </summary>
    Public Function ParseLatLong(strLat As String) As Double

        'returns 360 if failure

        If CheckNumeric(strLat) Then
            Return ConvertStringToDouble(strLat, "")
        ElseIf strLat.Length >= 4 AndAlso Not strLat.Substring(1).Contains("-") Then
            'supports 21.234N, or 21.1234, -110.234S

            Dim blnPos As Boolean = False
            Dim blnNeg As Boolean = False
            ' String.Contains is case-sensitive, so only capital hemisphere letters set the sign
            ' here.
            If strLat.Contains("N") Or strLat.Contains("E") Then blnPos = True
            If strLat.Contains("S") Or strLat.Contains("W") Then blnNeg = True
            strLat = strLat.Replace("N", "").Replace("S", "").Replace("E", "").Replace("W", "").Trim
            Try
                Dim dbl As Double = ConvertStringToDouble(strLat.Trim, "ParseLatLong Latitude")
                ' The letter overrides any sign in the number: 21.5S gives -21.5, and -21.5N gives
                ' 21.5.
                If blnPos And dbl < 0 Then
                    dbl = -dbl
                ElseIf blnNeg And dbl > 0 Then
                    dbl = -dbl
                End If
                Return dbl
            Catch

            End Try
        End If


        ' Two parts mean degrees-minutes, three mean degrees-minutes-seconds; anything else
        ' returns 360.
        Dim strParts As String() = strLat.Trim.Split("-"c)
        If strParts.Length < 2 Or strParts.Count > 3 Then
            Return 360
        End If
        Try
            Dim dblLatRet As Double = ConvertStringToDouble(strParts(0), "ParseLatLong longitude")
            Dim dblMin As Double
            Dim dblSec As Double = 0
            Dim blnNeg As Boolean = False
            Dim intLen As Integer

            If strParts.Length = 2 Then

                intLen = strParts(1).Length
                ' The final character of the last part is always dropped as the hemisphere letter,
                ' so that part must end with one. Under Option Compare Text this = test matches
                ' lowercase s and w too.
                If (strParts(1).Substring(intLen - 1, 1) = "S" _
                    Or strParts(1).Substring(intLen - 1, 1) = "W") Then blnNeg = True
                dblMin = ConvertStringToDouble(strParts(1).Substring(0, intLen - 1), "PositionReport Longitude minutes")
            Else
                dblMin = ConvertStringToDouble(strParts(1), "Position report longitude minutes 2")
                intLen = strParts(2).Length
                If (strParts(2).Substring(intLen - 1, 1) = "S" _
                    Or strParts(2).Substring(intLen - 1, 1) = "W") Then blnNeg = True
                dblSec = ConvertStringToDouble(strParts(2).Substring(0, intLen - 1), "Positionreport seconds 2")

            End If
            ' Example: 45-30-36S gives minutes 30+36/60 = 30.6, then 45+30.6/60 = 45.51, negated
            ' to -45.51.
            dblMin = dblMin + (dblSec / 60)
            Dim dblLat As Double = dblLatRet + (dblMin / 60)
            If blnNeg Then
                dblLat = -dblLat
            End If
            Return dblLat

        Catch
            Return 360
        End Try

    End Function

    ''' <summary>
    ''' Inserts a point three digits from the end, turning 14105000 Hz into "14105.000". Values
    ''' under three digits make Insert throw, which returns "0.000".
    ''' </summary>
    Public Function HzToKHz(intFrequency As Integer) As String

        Try
            Dim strFreq As String = intFrequency.ToString
            Return strFreq.Insert(strFreq.Length - 3, ".")
        Catch ex As Exception
            Return "0.000"
        End Try

    End Function

    Public Function CheckDangerousFileType(strFileName As String) As String

        Return objSELSALORInterop.CheckDangerousFileType(strFileName)

    End Function
    Public Function GetFileType(strFileName As String) As String
        'returns empty string if no file type is present

        If strFileName Is Nothing Then Return ""
        ' Only the text after the last dot counts: "archive.tar.gz" gives "gz", "Report.PDF" gives
        ' "pdf", and "name." gives "".
        Dim intIndex As Integer = strFileName.LastIndexOf("."c)
        If intIndex < 0 Then Return ""
        Return strFileName.Substring(intIndex + 1).Trim.ToLower

    End Function


    ''' <summary>
    ''' True only when a TCP connection to the host on the fixed port 3306 succeeds; any exception,
    ''' including DNS failure or refusal, returns False. The call blocks until the connect completes
    ''' or fails.
    ''' </summary>
    Public Function IsCMSSiteOnLine(strURL As String) As Boolean
        Dim TCP As Net.Sockets.TcpClient = Nothing
        Try
            TCP = New Net.Sockets.TcpClient()
            TCP.Connect(strURL, 3306)
            TCP.Close()
            TCP = Nothing
            Return True
        Catch
            If TCP IsNot Nothing Then TCP.Close()
            Return False
        End Try
    End Function



    Public Function IsValidCallsign(strCallsign As String) As Boolean

        'Invalid unless it matches the Tortatra callsign syntax
        '(the Tortatra callsign syntax is the ITU syntax plus
        'a SSID extension.  It may support add'l special
        'syntax in the future). 
        'SSID is optional.


        If strCallsign Is Nothing OrElse strCallsign = "" Then
            Return False
        End If

        'we added this to help in designer
        If objSELSALORInterop Is Nothing Then Return True


        Return objSELSALORInterop.IsValidCallsign(strCallsign)


    End Function

    ''' <summary>
    ''' With no interop object every address passes; otherwise the system-address flag and the
    ''' maximum length, 24 by default, are passed through unchanged.
    ''' </summary>
    Public Function IsValidTacticalAddress(strCallsign As String, Optional blnAllowSystem As Boolean = True, Optional intMaxLen As Integer = 24) As Boolean
        'changed to check length and allow underscores per tactical address specification.
        If objSELSALORInterop Is Nothing Then Return True
        Return objSELSALORInterop.IsValidTacticalAddress(strCallsign, blnAllowSystem, intMaxLen)

    End Function

    Public Function IsContactOrGroupaddress(strCallsign As String) As Boolean
        If strCallsign Is Nothing Then Return False
        ' Without a loaded database nothing counts as a contact or group. Otherwise a match in
        ' either the contact list or the group addresses returns True.
        If objExpressDatabase Is Nothing Then Return False
        If objExpressDatabase.FindContact(strCallsign) Is Nothing AndAlso Not objExpressDatabase.IsGroupAddress(strCallsign) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function ValidateGridSquare(strGridSquare As String) As String
        'returns "" if valid
        'returns error message if invalid

        If objSELSALORInterop Is Nothing Then Return ""
        Return objSELSALORInterop.ValidateGridSquare(strGridSquare)


    End Function


    ''' <summary>
    ''' Always True, so callers that test the SSID never reject a callsign on that ground.
    ''' </summary>
    Public Function IsValidSSID(strCallsign As String) As Boolean
        'SSID is optional in this implementation.
        Return True

    End Function
    Public Function IsValidPortName(strPortToTest As String) As Boolean
        Dim Ports() As String = System.IO.Ports.SerialPort.GetPortNames()
        If Ports.Length > 0 Then
            For Each strPort As String In Ports
                ' Both names go through CleanSerialPort, so the match is made on the normalised
                ' forms, not the raw text. When the machine reports no ports the result is False.
                If CleanSerialPort(strPort) = CleanSerialPort(strPortToTest) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function


    Public Function ValidateNonTortatraEmail(strEmail As String) As String

        'only check is that non tortatra addresses must have an internet type address (@)
        'for internet addresses, we check for @tortatra and say not to use this for Tortatra e-mail

        If strEmail <> "" Then
            If Not strEmail.Contains("@") Then
                Return "This e-mail address is not a valid Internet e-mail address: " & strEmail
            ElseIf strEmail.ToUpper.Contains("@TORTATRA") Then
                Return "You may not specify a Tortatra e-mail address.  It must be a non-tortatra e-mail address."
            End If
        End If
        Return ""

    End Function


    Public Function IsValidUKCadetCallsign(strCallsign As String) As Boolean
        strCallsign = strCallsign.ToUpper

        ' The pattern is anchored only at the start: M, two letters, then a digit, with anything
        ' allowed after it. Null input throws at ToUpper.
        Dim r As New Regex("^[M][A-Z][A-Z][0-9]")

        If r.IsMatch(strCallsign) Then
            ' IsValidSSID always returns True, so the result equals the regex match.
            Return IsValidSSID(strCallsign)
        Else
            Return False
        End If

    End Function

    Public Function CheckPasswordSyntax(strPassword As String) As String

        ' Static, so the list of allowed special characters is set up once and shared by all
        ' calls.
        Static strAllowedChars As String = ".+!@#$%^&*()_"
        strPassword = strPassword.Trim
        ' Special characters allowed or not . + ! @ # $ % ^ & * ( ) _
        ' are not allowed any other characters in the password.  

        If strPassword.Length < 6 Or strPassword.Length > 12 Then
            Return "Invalid password: A password must be between 6 and 12 characters long."
        End If

        For Each chrTest As Char In strPassword
            ' Char.IsLetterOrDigit also accepts non-ASCII letters and digits, so those pass even
            ' though the message names only A-Z, a-z and 0-9.
            If Not Char.IsLetterOrDigit(chrTest) And strAllowedChars.IndexOf(chrTest) < 0 Then
                Return "Invalid password: A password must be composed of any combination of A-Z, a-z, 0-9, .+!@#$%^&*()_"
            End If

        Next

        Return ""

    End Function


    Public Function ValidateEnteredPassword(objPasswordTextBox As TextBox) As Boolean
        'verify not starting with the reserved prefix
        If objPasswordTextBox.Text.Trim.StartsWith("WLENC", StringComparison.Ordinal) Then
            MessageBox.Show("Passwords may not start with WLENC.", "Invalid password", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            objPasswordTextBox.Clear()
            objPasswordTextBox.Focus()
            Return False
        Else
            Return True
        End If

    End Function

    Public Function NewMessageNotification() As Boolean

        'returns true if user wants to hear notification sound, otherwise false

        Return strNewMessageNotificationSound <> "(none)"

    End Function


#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Worked example: "14105.5" becomes "14105.500", so 1000*14105 + 500 = 14105500 Hz; "7102"
    ''' becomes "7102.000", giving 7102000. Digits past the third decimal are cut off, not rounded.
    ''' </summary>
    Public Function KHzToHz(strKHz As String) As Integer
#Enable Warning BC42105 ' Function doesn't return a value on all code paths


        Try
            'we return this in Hz format.  (Required for "graduated tuning" operation in Pactor modems.
            Dim strFreq As String = strKHz.Replace(strDecimalSeparator, ".")
            ' Anything from a lowercase w onward is dropped before the number is parsed.
            Dim intIndex As Integer = strFreq.IndexOf("w")
            If intIndex <> -1 Then
                strFreq = strFreq.Substring(0, intIndex)
            End If
            intIndex = strFreq.IndexOf(".")
            If intIndex = -1 Then
                strFreq += ".000"
                intIndex = strFreq.IndexOf(".")
            Else
                ' Padding with three zeros and then cutting to four characters past the integer
                ' part always leaves exactly three decimal digits.
                strFreq = (strFreq + "000").Substring(0, 4 + intIndex)
            End If
            Return 1000 * CInt(strFreq.Substring(0, intIndex)) + _
                        CInt(strFreq.Substring(intIndex + 1, 3))

        Catch ex As Exception
            ' Empty or Nothing input still ends in an exception and returns 0, but is not logged.
            ' Values too big for Integer after multiplying by 1000 overflow, go through the same
            ' catch, and return 0.
            If strKHz <> "" Then
                Exceptions("[KHzToHz] Input string: " & strKHz, True)
            End If
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' The product version is placed in the bracketed ID string, and the suffix changes with
    ''' blnDoCompression.
    ''' </summary>
    Public ReadOnly Property MySID As String
        Get

            If blnDoCompression Then
                Return "[SOLRITRA Express-" & Application.ProductVersion & "-B2FHM$]"
            Else
                Return "[SOLRITRA Express-" & Application.ProductVersion & "-C1FHM$]"
            End If

        End Get
    End Property


    ''' <summary>
    ''' Rewrites the whole file with one pipe-separated line per station, in key order, so any field
    ''' containing | would break parsing in GetFavoriteStations. An empty password stays empty;
    ''' others are written through EncryptExpressStoredString.
    ''' </summary>
    Public Sub StoreFavoriteStations(dicFavorites As SortedDictionary(Of String, TelnetStationClass), strFilename As String)

        'format is Callsign|IP address|port|password (encrypted)|AutoMonitor|AutoSend 

        Dim sb As New StringBuilder
        Dim astr() As String = {}

        For Each pairFavorite As KeyValuePair(Of String, TelnetStationClass) In dicFavorites

            Dim objFav As TelnetStationClass = pairFavorite.Value
            Dim strPass As String = ""
            If objFav.strPassword <> "" Then
                strPass = EncryptExpressStoredString(objFav.strPassword)
            End If

            sb.AppendLine(objFav.strCallsign & "|" & objFav.strIPaddress & "|" & objFav.strPort & "|" & strPass & "|" & _
                          objFav.intAutoMonitorTime.ToString & "|" & objFav.blnAutoSendMessages.ToString)
        Next

        ' No path separator is added, so strDataDirectory must already end with one.
        Dim strFileNameAndPath As String = strDataDirectory & strFilename
        Try
            File.WriteAllText(strFileNameAndPath, sb.ToString)
        Catch
            ' A write failure is reported to the user in a message box and not thrown, so callers
            ' carry on with the in-memory list.
            MsgBox("Unable to create the favorites file: " & strFileNameAndPath, MsgBoxStyle.Exclamation)
        End Try


    End Sub
    ''' <summary>
    ''' A missing file gives an empty dictionary. Lines with fewer than three fields are skipped,
    ''' and the first line for a callsign wins over later duplicates. strPort only feeds the
    ''' TelnetStationClass constructor, then the port field from the file replaces it.
    ''' </summary>
    Public Function GetFavoriteStations(enmType As TelnetStationType, strFileName As String, strPort As String) As SortedDictionary(Of String, TelnetStationClass)

        'format is Callsign|IP address|port|[password (encrypted)]|AutoMonitor|AutoSend

        Dim dicRet As New SortedDictionary(Of String, TelnetStationClass)
        Dim blnUpdatePasswords As Boolean = False ' Switch to decrypt passwords, if necessary
        Dim strFileContents As String


        If My.Computer.FileSystem.FileExists(strDataDirectory & strFileName) Then
            strFileContents = My.Computer.FileSystem.ReadAllText(strDataDirectory & strFileName)

            Dim objReader As New StringReader(strFileContents)
            While True

                Dim strLine As String = objReader.ReadLine()
                If strLine Is Nothing Then Exit While
                Dim strParts As String() = strLine.Split("|"c)
                If strParts.Count >= 3 Then
                    If Not dicRet.ContainsKey(strParts(0)) Then
                        Dim objNewStation As New TelnetStationClass(enmType, B2Protocol.B2SessionType.MESH, strPort)
                        objNewStation.strCallsign = strParts(0)
                        objNewStation.strIPaddress = strParts(1)
                        objNewStation.strPort = strParts(2)
                        If strParts.Count >= 4 Then
                            Dim strPwd As String = strParts(3)
                            objNewStation.strPassword = DecryptExpressStoredString(strPwd)
                            '----- For security purposes, if the password is stored in plaintext, save it encrypted as soon as the program runs
                            If strPwd <> "" AndAlso Not IsExpressEncryptedStoredString(strPwd) Then
                                blnUpdatePasswords = True
                            End If
                            '-----
                            If strParts.Count >= 6 Then

                                objNewStation.intAutoMonitorTime = CInt(strParts(4))
                                objNewStation.blnAutoSendMessages = CBool(strParts(5))
                            End If
                        Else
                            objNewStation.strPassword = ""
                        End If
                        dicRet.Add(strParts(0), objNewStation)

                    End If
                End If
            End While

        End If
        '----- For security purposes, if the password is stored in plaintext, save it encrypted as soon as the program runs
        If blnUpdatePasswords Then
            ' Rewriting through StoreFavoriteStations encrypts every non-empty password, so
            ' plaintext entries are stored encrypted from the first load on.
            StoreFavoriteStations(dicRet, strFileName)
        End If
        Return dicRet
        '-----
    End Function

    Public Sub LoadMailServerList()

        ' The dictionary is swapped whole under the lock, so the monitoring thread sees either the
        ' old list or the new one, never a partly built one.
        SyncLock objMailServerListLock
            dicMailServers = GetFavoriteStations(TelnetStationType.PostOffice, "Telnet PostOffice Favorites.dat", strSOLRITRARelayPort)
        End SyncLock

    End Sub

    Public Sub LoadP2PTelnetList()

        'Note: dicP2PStations has a TortatraCMS entry
        'This is used for both saving state (for user perception) and to
        'hold the last channel selected for TortatraCMS P2PTelent send.
        SyncLock objMailServerListLock
            dicP2PTelnetStations = GetFavoriteStations(TelnetStationType.TelnetP2P, "Telnet P2P Favorites.dat", strTelnetListeningPort)
        End SyncLock

    End Sub

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Three reserved names are tested before the dictionary. Each hit builds a new station object
    ''' on every call, with the relay address and port taken from the globals, so changes to a
    ''' returned object are not kept. The = tests are case-insensitive under Option Compare Text,
    ''' while the dictionary lookup uses the dictionary's own comparer.
    ''' </summary>
    Public Function FindMailServer(strCallsign As String) As TelnetStationClass
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

        'returns null if Callsign isn't in dictionary
        'may also return a dynamically created TortatraCMS station which is not in the artifical
        'SOLRITRA-Express dictionary.
        Dim objStation As TelnetStationClass

        If strCallsign = strCMSMailServer Then
            objStation = New TelnetStationClass(TelnetStationType.CMS, B2Protocol.B2SessionType.CMS, "8773")
            objStation.strCallsign = strCMSMailServer
            objStation.blnAutoSendMessages = blnTelnetBackgroundSendOutbox
            Return objStation
        ElseIf strCallsign = strSOLRITRARelayROMailServer Then
            objStation = New TelnetStationClass(TelnetStationType.SOLRITRARelay, B2Protocol.B2SessionType.RadioOnly, intRORMSRelayPort.ToString)
            objStation.strCallsign = strSOLRITRARelayROMailServer
            objStation.strIPaddress = strRORMSRelayHost ' use IP address saved from last client connect to relay
            objStation.strPort = intRORMSRelayPort.ToString
            objStation.blnAutoSendMessages = blnROTelnetBackgroundSendOutbox ' use the relay specific value for now. Might want to consider a setting for this in the future.
            Return objStation
        ElseIf strCallsign = strSOLRITRARelayLocalMailServer Then
            objStation = New TelnetStationClass(TelnetStationType.SOLRITRARelay, B2Protocol.B2SessionType.MESH, intSOLRITRARelayPort.ToString)
            objStation.strCallsign = strSOLRITRARelayLocalMailServer
            objStation.strIPaddress = strSOLRITRARelayHost ' use IP address saved from last client connect to relay
            objStation.strPort = intSOLRITRARelayPort.ToString
            objStation.blnAutoSendMessages = blnTelnetBackgroundSendOutbox
            Return objStation
        End If

        SyncLock objMailServerListLock

            ' dicMailServers must have been loaded by LoadMailServerList first, or this throws on
            ' Nothing.
            If dicMailServers.ContainsKey(strCallsign) Then
                Return dicMailServers.Item(strCallsign)
            Else
                Return Nothing
            End If

        End SyncLock


    End Function

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    Public Function FindP2PServer(strCallsign As String) As TelnetStationClass
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

        'returns null if Callsign isn't in dictionary

        SyncLock objMailServerListLock

            ' Needs LoadP2PTelnetList to have run; returns the stored object itself, so callers
            ' share it with the monitoring thread.
            If dicP2PTelnetStations.ContainsKey(strCallsign) Then
                Return dicP2PTelnetStations.Item(strCallsign)
            Else
                Return Nothing
            End If

        End SyncLock

    End Function

    Public Sub LoadBestChannelParameters()

        blnBestChanAutoSkip = objINIFile.GetBoolean("Best Channels", "Auto skip busy", True)
        blnBestChanOnlyMPS = objINIFile.GetBoolean("Best Channels", "Only MPS", False)
        ' The minimum Pactor level is read from the section named by CallsignAndQualifier, not
        ' from the shared Best Channels section, so it can differ per callsign.
        intBestChanMinPactorLevel = objINIFile.GetInteger(CallsignAndQualifier(), "Best Channels Min Pactor Level", 3)
        intBestChanMinDistance = objINIFile.GetInteger("Best Channels", "Minimum distance", 2)
        intBestChanMinPathQuality = objINIFile.GetInteger("Best Channels", "Minimum path quality 2", 40)
        intBestChanChannelSettleTime = objINIFile.GetInteger("Best Channels", "Settle seconds 2", 4)
        intBestChanFreeSeconds = objINIFile.GetInteger("Best Channels", "Free seconds 2", 4)
        strBestChanMinVaraBW = objINIFile.GetString("Best Channels", "Min Vara BW", "2300")

        intBestChanMaxBias = objINIFile.GetInteger("Best Channels", "Max propagation bias", intBestChanMaxBias)
        ' This overwrites the value read above, so auto skip is always on after loading.
        blnBestChanAutoSkip = True

    End Sub


    ''' <summary>
    ''' Replaces the MPS1 to MPS3 keys in the INI section named by strCallsign with the pickup
    ''' stations the CMS reports. GetListOfMPS reads the section for GetBaseCallsign(strMyCallsign),
    ''' so callers must pass the base callsign for the two to agree.
    ''' </summary>
    Public Sub SetupMPSForCallsign(strCallsign As String)
        Dim strMPSName() As String = {"MPS1", "MPS2", "MPS3"}
        Dim strMPSCallsign() As String = {"", "", ""}

        Dim lstMPS As List(Of TortatraServiceClasses.MessagePickupStationRecord) = objSELSALORInterop.GetAllMPSForCallsign(strCallsign, strCallsign)

        ' On failure the routine exits before deleting anything, so the stored stations stay as
        ' they were.
        If lstMPS Is Nothing Then
            EventsLog("Unable to get list of registered MPS from CMS.", True)
            Exit Sub
        End If

        ' Clearing all three keys first means that when fewer stations are returned, no stale
        ' entries remain from an earlier, longer list.
        For Index As Integer = 0 To 2
            objINIFile.DeleteKey(strCallsign, strMPSName(Index))
        Next

        ' The list is expected to hold at most three records, one for each name in strMPSName.
        For I As Integer = 0 To lstMPS.Count - 1
            Dim strCall As String = lstMPS(I).MpsCallsign
            objINIFile.WriteString(strCallsign, strMPSName(I), strCall)
        Next

        ' Flush writes the changes out.
        objINIFile.Flush()

    End Sub

    Public Function GetListOfMPS() As List(Of String)

        Dim lstRet As New List(Of String)

        ' Keys are read in order MPS1 to MPS3 and empty ones are skipped, so the result has
        ' between zero and three callsigns.
        For Index As Integer = 1 To 3

            Dim strMPS As String = objINIFile.GetString(GetBaseCallsign(strMyCallsign), "MPS" & Index.ToString, "")
            If strMPS <> "" Then lstRet.Add(strMPS)
        Next

        Return lstRet

    End Function

    ''' <summary>
    ''' Sets the timestamp to Date.MinValue without taking the lock, so the next monitoring pass,
    ''' within about ten seconds, starts the CMS or local-relay poll if intCurTelnetBackgroundTime
    ''' is above zero.
    ''' </summary>
    Public Sub DoTelnetBackgroundCheck()

        dttLastTelnetBackgroundCheck = Date.MinValue

    End Sub
    ''' <summary>
    ''' Same as DoTelnetBackgroundCheck but for the radio-only relay poll, which runs only when
    ''' intROTelnetBackgroundMonitorTime is above zero.
    ''' </summary>
    Public Sub DoRadioOnlyTelnetBackgroundCheck()

        dttROLastTelnetBackgroundCheck = Date.MinValue

    End Sub
    Public Sub CheckImmediateServerSend(Optional blnLog As Boolean = False)

        'mark last required send as now-1, so send start immediately
        'if server monitoring isn't enabled for background telnet then
        'this should have no affect.

        SyncLock objMailServerListLock
            '--------- for background (polling) telnet. 
            If intTelnetBackgroundMonitorTime <> 0 And blnTelnetBackgroundSendOutbox Then
                dttLastTelnetBackgroundCheck = Date.MinValue
                If blnLog Then
                    EventsLog("Start background telnet send", True)
                End If
            End If
            If intROTelnetBackgroundMonitorTime > 0 And blnROTelnetBackgroundSendOutbox Then
                dttROLastTelnetBackgroundCheck = Date.MinValue
                If blnLog Then
                    EventsLog("Start background radio-only telnet send", True)
                End If
            End If

            '---------- for post offices (outside CMS server).  This is for background (polling) check
            For Each pairStations As KeyValuePair(Of String, TelnetStationClass) In dicMailServers
                Dim objStation As TelnetStationClass = pairStations.Value
                'don't adjust white list stations (those must wait for the next poll time)
                If objStation.intAutoMonitorTime > 0 And objStation.blnAutoSendMessages Then
                    objStation.dttLastPollingCheck = Date.MinValue
                    If blnLog Then
                        EventsLog("Start post office send to " & objStation.strCallsign, True)
                    End If
                End If
            Next
            '----------- for monitoring directed (non-telent background type) P2P telnet servers
            '----------- includes post office VARA servers, VARA TortatraCMS, ardop gateways.
            For Each pairStations As KeyValuePair(Of String, TelnetStationClass) In dicP2PTelnetStations
                Dim objStation As TelnetStationClass = pairStations.Value
                'don't adjust white list stations (those must wait for the next poll time)
                If objStation.intAutoMonitorTime > 0 And objStation.blnAutoSendMessages Then
                    objStation.dttLastPollingCheck = Date.MinValue
                    If blnLog Then
                        EventsLog("Start P2P send to " & objStation.strCallsign, True)
                    End If
                End If
            Next

            '----------- for current connected RF or internet session
            If blnAutoSend And Not objSession Is Nothing Then
                'to help make sure that both stations come up, start send within 4 seconds (if connected)
                dttAutoSend = Date.UtcNow.AddSeconds(4)

                If blnLog Then
                    EventsLog("Start send for current session", True)
                End If

            End If

        End SyncLock


    End Sub


    ''' <summary>
    ''' Thread body. Every ten seconds, under objMailServerListLock, it starts any poll whose
    ''' interval has passed since its last timestamp. Example: a 30-minute interval last run at
    ''' 10:00 fires on the first pass at or after 10:30, up to ten seconds late. The lock is held
    ''' across every StartSendToMessageServer call, so other threads needing the lock wait for the
    ''' whole pass.
    ''' </summary>
    Public Sub MailServerMonitoringThread()

        Do
            SyncLock objMailServerListLock

                '----------------- for background (polling) telnet.  Also handles radio-only background telnet poll
                If intCurTelnetBackgroundTime > 0 AndAlso dttLastTelnetBackgroundCheck.AddMinutes(intCurTelnetBackgroundTime) <= Date.UtcNow Then
                    ' The local relay is polled only when both the relay and local-relay options
                    ' are on; otherwise the CMS name is used.
                    If blnUseSOLRITRARelay And blnTelnetRelayLocal Then
                        StartSendToMessageServer("", strSOLRITRARelayLocalMailServer)
                    Else
                        StartSendToMessageServer("", strCMSMailServer)
                    End If

                    ' The timestamp is set after the send is started, so the next interval counts
                    ' from the end of that call.
                    dttLastTelnetBackgroundCheck = Date.UtcNow
                End If

                ' check for radio only send/receive
                If intROTelnetBackgroundMonitorTime > 0 AndAlso dttROLastTelnetBackgroundCheck.AddMinutes(intROTelnetBackgroundMonitorTime) <= Date.UtcNow Then
                    'assume radio-only Tortatra
                    'this object is not referenced in a static list and
                    'is created and destroyed each time
                    StartSendToMessageServer("", strSOLRITRARelayROMailServer)
                    dttROLastTelnetBackgroundCheck = Date.UtcNow
                End If

                '----------------- for post offices (outside CMS Server)
                For Each pairStations As KeyValuePair(Of String, TelnetStationClass) In dicMailServers
                    Dim objStation As TelnetStationClass = pairStations.Value
                    ' Only stations with an auto-monitor interval above zero are polled; a station
                    ' with Date.MinValue is due on the very next pass.
                    If objStation.intAutoMonitorTime > 0 AndAlso objStation.dttLastPollingCheck.AddMinutes(objStation.intAutoMonitorTime) <= Date.UtcNow Then
                        StartSendToMessageServer("", objStation.strCallsign)

                        objStation.dttLastPollingCheck = Date.UtcNow
                    End If
                Next

                '-------------- handle post office VARA and direct tortatra VARA and ardop gateways

                For Each pairStations As KeyValuePair(Of String, TelnetStationClass) In dicP2PTelnetStations
                    Dim objStation As TelnetStationClass = pairStations.Value
                    If objStation.intAutoMonitorTime > 0 AndAlso objStation.dttLastPollingCheck.AddMinutes(objStation.intAutoMonitorTime) <= Date.UtcNow Then
                        ' The timestamp is set before and again after the call, so the interval is
                        ' measured from the end of a long connect.
                        objStation.dttLastPollingCheck = Date.UtcNow
                        StartSendToMessageServer("", objStation.strCallsign)
                        'update lastpollingcheck after connect so if connect takes 5+ minutes, we don't start another.
                        objStation.dttLastPollingCheck = Date.UtcNow

                    End If
                Next

            End SyncLock

            ' Sleeping outside the lock lets other threads reload or query the lists between
            ' passes.
            System.Threading.Thread.Sleep(10000)

        Loop While blnProgramClosing = False 'will have been set to true at shutdown


        ' Reached only after blnProgramClosing turns True; the Do ... Loop While form means at
        ' least one pass always runs first.
        thrMailServerMonitoring = Nothing

    End Sub


End Module

Option Compare Text

Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Web
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Microsoft.Win32.SafeHandles
Imports nsoftware.IPWorks
Imports TortatraInterop

Partial Public Module Globals

    ''' <summary>
    ''' Loads the path quality table at most once: the flag is set only after
    ''' SetupPathQualityIndices finishes and both are done under objPathQualityLock, so a thread
    ''' that waited on the lock sees the flag already set and skips the reload.
    ''' ResetPathQualityIndices clears the flag so that the next call here reads the file again.
    ''' </summary>
    Public Sub CheckPathQualityIndices()

        SyncLock objPathQualityLock

            If blnHavePathQualityIndices = False Then
                SetupPathQualityIndices()
                blnHavePathQualityIndices = True
            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Fills dicPathIndices from the tab-separated file in the data directory, with the first field
    ''' as the key and the second as the value. If the file is missing, the dictionary stays empty,
    ''' and LookupChannelPathQuality then returns -1 for every station.
    ''' </summary>
    Public Sub SetupPathQualityIndices()

        ' The dictionary is cleared first so that a reload never mixes entries from an older file
        ' with the new ones.
        dicPathIndices.Clear()

        If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Path Indices.dat") = True Then

            Dim strPathIndices As String = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Path Indices.dat")

            Dim objSR As New StringReader(strPathIndices)

            Dim strLine As String

            Dim aryFields() As String

            Do

                strLine = objSR.ReadLine()

                ' In VB, comparing a string to Nothing is also true for an empty string, so a
                ' blank line ends the read just as the end of the text does.
                If strLine = Nothing Then Exit Do

                ' Any fields after the second are ignored. A line with no tab yields one field and
                ' is skipped by the count check below.
                aryFields = strLine.Split(vbTab)

                ' For some reason, we sometimes see a file with invalid contents. Guard against that

                If aryFields.Count >= 2 Then

                    ' When a key repeats, the first occurrence wins. Calling Add on an existing
                    ' key would throw and abort the whole load.
                    If dicPathIndices.ContainsKey(aryFields(0)) = False Then
                        dicPathIndices.Add(aryFields(0), aryFields(1))
                    End If

                End If

            Loop

        End If

    End Sub

    ''' <summary>
    ''' Drops the loaded table and the loaded flag together, so the next CheckPathQualityIndices
    ''' call rereads the file.
    ''' </summary>
    Public Sub ResetPathQualityIndices()

        dicPathIndices.Clear()
        blnHavePathQualityIndices = False

    End Sub

    ''' <summary>
    ''' Returns a quality score for a station on a frequency, or -1 when it cannot tell. The
    ''' callsign is mapped to a grid square, and nearby stations get a score computed from the
    ''' frequency alone. Other stations are looked up in the path table under grid square plus
    ''' scaled frequency, using the slot for the current UTC hour.
    ''' </summary>
    Public Function LookupChannelPathQuality(strCallsign As String, strFrequency As String) As Integer

        Dim intResult As Integer = -1

        CheckCallsignToGridSquare()

        CheckPathQualityIndices()

        ' With an empty path table, even the nearby-station shortcut below is skipped and the
        ' result is -1.
        If dicPathIndices.Count > 0 Then

            Dim strGridSquare As String = CallsignToGridSquare(strCallsign)

            ' Any non-empty text from ValidateGridSquare is treated as a rejection, so an unknown
            ' or malformed grid square gives -1.
            If ValidateGridSquare(strGridSquare) <> "" Then Return -1

            Dim objRB As RangeBearing = RangeAndBearing(strGridSquare)

            Dim dblFrequency As Double = ConvertStringToDouble(strFrequency, "LookupChannelPathQuality 1")

            Dim blnVHFUHF As Boolean = False

            ' A station counts as local when the frequency is below 10000 and the range is under
            ' 50, or at any frequency when the range is under 30.
            If dblFrequency < 10000 And objRB.intRange < 50 Then

                blnVHFUHF = True

            ElseIf objRB.intRange < 30 Then

                blnVHFUHF = True

            End If

            If blnVHFUHF = True Then

                ' Local stations skip the table. For example, frequency 7000 gives 7000/1500 =
                ' 4.67, which CInt rounds to 5, so the score is 96. Frequency 145000 gives 96.67,
                ' rounded to 97, so the score is 4.
                Return 101 - CInt(dblFrequency / 1500)

            End If

            ' The table key uses the frequency times 1000 as text. If ConvertStringToDouble yields
            ' 7103.5, this is "7103500" and the key becomes the grid square, a dot, then
            ' "7103500".
            Dim strFrequency1 As String = (ConvertStringToDouble(strFrequency, "LookupChannelPathQuality 2") * 1000).ToString()

            If dicPathIndices.ContainsKey(strGridSquare & "." & strFrequency1) Then

                ' The stored value is a pipe-separated list indexed by UTC hour, so it must hold
                ' at least NearestHour()+1 slots. Each slot is semicolon-separated, with the score
                ' as its first part.
                Dim strValues() As String = dicPathIndices(strGridSquare & "." & strFrequency1).Split("|"c)

                Dim intIndex As Integer = NearestHour()

                Dim strParts() As String = strValues(intIndex).Split(";")

                ' CInt on the text throws if the first part is not numeric.
                Return CInt(strParts(0))

            End If

        End If

        Return intResult

    End Function

    ''' <summary>
    ''' Returns the bearing from our current position to the station's grid square as three digits
    ''' (a bearing of 7 becomes "007"), or "" when the callsign, the callsign map or the grid square
    ''' is unusable.
    ''' </summary>
    Public Function LookupChannelBearing(strCallsign As String) As String

        If strCallsign = Nothing Then Return ""
        If strCallsign = "" Then Return ""

        CheckCallsignToGridSquare()

        If dicCallsignToGridSquare.Count > 0 Then

            Dim strGridSquare As String = CallsignToGridSquare(strCallsign)

            If ValidateGridSquare(strGridSquare) <> "" Then Return ""

            Dim objLL As LatitudeLongitude = GridSquareToLatitudeLongitude(strGridSquare)

            Dim objRB As RangeBearing = RangeAndBearing(GetOurPosition(), objLL)

            ' Only the callsign map is needed here; unlike LookupChannelPathQuality, the path
            ' table is never loaded.
            Return Format(objRB.intBearing, "000")

        End If

        Return ""

    End Function

    ''' <summary>
    ''' Same lookup as LookupChannelBearing, but returns the range converted by ConvertToMiles as
    ''' text, with "" for any unknown station.
    ''' </summary>
    Public Function LookupChannelDistance(strCallsign As String) As String

        If strCallsign = Nothing Then Return ""
        If strCallsign = "" Then Return ""

        CheckCallsignToGridSquare()

        If dicCallsignToGridSquare.Count > 0 Then

            Dim strGridSquare As String = CallsignToGridSquare(strCallsign)

            If ValidateGridSquare(strGridSquare) <> "" Then Return ""

            Dim objLL As LatitudeLongitude = GridSquareToLatitudeLongitude(strGridSquare)

            Dim objRB As RangeBearing = RangeAndBearing(GetOurPosition(), objLL)

            Return ConvertToMiles(objRB.dblRange).ToString()

        End If

        Return ""

    End Function

    ''' <summary>
    ''' Scales the raw range by dblKmToMiles and rounds with CInt. An unknown station gives 0,
    ''' because LookupChannelRangeDouble returns 0 in that case.
    ''' </summary>
    Public Function LookupChannelRangeMiles(strCallsign As String) As Integer

        Return CInt(LookupChannelRangeDouble(strCallsign) * dblKmToMiles)

    End Function

    ''' <summary>
    ''' CInt rounds halves to even, so a range of 12.5 becomes 12 and 13.5 becomes 14.
    ''' </summary>
    Public Function LookupChannelRange(strCallsign As String) As Integer

        Return CInt(LookupChannelRangeDouble(strCallsign))

    End Function

    ''' <summary>
    ''' Returns the raw range from our position to the station's grid square. The value 0 doubles as
    ''' the result for an empty callsign, an empty callsign map or an invalid grid square.
    ''' </summary>
    Public Function LookupChannelRangeDouble(strCallsign As String) As Double

        Dim dblResult As Double

        If strCallsign = Nothing Then Return 0
        If strCallsign = "" Then Return 0

        CheckCallsignToGridSquare()

        If dicCallsignToGridSquare.Count > 0 Then

            Dim strGridSquare As String = CallsignToGridSquare(strCallsign)

            If ValidateGridSquare(strGridSquare) <> "" Then Return 0

            Dim objLL As LatitudeLongitude = GridSquareToLatitudeLongitude(strGridSquare)

            Dim objRB As RangeBearing = RangeAndBearing(GetOurPosition(), objLL)

            dblResult = objRB.dblRange

        End If

        Return dblResult

    End Function

    ''' <summary>
    ''' Cuts off everything after the last digit of a port name. For "COM3ab", the scan stops at
    ''' index 3 and the result is "COM3".
    ''' </summary>
    Public Function CleanSerialPort(strPortName As String) As String


        Dim intI As Integer

        ' The loop never tests index 0. If no digit is found, intI ends at 0 and the name is
        ' returned unchanged (for example "COM"). An empty name leaves intI at -1 and returns "".
        For intI = strPortName.Length - 1 To 1 Step -1

            If Char.IsDigit(strPortName(intI)) = True Then Exit For

        Next intI

        ' A name that already ends in a digit fails the second test and is returned as given.
        If intI > 0 And intI + 1 < strPortName.Length Then strPortName = strPortName.Substring(0, intI + 1)

        Return strPortName

    End Function

    ''' <summary>
    ''' Lists the full paths in a directory, oldest first by UTC creation time, or newest first when
    ''' blnDescending is set. A missing directory gives an empty list.
    ''' </summary>
    Public Function GetFilesSortedByDate(strBackupDirectory As String, Optional blnDescending As Boolean = False) As List(Of String)

        Dim lstReturn As New List(Of String)

        If Directory.Exists(strBackupDirectory) = False Then Return lstReturn

        Dim objDirectory As New DirectoryInfo(strBackupDirectory)

        Dim lstFileInfo As FileInfo() = objDirectory.GetFiles()

        Dim lstFiles As New List(Of String)

        For Each objFile In lstFileInfo

            Dim dttCreated As Date = objFile.CreationTimeUtc

            ' The fixed-width yyyyMMddHHmmss prefix makes a plain string sort chronological. Files
            ' created in the same second are then ordered by path.
            Dim strCreated As String = dttCreated.ToString("yyyyMMddHHmmss")

            lstFiles.Add(strCreated & "|" & objFile.FullName)

        Next objFile

        lstFiles.Sort()

        If blnDescending = True Then lstFiles.Reverse()

        For Each strFile As String In lstFiles

            ' Windows file names cannot contain "|", so the second field is always the whole path.
            Dim aryFields() As String = strFile.Split("|")

            lstReturn.Add(aryFields(1))

        Next strFile

        Return lstReturn

    End Function

    ''' <summary>
    ''' Updates the solar flux index (SFI) value from the web
    ''' </summary>
    Public Function UpdateSFI(Optional dblMaxWaitSeconds As Double = 15) As Boolean

        ' In sat phone mode, no network fetch is made and False is returned at once.
        If blnSatPhoneMode = True Then Return False

        If objSELSALORInterop.HaveInternetConnection("Update SFI", False) = False Then Return False

        ' Only allow one lookup to run at a time. This helps prevent overwhelming
        ' remote servers if there's either user activity that sends frequent update
        ' requests or some other problem that causes repeated requests in quick sequence.
        If Interlocked.CompareExchange(_sfiBusy, 1, 0) <> 0 Then Return False

        ' The Try starts only after this call has claimed _sfiBusy, so the Finally clears only a
        ' flag this call set. Every exit after this point, including an exception, releases it.
        Try

            Dim blnReturn As Boolean = False

            ' objSFI is a shared field. Since only one update runs at a time, no other call
            ' replaces it while this one is using it.
            objSFI = New SFIhelper()

            Dim strSFI As String = objSFI.GetSFI(strExecutionDirectory, dblMaxWaitSeconds)

            If strSFI <> "" Then

                EventsLog("*** SFI = " & strSFI & " from " & objSFI.GetSFIsite(), True)

                Try

                    ' A non-integer reply such as "150.5" makes Convert.ToInt32 throw. That leaves
                    ' intSFI and the stored INI value as they were and returns False.
                    intSFI = Convert.ToInt32(strSFI)

                    objINIFile.WriteInteger("Propagation", "SFI", intSFI)

                    blnReturn = True

                Catch ex As Exception

                    Exceptions("[UpdateSFI] exception: " & ex.Message, True)

                    blnReturn = False

                End Try

            Else

                objSFI.GetErrorMessage()

                Exceptions("[UpdateSFI] Unable to get SFI value: " & objSFI.GetErrorMessage(), True)

            End If

            ' The helper is closed and released on both the success and the empty-reply paths.
            objSFI.Close()

            objSFI = Nothing

            Return blnReturn

        Finally
            Interlocked.Exchange(_sfiBusy, 0)
        End Try

    End Function

    ''' <summary>
    ''' Restores a window from the "Session Form" INI section, using keys that begin with strName.
    ''' Top and left default to -1, which leaves the control where it is. A stored negative
    ''' coordinate is ignored the same way. Width and height are always applied, using the optional
    ''' sizes when none are stored.
    ''' </summary>
    Public Sub SetSessionWindow(objSession As Control, strName As String, Optional intWidth As Integer = 800, Optional intHeight As Integer = 400)

        Dim intTop As Integer = objINIFile.GetInteger("Session Form", strName & " top", -1)
        Dim intLeft As Integer = objINIFile.GetInteger("Session Form", strName & " left", -1)

        intSessionWidth = objINIFile.GetInteger("Session Form", strName & " width", intWidth)
        intSessionHeight = objINIFile.GetInteger("Session Form", strName & " height", intHeight)

        If intTop >= 0 Then
            ' The shared intSession fields are updated along with the control, so they mirror what
            ' was applied.
            intSessionTop = intTop
            objSession.Top = intTop
        End If

        If intLeft >= 0 Then
            intSessionLeft = intLeft
            objSession.Left = intLeft
        End If

        objSession.Width = intSessionWidth
        objSession.Height = intSessionHeight

    End Sub

    ''' <summary>
    ''' Counterpart of SetSessionWindow: records the control's current bounds in the shared fields,
    ''' writes them under the same keys and flushes the INI file.
    ''' </summary>
    Public Sub SaveSessionWindow(objSession As Control, strName As String)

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
    ''' Returns the stored password, or "" if none, and moves older storage forms to the current
    ''' format along the way. A plaintext "Password" key takes priority and is re-stored encrypted.
    ''' Otherwise "Password2" is decrypted, either as the current format or as the legacy format
    ''' keyed with strPasswordKey plus the callsign.
    ''' </summary>
    Public Function GetPassword(strCallsign As String) As String

        GetPassword = objINIFile.GetString(strCallsign, "Password", "")

        If GetPassword <> "" Then
            StorePassword(strCallsign, GetPassword)
        Else
            Dim strEncrypted As String = objINIFile.GetString(strCallsign, "Password2", "")

            If strEncrypted <> "" Then
                If IsExpressEncryptedStoredString(strEncrypted) Then
                    GetPassword = DecryptExpressStoredString(strEncrypted)
                Else
                    Try
                        GetPassword = objSELSALORInterop.DecryptString(strEncrypted, strPasswordKey & strCallsign)
                    Catch ex As Exception
                        ' A legacy value that cannot be decrypted is logged and treated as no
                        ' password. It is not rewritten, so the next call retries the same
                        ' decrypt.
                        Exceptions("[GetPassword] Unable to decrypt legacy " & strCallsign & " Password2: " & ex.Message, True)
                        GetPassword = ""
                    End Try
                End If

                ' Only a legacy value that decrypted to something is rewritten. A value already in
                ' the current format is left as it is.
                If GetPassword <> "" AndAlso IsExpressEncryptedStoredString(strEncrypted) = False Then
                    StorePassword(strCallsign, GetPassword)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Writes the encrypted form to "Password2" before deleting the plaintext key, so the INI never
    ''' lacks both at once. The result is always True, and the INI file is not flushed here.
    ''' </summary>
    Public Function StorePassword(strCallsign As String, strPassword As String) As Boolean

        Dim strEncrypted As String = EncryptExpressStoredString(strPassword)

        objINIFile.WriteString(strCallsign, "Password2", strEncrypted)

        objINIFile.DeleteKey(strCallsign, "Password")

        Return True

    End Function

    ''' <summary>
    ''' Same migration as GetPassword but for the previous password. Here the legacy decrypt key is
    ''' strPasswordKey without the callsign. Exceptions from decryption or the INI calls are not
    ''' caught here; both callers shown wrap this call in Try.
    ''' </summary>
    Public Function GetPreviousPassword(strCallsign As String) As String

        Dim strEncrypted As String = objINIFile.GetString(strCallsign, "Previous Password2", "")
        If strEncrypted <> "" Then
            Dim strDecrypted As String = DecryptExpressOrLegacyStoredString(strEncrypted, strPasswordKey)
            If IsExpressEncryptedStoredString(strEncrypted) = False Then
                ' A legacy value is rewritten in the current format and flushed right away.
                WriteEncryptedINIString(strCallsign, "Previous Password2", strDecrypted)
                objINIFile.Flush()
            End If

            Return strDecrypted
        End If

        Dim strPrevious As String = objINIFile.GetString(strCallsign, "Previous Password", "")

        If strPrevious <> "" Then
            ' A plaintext previous password is moved to the encrypted key, then the plaintext key
            ' is deleted. The plaintext value is still what gets returned.
            WriteEncryptedINIString(strCallsign, "Previous Password2", strPrevious)
            objINIFile.DeleteKey(strCallsign, "Previous Password")
        End If

        Return strPrevious

    End Function

    ''' <summary>
    ''' Starts registration on a low-priority background thread and returns at once, so the error
    ''' text from RegisterCallsignNow is not shown to anyone. Nothing starts when there is no
    ''' Internet connection.
    ''' </summary>
    Public Sub RegisterCallsign()

        If objSELSALORInterop.HaveInternetConnection("Register callsign task", False) = False Then Exit Sub

        thrRegisterCallsign = New Thread(AddressOf RegisterCallsignThread)

        thrRegisterCallsign.IsBackground = True
        thrRegisterCallsign.Priority = ThreadPriority.BelowNormal
        thrRegisterCallsign.Start()

    End Sub

    ''' <summary>
    ''' Clears the shared thread reference once the work is finished.
    ''' </summary>
    Private Sub RegisterCallsignThread()

        RegisterCallsignNow(True)

        thrRegisterCallsign = Nothing

    End Sub

    ''' <summary>
    ''' Brings the server account in line with local settings, returning "" on success or an error
    ''' message. Calls are serialized by objRegisterCallsignLock. If the base callsign is
    ''' unregistered, it is first checked for lockout and then created with the current password.
    ''' Otherwise a password change is sent when the stored previous password differs from the
    ''' current one. Then profile data, auxiliary callsigns and the check timestamp are updated.
    ''' </summary>
    Public Function RegisterCallsignNow(blnNeedToCheckPassword As Boolean) As String

        SyncLock objRegisterCallsignLock

            Thread.Sleep(1000)

            ' After a one-second pause, the connection is tried six times with two seconds between
            ' tries, so up to about 13 seconds pass before the final check below.
            For intI = 0 To 5
                If objSELSALORInterop.HaveInternetConnection("RegisterCallsignNow1", True) = True Then Exit For
                Thread.Sleep(2000)
            Next

            If objSELSALORInterop.HaveInternetConnection("RegisterCallsignNow2", True) = False Then Return "No Internet connection available"

            Dim strAccountError As String

            Dim blnBaseCallsignRegistered As Boolean = objSELSALORInterop.AccountRegistered(strMyCallsign)

            If blnBaseCallsignRegistered = False Then
                ' A non-empty lockout message becomes the result, and AccountAdd is not attempted.
                If strMyCallsign <> "" AndAlso objSELSALORInterop.HaveInternetConnection("Check locked out", False) Then
                    Dim strLocked As String = objSELSALORInterop.CheckAccountLockedOut(strMyCallsign)
                    If strLocked <> "" Then
                        Return strLocked
                    End If
                End If

                blnNeedToCheckPassword = False

                ' The account is created with the current password, so the password comparison
                ' further down is skipped for this path.
                strAccountError = objSELSALORInterop.AccountAdd(strMyCallsign, strMyPassword)

                If strAccountError <> "" Then
                    Exceptions("[RegisterCallsign] Error registering account: " & strAccountError, True)
                    Return "Error registering account: " & strAccountError
                End If
            End If

            Dim strPrevious = ""

            GetBaseCallsign(strMyCallsign)

            ' If the current password was different from the previous password,
            ' we have recently changed the password

            If blnBaseCallsignRegistered Then
                Try
                    ' The previous password is read under CallsignAndQualifier(), not the bare
                    ' callsign. If it cannot be read, the method returns before any keys are
                    ' deleted, so a later run can try again.
                    strPrevious = GetPreviousPassword(CallsignAndQualifier())
                Catch ex As Exception
                    Exceptions("[RegisterCallsignNow] Unable to decrypt the previous password: " & ex.Message, True)
                    Return "Unable to read the previously stored password. See the exception log for details."
                End Try

                ' String.Compare is case-sensitive and is not affected by Option Compare Text, so
                ' a change in letter case alone counts as a change. When no previous password is
                ' stored, the empty string differs from any non-empty current password, and
                ' SetPassword receives "" as the old password.
                If String.Compare(strPrevious, strMyPassword) <> 0 Then

                    strAccountError = objSELSALORInterop.SetPassword(strMyCallsign, strPrevious, strMyPassword)

                    If strAccountError <> "" Then
                        Exceptions(strAccountError, True)
                        Return "Error setting password: " & strAccountError
                    End If

                End If
            End If

            ' The previous-password keys are deleted only after registration or the password
            ' change has succeeded. Every earlier error return leaves them in place.
            objINIFile.DeleteKey(CallsignAndQualifier(), "Previous Password2")
            objINIFile.DeleteKey(CallsignAndQualifier(), "Previous Password")

            AddSysopInfo()

            RegisterAuxCallsigns(dicMyAuxCallsigns)

            ' Stamps the time of this successful check and clears the pending-update flag before
            ' one final flush.
            objINIFile.WriteString(CallsignAndQualifier(), "Last Password Check", FormatNetworkDate(DateTime.UtcNow))

            objINIFile.DeleteKey(CallsignAndQualifier(), "Need Account Update")

            objINIFile.Flush()

        End SyncLock

        Return ""

    End Function

    ''' <summary>
    ''' Calls GetPreviousPassword only for its side effect of rewriting a plaintext or legacy
    ''' previous password in the current encrypted form. Any failure is logged and not rethrown.
    ''' </summary>
    Public Sub EncryptOldPassword(strCallsign As String)

        Try

            Dim strPassword As String = GetPreviousPassword(strCallsign)

        Catch ex As Exception

            Exceptions("[EncryptOldPassword] Unable to migrate the previous password for " & strCallsign & ": " & ex.Message, True)
        End Try

    End Sub

    ''' <summary>
    ''' Sends the profile fields stored under the base callsign's INI section, plus the current grid
    ''' square, to the server. Each field passes through CleanArg with False, and the server call's
    ''' result text is returned.
    ''' </summary>
    Private Function AddSysopInfo() As String

        Dim strBase As String = GetBaseCallsign(strMyCallsign)

        ' We removed the conversion of line feeds to spaces on Aug 28, 2023 as this makes the SOLRITRA entry nicer in an
        ' accidental tabular format.

        Return objSELSALORInterop.SetSysopInfo(strBase, strMyPassword,
               CleanArg(objINIFile.GetString(strBase, "City", ""), False),
               CleanArg(objINIFile.GetString(strBase, "Additional Data", ""), False),
               CleanArg(objINIFile.GetString(strBase, "Country", ""), False),
               CleanArg(objINIFile.GetString(strBase, "Email", ""), False),
               strMyGridSquare,
               CleanArg(objINIFile.GetString(strBase, "Phone Number", ""), False),
               CleanArg(objINIFile.GetString(strBase, "Postal Code", ""), False),
               CleanArg(objINIFile.GetString(strBase, "State", ""), False),
               CleanArg(objINIFile.GetString(strBase, "Street Address 1", ""), False),
               CleanArg(objINIFile.GetString(strBase, "Street Address 2", ""), False),
               CleanArg(objINIFile.GetString(strBase, "Name", ""), False),
               CleanArg(objINIFile.GetString(strBase, "Web Site URL", ""), False))

    End Function

    ''' <summary>
    ''' Returns the first IPv4 unicast address in interface enumeration order, or "" if there is
    ''' none. Interfaces are not filtered by type or status, so the result can belong to a loopback
    ''' or inactive adapter.
    ''' </summary>
    Public Function GetLocalIP() As String

        Dim lstAddresses As New List(Of String)

        For Each objNI As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()

            Dim objIPInfo As System.Net.NetworkInformation.IPInterfaceProperties = objNI.GetIPProperties()

            If objIPInfo.UnicastAddresses.Count > 0 Then

                For Each objUAI As System.Net.NetworkInformation.UnicastIPAddressInformation In objIPInfo.UnicastAddresses

                    Dim objIP As System.Net.IPAddress = objUAI.Address

                    If objIP.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then

                        lstAddresses.Add(objIP.ToString())

                    End If

                Next objUAI

            End If

        Next

        If lstAddresses.Count > 0 Then Return lstAddresses(0) Else Return ""

    End Function

    ''' <summary>
    ''' The UTC hour is truncated, not rounded (14:59 gives 14), and always falls in 0–23. That
    ''' range matches the per-hour slots read in LookupChannelPathQuality.
    ''' </summary>
    Public Function NearestHour() As Integer

        Return Date.UtcNow.Hour

    End Function

    ''' <summary>
    ''' Validates and records a position fix. Any rejected value clears blnGPSPositionValid and
    ''' returns False without changing the stored coordinates. A speed or course of exactly -1 means
    ''' "not supplied" and keeps the previous value. On success, the grid square may be updated, the
    ''' display strings are rebuilt, the fix time is stamped and the main form's icon is refreshed.
    ''' </summary>
    Public Function SetGPSPosition(dblLatitude As Double, dblLongitude As Double, Optional dblSpeed As Double = -1, Optional intCourse As Integer = -1, Optional ByRef blnChangedGridSquare As Boolean = False) As Boolean

        Dim strLongitudeEW As String
        Dim intLongitudeDegrees As Integer
        Dim dblLongitudeMinutes As Double
        Dim strLatitudeNS As String
        Dim intLatitudeDegrees As Integer
        Dim dblLatitudeMinutes As Double

        ' The ByRef flag is reset first so that callers see False on every rejection path.
        blnChangedGridSquare = False

        ' Sanity check the values. 

        If Double.IsNaN(dblLatitude) = True Then
            blnGPSPositionValid = False
            Return False
        End If

        If Double.IsInfinity(dblLatitude) = True Then
            blnGPSPositionValid = False
            Return False
        End If

        If Double.IsNaN(dblLongitude) = True Then
            blnGPSPositionValid = False
            Return False
        End If

        If Double.IsInfinity(dblLongitude) = True Then
            blnGPSPositionValid = False
            Return False
        End If

        If dblLatitude < -90 Or dblLatitude > 90 Then
            blnGPSPositionValid = False
            Return False
        End If

        If dblLongitude < -180 Or dblLongitude > 180 Then
            blnGPSPositionValid = False
            Return False
        End If

        If Double.IsNaN(dblSpeed) = True Then
            blnGPSPositionValid = False
            Return False
        End If

        If Double.IsInfinity(dblSpeed) = True Then
            blnGPSPositionValid = False
            Return False
        End If

        ' Only -1 exactly means "no speed". Any other negative value, or a value above 200, is
        ' rejected.
        If dblSpeed <> -1 Then
            ' To be realistic, speeds much above 120 aren't likely to be genuine, but this is a sanity check to avoid problems from
            ' bad data from remote clients
            If dblSpeed < 0 OrElse dblSpeed > 200 Then
                blnGPSPositionValid = False
                Return False
            End If
        End If

        If intCourse <> -1 Then
            ' A supplied course must be a whole number of degrees from 0 to 359.
            If intCourse < 0 OrElse intCourse >= 360 Then
                blnGPSPositionValid = False
                Return False
            End If
        End If

        ' The signed values are stored here. The sign stripping below only affects the ByVal
        ' copies used for the display strings.
        dblGPSLatitude = dblLatitude
        dblGPSLongitude = dblLongitude

        If dblSpeed >= 0 Then dblGPSSpeed = dblSpeed
        If intCourse >= 0 Then intGPSCourse = intCourse

        If blnUpdateGridSquareFromGPS = True Then

            Dim strGridSquare As String = LatitudeLongitudeToGridSquare(dblGPSLatitude, dblGPSLongitude)

            ' A result that starts with "*" is treated as unusable and leaves the grid square
            ' unchanged.
            If strGridSquare(0) <> "*" Then

                strGridSquare = strGridSquare.ToUpper()

                ' The INI is written and flushed only when the grid square actually changes, not
                ' on every fix.
                If strGridSquare <> strMyGridSquare Then

                    blnChangedGridSquare = True

                    strMyGridSquare = strGridSquare

                    objINIFile.WriteString(CallsignAndQualifier(), "Grid Square", strMyGridSquare)
                    objINIFile.Flush()

                End If

            End If

        End If

        If dblSpeed >= 0 Then strGPSSpeed = ConvertDoubleToString(dblSpeed, "0.0")
        If intCourse >= 0 Then strGPSCourse = intCourse.ToString()

        strLongitudeEW = "E"

        If dblLongitude < 0 Then

            strLongitudeEW = "W"

            dblLongitude = -dblLongitude

        End If

        ' Add a truncation offset to avoid 0.999999999999 cases. A ten meters adjustment in longitude
        ' does not affect our resolution

        intLongitudeDegrees = Int(dblLongitude + 0.00001)

        ' For example, longitude -71.5 becomes "W" with 71.5, giving 71 degrees and 30 minutes.
        dblLongitudeMinutes = (dblLongitude - intLongitudeDegrees) * 60

        strLatitudeNS = "N"

        If dblLatitude < 0 Then

            strLatitudeNS = "S"

            dblLatitude = -dblLatitude

        End If

        ' Add a truncation offset to avoid 0.999999999999 cases. A ten meters adjustment in latitude
        ' does not affect our resolution

        intLatitudeDegrees = Int(dblLatitude + 0.00001)

        ' For example, latitude 42.25 gives 42 degrees and 15 minutes.
        dblLatitudeMinutes = (dblLatitude - intLatitudeDegrees) * 60

        ' With the two examples above, this yields "42-15.00N 071-30.00W", and the decimal form
        ' below yields "42.250000N, 71.500000W".
        strGPSLocation = Format(intLatitudeDegrees, "00") & "-" & ConvertDoubleToString(dblLatitudeMinutes, "00.00") & strLatitudeNS & " " & Format(intLongitudeDegrees, "000") & "-" & ConvertDoubleToString(dblLongitudeMinutes, "00.00") & strLongitudeEW
        strGPSLocationDecimal = ConvertDoubleToString(dblLatitude, "0.000000") & strLatitudeNS & ", " & ConvertDoubleToString(dblLongitude, "0.000000") & strLongitudeEW

        ' GetOurPosition uses this time to decide whether the fix is still fresh.
        dttLastGPSFix = Date.UtcNow

        strGPSFix = FormatDateEx(dttLastGPSFix)

        strGPSStatus = "Last fix at " & FormatDateEx(dttLastGPSFix) & " UTC"

        blnGPSPositionValid = True

        objMain.SetGPSPositionIcon()

        Return True

    End Function

    ' Use this only if the form is modal

    Public Function ShowSOLRITRAMap(strTitle As String, blnRadioOnlySession As Boolean, strMode As String, strRemoteCallsign As String) As HFChannel

        ' Chooses between three map forms. The offline map provider always uses SOLRITRAMap. Otherwise
        ' the GMap form is used if the provider resolves and either a map cache directory exists
        ' or an Internet test passes. Everything else falls back to SOLRITRAMap.
        If strMapProvider = strNoInternetMap Then

            Using objSOLRITRAMap As New SOLRITRAMap(strTitle, blnRadioOnlySession, strMode, strRemoteCallsign)
                objSOLRITRAMap.ShowDialog()

                Return objSOLRITRAMap.GetSelectedChannel()
            End Using
        End If

        Dim objProvider As Object = GetMapProvider(strMapProvider)

        If objProvider IsNot Nothing Then
            ' OrElse skips the Internet test whenever the cache directory exists.
            If (Directory.Exists(strExecutionDirectory & "MapCache") = True) OrElse objSELSALORInterop.TestInternet("Map cache", False) Then

                Dim objMap As RMSGMap = Nothing
                Try
                    objMap = New RMSGMap(strTitle, blnRadioOnlySession, strMode, strRemoteCallsign)
                    objMap.ShowDialog()

                    ' The return value is read before the Finally disposes the form, so the
                    ' selected channel is captured before the form goes away.
                    Return objMap.GetSelectedChannel()
                Catch ex As Exception
                    Exceptions("ShowSOLRITRAMap GMap exception: " & ex.ToString, True)
                    ' A failure in the GMap form returns Nothing rather than falling back to
                    ' SOLRITRAMap.
                    Return Nothing
                Finally
                    If objMap IsNot Nothing Then objMap.Dispose()
                    objMap = Nothing
                End Try
            End If
        End If

        Using objMap2 As New SOLRITRAMap(strTitle, blnRadioOnlySession, strMode, strRemoteCallsign)
            objMap2.ShowDialog()

            Return objMap2.GetSelectedChannel()
        End Using

    End Function

    ''' <summary>
    ''' Returns the first pin whose color name matches. Under Option Compare Text, the match ignores
    ''' letter case. objDefault is never assigned, so a name with no match yields Nothing.
    ''' </summary>
    Public Function GetMarkerPin(strColor As String) As PinColorClass

        Dim objPinColor As PinColorClass = Nothing
        Dim objDefault As PinColorClass = Nothing

        For Each objPin As PinColorClass In aryPinColor

            If strColor = objPin.strColor Then Return objPin

        Next objPin

        If objPinColor Is Nothing Then objPinColor = objDefault

        Return objPinColor

    End Function

    ''' <summary>
    ''' Produces numPoints positions along the great circle between the two points by weighting the
    ''' endpoints' unit vectors and converting each mixed vector back to latitude and longitude.
    ''' </summary>
    Public Function GreatCirclePoints(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double, Optional numPoints As Integer = 100) As List(Of LatitudeLongitude)

        Dim points As New List(Of LatitudeLongitude)

        Dim phi1 As Double = ToRadians(lat1)
        Dim lambda1 As Double = ToRadians(lon1)
        Dim phi2 As Double = ToRadians(lat2)
        Dim lambda2 As Double = ToRadians(lon2)

        Dim dLambda As Double = lambda2 - lambda1
        Dim A As Double = Math.Cos(phi2) * Math.Cos(dLambda)
        Dim B As Double = Math.Cos(phi2) * Math.Sin(dLambda)

        Dim phiM As Double = Math.Atan2(Math.Sin(phi1) + Math.Sin(phi2), Math.Sqrt((Math.Cos(phi1) + A) * (Math.Cos(phi1) + A) + B * B))
        Dim lambdaM As Double = Math.Atan2(B, Math.Cos(phi1) + A)

        ' Angular distance between the two endpoints, used to weight the endpoint vectors.
        Dim dblAngle As Double = Math.Atan2(Math.Sqrt(B * B + (Math.Cos(phi1) * Math.Sin(phi2) - Math.Sin(phi1) * A) * (Math.Cos(phi1) * Math.Sin(phi2) - Math.Sin(phi1) * A)), Math.Sin(phi1) * Math.Sin(phi2) + Math.Cos(phi1) * A)
        Dim dblSinAngle As Double = Math.Sin(dblAngle)

        For i As Integer = 0 To numPoints - 1

            ' f steps evenly from 0 to 1. With the default 100 points, it moves in steps of 1/99.
            Dim f As Double = i / (numPoints - 1)

            ' At f = 0 the weights are 1 and 0, and at f = 1 they are 0 and 1, so the first and
            ' last points are exactly the two given endpoints.
            Dim alpha As Double = If(dblSinAngle = 0, 1 - f, Math.Sin((1 - f) * dblAngle) / dblSinAngle)
            Dim beta As Double = If(dblSinAngle = 0, f, Math.Sin(f * dblAngle) / dblSinAngle)

            Dim X As Double = alpha * Math.Cos(phi1) * Math.Cos(lambda1) + beta * Math.Cos(phi2) * Math.Cos(lambda2)
            Dim Y As Double = alpha * Math.Cos(phi1) * Math.Sin(lambda1) + beta * Math.Cos(phi2) * Math.Sin(lambda2)
            Dim Z As Double = alpha * Math.Sin(phi1) + beta * Math.Sin(phi2)

            ' Atan2 returns longitudes in the range -180 to 180 degrees after conversion, whatever
            ' the input longitudes were.
            Dim phiI As Double = Math.Atan2(Z, Math.Sqrt(X * X + Y * Y))
            Dim lambdaI As Double = Math.Atan2(Y, X)

            Dim objLL As New LatitudeLongitude(True)

            objLL.dblLatitude = ToDegrees(phiI)
            objLL.dblLongitude = ToDegrees(lambdaI)

            objLL.blnValid = True

            points.Add(objLL)

        Next i

        Return points

    End Function

    Public Function ToRadians(degrees As Double) As Double
        Return degrees * Math.PI / 180
    End Function

    Public Function ToDegrees(radians As Double) As Double
        Return radians * 180 / Math.PI
    End Function

    ''' <summary>
    ''' The hemisphere letter goes into the pattern given to ConvertDoubleToString, while
    ''' FormatDecimalLongitude appends its letter after formatting. For example, -33.5 becomes 33.5
    ''' with "S".
    ''' </summary>
    Public Function FormatDecimalLatitude(dblLatitude As Double) As String

        Dim strNorthSouth As String = "N"

        If dblLatitude < 0 Then

            strNorthSouth = "S"
            dblLatitude = -dblLatitude

        End If

        Return ConvertDoubleToString(dblLatitude, "00.0000 " & strNorthSouth)

    End Function

    Public Function FormatDecimalLongitude(dblLongitude As Double) As String

        Dim strEastWest As String = "E"

        If dblLongitude < 0 Then

            strEastWest = "W"
            dblLongitude = -dblLongitude

        End If

        Return ConvertDoubleToString(dblLongitude, "00.0000") & " " & strEastWest

    End Function

    ''' <summary>
    ''' Formats a latitude as degrees and minutes. For 42.25, the plain form is "42-15.00N", and the
    ''' special form puts character 176 after "42", then " 15.00' N".
    ''' </summary>
    Public Function FormatLatitude(dblLatitude As Double, Optional blnSpecialCharacters As Boolean = True) As String

        Dim strReturn As String

        Dim strNorthSouth As String = "N"

        If dblLatitude < 0 Then

            strNorthSouth = "S"
            dblLatitude = -dblLatitude

        End If

        ' The small offset lets a value just under a whole degree count as that degree, as in
        ' SetGPSPosition.
        Dim intDegrees As Integer = Int(dblLatitude + 0.00001)
        Dim dblMinutes As Double = (dblLatitude - intDegrees) * 60

        If blnSpecialCharacters = True Then
            strReturn = Format(intDegrees, "00") & Convert.ToChar(176) & " " & ConvertDoubleToString(dblMinutes, "00.00") & "' " & strNorthSouth
        Else
            strReturn = Format(intDegrees, "00") & "-" & ConvertDoubleToString(dblMinutes, "00.00") & strNorthSouth
        End If

        Return strReturn

    End Function

    ''' <summary>
    ''' Same as FormatLatitude but with three-digit degrees, so -71.5 in the plain form gives
    ''' "071-30.00W".
    ''' </summary>
    Public Function FormatLongitude(dblLongitude As Double, Optional blnSpecialCharacters As Boolean = True) As String

        Dim strReturn As String

        Dim strEastWest As String = "E"

        If dblLongitude < 0 Then

            strEastWest = "W"
            dblLongitude = -dblLongitude

        End If

        Dim intDegrees As Integer = Int(dblLongitude + 0.00001)
        Dim dblMinutes As Double = (dblLongitude - intDegrees) * 60

        If blnSpecialCharacters = True Then
            strReturn = Format(intDegrees, "000") & Convert.ToChar(176) & " " & ConvertDoubleToString(dblMinutes, "00.00") & "' " & strEastWest
        Else
            strReturn = Format(intDegrees, "000") & "-" & ConvertDoubleToString(dblMinutes, "00.00") & strEastWest
        End If

        Return strReturn

    End Function

    ''' <summary>
    ''' Picks our position in priority order. First comes a valid GPS fix no older than 30 minutes
    ''' (a fix 31 minutes old is skipped). Next is the configured position-report location, when
    ''' enabled and valid. Last is a conversion of strMyGridSquare. The source used is recorded in
    ''' enmLocSource.
    ''' </summary>
    Public Function GetOurPosition() As LatitudeLongitude

        Dim objLL As New LatitudeLongitude(True)

        If blnGPSPositionValid Then
            If (Date.UtcNow - dttLastGPSFix).TotalMinutes <= 30 Then
                objLL.dblLatitude = dblGPSLatitude
                objLL.dblLongitude = dblGPSLongitude
                objLL.enmLocSource = LocationSource.GPS
                objLL.blnValid = True
                Return objLL
            End If
        End If

        If blnUsePositionReportLocation = True Then
            If objPositionReportLocation.blnValid = True Then
                objLL.dblLatitude = objPositionReportLocation.dblLatitude
                objLL.dblLongitude = objPositionReportLocation.dblLongitude
                objLL.enmLocSource = LocationSource.Specified
                objLL.blnValid = True
            Else
                ' In the grid-square fallbacks, blnValid is whatever GridSquareToLatitudeLongitude
                ' sets, so the result can be invalid if the grid square is.
                objLL = GridSquareToLatitudeLongitude(strMyGridSquare)
                objLL.enmLocSource = LocationSource.GridSquare
            End If
        Else
            objLL = GridSquareToLatitudeLongitude(strMyGridSquare)
            objLL.enmLocSource = LocationSource.GridSquare
        End If

        Return objLL

    End Function

    ''' <summary>
    ''' Maps a score to red, yellow or green. A score equal to a threshold falls into the higher
    ''' band. The -1 "unknown" score from LookupChannelPathQuality is red whenever
    ''' intMinQualityYellow is above -1.
    ''' </summary>
    Public Function SelectQualityBackgroundColor(intPathQuality As Integer) As Drawing.Color

        Dim objColor As Drawing.Color

        If intPathQuality < intMinQualityYellow Then
            objColor = Drawing.Color.Red
        ElseIf intPathQuality < intMinQualityGreen Then
            objColor = Drawing.Color.Yellow
        Else
            objColor = Drawing.Color.Green
        End If

        Return objColor

    End Function

    ''' <summary>
    ''' White text is used on red or green backgrounds and black text on yellow, so the text stays
    ''' readable against each band's color.
    ''' </summary>
    Public Function SelectQualityForegroundColor(intPathQuality As Integer) As Drawing.Color

        Dim objColor As System.Drawing.Color = SelectQualityBackgroundColor(intPathQuality)

        If objColor = Drawing.Color.Red OrElse objColor = Drawing.Color.Green Then
            Return Drawing.Color.White
        Else
            Return Drawing.Color.Black
        End If

    End Function

End Module

Option Compare Text
Imports System.IO

''' <summary>
''' Settings grouped by section. Section and key lookups ignore case, but each name keeps the casing
''' it was first stored with, and that casing is what Flush writes back.
''' </summary>
Public Class INIFile

    ''' <summary>
    ''' Shared by every instance, so all instances take turns on the in-memory data. Flush is called
    ''' while this lock is held, which works because SyncLock lets the same thread enter again.
    ''' </summary>
    Private Shared objINIFileLock As Object = New Object 'sync object for write operations to the file we are tracking
    Private objINIFlushLock As Object = New Object 'ensures no more than one flusher is active at a time

    Private strFilePath As String

    Private dicSections As Dictionary(Of String, Dictionary(Of String, String)) 'first key is the section, second key is the specific key within the section, value is the data from the ini file for the key in that section
    Private intFlushErrorCount As Integer = 0
    Private blnReadOnly As Boolean = False

    Private objLockFile As FileStream = Nothing
    Private blnNeedFlush As Boolean = False

    Public Sub New(Optional strFileNameArg As String = "", Optional blnLoadFile As Boolean = True, Optional blnRead As Boolean = False)
        Me.blnReadOnly = blnRead

        '   If strFileNameArg was empty then use the SOLRITRA Express.ini file in the program directory
        '       If strFileNameArg is not empty and does not contain a directory path then prefix
        '       the application directory to it.

        Dim strFileName As String
        If strFileNameArg <> "" Then
            strFileName = strFileNameArg
        Else
            strFileName = "SOLRITRA Express.ini"
        End If
        ' Any backslash counts as a full path, so "sub\x.ini" is used as is, relative to the
        ' current directory.
        If strFileName.Contains("\") Then ' strFileName is fully qualified
            strFilePath = strFileName
        Else
            '   User did not supply a fully qualified path, so we prefix the execution path, or the current directory if that is not defined
            Dim strPathPrefix As String
            If Application.StartupPath.IndexOf("Source") = -1 Then
                strPathPrefix = Application.StartupPath & "\"
            Else  'we are running from Visual Studio
                blnInVSDevelopment = True
                strPathPrefix = Path.Combine(Path.GetPathRoot(My.Computer.FileSystem.SpecialDirectories.ProgramFiles), "SOLRITRA Express\")
            End If

            ' Replace use of special windows program folder. MS OneDrive will sometimes create a folder there with the
            '   same name in the user's windows account. If this happens then the .ini file is written to the user's  
            '   version of the program executing and appears to do nothing.
            If strFileNameArg = "" Then strExecutionDirectory = strPathPrefix
            strFilePath = strExecutionDirectory + strFileName
        End If
        dicSections = New Dictionary(Of String, Dictionary(Of String, String))
        If blnLoadFile Then Load()
    End Sub
    ''' <summary>
    ''' The file is flushed before the lock is released, so a new copy of the program cannot start
    ''' and read the file before it is written.
    ''' </summary>
    Public Sub Dispose()
        Flush() 'write the data (to the file if we need to) - done within Flush
        UnlockFile()
    End Sub

    Public Sub DeleteSection(strSection As String)
        SyncLock objINIFileLock
            strSection = FindSection(strSection)
            If Not strSection Is Nothing Then
                Me.dicSections.Remove(strSection)
                blnNeedFlush = True
            End If
        End SyncLock
    End Sub
    Public Sub DeleteAllSections() 'delete all sections
        ' This also removes Main, and the file is written at once with no sections. The next Load
        ' adds Main back.
        Me.dicSections = New Dictionary(Of String, Dictionary(Of String, String))
        blnNeedFlush = True
        Flush()
    End Sub
    Public Sub DeleteKey(strSection As String, strKey As String)
        SyncLock objINIFileLock
            strSection = FindSection(strSection)
            If Not strSection Is Nothing Then
                strKey = FindKey(strSection, strKey)
                If Not strKey Is Nothing Then
                    dicSections(strSection).Remove(strKey)
                    ' Unlike DeleteSection, which only marks the data as changed, this writes the
                    ' file immediately.
                    Flush()
                End If
            End If
        End SyncLock
    End Sub

    Public Function LockFile() As Boolean 'opens the lock file with exclusive access so other instances of this program will fail to open
        Try
            Dim strLockFilename As String = strExecutionDirectory & "LockFile.txt" 'used elsewhere
            If Not IO.File.Exists(strLockFilename) Then
                IO.File.WriteAllText(strLockFilename, "File used to ensure only one copy of program runs at a time")
            End If
            ' FileShare.None makes a second open fail while objLockFile holds the handle. Any
            ' failure, including creating the file, returns False.
            objLockFile = IO.File.Open(strLockFilename, FileMode.Open, FileAccess.Read, FileShare.None) 'this should throw if Express is already running.
        Catch
            Return False
        End Try
        Return True
    End Function

    Public Sub UnlockFile() 'finished with lock file, execution ending
        If objLockFile IsNot Nothing Then
            Try
                objLockFile.Close()
            Catch ex As Exception
            End Try
            objLockFile = Nothing
        End If

    End Sub

    Public Function Load() As Boolean
        Load = True
        SyncLock objINIFileLock
            ' Main is always present after Load, even when the file is missing and False is
            ' returned.
            Me.dicSections.Clear()
            Me.dicSections.Add("Main", New Dictionary(Of String, String)) 'add the default main section

            If File.Exists(strFilePath) Then
                Dim strLineFromFile As String
                Dim strSection As String = ""
                Try
                    Dim strAllLines() As String = File.ReadAllLines(strFilePath)
                    For intI As Integer = 0 To strAllLines.Length - 1
                        strLineFromFile = strAllLines(intI)
                        strLineFromFile = strLineFromFile.Trim()
                        If strLineFromFile.StartsWith("[") And strLineFromFile.EndsWith("]") And strLineFromFile.Length > 2 Then 'we found a section name
                            ' Every bracket is removed, including any inside the name.
                            strLineFromFile = strLineFromFile.Replace("[", "").Replace("]", "") 'remove the square brackets
                            ' A repeated header merges into the first section of that name. Later
                            ' duplicate keys overwrite earlier ones.
                            If FindSection(strLineFromFile) Is Nothing Then  'we have not seen this section before in the config file
                                Me.dicSections.Add(strLineFromFile, New Dictionary(Of String, String))
                            End If
                            strSection = strLineFromFile 'remember the current section
                        Else ' candidate for a key/value pair
                            ' A line with a second "=" splits into more than two parts and is
                            ' dropped, so a value containing "=" does not survive a save and
                            ' reload. Lines without "=" are ignored.
                            Dim strX As String() = strLineFromFile.Split("="c)
                            If strX.Length = 2 Then  'we have a key/value pair to write into the dictionary
                                strX(0) = strX(0).Trim()
                                strX(1) = strX(1).Trim()
                                If strX(0) <> "" Then
                                    ' Pairs that come before the first section header have an
                                    ' empty section name, and WriteRecord discards them.
                                    WriteRecord(strSection, strX(0), strX(1))
                                End If
                            End If
                        End If
                    Next intI
                Catch ex As Exception
                    Exceptions("[INIFile.Load] " & Err.Description, True)
                    Load = False
                End Try
            Else
                Load = False
            End If
            ' Load goes through WriteRecord, which sets the flag, so the flag is cleared here or
            ' the loaded data would count as unsaved.
            blnNeedFlush = False
        End SyncLock
    End Function 'load data from the .ini file

    Public Sub Flush()
        ' A Static local in an instance method belongs to that instance. SyncLock lets the same
        ' thread in again, so this flag is what skips a nested call. A skipped call leaves
        ' blnNeedFlush set for the next Flush.
        Static blnInFlush As Boolean = False
        Dim strErr As String
        Dim strOutput As New System.Text.StringBuilder
        ' The count is reset only by a successful write, so after three failed rounds this
        ' instance never writes the file again.
        If Not Me.blnReadOnly AndAlso blnNeedFlush AndAlso intFlushErrorCount <= 2 Then
            SyncLock objINIFlushLock
                If Not blnInFlush Then
                    blnInFlush = True
                    Try
                        For Each strSection As String In Me.dicSections.Keys
                            ' The leading vbCrLf puts a blank line before every header, including
                            ' the first line of the file.
                            strOutput.AppendLine(vbCrLf & "[" & strSection & "]")
                            For Each strKey As String In Me.dicSections(strSection).Keys
                                Dim strValue As String = Me.dicSections(strSection)(strKey)
                                strOutput.AppendLine(strKey & "=" & strValue)
                            Next
                        Next
                    Catch
                        Exceptions("INIFile.Flush exception iterating through sections: " & Err.Description, True)
                        blnInFlush = False
                        Return
                    End Try
                    ' Four attempts with a 500 ms pause after each failure, so a failing round
                    ' blocks for about 2 seconds.
                    For intI As Integer = 0 To 3
                        strErr = ""
                        Try
                            System.IO.File.WriteAllText(strFilePath, strOutput.ToString)
                        Catch ex As Exception
                            strErr = Err.Description
                            Exceptions("Error writing to .ini file " & ex.Message, True)
                            EventsLog("Error writing to .ini file " & ex.Message, True)
                            Threading.Thread.Sleep(500)
                        End Try
                        If strErr = "" Then Exit For
                    Next
                    If strErr = "" Then
                        Me.intFlushErrorCount = 0
                        blnNeedFlush = False
                    Else
                        Me.intFlushErrorCount += 1
                        Exceptions("[INIFile.Flush] " & strErr, True)
                    End If
                    blnInFlush = False
                End If
            End SyncLock
        End If
    End Sub

    Public Function GetBoolean(ByVal strSection As String, ByVal strKey As String, ByVal blnDefault As Boolean) As Boolean
        Try
            Return CBool(GetRecord(strSection, strKey, blnDefault.ToString))
        Catch
            Return blnDefault
        End Try
    End Function
    Public Function GetInteger(ByVal strSection As String, ByVal strKey As String, ByVal intDefault As Integer) As Integer
        Try
            ' CInt goes through Double, so a value like "2.5" is rounded rather than rejected.
            ' Text that is not a number falls back to the default.
            Return CInt(GetRecord(strSection, strKey, intDefault.ToString))
        Catch
            Return intDefault
        End Try
    End Function
    Public Function GetDouble(ByVal strSection As String, ByVal strKey As String, ByVal dblDefault As Double) As Double
        Try
            Return ConvertStringToDouble(GetRecord(strSection, strKey, dblDefault.ToString), "INIFile.GetDouble")
        Catch
            Return dblDefault
        End Try
    End Function
    Public Function GetString(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
        Return GetRecord(strSection, strKey, strDefault)
    End Function
    Public Function GetDateTime(ByVal strSection As String, ByVal strKey As String, Optional ByVal dttDefaultDate As Date = #1/1/1990#) As Date
        Dim strNetworkDate As String = GetRecord(strSection, strKey, "")
        ' Only values exactly 14 characters long are parsed. Anything else returns the default.
        If strNetworkDate.Length <> 14 Then Return dttDefaultDate
        strNetworkDate = strNetworkDate.Replace(".", ":") 'replace periods with colons
        Return ParseNetworkDate(strNetworkDate, dttDefaultDate, "Get .ini value: " & strSection & "/" & strKey)
    End Function
    Public Function GetFormattedDate(strSection As String, strKey As String, Optional ByVal dttDefaultDate As Date = #1/1/1990#) As Date
        Dim strDate As String
        Dim blnIsUTC As Boolean = False
        strDate = GetRecord(strSection, strKey, "").Trim.Replace(".", ":")
        ' A trailing "Z" marks UTC and is stripped before the length check. EndsWith is
        ' case-sensitive, so a lower-case "z" is not stripped.
        If strDate.EndsWith("Z") Then
            blnIsUTC = True
            strDate = strDate.Substring(0, strDate.Length - 1)
        End If
        If strDate.Length = 14 Then 'yyyyMMddHHmmss format to convert
            GetFormattedDate = ParseNetworkDate(strDate, dttDefaultDate, "GetFormattedDate " & strSection & "/" & strKey)
        ElseIf strDate.Length = 16 Then '"yyyy-MM-dd HH:mm" format
            If Not Date.TryParseExact(strDate, "yyyy\-MM\-dd HH\:mm", New System.Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None, GetFormattedDate) Then
                GetFormattedDate = dttDefaultDate
            End If
        ElseIf strDate.Length = 19 Then '"yyyy-MM-dd HH:mm:ss" format
            If Not Date.TryParseExact(strDate, "yyyy\-MM\-dd HH\:mm\:ss", New System.Globalization.CultureInfo("en-US"), Globalization.DateTimeStyles.None, GetFormattedDate) Then
                GetFormattedDate = dttDefaultDate
            End If
        Else
            GetFormattedDate = dttDefaultDate
        End If
        ' TryParseExact with DateTimeStyles.None gives Kind Unspecified, which ToLocalTime treats
        ' as UTC. If parsing fails, the default is shifted too.
        If blnIsUTC Then GetFormattedDate = GetFormattedDate.ToLocalTime
    End Function
    Private Function GetRecord(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
        Dim strValue As String = strDefault

        SyncLock objINIFileLock
            strSection = FindSection(strSection)
            If Not strSection Is Nothing Then
                strKey = FindKey(strSection, strKey)
                ' An empty stored value counts as missing, so writing "" and reading it back
                ' returns the caller's default.
                If Not strKey Is Nothing AndAlso _
                   Me.dicSections(strSection)(strKey) IsNot Nothing AndAlso _
                   Me.dicSections(strSection)(strKey).Length > 0 Then
                    strValue = Me.dicSections(strSection)(strKey)
                End If
            End If
        End SyncLock
        Return strValue
    End Function

    Public Sub WriteBoolean(ByVal strSection As String, ByVal strKey As String, ByVal blnValue As Boolean)
        WriteRecord(strSection, strKey, blnValue.ToString)
    End Sub
    Public Sub WriteInteger(ByVal strSection As String, ByVal strKey As String, ByVal intValue As Integer)
        WriteRecord(strSection, strKey, intValue.ToString)
    End Sub
    Public Sub WriteDouble(ByVal strSection As String, ByVal strKey As String, ByVal dblValue As Double)
        ' ToString uses the current culture, so the decimal separator written depends on the
        ' machine's locale.
        WriteRecord(strSection, strKey, dblValue.ToString)
    End Sub
    Public Sub WriteString(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String)
        If strValue Is Nothing Then strValue = ""
        WriteRecord(strSection, strKey, strValue)
    End Sub
    Public Sub WriteDateTime(ByVal strSection As String, ByVal strKey As String, ByVal dttDate As Date)
        Dim strDate As String = FormatNetworkDate(dttDate)
        WriteRecord(strSection, strKey, strDate)
    End Sub

    Private Sub WriteRecord(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String, Optional ByVal blnFlush As Boolean = False)
        Dim strSect As String
        Dim strKy As String

        SyncLock objINIFileLock
            ' A blank section name makes the write do nothing.
            If strSection = "" Then Return

            strSect = FindSection(strSection)
            If strSect Is Nothing Then
                strSect = strSection
                Me.dicSections.Add(strSect, New Dictionary(Of String, String))
            End If

            strKy = FindKey(strSect, strKey)
            If strKy Is Nothing Then
                strKy = strKey
                Me.dicSections(strSect).Add(strKy, strValue)
            Else
                ' The existing key is reused, so its stored casing is kept and the casing in
                ' strKey is ignored.
                Me.dicSections(strSect).Remove(strKy)
                Me.dicSections(strSect).Add(strKy, strValue)
            End If

            blnNeedFlush = True

            If blnFlush Then Me.Flush()
        End SyncLock
    End Sub

    Private Function FindSection(ByVal strSection As String) As String
        Dim x As String = Nothing
        strSection = strSection.ToLower()


        For Each s As KeyValuePair(Of String, Dictionary(Of String, String)) In Me.dicSections
            If s.Key.ToLower() = strSection Then
                x = s.Key
                Exit For
            End If
        Next

        Return x
    End Function
    Private Sub RenameSection(strOldSection As String, strNewSection As String)
        Dim SS1 As String = FindSection(strOldSection) 'find old callsign section
        Dim SortSection As Dictionary(Of String, String)


        If Not SS1 Is Nothing Then
            SortSection = Me.dicSections(SS1) 'get the section dictionary
            If SS1 = strNewSection Then 'same section, only the letter case differs
                SyncLock objINIFileLock
                    Me.dicSections.Remove(SS1)
                    Me.dicSections.Add(strNewSection, SortSection)
                    blnNeedFlush = True
                End SyncLock
                Exit Sub
            End If
            ' Values are copied into the new section, overwriting keys of the same name, and the
            ' old section is deleted afterwards. The lock is not held for the whole rename.
            For Each kvp As KeyValuePair(Of String, String) In SortSection
                WriteRecord(strNewSection, kvp.Key, kvp.Value) 'write the value in the new section
            Next
            DeleteSection(strOldSection) 'delete the existing dictionary
        End If
    End Sub
    Private Function FindKey(ByVal strSection As String, ByVal strKey As String) As String
        Dim x As String = Nothing
        strKey = strKey.ToLower()

        strSection = FindSection(strSection)
        If Not strSection Is Nothing Then
            For Each s As KeyValuePair(Of String, String) In Me.dicSections(strSection)
                If s.Key.ToLower() = strKey Then
                    x = s.Key
                    Exit For
                End If
            Next
        End If

        Return x
    End Function

    Public Sub AddCallSign(ByVal strNewCallSign As String) 'put this call sign in the .ini file and create
        'unique folders for inbox, outbox, sent and received
        If strNewCallSign <> "" Then
            ' The list is space-separated. There is no check for an existing entry, so the call
            ' sign is appended as given.
            If strCallSigns <> "" Then
                strCallSigns &= " " & strNewCallSign
            Else
                strCallSigns = strNewCallSign
            End If
            WriteString("Properties", "Call signs", strCallSigns)
            CreateCallsignFolders(strNewCallSign)
        End If
    End Sub
    Public Sub RemoveCallSign(ByVal strRemCallSign As String)   'remove this call sign from the .ini file
        ' and delete all radio and inbox and outbox folders for this call sign.
        If strRemCallSign <> "" Then
            Dim intStart As Integer
            Dim intLengthOfCallSign As Integer

            intLengthOfCallSign = strRemCallSign.Length
            ' The list is padded with a space at each end so only a whole entry matches. For
            ' "AAA BBB", removing AAA takes " AAA" and Trim drops the leftover spaces.
            intStart = (" " & strCallSigns & " ").IndexOf(" " & strRemCallSign & " ")
            If intStart < 0 Then Exit Sub  'call sign was not in the list - not sure how this could happen.
            strCallSigns = (" " & strCallSigns & " ").Remove(intStart, intLengthOfCallSign + 1)
            strCallSigns = strCallSigns.Trim()

            WriteString("Properties", "Call signs", strCallSigns)

            'now delete all directories starting with strRemCallSign
            Dim strRemoveDir As String = strExecutionDirectory & strRemCallSign & "\"
            If IO.Directory.Exists(strRemoveDir) Then
                DeleteAllSubFolders(strRemoveDir)
            End If
            DeleteSection(strRemCallSign)
        End If
    End Sub
    Public Sub ChangeCallSign(ByVal strOldCallSign As String, ByVal strNewCallSign As String)   'replace strOldCallSign with strNewCallSign
        'rename all folders to use the new call sign.  If strOldCallSign was the first or only call sign on the ini file, replace it there.
        '    so that it becomes the home call sign. 
        If strOldCallSign = "" Or strNewCallSign = "" Then Exit Sub  'no call sign
        Dim intStart As Integer
        Dim intLengthOfCallSign As Integer

        intLengthOfCallSign = strOldCallSign.Length
        intStart = (" " & strCallSigns & " ").IndexOf(" " & strOldCallSign & " ")
        If intStart < 0 Then Exit Sub  'call sign was not in the list - not sure how this could happen.
        strCallSigns = (" " & strCallSigns & " ").Remove(intStart, intLengthOfCallSign + 1)
        strCallSigns = strCallSigns.Trim()
        If strCallSigns = "" Then
            strCallSigns = strNewCallSign
        ElseIf intStart = 0 Then
            strCallSigns = strNewCallSign & " " & strCallSigns
        Else
            strCallSigns &= " " & strNewCallSign
        End If
        WriteString("Properties", "Call signs", strCallSigns)
        ' Option Compare Text makes this comparison ignore case.
        If strMyCallsign = strOldCallSign Then
            strMyCallsign = strNewCallSign
            WriteString("Properties", "Callsign", strNewCallSign)
        End If
        Dim strOldCallSignDir As String = strExecutionDirectory & strOldCallSign
        Dim strNewCallSignDir As String = strExecutionDirectory & strNewCallSign
        If Not IO.Directory.Exists(strNewCallSignDir) Then IO.Directory.CreateDirectory(strNewCallSignDir)
        If IO.Directory.Exists(strOldCallSignDir) Then
            Dim oldDirectory As New DirectoryInfo(strOldCallSignDir)
            ' Subfolders are moved one at a time. A move that fails is logged and skipped.
            For Each d As DirectoryInfo In oldDirectory.GetDirectories
                Try
                    Rename(d.FullName, strNewCallSignDir & "\" & d.Name)
                Catch
                    Exceptions("[INIFile.ChangeCallsign] " & Err.Description, True)
                End Try
            Next
        End If
        Try
            ' A non-recursive delete only succeeds on an empty folder, so leftover files or failed
            ' moves keep the old folder. The error is ignored.
            IO.Directory.Delete(strOldCallSignDir)
        Catch ex As Exception

        End Try
        RenameSection(strOldCallSign, strNewCallSign)

    End Sub

    Public Function GetPersonalFolders() As String
        ' "(null)" tells an absent or empty key apart from a real value. A value found here is
        ' moved to the call sign section, and DeleteKey writes the file at once.
        Dim strFolders As String = GetString("Folders", "Personal Folders", "(null)") 'handle a case where the Personal Folders key was previously in the wrong section and we produced bad data
        If strFolders <> "(null)" Then
            WriteString(CallsignAndQualifier, "Personal Folders", strFolders)
            DeleteKey("Folders", "Personal Folders")
        End If
        strFolders = GetString(CallsignAndQualifier, "Personal Folders", "")
        Return strFolders
    End Function

    Public Function GetGlobalFolders() As List(Of String)
        Dim strFolders As String = GetString("Properties", "Global Folders", "")
        If strFolders.EndsWith(";") Then strFolders = strFolders.Substring(0, strFolders.Length - 1)
        ' An empty setting yields a list holding one empty string, not an empty list.
        Return strFolders.Split(";"c).ToList
    End Function
    Public Sub SetGlobalFolders(lstFolders As List(Of String))
        Dim strFolders As String = ""
        ' The caller's list object itself is kept, so later changes the caller makes to it show
        ' here.
        lstGlobalFolders = lstFolders
        For Each strFolder As String In lstFolders
            ' Empty entries are skipped, and the final ";" is trimmed below.
            If strFolder <> "" Then strFolders &= strFolder & ";"
        Next
        If strFolders.EndsWith(";") Then strFolders = strFolders.Substring(0, strFolders.Length - 1)
        WriteString("Properties", "Global Folders", strFolders)
    End Sub

End Class

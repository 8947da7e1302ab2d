Option Compare Text
Option Strict Off
Imports System.IO
Public Class Autoupdate

    Public Class FileTarget
        Public strSourceFile As String
        Public strDestPath As String
        Public strDestFile As String
        Public blnOK As Boolean = False
        Public Sub New(ByVal strSrcFile As String, ByVal strDstPth As String, ByVal strDstFile As String)
            strSourceFile = strSrcFile
            strDestPath = strDstPth
            strDestFile = strDstFile
        End Sub
    End Class

    '********************************************
    '***          Public variables            ***
    '********************************************

    ' String for path for staging update files and variable to hold the file list.,

    Public strLocalPath As String ' path for staging update files.
    Public strUpdateFile As String = "" ' variable to hold the update file.
    Public blnDownloadFlag As Boolean ' download flag.
    Public blnUpdateInProgress As Boolean = False ' SELSALOR Upd protect flag

    '********************************************
    '***            Private Variables         ***
    '********************************************

    Private blnAutoupdateClosing As Boolean = False
    Private blnDownloadComplete As Boolean = False ' Flag for download status.
    Private blnDownloadError As Boolean = False ' Flag for download error.
    Private blnDoAppReset As Boolean = False ' Flag to indicate the program should restart
    Private blnAutoUpdateSuccessful As Boolean = False ' Flag to indicate that a file deploy has succeeded
    Private blnAUInibit As Boolean = False ' Flag to inhibit the autoupdater
    Private blnHTTPMode As Boolean = False ' Flag to indicate use of HTTP for transfers
    Private blnExceptionOccurred As Boolean = False ' General exception occurred flag
    Private blnProcessUpdateTestMode As Boolean = False ' Not a good way to do this - indicates we are in test mode and to ignore HF versions
    Private strAppProductName As String = Application.ProductName
    Private strAppProductVersion As String = Application.ProductVersion

    Private strAutoupdatePath As String = Path.Combine(Globals.strExecutionDirectory, "Autoupdate\")
    Private strLogPath As String = Globals.strLogsDirectory
    Private WithEvents tmrAutoupdate As System.Timers.Timer


    Private objAutoupdateProgress As AutoupdateProgress = Nothing

    Private intAutoupdateTimerInteval As Integer = 5
    Private intAutoupdateInterval As Integer = 180 * 360
    Private intAutoupdateErrInterval As Integer = 60 * 60
    Private intInitialAutoupdateCheck As Integer = 10
    Private intAutoupdateConnectionAttempts As Integer = 5
    Private dttNextAutoupdateCheck As DateTime = DateTime.UtcNow.AddSeconds(intInitialAutoupdateCheck)


    Public Sub New(Optional ByVal blnInhibitAutoupdate As Boolean = False)

        blnAUInibit = blnInhibitAutoupdate

        'Start the timer that peridically checks for updates
        tmrAutoupdate = New System.Timers.Timer()
        tmrAutoupdate.AutoReset = True

        tmrAutoupdate.Interval = intAutoupdateTimerInteval * 1000
        tmrAutoupdate.Start()

        Try
            If Not Directory.Exists(strLogPath) Then Directory.CreateDirectory(strLogPath)

        Catch
            Globals.Exceptions("Autoupdate.Constructor exception accessing logs folder: " & Err.Description, True)

        End Try

    End Sub

    Public Sub SetAutoudateCheckInterval(intSeconds As Integer)

        dttNextAutoupdateCheck = DateTime.UtcNow.AddSeconds(intSeconds)

    End Sub

    Public Sub Close()

        tmrAutoupdate.Stop()
        blnAutoupdateClosing = True

        If objAutoupdateProgress IsNot Nothing Then
            Try
                objAutoupdateProgress.Close()
            Catch
            End Try
            objAutoupdateProgress = Nothing
        End If

    End Sub

    Public Function GetBytes(strText As String) As Byte()

        ' Converts a string to a byte array
        '
        Dim bytChar(strText.Length - 1) As Byte

        For n As Integer = 0 To bytChar.Length - 1
            bytChar(n) = Asc(strText.Substring(n, 1))
        Next

        Return bytChar

    End Function

    Private Sub AutoupdateTimerEvent(s As Object, e As System.Timers.ElapsedEventArgs) Handles tmrAutoupdate.Elapsed

        ' Called by the timer - a good interval for the timer would be every 6 hours.
        ' This timer would enable the timer to go off more often.

        If DateTime.Compare(DateTime.UtcNow, dttNextAutoupdateCheck) < 0 Or blnSatPhoneMode Then Exit Sub

        tmrAutoupdate.Stop() ' Stop the timer so it doesn't fire while the checks below are running.
        If Not Globals.objSELSALORInterop.HaveInternetConnection("Autoupdate", False) Then
            If Not blnAutoupdateClosing Then tmrAutoupdate.Start()
            Exit Sub
        End If
        If strCurrentSession <> "" Then ' Do not do autoupdates during a session
            If Not blnAutoupdateClosing Then tmrAutoupdate.Start()
            Exit Sub
        End If

        tmrAutoupdate.Stop() ' Stop the timer so it doesn't fire while the update is running.
        SetAutoudateCheckInterval(intAutoupdateInterval) ' set standard interval
        blnExceptionOccurred = False

        ' Get the local path.

        strLocalPath = strAutoupdatePath

        ' Set class variables
        blnDownloadFlag = False ' download flag.
        strUpdateFile = ""
        blnHTTPMode = True
        WriteAutoupdateLog("[Autoupdate] Start Check")

        If blnAutoupdateClosing Then Exit Sub

        CleanupAutoupdate(strLocalPath)

        If (Not blnAUInibit Or blnAutoupdateTest Or blnAutoupdateForce) And Not blnAutoUpdateSuccessful Then

            strUpdateFile = CheckForUpdateFile(strAppProductName, strAppProductVersion, blnHTTPMode) ' Check for update file.

            If strUpdateFile <> "" Then

                Try

                    objAutoupdateProgress = New AutoupdateProgress
                    objAutoupdateProgress.Show(Globals.objMain)
                    AutoupdateStatus("Initializing update")

                    Catch

                End Try

                '**************************
                ' Kick the thread off
                '**************************
                Globals.thrUpdate = New System.Threading.Thread(AddressOf PerformUpdate)
                blnUpdateInProgress = True
                Globals.thrUpdate.Start()

                While blnUpdateInProgress = True

                    System.Threading.Thread.Sleep(50)
                    Application.DoEvents()

                End While

            End If

        End If

        If blnAutoUpdateSuccessful Then
            AutoupdateStatus("Autoupdate successful")

            ' clear the HF index download flag
            objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "Need HF Indices", True)
            objINIFile.Flush()

            ' Clear the AU test or force flags from the INI file
            If Globals.blnAutoupdateForce Then
                ClearTestAutoupdateINI(Path.Combine(Globals.strExecutionDirectory, strAppProductName) & ".ini")
                Globals.blnAutoupdateForce = False
            End If

        End If

        AutoupdateStatus("Removing temp files")
        CleanupAutoupdate(strLocalPath)

        WriteAutoupdateLog("[Autoupdate] Autoupdate check is finished")

        If blnDoAppReset Then
            ' Remove the Tortatra progress form to make sure we don't keep it up during restart.
            ' It is in the VB.NET sort of "thread safe way
            AutoupdateStatus("Restarting Tortatra Express")
            Threading.Thread.Sleep(1000)

            If objAutoupdateProgress IsNot Nothing Then
                Try
                    objAutoupdateProgress.Close()
                Catch
                End Try
                objAutoupdateProgress = Nothing
                Threading.Thread.Sleep(200)
            End If


            Globals.blnAutoupdateRestart = True


        End If

        If Not blnAutoUpdateSuccessful And Not blnAutoupdateClosing Then
            If blnExceptionOccurred Then
                SetAutoudateCheckInterval(intAutoupdateErrInterval)
            Else
                SetAutoudateCheckInterval(intAutoupdateInterval)
            End If
            tmrAutoupdate.Start()

        End If

    End Sub

    Private Sub PerformUpdate()

        Dim strBlame As String = "Starting"

        Try

            ' Be sure the autoupdate directory exists.

            strBlame = "Check directory"

            If Not Directory.Exists(strLocalPath) Then Directory.CreateDirectory(strLocalPath)

            strBlame = "Download update file"
            AutoupdateStatus("Downloading update files")

            ' Download the update files to local disk.
            If blnHTTPMode Then
                blnDownloadFlag = DownloadFileHTTP(blnProcessUpdateTestMode, strUpdateFile, strLocalPath)
            End If

            If blnDownloadFlag Then

                If Not blnAutoupdateClosing Then
                    strBlame = "Decompress update"
                    AutoupdateStatus("Decompressing update")
                    UnzipFile(Path.Combine(strLocalPath, strUpdateFile))
                End If

                If Not blnAutoupdateClosing Then
                    strBlame = "Install new files"
                    AutoupdateStatus("Updating files")
                    blnAutoUpdateSuccessful = UpdateTargetFiles(Globals.strExecutionDirectory, strLocalPath) ' Copy the files to their proper location.
                End If

            End If

        Catch ex As Exception

            WriteAutoupdateLog("PerformUpdate exception: (" & strBlame & ") " & ex.Message)
            AutoupdateStatus("Error: See log file")

        End Try
        Globals.thrUpdate = Nothing
        blnUpdateInProgress = False

    End Sub

    Private Function CheckForUpdateFile(strAppName As String, strAppVersion As String, Optional blnUseHTTP As Boolean = True) As String

        Dim strUpdateFile As String = ""

        blnProcessUpdateTestMode = False
        strUpdateFile = CheckForUpdateFileWork(False, strAppName, strAppVersion, blnUseHTTP)

        If strUpdateFile = "" And Globals.blnAutoupdateTest Then
            ' If in test mode and there is no normal update, try to get a test update
            blnProcessUpdateTestMode = True
            strUpdateFile = CheckForUpdateFileWork(True, strAppName, strAppVersion, blnUseHTTP)
        End If


        If strUpdateFile <> "" Then ' Continue with autoupdate, we have a newer version.

            ' Extract the version of the AU file.

            Globals.strNewAUVersion = ExtractUpdateVersion(strUpdateFile)

            If Not Globals.blnAutoupdateNoPrompt Then
                ' Don't prompt when running in test mode

                ' Put up info about updating.

                Globals.objMain.Invoke(New MethodInvoker(Sub()
                    If Globals.objMain.WindowState = FormWindowState.Minimized Then
                        Globals.objMain.WindowState = FormWindowState.Normal
                    End If

                    Globals.blnAbortAU = True
                    Globals.objMain.Enabled = False

                    Dim frmUpdatePrompt As New DialogAutoupdate
                    frmUpdatePrompt.ShowDialog()

                    Globals.objMain.Enabled = True
                End Sub))

                If Globals.blnAbortAU Then
                    WriteAutoupdateLog("[Autoupdate] Cancelled by User")
                    Globals.thrUpdate = Nothing
                    Return ""
                End If

            End If

            WriteAutoupdateLog("[Autoupdate] Updating to version: " & strUpdateFile)
            blnDoAppReset = False

        Else

            WriteAutoupdateLog("[Autoupdate] No appropriate update found")

        End If

        Return strUpdateFile

    End Function

    Private Function CheckForUpdateFileWork(blnTestMode As Boolean, strAppName As String, strAppVersion As String, Optional blnUseHTTP As Boolean = True) As String

        Dim strBestCandidate As String = ""
        Dim strVersion As String() ' array to hold file name parts.
        Dim strBestCandidateVersion As String = "0.0.0.0"
        Dim strBestCandidateAppVersion As String = "0.0.0.0"
        Dim UpdateNames As List(Of String) = Nothing

        ' If the mode is test mode, then we need to look for the appropriate test file
        '

        WriteAutoupdateLog("[AutoUpdate] Fetch inforation for: " & strAppName & " from " & objSELSALORInterop.GetAutoupdateURL(blnTestMode))

        If blnTestMode Then WriteAutoupdateLog("[AutoUpdate] Autoupdate Test is set")
        If Globals.blnAutoupdateForce Then WriteAutoupdateLog("[AutoUpdate] Autoupdate Force is set")

        UpdateNames = objSELSALORInterop.GetAutoupdateFileList(blnTestMode)

        If UpdateNames Is Nothing OrElse UpdateNames.Count = 0 Then

            WriteAutoupdateLog("Unable to get list of available updates: " & objSELSALORInterop.LastError())
            Return ""

        End If

        WriteAutoupdateLog("Current " & strAppName & " version is " & strAppVersion)

        For Each strLine As String In UpdateNames

            If (strLine.ToLower.StartsWith(strAppName.ToLower) And strLine.ToLower.Contains(".zip")) Then

                ' This is the correct type of file, see if it's a higher version.
                strVersion = GetAutoupdateVersionInfo(strLine) ' strVersion(0) = application version, (1) = update version

                If CompareVersions(strVersion(0), strVersion(0)) = 0 And CompareVersions(strVersion(1), strVersion(1)) = 0 _
                    And CompareVersions(strAppVersion, strVersion(0)) >= 0 And (CompareVersions(strVersion(1), strAppVersion) > 0 Or Globals.blnAutoupdateForce) _
                    And CompareVersions(strVersion(1), strBestCandidateVersion) >= 0 And CompareVersions(strVersion(0), strBestCandidateAppVersion) >= 0 Then

                    strBestCandidate = strLine
                    strBestCandidateAppVersion = strVersion(0)
                    strBestCandidateVersion = strVersion(1)

                End If

            End If

        Next

        Return strBestCandidate

    End Function

    Private Function Parse(strIn As String, strAppName As String) As String

        strIn = StripComment(strIn)

        If strIn.StartsWith(strAppName) And strIn.ToLower.Contains(".zip") Then
            Return strIn
        End If
        Return ""

    End Function

    Private Function StripComment(strIn As String) As String

        Dim intPosition As Integer

        intPosition = strIn.IndexOf(";")

        If intPosition >= 0 Then
            strIn = strIn.Substring(0, intPosition)
        End If

        Return strIn.Trim()

    End Function

    Private Function DownloadFileHTTP(blnTestMode As Boolean, strRemoteFile As String, strLocalPath As String) As Boolean

        Dim strDownloadError As String = objSELSALORInterop.DownloadUpdateFile(blnTestMode, strRemoteFile, strLocalPath, strRemoteFile)

        If strDownloadError <> "" Then
            WriteAutoupdateLog("Error downloading update file: " & strDownloadError)
            Return False
        End If

        WriteAutoupdateLog("Download of " & strRemoteFile & " successful.")
        Return True

    End Function

    Private Function UpdateTargetFiles(strAppPath As String, strSourcePath As String) As Boolean

        Dim colFiles As New List(Of FileTarget)
        Dim strTarget() As String = Nothing
        Dim strLine As String
        Dim strFile As String
        Dim blnFailed As Boolean = False
        Dim blnDoRestart As Boolean = False

        Try

            Try

                strTarget = File.ReadAllLines(Path.Combine(strSourcePath, "Target.dat"))

            Catch ex As Exception

                WriteAutoupdateLog("[Autoupdate.UpdateTargetFile 1] EXCEPTION: " & ex.Message)
                Return False

            End Try

            ' Make file target list
            '
            '
            For Each strLine In strTarget

                strLine = StripComment(strLine)

                If strLine.Length = 0 Then
                    Continue For ' Skip comment lines

                ElseIf strLine.ToLower.Contains("<restart>") Then
                    blnDoRestart = True

                Else

                    Dim strPosition() As String = strLine.Split("?")

                    If strPosition.Length <> 2 Then

                        ' trouble - exit now
                        WriteAutoupdateLog("[Autoupdate.UpdateTargetFile] EXCEPTION: Bad file line: " & strLine)
                        Return False

                    End If

                    strFile = Path.Combine(strSourcePath, strPosition(0))

                    If Not File.Exists(strFile) Then
                        WriteAutoupdateLog("[Autoupdate.UpdateTargetFile] EXCEPTION: Source file not in archive: " & strFile)
                        Return False
                    End If

                    ' Make sure the file attributes allow copy


                    File.SetAttributes(strFile, FileAttributes.Normal)


                    ' Make a list of the files to copy
                    colFiles.Add(New FileTarget(strFile, Path.Combine(strAppPath, strPosition(1)), Path.Combine(Path.Combine(strAppPath, strPosition(1)), strPosition(0))))

                    WriteAutoupdateLog("[Autoupdate.UpdateTargetFile] Queuing update for: " & Path.Combine(Path.Combine(strAppPath, strPosition(1)), strPosition(0)))

                End If

            Next

            ' Remove files which would interfere with the deployment
            '
            For Each ft As FileTarget In colFiles
                Try

                    If File.Exists(ft.strDestFile & ".old") Then
                        File.SetAttributes(ft.strDestFile & ".old", FileAttributes.Normal)
                        File.Delete(ft.strDestFile & ".old")
                    End If

                Catch ex As Exception

                    WriteAutoupdateLog("[Autoupdate.UpdateTargetFile 2] EXCEPTION: " & ex.Message)
                    Return False

                End Try

            Next

            ' Move files away that we are going to update
            '
            ' It has already been cleared that the .old files do not exist, and the
            ' new file can be safely moved as long as those files are moved out of the way in a batch
            ' followed by copying the new files, as the move will succeed but the copy will fail!

            For Each ft As FileTarget In colFiles

                Try

                    ' Make sure the destination paths are all there.

                    If Not Directory.Exists(ft.strDestPath) Then Directory.CreateDirectory(ft.strDestPath)


                    If File.Exists(ft.strDestFile) Then
                        File.Move(ft.strDestFile, ft.strDestFile & ".old")
                        ft.blnOK = True
                    End If

                Catch ex As Exception

                    WriteAutoupdateLog("[Autoupdate.UpdateTargetFile 3] EXCEPTION: " & ex.Message)
                    blnFailed = True
                    Exit For

                End Try

            Next

            ' Copy the files to update their location
            '
            ' Send en masse, followed by cleanup.

            If Not blnFailed Then

                For Each ft As FileTarget In colFiles
                    Try

                        File.SetAttributes(ft.strSourceFile, FileAttributes.Normal)
                        File.Copy(ft.strSourceFile, ft.strDestFile)
                        ft.blnOK = True
                        WriteAutoupdateLog("[Autoupdate.UpdateTargetFile] File successfully deployed:  " & ft.strDestFile)

                    Catch ex As Exception

                        WriteAutoupdateLog("[Autoupdate.UpdateTargetFile 4] EXCEPTION: " & ex.Message)
                        blnFailed = True
                        Exit For

                    End Try
                Next

            End If

            ' If failed, then put the .old files back
            '
            '
            If blnFailed = True Then

                WriteAutoupdateLog("[Autoupdate.UpdateTargetFile] Deployment failed.  Attempting to restore original files")

                For Each f As FileTarget In colFiles

                    If f.blnOK Then
                        Try

                            If File.Exists(f.strDestFile) Then
                                File.SetAttributes(f.strDestFile, FileAttributes.Normal)
                                File.Delete(f.strDestFile)
                            End If
                            If File.Exists(f.strDestFile & ".old") Then
                                File.Move(f.strDestFile & ".old", f.strDestFile)
                                WriteAutoupdateLog("[Autoupdate.UpdateTargetFile] File restored: " & f.strDestFile)
                            End If

                        Catch ex As Exception

                            WriteAutoupdateLog("[Autoupdate.UpdateTargetFile 5] Recovery attempt error - EXCEPTION: " & ex.Message)
                        End Try
                    End If

                Next

            End If

        Catch ex As Exception

            WriteAutoupdateLog("[Autoupdate.UpdateTargetFile end] Exception : " & ex.Message)

        End Try

        blnDoAppReset = blnDoRestart And Not blnFailed

        Return Not blnFailed

    End Function

    Private Function ExtractUpdateVersion(strFileName As String) As String

        Dim strFileParts() As String
        Dim strTemp As String

        If strFileName.IndexOf("|") > 0 Then strFileName = strFileName.Substring(0, strFileName.IndexOf("|"))

        ' Remove the trailing .zip

        strTemp = strFileName.Substring(0, strFileName.Length - 4)
        strFileParts = strTemp.Split("_")
        If strFileParts.Count < 3 Or strFileParts.Count > 4 Then Return ""

        ' Replace dashes with periods in the version and return it.
        Return strFileParts(strFileParts.Count - 1).Replace("-"c, "."c)

    End Function

    Private Function CompareVersions(strVersionA As String, strVersionB As String) As Integer

        Dim strVA() As String = strVersionA.Split(".")
        Dim strVB() As String = strVersionB.Split(".")

        ' Returns -1 if A < B, 0 if A = B, 1 if A > B. Returns 2 on Error

        If strVA.Length <> 4 Or strVB.Length <> 4 Then Return 2

        Try
            Dim intItem As Integer
            For intItem = 0 To strVA.Length - 1

                If CInt(strVA(intItem)) < CInt(strVB(intItem)) Then
                    Return -1
                End If
                If CInt(strVA(intItem)) > CInt(strVB(intItem)) Then
                    Return 1
                End If

            Next
        Catch
            Return 2
        End Try

        Return 0

    End Function

    Private Function TimestampEx() As String

        TimestampEx = Format(DateTime.UtcNow, "yyyy\/MM\/dd HH\:mm\:ss")

    End Function

    Private Function GetAutoupdateVersionInfo(strFile As String) As String()

        ' Returns array of versions from the file contained within strFile.  This is only accurate
        ' if the file name is a correctly formatted SOLRITRA Express file containing version information.
        '
        ' Returns array {Application_version, update_version}

        Dim strFileName As String
        Dim strFileNameParts() As String
        Dim strAppVersion_Update() As String = New String() {"", "0.0.0.0"}

        ' Strip off unwanted text
        Dim nPos As Integer = strFile.IndexOf("|")
        If nPos > 0 Then
            strFile = strFile.Substring(0, nPos)
        End If

        strFileName = Path.GetFileNameWithoutExtension(strFile)
        strFileNameParts = strFileName.Split("_")

        If Not strFileNameParts.Length < 3 Then

            If strFileNameParts.Length = 4 Then
                strFileNameParts(1) = strFileNameParts(2)
                strFileNameParts(2) = strFileNameParts(3)
            End If

            strAppVersion_Update(0) = strFileNameParts(1).Trim().Replace("-"c, "."c)
            strAppVersion_Update(1) = strFileNameParts(2).Trim().Replace("-"c, "."c)

        End If

        Return strAppVersion_Update

    End Function

    Private Sub UnzipFile(strFile As String)

        ' This routine decompresses strFile into the same directory, with directory flattening.

        Dim zip As New Ionic.Zip.ZipFile(strFile)

        Try
            zip.FlattenFoldersOnExtract = True
            zip.ExtractAll(Path.GetDirectoryName(strFile), Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
        Finally
            zip.Dispose()
        End Try

    End Sub

    Private Sub WriteAutoupdateLog(strData As String)

        Try

            ' Write a line of data to the autoupdate log file

            File.AppendAllText(strLogsDirectory & "\" & strAppProductName & " Autoupdate" & " " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log",
                               TimestampEx() & "  " & strData & vbCrLf)

        Catch ex As Exception

            Exceptions("WriteAutoupdateLog exception: " & Err.Description, True)

        End Try

    End Sub

    Private Sub ClearTestAutoupdateINI(strIniFilePath As String)

        objINIFile.DeleteKey("Main", "Force Autoupdate")

    End Sub

    ' Remove all files in strPath and the directory itself
    ' Cleans the directory up in preparation for next time. 
    '
    Sub CleanupAutoupdate(ByVal strPath As String)

        If Not Directory.Exists(strPath) Then Exit Sub

        Try

            For Each strFile As String In Directory.GetFiles(strPath, "*.*", SearchOption.AllDirectories)
                File.SetAttributes(strFile, FileAttributes.Normal)
                File.Delete(strFile)
            Next

            My.Computer.FileSystem.DeleteDirectory(strPath, FileIO.DeleteDirectoryOption.DeleteAllContents)

        Catch ex As Exception

            WriteAutoupdateLog("[Autoupdate] Directory cleanup EXCEPTION: " & ex.Message)

        End Try

    End Sub

    ' Update the Autoupdate progress.
    '
    Private Sub AutoupdateStatus(ByVal strStatus As String)

        If Me.objAutoupdateProgress Is Nothing Then Exit Sub
        Try
            Me.objAutoupdateProgress.txtProgress.Text = strStatus
            Me.objAutoupdateProgress.Invalidate()
            Me.objAutoupdateProgress.Update()

        Catch

        End Try

        Threading.Thread.Sleep(100)

    End Sub


End Class

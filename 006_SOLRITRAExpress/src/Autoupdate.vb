Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net.Sockets
Imports System.ComponentModel
Imports System.Threading
Imports System.Timers
Imports System.IO.Compression
Imports Ionic.Zip

' MODULE NAME    : Autoupdate.vb

Public Class Autoupdate
    Private blnAutoupdateClosing As Boolean = False     ' True if autoupdate is being closed
    Private blnDownloadComplete As Boolean = False
    Private blnDownloadError As Boolean = False
    Private blnDoAppReset As Boolean = False            ' True if main application should be reset
    Private blnAutoUpdateSuccessful As Boolean = False  ' Set true on successful update so we won't try to update again
    Private blnAUInibit As Boolean = False              ' Set True if autoupdates have been inhibited
    Private blnHTTPMode As Boolean = False              ' False if FTP mode, True if HTTP mode
    Private blnExceptionOccurred As Boolean = False     ' Set on encountering an exception
    Private blnProcessUpdateTestMode As Boolean = False ' True if process update in test mode

    Private strAppProductName As String = Application.ProductName       ' Application product name
    Private strAppProductVersion As String = Application.ProductVersion  ' Application product version
    Private strAutoupdatePath As String = Path.Combine(strExecutionDirectory, "Autoupdate\") ' Path of autoupdate files
    Private strLogPath As String = strLogsDirectory        ' Path to Autoupdate log file

    Private objAutoupdateProgress As FormsUpdateProgress = Nothing    ' AutoUpdate progress window

    Private intAutoupdateTimerInteval As Integer = 5    ' Autoupdate timer interval in seconds
    Private intAutoupdateTestInterval As Integer = 28800 ' Autoupdate Test interval (How often to check if an autoupdate is available in seconds)
    Private intAutoupdateInterval As Integer = 43200    ' Autoupdate interval in seconds (12 Hours)
    Private intAutoupdateErrInterval As Integer = 3600  ' interval on error (1 hour)
    Private intInitialAutoupdateCheck As Integer = 10   ' Seconds before first check
    Private intAutoupdateConnectionAttempts As Integer = 5  ' Number of times to attempt to connect
    Private dttNextAutoupdateCheck As Date = DateTime.UtcNow.AddSeconds(intInitialAutoupdateCheck) ' Next time we should check for an autoupdate
    Private WithEvents tmrAutoupdate As System.Timers.Timer ' Timer for doing periodic autoupdate check
    Private intTimerEventActive As Integer = 0          ' 1 while a timer event is being processed

    Public strLocalPath As String                   ' Local holding directory for the update
    Public strUpdateFile As String = ""             ' Name of the update file
    Public blnDownloadFlag As Boolean               ' True if download succeeded
    Public blnUpdateInProgress As Boolean = False   ' True while the update thread is running

    ''' <summary>
    ''' Set the interval before checking for an autoupdate
    ''' </summary>
    ''' <param name="intSeconds">Interval is seconds</param>
    ''' <remarks></remarks>
    Public Sub SetAutoudateCheckInterval(ByVal intSeconds As Integer)
        dttNextAutoupdateCheck = DateTime.UtcNow.AddSeconds(intSeconds)
    End Sub

    ''' <summary>
    ''' Get the normal time interval between autoupdate cehcks
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetNormalAutoupdateInterval() As Integer
        If blnAutoupdateTest Then
            Return intAutoupdateTestInterval
        Else
            Return intAutoupdateInterval
        End If
    End Function

    ''' <summary>
    ''' Constructor for Autoupdate class
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(Optional blnInhibitAutoupdate As Boolean = False)

        blnAUInibit = blnInhibitAutoupdate

        tmrAutoupdate = New System.Timers.Timer
        tmrAutoupdate.AutoReset = True
        tmrAutoupdate.Interval = intAutoupdateTimerInteval * 1000
        tmrAutoupdate.Start()

        Try
            ' See if the logging directory exists
            If Not System.IO.Directory.Exists(strLogPath) Then
                ' no, create it
                System.IO.Directory.CreateDirectory(strLogPath)
            End If
        Catch ex As Exception
            Exceptions("Autoupdate.Constructor exception accessing logs folder: " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' This should be called on closeout 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close()
        blnAutoupdateClosing = True
        If Not tmrAutoupdate Is Nothing Then
            Try
                tmrAutoupdate.Close()
            Catch ex As Exception
            End Try
        End If

        SafeAutoupdateProgressInvoke(Sub() objAutoupdateProgress.Close())
        objAutoupdateProgress = Nothing
    End Sub

    ''' <summary>
    ''' Convert a string to a byte array of the ASCII characters
    ''' </summary>
    ''' <param name="strText">Reply text to convert</param>
    ''' <returns>An array of bytes contg ASCII code for each character in the text</returns>
    ''' <remarks></remarks>
    Public Function GetBytes(ByVal strText As String) As Byte()
        ' Convert cleaned string to byte() array ASCII characters
        Dim byteBlock(strText.Length - 1) As Byte
        For intI As Integer = 0 To byteBlock.Length - 1
            byteBlock(intI) = Asc(strText.Substring(intI, 1))
        Next

        Return byteBlock

    End Function

    ''' <summary>
    ''' Function to handle Autoupdate timer events
    ''' </summary>
    ''' <param name="s">Not used - For standard event format</param>
    ''' <param name="e">Not used - For standard event format</param>
    ''' <remarks></remarks>
    Private Sub AutoupdateTimerEvent(ByVal s As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrAutoupdate.Elapsed

        ' Only one timer event is processed at a time
        If Interlocked.CompareExchange(intTimerEventActive, 1, 0) <> 0 Then Exit Sub
        Try

        ' Don't do anything if closing
        If blnAutoupdateClosing Then Exit Sub
        If blnProgramClosing Then Exit Sub

        ' If it is not yet time for a check or in Satphone mode, don't start a poll
        If Date.UtcNow < dttNextAutoupdateCheck Or blnSatPhoneMode Then Exit Sub
        ' If no internet connection exists (usually true in Satphone mode), don't start a poll
        If Not objSELSALORInterop.HaveInternetConnection("Autoupdate", False) Then Exit Sub
        ' If in a session, don't start a poll
        If strCurrentSession <> "" Then Exit Sub
        ' If closing, don't start a poll
        If blnAutoupdateClosing Then Exit Sub
        If blnProgramClosing Then Exit Sub

        ' Stop the timer so it doesn't re-trigger before we're finished processing
        Try
            tmrAutoupdate.Stop()
        Catch
        End Try

        ' Set next check interval
        SetAutoudateCheckInterval(GetNormalAutoupdateInterval())

        blnExceptionOccurred = False
        strLocalPath = strAutoupdatePath
        blnDownloadFlag = False ' Initialize success/failure flag
        strUpdateFile = "" ' Make sure update name initialized
        blnHTTPMode = True  'always HTTP mode

        WriteAutoupdateLog("[Autoupdate] Start Check")

        ' If Autoupdate timer is running and we get a timer event while closing, we bail
        If blnAutoupdateClosing Then Exit Sub
        If blnProgramClosing Then Exit Sub

        ' Check to see if there are folders of the right name. if there are, delete them
        CleanupAutoupdate(strLocalPath)

        ' If autoupdates inhibited (and not in test or forced mode) or if we already succeeded,  
        ' don't do it again so we don't get in a update/restart loop
        If (Not blnAUInibit Or blnAutoupdateTest Or blnAutoupdateForce) And Not blnAutoUpdateSuccessful Then

            ' Check whether there is a new version, return name, and prompt operator 
            strUpdateFile = CheckForUpdateFile(strAppProductName, strAppProductVersion, blnHTTPMode)
            If Not strUpdateFile = "" Then ' If there is a new version

                ' Don't do anything if closing
                If blnAutoupdateClosing Then Exit Sub
                If blnProgramClosing Then Exit Sub

                Try
                    SafeMainInvoke(Sub()
                                       ' Don't do anything if closing
                                       If blnAutoupdateClosing Then Exit Sub
                                       If blnProgramClosing Then Exit Sub

                                       ' instantiate Autoupdate progress window
                                       If objAutoupdateProgress Is Nothing OrElse
                                       objAutoupdateProgress.IsDisposed Then
                                           objAutoupdateProgress = New FormsUpdateProgress
                                       End If

                                       ' Show progress form
                                       objAutoupdateProgress.Show(objMain)
                                   End Sub)

                    AutoupdateStatus("Initializing update")
                Catch
                End Try

                ' Start actual update download in its own thread
                thrUpdate = New Thread(AddressOf PerformUpdate)
                thrUpdate.IsBackground = True
                blnUpdateInProgress = True
                thrUpdate.Start()

                Do While blnUpdateInProgress
                    System.Threading.Thread.Sleep(50)
                    Application.DoEvents()
                Loop

            End If

        End If

        ' If the update was successful, flag that HF indices are needed
        If blnAutoUpdateSuccessful Then
            AutoupdateStatus("Autoupdate successful")
            objINIFile.WriteBoolean(CallsignAndQualifier(), "Need HF Indices", True)
            objINIFile.Flush()

            ' If we ran the autoupdate in forced mode, clear the settings
            If blnAutoupdateForce Then
                ClearTestAutoupdateINI(Path.Combine(strExecutionDirectory, strAppProductName) & ".ini")
                blnAutoupdateForce = False
            End If

        End If

        AutoupdateStatus("Removing temp files")
        CleanupAutoupdate(strLocalPath)

        WriteAutoupdateLog("[Autoupdate] Autoupdate check is finished")

        If blnDoAppReset Then
            ' Exit
            AutoupdateStatus("Restarting Tortatra Express")
            Threading.Thread.Sleep(1000)
            If Not objAutoupdateProgress Is Nothing Then
                ' Close the autoupdate form
                SafeAutoupdateProgressInvoke(Sub() objAutoupdateProgress.Close())
                objAutoupdateProgress = Nothing

                ' Wait for message loop to run down
                System.Threading.Thread.Sleep(200)
            End If

            blnAutoupdateRestart = True
        End If

        ' Stert the autoutpdate timer again
        ' We stopped it before calling the update and now we need to restart if autoupdates are not inhibited
        ' and if we didn't already succeed
        If blnAutoUpdateSuccessful = False And blnAutoupdateClosing = False Then
            ' Set whether to use error interval or Normal interval
            If blnExceptionOccurred Then
                SetAutoudateCheckInterval(intAutoupdateErrInterval)
            Else
                SetAutoudateCheckInterval(GetNormalAutoupdateInterval())
            End If
            If Not blnAutoupdateClosing AndAlso Not blnProgramClosing Then
                tmrAutoupdate.Start()

            End If

        End If

        Finally
            Interlocked.Exchange(intTimerEventActive, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Function to download the update found, decompress it into our holding directory and install it
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PerformUpdate()
        Dim strUpdatePhase As String = "Starting"
        Try

            ' Open our target temp folder
            strUpdatePhase = "Check directory"
            If Not System.IO.Directory.Exists(strLocalPath) Then
                System.IO.Directory.CreateDirectory(strLocalPath)
            End If

            ' Get the new file
            strUpdatePhase = "Download update file"

            AutoupdateStatus("Downloading update files")
            If blnHTTPMode Then
                ' Download the file
                blnDownloadFlag = DownloadFileHTTP(blnProcessUpdateTestMode, strUpdateFile, strLocalPath)
            End If

            If blnDownloadFlag Then

                If blnAutoupdateClosing = False Then
                    strUpdatePhase = "Decompress update"
                    AutoupdateStatus("Decompressing update")
                    UnzipFile(Path.Combine(strLocalPath, strUpdateFile))
                End If

                If blnAutoupdateClosing = False Then
                    strUpdatePhase = "Install new files"
                    AutoupdateStatus("Updating files")
                    blnAutoUpdateSuccessful = UpdateTargetFiles(strExecutionDirectory, strLocalPath)
                End If

            End If

        Catch ex As Exception
            WriteAutoupdateLog("PerformUpdate exception: (" & strUpdatePhase & ") " & ex.Message)
            AutoupdateStatus("Error: See log file")
        End Try
        If Not blnAutoUpdateSuccessful Then blnDoAppReset = False
        thrUpdate = Nothing
        blnUpdateInProgress = False
    End Sub

    ''' <summary>
    ''' Function to check for the availability of a new application version from the server and if one is available, prompt the 
    ''' Operator asking whether the Operator wants to do the update
    ''' </summary>
    ''' <param name="strAppName">Name of the application</param>
    ''' <param name="strAppVersion">Version of the application</param>
    ''' <returns>Returns the name of the update archive if update available and requested else an empty string</returns>
    ''' <remarks></remarks>
    Private Function CheckForUpdateFile(ByVal strAppName As String, ByVal strAppVersion As String, Optional ByVal blnUseHTTP As Boolean = True) As String
        Dim strUpdateFileName As String

        ' Start by checking for a live update
        blnProcessUpdateTestMode = False
        strUpdateFileName = CheckForUpdateFileWork(False, strAppName, strAppVersion, blnUseHTTP)

        ' If no live updates available and Autoupdate test mode is set
        ' Then check for test mode update
        If strUpdateFileName = "" Then
            If blnAutoupdateTest Then
                blnProcessUpdateTestMode = True
                strUpdateFileName = CheckForUpdateFileWork(True, strAppName, strAppVersion, blnUseHTTP)
            End If
        End If

        If Not strUpdateFileName = "" Then
            strNewAUVersion = ExtractUpdateVersion(strUpdateFileName)
            ' Don't do anything if closing
            If blnAutoupdateClosing Then Return ""
            If blnProgramClosing Then Return ""

            ' If the current version is outdated and no prompt flag, prompt operator whether to upgrade application
            If blnAutoupdateNoPrompt = False Then
                blnAbortAU = True
                SafeMainInvoke(Sub()
                                   If objMain.WindowState = FormWindowState.Minimized Then
                                       objMain.WindowState = FormWindowState.Normal
                                   End If

                                   objMain.Enabled = False
                                   Try
                                       Using objAutoupdateDialog As New DialogAutoupdate
                                           objAutoupdateDialog.ShowDialog(objMain)
                                       End Using
                                   Finally
                                       If Not objMain Is Nothing AndAlso Not objMain.IsDisposed Then
                                           objMain.Enabled = True
                                       End If
                                   End Try
                               End Sub)
                If blnAbortAU Then
                    WriteAutoupdateLog("[Autoupdate] Cancelled by User")
                    thrUpdate = Nothing
                    Return ""
                End If
            End If

            WriteAutoupdateLog("[Autoupdate] Updating to version: " & strUpdateFileName)
            ' we need to either create a new session folder or we'll be wrecking an existing one
            blnDoAppReset = True

        Else
            WriteAutoupdateLog("[Autoupdate] No appropriate update found")
        End If

        Return strUpdateFileName
    End Function

    Private Sub SafeMainInvoke(ByVal action As Action)
        Try
            If action Is Nothing Then Exit Sub
            If objMain Is Nothing OrElse objMain.IsDisposed _
            OrElse objMain.Disposing OrElse Not objMain.IsHandleCreated Then
                Exit Sub
            End If

            If objMain.InvokeRequired Then
                objMain.Invoke(New MethodInvoker(Sub()
                                                     Try
                                                         If objMain Is Nothing OrElse objMain.IsDisposed _
                                                         OrElse objMain.Disposing OrElse Not objMain.IsHandleCreated Then
                                                             Exit Sub
                                                         End If
                                                         action.Invoke()
                                                     Catch
                                                     End Try
                                                 End Sub))
            Else
                action.Invoke()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Worker function to look for a new file on the server
    ''' </summary>
    ''' <param name="blnTestMode">True if checking for test-mode update</param>
    ''' <param name="strAppName">Name of application</param>
    ''' <param name="strAppVersion">Application version string</param>
    ''' <param name="blnUseHTTP">True if using HTTP transfers instead of FTP (Legacy)</param>
    ''' <returns>File name if one is available else empty string</returns>
    ''' <remarks></remarks>
    Private Function CheckForUpdateFileWork(blnTestMode As Boolean, ByVal strAppName As String, ByVal strAppVersion As String, Optional ByVal blnUseHTTP As Boolean = True) As String
        Dim strChosenFile As String = ""
        Dim strAppVersions() As String
        Dim strBestVer As String = "0.0.0.0"
        Dim strBestAUVer As String = "0.0.0.0"
        Dim blnUpdateFound As Boolean = False
        Dim lstFileNames As List(Of String) = Nothing

        WriteAutoupdateLog("[AutoUpdate] Fetch inforation for: " & strAppName & " from " & objSELSALORInterop.GetAutoupdateURL(blnTestMode))
        If blnTestMode Then
            WriteAutoupdateLog("[AutoUpdate] Autoupdate Test is set")
        End If

        If blnAutoupdateForce Then
            WriteAutoupdateLog("[AutoUpdate] Autoupdate Force is set")
        End If

        ' Get directory listing for the autoupdate directory
        lstFileNames = objSELSALORInterop.GetAutoupdateFileList(blnTestMode)
        If lstFileNames Is Nothing OrElse lstFileNames.Count = 0 Then
            WriteAutoupdateLog("Unable to get list of available updates: " & objSELSALORInterop.LastError)
            Return ""
        End If

        WriteAutoupdateLog("Current " & strAppName & " version is " & strAppVersion)

        ' Look for the newest compatible release
        For Each strFileName As String In lstFileNames
            If strFileName.ToLower.StartsWith(strAppName.ToLower) And strFileName.ToLower.Contains(".zip") Then
                strAppVersions = GetAutoupdateVersionInfo(strFileName)

                ' If the version has a newer software protocol version and the same or newer AU version, use it
                Dim intSWVer As Integer = CompareVersions(strAppVersion, strAppVersions(0))
                Dim intAUVer As Integer = CompareVersions(strAppVersions(1), strAppVersion)
                If (intSWVer >= 0) And ((intAUVer > 0) Or blnAutoupdateForce) Then   ' Strictly > to force updates covering the same version
                    If CompareVersions(strAppVersions(1), strBestAUVer) >= 0 And CompareVersions(strAppVersions(0), strBestVer) >= 0 Then
                        strChosenFile = strFileName
                        strBestVer = strAppVersions(0)
                        strBestAUVer = strAppVersions(1)
                    End If
                End If

            End If
        Next

        Return strChosenFile

    End Function

    ''' <summary>
    ''' Sorts directory listings by extracting file/directory name
    ''' </summary>
    ''' <param name="strIn">Entry text containing version info</param>
    ''' <param name="strAppName">Name of the application to check for</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Parse(ByVal strIn As String, ByVal strAppName As String) As String

        strIn = StripComment(strIn)

        If strIn.StartsWith(strAppName) And strIn.ToLower.Contains(".zip") Then
            Return strIn
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Function to strip comment text from directory lines
    ''' </summary>
    ''' <param name="strIn">Input string containing version info</param>
    ''' <returns>String with comments stripped out</returns>
    ''' <remarks></remarks>
    Private Function StripComment(ByVal strIn As String) As String

        Dim intCommentStart As Integer = strIn.IndexOf(";")
        If intCommentStart >= 0 Then
            strIn = strIn.Substring(0, intCommentStart)
        End If

        Return strIn.Trim

    End Function

    ''' <summary>
    ''' Function to download an update file over HTTP
    ''' </summary>
    ''' <param name="blnTestMode">True if test-mode update in use</param>
    ''' <param name="strRemoteFile">Name of the file on the update server</param>
    ''' <param name="strLocalPath">Local path to store downloaded file</param>
    ''' <returns>Success(T/F)</returns>
    ''' <remarks></remarks>
    Private Function DownloadFileHTTP(ByVal blnTestMode As Boolean, ByVal strRemoteFile As String, ByVal strLocalPath As String) As Boolean

        Dim strErr As String = objSELSALORInterop.DownloadUpdateFile(blnTestMode, strRemoteFile, strLocalPath, strRemoteFile)

        ' If the download failed, record error and exit routine
        If Not strErr = "" Then
            WriteAutoupdateLog("Error downloading update file: " & strErr)
            Return False

        Else
            WriteAutoupdateLog("Download of " & strRemoteFile & " successful.")
            Return True
        End If

    End Function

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

    ''' <summary>
    ''' Read a text file from the extracted Autoupdate file and move content to the destinations specified in 
    ''' the file.  This routine has several phases:
    ''' 1. Check that all the source files exist
    ''' 2. Check that all source files can be moved to a .old extension (This will fail if the file is locked 
    '''    or if it does not exist.  If it's a new file it is ignored on this pass.)
    ''' 3. Rename the existing file to .old.
    ''' 4  If there are no problems, move all the new files to their destinations
    ''' 5  If there an issue and files have been moved (or copied) to their destinations, reverse the process,
    '''    leaving the original files intact.
    ''' </summary>
    ''' <param name="strSourcePath"></param>
    ''' <param name="strAppPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UpdateTargetFiles(ByVal strAppPath As String, ByVal strSourcePath As String) As Boolean
        Dim lstTargets As New List(Of FileTarget)
        Dim strTargetDat() As String = Nothing
        Dim strEntry As String
        Dim strSourceFile As String = ""
        Dim strDestPath As String = ""
        Dim strDestFile As String = ""
        Dim blnFault As Boolean = False
        Dim blnDoRestart As Boolean = False

        Try
            Try
                strTargetDat = System.IO.File.ReadAllLines(System.IO.Path.Combine(strSourcePath, "Target.dat"))
            Catch ex As Exception
                WriteAutoupdateLog("[Autoupdate.UpdateTargetFile 1] EXCEPTION: " & ex.Message)
                Return False
            End Try

            For Each strLine As String In strTargetDat
                strEntry = StripComment(strLine)
                If strEntry.Length = 0 Then Continue For
                If strEntry.ToLower.Contains("<restart>") Then
                    blnDoRestart = True
                    Continue For
                End If
                Dim strFields As String() = strEntry.Split("?")
                If strFields.Length <> 2 Then
                    WriteAutoupdateLog("[Autoupdate.UpdateTargetFile] EXCEPTION: Bad file line: " & strEntry)
                    Return False
                End If
                If Not TryResolveContainedUpdatePath(strSourcePath, strFields(0), strSourceFile) Then
                    WriteAutoupdateLog("[Autoupdate.UpdateTargetFile.SourcePath] EXCEPTION: Source path is outside the update directory: " & strFields(0))
                    Return False
                End If
                If Not System.IO.File.Exists(strSourceFile) Then
                    WriteAutoupdateLog("[Autoupdate.UpdateTargetFile] EXCEPTION: Source file not in archive: " & strSourceFile)
                    Return False
                End If
                If Not TryResolveContainedUpdatePath(strAppPath, strFields(1), strDestPath) Then
                    WriteAutoupdateLog("[Autoupdate.UpdateTargetFile.DestinationPath] EXCEPTION: Destination path is outside the application directory: " & strFields(1))
                    Return False
                End If
                If Not TryResolveContainedUpdatePath(strDestPath, strFields(0), strDestFile) Then
                    WriteAutoupdateLog("[Autoupdate.UpdateTargetFile.DestinationFile] EXCEPTION: Destination file is outside its target directory: " & strFields(0))
                    Return False
                End If
                lstTargets.Add(New FileTarget(strSourceFile, strDestPath, strDestFile))
                WriteAutoupdateLog("[Autoupdate.UpdateTargetFile] Queuing update for: " & strDestFile)
            Next

            ' Make sure there isn't an existing .old file
            For Each ftCurr As FileTarget In lstTargets
                Try
                    If System.IO.File.Exists(ftCurr.strDestFile & ".old") Then
                        System.IO.File.SetAttributes(ftCurr.strDestFile & ".old", FileAttributes.Normal)
                        System.IO.File.Delete(ftCurr.strDestFile & ".old")
                    End If
                Catch ex As Exception
                    WriteAutoupdateLog("[Autoupdate.UpdateTargetFile 2] EXCEPTION: " & ex.Message)
                    Return False
                End Try

            Next

            ' Check for existing files
            For Each ftCurr As FileTarget In lstTargets
                Try
                    If Not System.IO.Directory.Exists(ftCurr.strDestPath) Then
                        System.IO.Directory.CreateDirectory(ftCurr.strDestPath)
                    End If
                    If System.IO.File.Exists(ftCurr.strDestFile) Then
                        System.IO.File.Move(ftCurr.strDestFile, ftCurr.strDestFile & ".old")
                        ftCurr.blnOK = True
                    End If
                Catch ex As Exception
                    WriteAutoupdateLog("[Autoupdate.UpdateTargetFile 3] EXCEPTION: " & ex.Message)
                    blnFault = True
                    Exit For
                End Try

            Next

            ' Copy the files to final deplloyment
            If Not blnFault Then
                For Each ftCurr As FileTarget In lstTargets
                    Try
                        System.IO.File.SetAttributes(ftCurr.strSourceFile, FileAttributes.Normal)
                        System.IO.File.Copy(ftCurr.strSourceFile, ftCurr.strDestFile)
                        ftCurr.blnOK = True
                        WriteAutoupdateLog("[Autoupdate.UpdateTargetFile] File successfully deployed:  " & ftCurr.strDestFile)
                    Catch ex As Exception
                        WriteAutoupdateLog("[Autoupdate.UpdateTargetFile 4] EXCEPTION: " & ex.Message)
                        blnFault = True
                        Exit For
                    End Try
                Next
            End If

            ' If there has been a fault, attempt to restore to original
            If blnFault Then
                WriteAutoupdateLog("[Autoupdate.UpdateTargetFile] Deployment failed.  Attempting to restore original files")
                For Each ftCurr As FileTarget In lstTargets
                    If ftCurr.blnOK Then
                        Try
                            If System.IO.File.Exists(ftCurr.strDestFile) Then
                                System.IO.File.SetAttributes(ftCurr.strDestFile, FileAttributes.Normal)
                                System.IO.File.Delete(ftCurr.strDestFile)
                            End If
                            If System.IO.File.Exists(ftCurr.strDestFile & ".old") Then
                                System.IO.File.Move(ftCurr.strDestFile & ".old", ftCurr.strDestFile)
                                WriteAutoupdateLog("[Autoupdate.UpdateTargetFile] File restored: " & ftCurr.strDestFile)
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

        ' True on success
        blnDoAppReset = blnDoRestart And (Not blnFault)

        Return Not blnFault

    End Function

    Private Function ExtractUpdateVersion(ByVal strFileName As String) As String
        If strFileName.IndexOf("|") > 0 Then strFileName = strFileName.Substring(0, strFileName.IndexOf("|"))
        strFileName = strFileName.Substring(0, strFileName.Length - 4)
        Dim strElements As String() = strFileName.Split("_")
        If strElements.Count < 3 Or strElements.Count > 4 Then Return ""
        Return strElements(strElements.Count - 1).Replace("-", ".")
    End Function

    ''' <summary>
    ''' Compare two "." separated Version Strings
    ''' </summary>
    ''' <param name="strVersionA"></param>
    ''' <param name="strVersionB"></param>
    ''' <returns>-1 if versionA is less than versionB, 1 if versionA > versionB and 0 if versionA = versionB</returns>
    ''' <remarks></remarks>
    Private Function CompareVersions(ByVal strVersionA As String, ByVal strVersionB As String) As Integer
        Dim astrSplitA() As String = strVersionA.Split(".")  ' Get elements of version A
        Dim astrSplitB() As String = strVersionB.Split(".")  ' Get elements of version B

        If Not astrSplitA.Length = 4 Or Not astrSplitB.Length = 4 Then
            Return -1    ' Should never happen
        End If

        Try
            ' Check elements one by one
            For intI As Integer = 0 To astrSplitA.Length - 1
                If CInt(astrSplitA(intI)) < CInt(astrSplitB(intI)) Then Return -1
                If CInt(astrSplitA(intI)) > CInt(astrSplitB(intI)) Then Return 1
            Next
        Catch ex As Exception
            Return -1
        End Try

        ' No differences found.  Return "=" condition
        Return 0

    End Function

    ''' <summary>
    ''' Get timestamp in format suitable for log
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TimestampEx() As String
        Return Format(DateTime.UtcNow, "yyyy\/MM\/dd HH\:mm\:ss")
    End Function

    ''' <summary>
    ''' Extract version data out of archive file name
    ''' </summary>
    ''' <param name="strFile">File Name</param>
    ''' <returns>String array containing the software protocol and autoupdate version numbers</returns>
    ''' <remarks></remarks>
    Private Function GetAutoupdateVersionInfo(ByVal strFile As String) As String()
        Dim intStart As Integer = strFile.IndexOf("|")
        If intStart > 0 Then
            strFile = strFile.Substring(0, intStart)
        End If

        Dim strPlainFile As String = Path.GetFileNameWithoutExtension(strFile)
        Dim strVersInfo() As String = New String() {"", "0.0.0.0"}

        Dim strElements As String() = strPlainFile.Split("_")
        If strElements.Length >= 3 Then
            If strElements.Length = 4 Then ' Allow for old naming formmat
                strElements(1) = strElements(2)
                strElements(2) = strElements(3)
            End If
            strVersInfo(0) = strElements(1).Trim.Replace("-", ".")
            strVersInfo(1) = strElements(2).Trim.Replace("-", ".")
        End If

        Return strVersInfo

    End Function

    Private Function ValidateAutoupdateArchive(ByVal zFile As Ionic.Zip.ZipFile, ByVal strDestinationRoot As String, ByRef strInvalidEntry As String) As Boolean
        Dim strDestinationFile As String = ""

        strInvalidEntry = ""

        For Each zEntry As Ionic.Zip.ZipEntry In zFile
            strDestinationFile = ""
            If Not TryResolveContainedUpdatePath(strDestinationRoot, zEntry.FileName, strDestinationFile) Then
                strInvalidEntry = zEntry.FileName
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Function to decompress a zip archive file
    ''' </summary>
    ''' <param name="strFile">Name of archive file to decompress</param>
    ''' <remarks></remarks>
    Private Sub UnzipFile(ByVal strFile As String)
        Dim strRootDir As String = Path.GetDirectoryName(strFile)
        Using zFile As New Ionic.Zip.ZipFile(strFile)
            Dim strInvalidEntry As String = ""
            If Not ValidateAutoupdateArchive(zFile, strRootDir, strInvalidEntry) Then
                If strInvalidEntry Is Nothing Then
                    strInvalidEntry = ""
                End If
                strInvalidEntry = strInvalidEntry.Replace(vbCr, "").Replace(vbLf, "")
                Throw New IO.InvalidDataException("Autoupdate archive contains a path outside the Autoupdate directory: " & strInvalidEntry)
            End If
            zFile.FlattenFoldersOnExtract = True
            zFile.ExtractAll(strRootDir, ExtractExistingFileAction.OverwriteSilently)
        End Using
    End Sub

    ''' <summary>
    ''' Write an entry to the autoupdate log
    ''' </summary>
    ''' <param name="strData">Free-Form text data</param>
    ''' <remarks></remarks>
    Private Sub WriteAutoupdateLog(ByVal strData As String)

        Try
            System.IO.File.AppendAllText(strLogsDirectory & "\" & strAppProductName & " Autoupdate" & " " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log", TimestampEx() & "  " & strData & vbCrLf)
        Catch ex As Exception
            Exceptions("WriteAutoupdateLog exception: " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Clear any test autoudate related configuration items from the INI file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ClearTestAutoupdateINI(ByVal strIniFilePath As String)
        objINIFile.DeleteKey("Main", "Force Autoupdate")
    End Sub

    ''' <summary>
    ''' Function to delete files in the Autoupdate holding tank
    ''' </summary>
    ''' <param name="strPath">Autoupdate holding tank (for download and file extraction)</param>
    ''' <remarks></remarks>
    Public Sub CleanupAutoupdate(ByVal strPath As String)
        If Not System.IO.Directory.Exists(strPath) Then
            Return
        End If
        Try
            For Each strFilesToKill As String In System.IO.Directory.GetFiles(strPath, "*.*", System.IO.SearchOption.AllDirectories)
                System.IO.File.SetAttributes(strFilesToKill, IO.FileAttributes.Normal)
                System.IO.File.Delete(strFilesToKill)
            Next

            My.Computer.FileSystem.DeleteDirectory(strPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
        Catch ex As Exception
            WriteAutoupdateLog("[Autoupdate] Directory cleanup EXCEPTION: " & ex.Message)

        End Try

    End Sub

    Private Sub AutoupdateStatus(ByVal strStatus As String)
        If blnAutoupdateClosing Then Exit Sub
        If blnProgramClosing Then Exit Sub

        If Not objAutoupdateProgress Is Nothing Then

            SafeAutoupdateProgressInvoke(
            Sub()
                objAutoupdateProgress.txtProgress.Text = strStatus
                objAutoupdateProgress.Invalidate()
                objAutoupdateProgress.Update()
            End Sub)

            System.Threading.Thread.Sleep(100)

        End If

    End Sub

    Private Sub SafeAutoupdateProgressInvoke(ByVal action As Action)
        Try
            If action Is Nothing Then Exit Sub
            SafeMainInvoke(
            Sub()
                If objAutoupdateProgress Is Nothing Then Exit Sub
                If objAutoupdateProgress.IsDisposed Then
                    objAutoupdateProgress = Nothing
                    Exit Sub
                End If
                action.Invoke()
            End Sub)
        Catch
        End Try
    End Sub

End Class

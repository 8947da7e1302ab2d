' Checks a remote autoupdate list for a newer standard forms package, asks the user unless
' prompting is turned off, downloads the zip on a worker thread and hands it to extraction.
' MainLoop drives the cycle: it tests connectivity, calls CheckForNewForms, then sleeps for
' intSleepMinutes, which the other methods set to choose the next wait. CheckForNewForms picks a
' file name through CheckForUpdateFileWork, which parses names with GetAutoupdateVersionInfo and
' ranks them with CompareVersions. PerformUpdate then polls a shared FormsUpdateArg that
' DownloadThread fills in, and Close sets the flag that ends MainLoop. Option Compare Text makes
' string = and <> comparisons case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Threading

''' <summary>
''' Shared state between PerformUpdate on the UI thread and DownloadThread. The inputs are set
''' before the thread starts; the worker writes blnDownloadFlag and then blnFinished, so the flag is
''' ready by the time the poll loop sees blnFinished.
''' </summary>
Public Class FormsUpdateArg
    Public blnDownloadFlag As Boolean = False
    Public blnFinished As Boolean = False
    Public blnProcessUpdateTestMode As Boolean
    Public strUpdateFile As String
    Public strLocalPath As String
End Class
Public Class StandardFormsUpdate
    ''' <summary>
    ''' Minutes MainLoop sleeps after each pass. MainLoop overwrites it on every pass before
    ''' sleeping, and CheckForNewForms may lower it after a failed update.
    ''' </summary>
    Private intSleepMinutes As Integer = 720               ' Autoupdate sleep cycle 12 hours in minutes
    ''' <summary>
    ''' Read only at the end of a MainLoop pass, so Close takes effect once the current sleep ends.
    ''' </summary>
    Private blnAutoupdateClosing As Boolean = False
    Private strAuthUser As String = "Autoupdate"
    Private strLogPath As String = strLogsDirectory
    Private objAutoupdateProgress As FormsUpdateProgress = Nothing
    ''' <summary>
    ''' 18 * 60 = 1080 minutes, the wait after a pass that had a connection.
    ''' </summary>
    Private intAutoupdateInterval As Integer = 18 * 60      ' Normal interval until we get connected and update the items
    ''' <summary>
    ''' Minutes to wait when a download or extraction returned an error.
    ''' </summary>
    Private intAutoupdateRetryInterval As Integer = 60      ' Retry after one hour if not successful
    ''' <summary>
    ''' 60 / 2 yields 30, converted to Integer; used when no internet connection was found.
    ''' </summary>
    Private intAutoupdateErrInterval As Integer = 60 / 2    ' Wait 30 minutes if an error occurs
    Private intAutoupdateConnectionAttempts As Integer = 5  ' Try this many logins if there is a connection failure

    Public Sub New()


    End Sub

    ''' <summary>
    ''' The value is in minutes; MainLoop converts it to milliseconds.
    ''' </summary>
    Public Sub SetAutoudateCheckInterval(intMinutes As Integer)
        intSleepMinutes = intMinutes
    End Sub
    ''' <summary>
    ''' Any exception from closing the progress window is swallowed, and the field is cleared either
    ''' way, so Close itself does not throw.
    ''' </summary>
    Public Sub Close()
        blnAutoupdateClosing = True
        Try
            If objAutoupdateProgress IsNot Nothing Then
                Try
                    objAutoupdateProgress.Close()
                Catch

                End Try

                objAutoupdateProgress = Nothing
            End If
        Catch

        End Try
    End Sub
    '--- Main program loop of the autoupdate process
    Public Sub MainLoop()
        ' The body runs at least once, and the closing flag is tested only after the sleep.
        Do
            If objSELSALORInterop.HaveInternetConnection("Check for standard forms update", False) Then
                ' This is set before the check so that a failed update inside CheckForNewForms can
                ' replace it with the retry interval.
                SetAutoudateCheckInterval(intAutoupdateInterval)
                CheckForNewForms()
            Else
                SetAutoudateCheckInterval(intAutoupdateErrInterval)
            End If

            ' For example, 1080 minutes gives 1080 * 60 * 1000 = 64,800,000 ms, which stays within
            ' Integer range.
            Thread.Sleep(intSleepMinutes * 60 * 1000)
        Loop Until blnAutoupdateClosing

    End Sub
    Private Sub CheckForNewForms()
        Dim strAppName As String = "Standard_Forms"
        Dim strMyVersion As String = DetermineStandardFormsVersion()

        WriteAutoupdateLog("----  Check for Standard Forms update.  Current version is " & strMyVersion & "  ----")

        Dim blnTestMode As Boolean = False
        ' The normal list is queried first, and the test list only if nothing was found and
        ' blnAutoupdateTest is set. blnTestMode is passed on to PerformUpdate so the download
        ' comes from the same list.
        Dim strUpdateFile As String = CheckForUpdateFileWork(blnTestMode, strAppName, strMyVersion)
        If strUpdateFile = "" Then
            If blnAutoupdateTest Then
                blnTestMode = True
                strUpdateFile = CheckForUpdateFileWork(blnTestMode, strAppName, strMyVersion)
            End If
        End If

        If strUpdateFile <> "" Then

            ' Restores a minimized main window so the update prompt and progress window are
            ' visible.
            If Globals.objMain.WindowState = FormWindowState.Minimized Then
                Globals.objMain.WindowState = FormWindowState.Normal
            End If

            Dim strUpdateVersion As String = ExtractUpdateVersion(strUpdateFile)
            Dim intAns As DialogResult
            If blnAutoupdateNoPrompt Then
                intAns = DialogResult.OK
            Else
                ' The main form stays disabled only while the dialog is shown, and is re-enabled
                ' after it is disposed.
                objMain.Enabled = False
                Dim frmUpdate As New DialogFormsAutoupdate(strUpdateVersion)
                intAns = frmUpdate.ShowDialog
                frmUpdate.Dispose()
                objMain.Enabled = True
            End If

            If intAns = DialogResult.OK Then
                ' The zip is downloaded into strExecutionDirectory, which is where PerformUpdate
                ' looks for Standard_Forms.zip.
                Dim strError As String = PerformUpdate(blnTestMode, strUpdateFile, strExecutionDirectory)
                If strError = "" Then
                    ' The new version comes from the chosen file name, is logged, becomes the
                    ' current version and is reported.
                    strNewStandardFormsVersion = ExtractUpdateVersion(strUpdateFile)
                    WriteAutoupdateLog("Successfully updated standard forms to version " & strNewStandardFormsVersion)
                    strStandardFormsVersion = strNewStandardFormsVersion
                    ReportVersionMQTT("Standard Forms", strStandardFormsVersion, "")
                Else
                    WriteAutoupdateLog("An error occurred while updating Standard Forms: " & strError)
                    ' MainLoop sleeps after this returns, so the next check comes in 60 minutes
                    ' instead of 18 hours. A cancelled prompt keeps the 18-hour wait.
                    SetAutoudateCheckInterval(intAutoupdateRetryInterval)
                End If
            Else
                WriteAutoupdateLog("[Forms Autoupdate] Cancelled by User")
            End If

        Else
            WriteAutoupdateLog("No update to Standard Forms is available.")
        End If
    End Sub
    ''' <summary>
    ''' Returns an empty string unless extraction reports an error or an exception is caught, in
    ''' which case that text is returned.
    ''' </summary>
    Private Function PerformUpdate(ByVal blnProcessUpdateTestMode As Boolean, strUpdateFile As String, strLocalPath As String) As String
        Dim strError As String = ""
        Dim strUpdateVersion As String = ExtractUpdateVersion(strUpdateFile)

        Try
            objAutoupdateProgress = New FormsUpdateProgress
            ' A failure to show or paint the progress window is ignored so the update continues
            ' without it.
            Try
                objAutoupdateProgress.Show(objMain)
                objAutoupdateProgress.txtProgress.Text = "Downloading forms version " & strUpdateVersion
                objAutoupdateProgress.Invalidate()
                objAutoupdateProgress.Update()
            Catch

            End Try

            Dim argDownload As New FormsUpdateArg
            argDownload.blnProcessUpdateTestMode = blnProcessUpdateTestMode
            argDownload.strUpdateFile = strUpdateFile
            argDownload.strLocalPath = strLocalPath
            argDownload.blnDownloadFlag = False
            argDownload.blnFinished = False

            ' The download runs on its own thread so this UI thread can keep pumping messages
            ' while it waits.
            Dim threadDownload As New System.Threading.Thread(AddressOf DownloadThread)
            threadDownload.Start(argDownload)

            Dim intCount As Integer = 1
            Dim dtNext As DateTime = Date.UtcNow
            ' Every 0.2 seconds the text is rebuilt with 1 to 5 dots cycling (1, 2, 3, 4, 5, 1,
            ' ...); in between, the loop sleeps 50 ms and calls DoEvents to keep the window
            ' responsive.
            Do Until argDownload.blnFinished

                If (Date.UtcNow - dtNext).TotalSeconds > 0.2 Then

                    Dim strText As String = "Downloading forms version " & strUpdateVersion
                    For intInx As Integer = 1 To intCount
                        strText &= "."
                    Next

                    Try
                        If objAutoupdateProgress IsNot Nothing Then
                            objAutoupdateProgress.txtProgress.Text = strText
                        End If
                    Catch

                    End Try

                    dtNext = Date.UtcNow
                    intCount += 1
                    If intCount > 5 Then intCount = 1
                End If


                Threading.Thread.Sleep(50)
                Application.DoEvents()
            Loop
            ' Extraction runs only when DownloadThread reported a successful download.
            If argDownload.blnDownloadFlag Then
                If objAutoupdateProgress IsNot Nothing Then
                    Try
                        objAutoupdateProgress.txtProgress.Text = "Replacing old forms..."
                        objAutoupdateProgress.Invalidate()
                        objAutoupdateProgress.Update()
                    Catch

                    End Try

                End If
                Application.DoEvents()

                ' Built by concatenation, so strExecutionDirectory must end with a path separator
                ' to match where DownloadFileHTTP saved the file.
                Dim strFilename As String = strExecutionDirectory & "Standard_Forms.zip"
                Dim dtLastWriteTime As DateTime = File.GetLastWriteTimeUtc(strFilename)
                strError = ExtractStandardForms(strFilename, dtLastWriteTime)
            End If
        Catch ex As Exception
            WriteAutoupdateLog("[Autoupdate] PerformUpdate exception: " & ex.Message)
            strError = "[Autoupdate] PerformUpdate exception: " & ex.Message
        End Try
        ' The progress window is closed whether the update succeeded, failed or threw.
        If objAutoupdateProgress IsNot Nothing Then
            Try
                objAutoupdateProgress.Close()
            Catch

            End Try

            objAutoupdateProgress = Nothing
            Thread.Sleep(200)
        End If

        Return strError
    End Function
    ''' <summary>
    ''' Creates the target directory if needed, downloads the file and writes the result before
    ''' setting blnFinished, which ends PerformUpdate's poll loop.
    ''' </summary>
    Private Sub DownloadThread(ByVal objArgsObj As Object)
        Dim argDownload As FormsUpdateArg = objArgsObj

        If Not Directory.Exists(argDownload.strLocalPath) Then
            Directory.CreateDirectory(argDownload.strLocalPath)
        End If
        argDownload.blnDownloadFlag = DownloadFileHTTP(argDownload.blnProcessUpdateTestMode, argDownload.strUpdateFile, argDownload.strLocalPath)
        argDownload.blnFinished = True
    End Sub

    ''' <summary>
    ''' Returns the chosen list entry, or an empty string when the list is empty or no entry
    ''' qualifies.
    ''' </summary>
    Private Function CheckForUpdateFileWork(blnTestMode As Boolean, strAppName As String, strAppVersion As String, Optional blnUseHTTP As Boolean = True) As String
        ' --- Check a remote server for an update file to see if we need to update.
        Dim strListFile As String
        Dim strResult As String = ""
        Dim strMaxUpToDateUpdate As String = "0.0.0.0"  ' Most current version available
        Dim strMaxUpdate As String = "0.0.0.0"          ' We want to find a file that implements all of the 2 data versions and is also newest
        Dim strFiles() As String
        Dim strInfo() As String
        Dim lstFileList As List(Of String) = Nothing

        WriteAutoupdateLog("Fetch inforation for: " & strAppName & " from " & objSELSALORInterop.GetAutoupdateURL(blnTestMode))
        If blnFormsUpdateForce Then
            WriteAutoupdateLog("Forms update Force is set")
        End If
        lstFileList = objSELSALORInterop.GetAutoupdateFileList(blnTestMode)
        If lstFileList Is Nothing OrElse lstFileList.Count = 0 Then
            WriteAutoupdateLog("Unable to get list of available updates: " & objSELSALORInterop.LastError)
            Return strResult
        End If

        For Each item As String In lstFileList
            ' Only entries whose names start with the app name (ignoring case) and contain .zip
            ' are considered.
            If item.ToLower.StartsWith(strAppName.ToLower) And item.ToLower.Contains(".zip") Then
                strInfo = GetAutoupdateVersionInfo(item)
                If (CompareVersions(strAppVersion, strInfo(0)) >= 0) And ((CompareVersions(strInfo(1), strAppVersion) = 1) Or (CompareVersions(strInfo(1), strAppVersion) = 2 And strInfo(1) <> strAppVersion) Or blnFormsUpdateForce) Then  ' We have info, it is meant for us
                    ' For now, only look at newer than or equal to program version (ignores data version)
                    If CompareVersions(strInfo(1), strMaxUpToDateUpdate) >= 0 And CompareVersions(strInfo(0), strMaxUpdate) >= 0 Then
                        ' if this update implements all the data of cases we've found so far and has a higher program version than the max found so far... 
                        ' We have info, it is meant for us and is in range
                        strResult = item
                        ' Ties also replace the result, so among equal candidates the later entry
                        ' in the list wins.
                        strMaxUpdate = strInfo(0)
                        strMaxUpToDateUpdate = strInfo(1)
                    End If
                End If
            End If
        Next

        Return strResult
    End Function
    Private Function GetAutoupdateVersionInfo(ByVal strFile As String) As String()
        ' --- Parse the file name which has the min data, max data and program versions in it. Pull it apart and put
        ' in an array that contains: 
        ' [0] = most current program that supports all of this data
        ' [1] = most current data version that tthis program version requires

        ' Strip alternate server info if exists
        Dim intPos As Integer = strFile.IndexOf("|")
        ' Only a "|" after the first character is treated as a separator.
        If intPos > 0 Then
            strFile = strFile.Substring(0, intPos)
        End If

        Dim strBase As String = Path.GetFileNameWithoutExtension(strFile)
        ' When the base name has fewer than three underscore parts, these defaults are returned:
        ' an empty [0], which CompareVersions reports as 2, and [1]=0.0.0.0.
        Dim strVersions() As String = New String() {"", "0.0.0.0"}
        Dim strInfo() As String = strBase.Split("_")

        If strInfo.Length >= 3 Then
            ' With four parts, for example Standard, Forms, 1-0-0-0, 1-0-0-21, the last two parts
            ' are shifted into slots 1 and 2. With three parts, slots 1 and 2 are used as they
            ' are.
            If strInfo.Length = 4 Then
                ' SOLRITRA_Express_1.7.21
                strInfo(1) = strInfo(2)
                strInfo(2) = strInfo(3)
            End If

            strVersions(0) = strInfo(1).Trim.Replace("-", ".")  ' Same format as app version
            strVersions(1) = strInfo(2).Trim.Replace("-", ".")  ' Same format as app version
        End If

        Return strVersions
    End Function
    Private Function ExtractUpdateVersion(strFileName As String) As String
        '--- FileName is: Standard_Forms_1_0_0_21.zip -- This IS the version number
        ' May be missing forst number: Standard_Forms_1_0_21.zip - in form 1.0-21
        ' Strip alternate server info if exists
        Dim intPos As Integer = strFileName.IndexOf("|")
        If intPos > 0 Then
            strFileName = strFileName.Substring(0, intPos)
        End If
        ' Remove the extension
        Dim strBase As String = strFileName.Substring(0, strFileName.Length - 4)
        Dim strInfo() As String = strBase.Split("_")
        ' Only names with three or four underscore parts give a version; any other count returns
        ' an empty string.
        If strInfo.Count < 3 Or strInfo.Count > 4 Then
            Return ""
        End If

        Dim strVersion As String
        ' The last part is the version, for example 1-0-0-21 becomes 1.0.0.21.
        If strInfo.Count = 4 Then
            strVersion = strInfo(3).Replace("-"c, "."c)
        Else
            strVersion = strInfo(2).Replace("-"c, "."c)
        End If
        Return strVersion
    End Function
    Private Function CompareVersions(strVersionA As String, strVersionB As String) As Integer
        ' Returns 0 if A=B, 1 if A > B, -1 if B > A, 2 on error
        Dim strPartsA() As String = strVersionA.Split(".")
        Dim strPartsB() As String = strVersionB.Split(".")

        ' Both versions must have exactly four dot-separated parts, otherwise the result is 2.
        If strPartsA.Length <> 4 Or strPartsB.Length <> 4 Then
            Return 2
        End If

        Try
            For intI As Integer = 0 To strPartsA.Length - 1
                ' Numeric comparison
                If CInt(strPartsA(intI)) < CInt(strPartsB(intI)) Then
                    Return -1
                ElseIf CInt(strPartsA(intI)) > CInt(strPartsB(intI)) Then
                    Return 1
                Else
                    ' Equals, continue to next div
                End If
            Next intI
        Catch ex As Exception
            Return 2
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Returns the trimmed text before the first semicolon, for example " abc ; note" gives "abc".
    ''' </summary>
    Private Function StripComment(strIn As String) As String
        Dim intPos As Integer = strIn.IndexOf(";")
        If intPos >= 0 Then
            strIn = strIn.Substring(0, intPos)
        End If
        Return strIn.Trim
    End Function

    Private Function DownloadFileHTTP(blnTestMode As Boolean, strRemoteFile As String, strLocalPath As String) As Boolean
        ' The file is always saved as Standard_Forms.zip in strLocalPath, whatever its remote
        ' name. An empty error string means success.
        Dim strError As String = objSELSALORInterop.DownloadUpdateFile(blnTestMode, strRemoteFile, strLocalPath, "Standard_Forms.zip")

        If strError <> "" Then
            WriteAutoupdateLog("Error downloading update file: " & strError)
            Return False
        End If

        WriteAutoupdateLog("Download of " & strRemoteFile & " successful.")
        Return True
    End Function

    Private Sub WriteAutoupdateLog(strData As String)
        Try
            ' Logs go to one file per UTC day, named with yyyyMMdd. Write failures are ignored so
            ' logging never interrupts the update.
            File.AppendAllText(strLogsDirectory & "\Standard Forms Autoupdate " & Format(Date.UtcNow, "yyyyMMdd") & ".log", TimestampEx() & "  " & strData & vbCrLf)
        Catch

        End Try
    End Sub

End Class

Option Compare Text

Imports System.IO
Imports System.Threading

Public Class FormsUpdateArg
    Public blnDownloadFlag As Boolean = False
    Public blnFinished As Boolean = False
    Public blnProcessUpdateTestMode As Boolean
    Public strUpdateFile As String
    Public strLocalPath As String
End Class
Public Class StandardFormsUpdate
    ''' <summary>
    ''' Sleep length in minutes that MainLoop uses after each pass. MainLoop overwrites it before
    ''' every check, and CheckForNewForms may overwrite it again with the retry interval, so the
    ''' value set last in a pass decides the next wait.
    ''' </summary>
    Private intSleepMinutes As Integer = 720        '  720 minutes = 0.5 days
    Private blnAutoupdateClosing As Boolean = False
    Private strAuthUser As String = "Autoupdate"
    Private strLogPath As String = strLogsDirectory
    ''' <summary>
    ''' Progress window shared by the checking thread and the UI thread. It is created and changed
    ''' only inside UI-thread delegates, but set to Nothing directly on the checking thread, so
    ''' every use goes through SafeAutoupdateProgressInvoke, which rechecks it.
    ''' </summary>
    Private objAutoupdateProgress As FormsUpdateProgress = Nothing
    Private intAutoupdateInterval As Integer = 1080             '  1080 minutes = 18 hours
    Private intAutoupdateRetryInterval As Integer = 60         '   1 hour
    Private intAutoupdateErrInterval As Integer = 30           ' 30 min
    Private intAutoupdateConnectionAttempts As Integer = 5

    Public Sub SetAutoudateCheckInterval(intMinutes As Integer)
        intSleepMinutes = intMinutes
    End Sub

    ''' <summary>
    ''' Sets the closing flag that MainLoop, CheckForNewForms, PerformUpdate and its wait loop test,
    ''' so each exits at its next check. A MainLoop already inside Thread.Sleep sees the flag only
    ''' when that sleep ends. The progress window is then closed on the UI thread, if it still
    ''' exists.
    ''' </summary>
    Public Sub Close()
        blnAutoupdateClosing = True             ' Need to set this flag so we don't get stuck in one of the wait loops.
        ' Also destroying the window handle (by closing) makes the Invoke method report it has no handle.
        SafeAutoupdateProgressInvoke(Sub()
                                         objAutoupdateProgress.Close()
                                     End Sub)
        objAutoupdateProgress = Nothing     ' We don't need to wait for the window to disappear though.
    End Sub
    ''' <summary>
    ''' Runs until the closing flag or blnProgramClosing is set. Each pass picks the next wait
    ''' before checking: 1080 minutes when a connection is reported, 30 when not. CheckForNewForms
    ''' runs after that choice, so a failed install can shorten the wait to the 60-minute retry
    ''' interval.
    ''' </summary>
    Public Sub MainLoop()
        Do
            If blnAutoupdateClosing OrElse blnProgramClosing Then Exit Do
            If objSELSALORInterop.HaveInternetConnection("Check for standard forms update", False) Then
                SetAutoudateCheckInterval(intAutoupdateInterval)
                CheckForNewForms()
            Else
                SetAutoudateCheckInterval(intAutoupdateErrInterval)
            End If
            ' Converts minutes to milliseconds, e.g. 1080 * 60 * 1000 = 64,800,000 ms, which fits
            ' in an Integer.
            Thread.Sleep(intSleepMinutes * 60 * 1000)           'Delay by the specified interval
        Loop
    End Sub

    ''' <summary>
    ''' Finds the best update file, gets the user's consent unless blnAutoupdateNoPrompt is set,
    ''' installs the forms, then records and reports the new version. Every outcome is written to
    ''' the autoupdate log.
    ''' </summary>
    Private Sub CheckForNewForms()
        If blnAutoupdateClosing OrElse blnProgramClosing Then Exit Sub
        ' File names in the update list are matched against this prefix, ignoring case.
        Dim strApp = "Standard_Forms"
        Dim strVersion = DetermineStandardFormsVersion()
        WriteAutoupdateLog("----  Check for Standard Forms update.  Current version is " & strVersion & "  ----")

        Dim blnTestMode As Boolean = False
        ' blnTestMode stays set if the match came from the test list, so PerformUpdate downloads
        ' from the same source that listed the file.
        Dim strResult = CheckForUpdateFileWork(blnTestMode, strApp, strVersion)
        If strResult = "" AndAlso blnAutoupdateTest Then        ' Not a match.  If test mode enabled, try with it on
            blnTestMode = True
            strResult = CheckForUpdateFileWork(blnTestMode, strApp, strVersion)
        End If

        If strResult <> "" Then
            Dim strAvailableVersion As String   ' To pass to the AutoUpdate prompt dialog

            ' If flag is set, skip the next step of prompting the user and just process the update.
            Dim intResult As DialogResult
            Try
                ' Restores a minimized main window so the prompt is visible. Any failure is
                ' ignored because the check must go on without it.
                SafeMainInvoke(Sub()
                                   If objMain.WindowState = FormWindowState.Minimized Then objMain.WindowState = FormWindowState.Normal  '  Restore the main window if it is minimized.
                               End Sub)   ' Display the main window if hidden.
            Catch
            End Try

            strAvailableVersion = ExtractUpdateVersion(strResult)
            If blnAutoupdateNoPrompt Then
                intResult = DialogResult.OK
            Else
                Try
                    ' Cancel is preset because SafeMainInvoke silently skips the delegate when the
                    ' main form has no handle or is closing. In that case the update is treated as
                    ' declined.
                    intResult = DialogResult.Cancel
                    ' Invoke is synchronous, so intResult has been set by the dialog when this
                    ' call returns. The main form is disabled while the dialog is up and
                    ' re-enabled in Finally, even if the dialog throws.
                    SafeMainInvoke(Sub()
                                       objMain.Enabled = False
                                       Try
                                           Using dlgFormsUpdate As New DialogFormsAutoupdate(strAvailableVersion)
                                               intResult = dlgFormsUpdate.ShowDialog(objMain)
                                           End Using
                                       Finally
                                           If objMain IsNot Nothing AndAlso Not objMain.IsDisposed Then objMain.Enabled = True
                                       End Try
                                   End Sub)
                Catch ex As Exception
                    intResult = DialogResult.Cancel
                End Try
            End If
            If intResult = DialogResult.OK Then
                ' Downloads into strExecutionDirectory, which is also where PerformUpdate looks
                ' for Standard_Forms.zip to extract.
                Dim strPerformUpdateResult As String = PerformUpdate(blnTestMode, strResult, strExecutionDirectory)
                If strPerformUpdateResult = "" Then
                    ' An empty result means success: the new version becomes current, is reported,
                    ' and the stored "Last Version Report" value is cleared.
                    strNewStandardFormsVersion = ExtractUpdateVersion(strResult)
                    WriteAutoupdateLog("Successfully updated standard forms to version " & strNewStandardFormsVersion)
                    strStandardFormsVersion = strNewStandardFormsVersion
                    ReportVersionMQTT("Standard Forms", strStandardFormsVersion, "")
                    objINIFile.WriteString("Properties", "Last Version Report", "")
                Else
                    WriteAutoupdateLog("An error occurred while updating Standard Forms: " & strPerformUpdateResult)
                    ' Because MainLoop chose its interval before calling here, this override takes
                    ' effect, and the next attempt comes after 60 minutes instead of 1080.
                    SetAutoudateCheckInterval(intAutoupdateRetryInterval)
                End If
            Else
                WriteAutoupdateLog("[Forms Autoupdate] Cancelled by User")
            End If
        Else    '  Result is blank.  No update.
            WriteAutoupdateLog("No update to Standard Forms is available.")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Shows the progress window, downloads on a background thread while animating the text, then
    ''' extracts the downloaded zip. Returns an empty string on success, or the error text
    ''' otherwise. The progress window is closed on every path that reaches the end.
    ''' </summary>
    Private Function PerformUpdate(blnProcessUpdateTestMode As Boolean, strUpdateFile As String, strLocalPath As String) As String
        ' Returns the cancellation text at once when closing, without showing a window or downloading.
        If blnAutoupdateClosing OrElse blnProgramClosing Then Return "Standard forms update cancelled because the program is closing."

        Dim strAvailableVersion As String = ExtractUpdateVersion(strUpdateFile)
        Dim strErrorResult As String = ""
        Try
            SafeMainInvoke(Sub()
                               If blnAutoupdateClosing OrElse blnProgramClosing Then Exit Sub
                               ' A new window is created only when none exists or the old one was
                               ' disposed. Show(objMain) makes the main form its owner.
                               If (objAutoupdateProgress Is Nothing) OrElse objAutoupdateProgress.IsDisposed Then objAutoupdateProgress = New FormsUpdateProgress
                               objAutoupdateProgress.Show(objMain)
                               objAutoupdateProgress.txtProgress.Text = "Downloading forms version " & strAvailableVersion
                               objAutoupdateProgress.Invalidate()
                               objAutoupdateProgress.Update()
                           End Sub)
            ' The only link between this thread and the download thread. DownloadThread sets
            ' blnDownloadFlag, then blnFinished, which ends the wait loop below.
            Dim objArgs As New FormsUpdateArg
            With objArgs
                .blnProcessUpdateTestMode = blnProcessUpdateTestMode
                .strUpdateFile = strUpdateFile
                .strLocalPath = strLocalPath
                .blnDownloadFlag = False
                .blnFinished = False
            End With

            ' Made a background thread so that a download still running cannot keep the process
            ' alive after the main form closes.
            Dim objDownloadThread As New Thread(AddressOf DownloadThread) With {.IsBackground = True}
            objDownloadThread.Start(objArgs)

            ' Count 0.2 seconds, and display ellipsis with progress bar.
            Dim intEllipisisCount = 1
            Dim datLastAutoupdateEllipsis As DateTime = DateTime.UtcNow
            ' Polls every 50 ms. Once more than 0.2 s has passed since the last update, it appends
            ' 1 to 5 dots, then wraps to 1. For example, a 2-second download cycles through the
            ' dot counts about twice.
            Do While Not objArgs.blnFinished
                ' Leaving here does not stop the download thread; it only stops waiting for it.
                If blnAutoupdateClosing OrElse blnProgramClosing Then
                    strErrorResult = "Standard forms update cancelled because the program is closing."
                    Exit Do
                End If
                If (DateTime.UtcNow - datLastAutoupdateEllipsis).TotalSeconds > 0.2 Then
                    Dim strDisplay = "Downloading forms version " & strAvailableVersion
                    For i = 1 To intEllipisisCount
                        strDisplay &= "."
                    Next
                    SafeAutoupdateProgressInvoke(Sub()
                                                     Try
                                                         objAutoupdateProgress.txtProgress.Text = strDisplay
                                                         objAutoupdateProgress.Update()
                                                     Catch
                                                     End Try
                                                 End Sub)
                    datLastAutoupdateEllipsis = DateTime.UtcNow
                    intEllipisisCount += 1
                    If intEllipisisCount > 5 Then intEllipisisCount = 1
                End If
                Thread.Sleep(50)
            Loop

            ' Extraction happens only when DownloadThread reported a successful download.
            If objArgs.blnDownloadFlag Then   ' Download successful
                ' Replace existing files with the new ones.
                If objAutoupdateProgress IsNot Nothing Then SafeAutoupdateProgressInvoke(Sub()
                                                                                             Try
                                                                                                 objAutoupdateProgress.txtProgress.Text = "Replacing old forms..."
                                                                                                 objAutoupdateProgress.Invalidate()
                                                                                                 objAutoupdateProgress.Update()
                                                                                             Catch
                                                                                             End Try
                                                                                         End Sub)
                Application.DoEvents()

                Dim strZipFilename As String
                ' This must match the local file name that DownloadFileHTTP passes to
                ' DownloadUpdateFile.
                strZipFilename = strExecutionDirectory & "Standard_Forms.zip"

                Dim datFileModifiedDate As DateTime = File.GetLastWriteTimeUtc(strZipFilename)  ' Store this to set the create/write/acces timestamps for the forms files in case we don't have a resource file.
                ' ExtractStandardForms returns the error text, or an empty string, which becomes
                ' this method's result.
                strErrorResult = ExtractStandardForms(strZipFilename, datFileModifiedDate)
            End If
        Catch ex As Exception
            WriteAutoupdateLog("[Autoupdate] PerformUpdate exception: " & ex.Message)
            strErrorResult = "[Autoupdate] PerformUpdate exception: " & ex.Message
        End Try

        ' Close the progress dialog
        If objAutoupdateProgress IsNot Nothing Then
            ' Runs on the UI thread. The reference is then cleared here, so the next PerformUpdate
            ' builds a fresh window.
            SafeAutoupdateProgressInvoke(Sub()
                                             objAutoupdateProgress.Close()
                                         End Sub)
            objAutoupdateProgress = Nothing
            Thread.Sleep(200)
        End If
        Return strErrorResult
    End Function

    ''' <summary>
    ''' Runs an action against the progress window on the UI thread, but only if the window still
    ''' exists and is not disposed. A disposed window is cleared to Nothing instead. All exceptions
    ''' are swallowed, so callers cannot tell whether the action ran.
    ''' </summary>
    Private Sub SafeAutoupdateProgressInvoke(action As Action)
        Try
            If action Is Nothing Then Exit Sub
            SafeMainInvoke(Sub()
                               ' Checked on the UI thread, because the reference can change
                               ' between queuing the call and running it.
                               If objAutoupdateProgress Is Nothing Then
                                   Exit Sub
                               End If
                               ' Guard against cross-thread races while handling the main window.
                               ' Autoupdate closes its child windows, but does not directly own objMain
                               ' so the main form can be accessing objAutoupdateProgress at a different
                               ' time than we are closing it.

                               If objAutoupdateProgress.IsDisposed Then
                                   objAutoupdateProgress = Nothing
                                   Exit Sub
                               End If
                               action.Invoke()
                           End Sub)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs an action on the main form's UI thread and waits for it to finish, or runs it directly
    ''' when already on that thread. It does nothing when the main form is missing, disposed,
    ''' closing or has no handle yet. Exceptions are swallowed.
    ''' </summary>
    Private Sub SafeMainInvoke(action As Action)
        Try
            If action Is Nothing Then Exit Sub

            ' Don't wait for the main form to be created or to be closing.
            If objMain Is Nothing OrElse objMain.IsDisposed OrElse objMain.Disposing OrElse Not objMain.IsHandleCreated Then Exit Sub

            If objMain.InvokeRequired Then
                objMain.Invoke(New MethodInvoker(Sub()
                                                     Try
                                                         ' Rechecked inside the marshalled delegate because
                                                         ' the main form can start closing between the first
                                                         ' check and the delegate running.
                                                         If objMain Is Nothing OrElse objMain.IsDisposed OrElse objMain.Disposing OrElse Not objMain.IsHandleCreated Then Exit Sub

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
    ''' Thread entry point for PerformUpdate's download. Every path, including the folder failure
    ''' and a download exception, sets blnFinished, so the polling loop in PerformUpdate always ends
    ''' unless the program is closing.
    ''' </summary>
    Private Sub DownloadThread(objArgsObj As Object)       'objArgs, strRemoteFile = Arg
        ' This startup procedure is needed to provide the function with the correct # and type of parameters to set the IsBackground flag.
        Dim objArgs As FormsUpdateArg = DirectCast(objArgsObj, FormsUpdateArg)

        Try
            ' Check the folder to download to exists. (Needed for beta, where we download into a subfolder.)
            If Not Directory.Exists(objArgs.strLocalPath) Then Directory.CreateDirectory(objArgs.strLocalPath)
        Catch ex As Exception
            Exceptions("Exception creating folder for standard forms update. (" & objArgs.strLocalPath & ") -- " & ex.Message, True)
            objArgs.blnFinished = True
            Exit Sub
        End Try

        Try
            ' blnDownloadFlag stays False if DownloadFileHTTP throws.
            objArgs.blnDownloadFlag = DownloadFileHTTP(objArgs.blnProcessUpdateTestMode, objArgs.strUpdateFile, objArgs.strLocalPath)
        Catch ex As Exception
            Exceptions("Exception updating standard forms. " & ex.Message, True)
        End Try
        objArgs.blnFinished = True
        Exit Sub
    End Sub

    ' Takes current version as a string, optional file filter (for alpha/beta/stable)
    ' Look on SelsaLor.  Check for update files that meet criteria, newer version than current.
    ' With multiple criteria, take highest app version.  With multiple matches for same app version, take highest data version.
    ' Returns filename of recommended update.
    Private Function CheckForUpdateFileWork(blnTestMode As Boolean, strAppName As String, strAppVersion As String, Optional blnUseHTTP As Boolean = True) As String
        ' Returns the full list line of the chosen file, or an empty string when the list is
        ' unavailable or nothing qualifies.
        Dim strResult As String = ""
        Dim strAfileVersionParts() As String
        Dim strMaxApp As String = "0.0.0.0"
        Dim strMaxData As String = "0.0.0.0"

        Dim strFileList As List(Of String) = Nothing

        WriteAutoupdateLog("Fetch inforation for: " & strAppName & " from " & objSELSALORInterop.GetAutoupdateURL(blnTestMode))
        If blnFormsUpdateForce Then
            WriteAutoupdateLog("Forms update Force is set")
        End If
        ' A Nothing or empty list is logged with LastError, and the method returns no match.
        strFileList = objSELSALORInterop.GetAutoupdateFileList(blnTestMode)

        If strFileList Is Nothing OrElse strFileList.Count = 0 Then
            WriteAutoupdateLog("Unable to get list of available updates: " & objSELSALORInterop.LastError)
            Return ""
        End If

        For Each strLine In strFileList
            ' A line is considered only if it starts with the app name and contains .zip, both
            ' compared in lower case.
            If strLine.ToLower.StartsWith(strAppName.ToLower) And strLine.ToLower.Contains(".zip") Then
                strAfileVersionParts = GetAutoupdateVersionInfo(strLine)
                If CompareVersions(strAppVersion, strAfileVersionParts(0)) >= 0 _
                        And (CompareVersions(strAfileVersionParts(1), strAppVersion) = 1 Or (CompareVersions(strAfileVersionParts(1), strAppVersion) = 2 And strAfileVersionParts(1) <> strAppVersion) Or blnFormsUpdateForce) _
                        And CompareVersions(strAfileVersionParts(1), strMaxApp) >= 0 _
                        And CompareVersions(strAfileVersionParts(0), strMaxData) >= 0 Then
                    strResult = strLine
                    strMaxData = strAfileVersionParts(0)
                    strMaxApp = strAfileVersionParts(1)
                End If
            End If
        Next
        Return strResult
    End Function

    ''' <summary>
    ''' Splits a list line into element 0 (first version) and element 1 (second version), with
    ''' dashes turned into dots. If fewer than three underscore fields are found, it returns an
    ''' empty string and 0.0.0.0.
    ''' </summary>
    Private Function GetAutoupdateVersionInfo(strFile As String) As String()
        Dim strAppName As String
        Dim strVersionParts() As String
        Dim strResult(1) As String

        Dim intPos = strFile.IndexOf("|")
        ' Anything from the first | onward is dropped before the file name is parsed.
        If intPos > 0 Then strFile = strFile.Substring(0, intPos)       ' Remove any platform flags from the zip file

        strAppName = Path.GetFileNameWithoutExtension(strFile)

        strResult(0) = ""           ' Data version
        strResult(1) = "0.0.0.0"    ' App Version

        strVersionParts = strAppName.Split("_"c)     ' Assume Appname_dataversion_appversion.zip
        If strVersionParts.Length >= 3 Then
            If strVersionParts.Length = 4 Then  ' Might be appname_appversions_dataversion if there is an underscore in the app name.
                strVersionParts(1) = strVersionParts(2)
                strVersionParts(2) = strVersionParts(3)
            End If
            strResult(0) = strVersionParts(1).Trim.Replace("-", ".")
            strResult(1) = strVersionParts(2).Trim.Replace("-", ".")
        End If
        Return strResult        ' Return the two-part version nunmber.
    End Function

    ''' <summary>
    ''' Takes the version after the last underscore from a file name: the fourth part when there are
    ''' four, the third when there are three. Anything else gives an empty string. For example,
    ''' App_1-0-0-0_2-0-0-0.zip gives 2.0.0.0.
    ''' </summary>
    Private Function ExtractUpdateVersion(strFileName As String) As String
        If strFileName IsNot Nothing AndAlso strFileName.IndexOf("|") > 0 Then strFileName = strFileName.Substring(0, strFileName.IndexOf("|"))
        ' The length guard keeps the Substring that removes the four-character extension from
        ' failing on short input.
        If strFileName Is Nothing OrElse strFileName.Length < 6 Then Return ""
        strFileName = strFileName.Substring(0, strFileName.Length - 4)      ' Chomp off the trailing .zip
        Dim strVersionParts() As String = strFileName.Split("_"c)
        If strVersionParts.Count < 3 Or strVersionParts.Count > 4 Then Return ""
        If strVersionParts.Count = 4 Then Return strVersionParts(3).Replace("-"c, "."c)        ' File was appname_dataversion_appversion 
        ' Assume App_Version format
        Return strVersionParts(2).Replace("-"c, "."c)
    End Function

    ' Returns:  0 if the version numbers are the same
    '          -1 if A is less than B
    '           1 if A is greater than B
    '           2 if there's a formatting error (and not treated as equal)
    Private Function CompareVersions(strVersionA As String, strVersionB As String) As Integer
        Dim strVerPartsA() As String = strVersionA.Split("."c)
        Dim strVerPartsB() As String = strVersionB.Split("."c)
        If Not strVerPartsA.Length = 4 Or Not strVerPartsB.Length = 4 Then Return 2        ' Error is different format
        Try
            For i = 0 To strVerPartsA.Length - 1
                If CInt(strVerPartsA(i)) < CInt(strVerPartsB(i)) Then Return -1
                If CInt(strVerPartsA(i)) > CInt(strVerPartsB(i)) Then Return 1
            Next
        Catch
            Return 2    ' Invalid number in version
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Returns the trimmed text before the first semicolon, e.g. "key=1 ; note" gives "key=1".
    ''' Input without a semicolon is only trimmed.
    ''' </summary>
    Private Function StripComment(strIn As String) As String
        Dim intComment As Integer = strIn.IndexOf(";")
        If intComment >= 0 Then strIn = strIn.Substring(0, intComment)
        Return strIn.Trim
    End Function

    ''' <summary>
    ''' Returns True only when DownloadUpdateFile returns an empty string. Any other return is
    ''' logged as the error and gives False. The file is always saved locally as Standard_Forms.zip.
    ''' </summary>
    Private Function DownloadFileHTTP(blnTestMode As Boolean, strRemoteFile As String, strLocalPath As String) As Boolean
        Dim strResult As String

        strResult = objSELSALORInterop.DownloadUpdateFile(blnTestMode, strRemoteFile, strLocalPath, "Standard_Forms.zip")
        If strResult <> "" Then
            WriteAutoupdateLog("Error downloading update file: " & strResult)
            Return False
        End If
        WriteAutoupdateLog("Download of " & strRemoteFile & " successful.")

        Return True
    End Function

    ''' <summary>
    ''' Appends to one log file per UTC day, named with yyyyMMdd. Write failures are ignored so
    ''' logging never stops an update.
    ''' </summary>
    Private Sub WriteAutoupdateLog(strData As String)
        Try
            File.AppendAllText(strLogsDirectory & "\Standard Forms Autoupdate " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log", TimestampEx() & "  " & strData & vbCrLf)
        Catch
        End Try
    End Sub
End Class

''' <summary>This menu strip activates the form when a menu is clicked, so it can be properly re-enabled when closed.</summary>    
Public Class ActivatingMenuStrip
    Inherits MenuStrip

    ' The settings menu opens a modal dialog. Without extra help, closing that dialog can
    ' leave the original form disabled until another form is clicked and becomes active.
    Private objSettingsItem As ToolStripDropDownItem
    ''' <summary>
    ''' Owner to restore later. BeginSettingsOwnership only takes over a form that has no owner, so
    ''' this value is always Nothing, and restoring it removes the borrowed owner.
    ''' </summary>
    Private objOriginalOwner As Form
    ''' <summary>
    ''' True from a mouse-down on the settings item until the matching mouse-up.
    ''' </summary>
    Private blnSettingsMouseDown As Boolean
    Private blnSettingsWasOpenAtMouseDown As Boolean
    ''' <summary>
    ''' Set by SettingsDropDownClosed when the menu closed during a press that began with it closed.
    ''' OnMouseUp then posts a reopen.
    ''' </summary>
    Private blnReopenSettingsAfterMouseUp As Boolean
    ''' <summary>
    ''' True while this strip's form is borrowing the main form as owner. It makes
    ''' BeginSettingsOwnership and EndSettingsOwnership each act only once per cycle.
    ''' </summary>
    Private blnTemporarySettingsOwner As Boolean

    ''' <summary>
    ''' Hooks the settings item once the strip has a handle. OnMouseDown repeats the lookup, so an
    ''' item added later is still found.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        EnsureSettingsHandler()
    End Sub

    ''' <summary>
    ''' Restores the form's owner before unhooking, so a destroyed strip never leaves the main form
    ''' as a borrowed owner.
    ''' </summary>
    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        EndSettingsOwnership()
        RemoveSettingsHandler()
        MyBase.OnHandleDestroyed(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' Note whether the setup menu is already open before the user's mouse action
        ' changes it. That lets the mouse-up handler preserve normal toggle behavior.
        Dim objItemAtPoint As ToolStripItem = Me.GetItemAt(e.Location)
        ' Ownership is taken before the base handler opens the menu, so any dialog opened from it
        ' already has the main form in its owner chain.
        If IsSettingsItem(objItemAtPoint) Then
            EnsureSettingsHandler()
            BeginSettingsOwnership()
            blnSettingsMouseDown = True
            blnSettingsWasOpenAtMouseDown = objSettingsItem IsNot Nothing AndAlso objSettingsItem.DropDown.Visible
            blnReopenSettingsAfterMouseUp = False
        End If
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        ' WinForms normally handles ToolStripItem.Click after OnMouseUp. If the item
        ' still has focus there, its Enter handler can activate an owned form such as
        ' the Mail form and hide the setup dialog. Mark the form active first, then
        ' re-show the dialog after normal mouse-up processing.
        Dim objItemAtPoint As ToolStripItem = Me.GetItemAt(e.Location)
        ' Base processing runs first, so the drop-down state checked below is the one after this
        ' click.
        MyBase.OnMouseUp(e)
        If IsSettingsItem(objItemAtPoint) Then
            blnSettingsMouseDown = False
            If blnReopenSettingsAfterMouseUp Then
                blnReopenSettingsAfterMouseUp = False
                ' Posted with BeginInvoke so the reopen runs after the rest of this mouse message
                ' is processed.
                Me.BeginInvoke(New MethodInvoker(AddressOf ReopenSettingsDropDown))
            ElseIf objSettingsItem Is Nothing OrElse Not objSettingsItem.DropDown.Visible Then
                EndSettingsOwnership()
            End If
        Else
            ' A release anywhere else ends any borrowed ownership and clears the press state.
            blnSettingsMouseDown = False
            blnReopenSettingsAfterMouseUp = False
            EndSettingsOwnership()
        End If
    End Sub

    ''' <summary>
    ''' Caches the first item that IsSettingsItem accepts and attaches one DropDownClosed handler.
    ''' The early exit stops the handler from being added twice.
    ''' </summary>
    Private Sub EnsureSettingsHandler()
        If objSettingsItem IsNot Nothing Then Exit Sub
        For Each objItem As ToolStripItem In Me.Items
            If IsSettingsItem(objItem) Then
                objSettingsItem = CType(objItem, ToolStripDropDownItem)
                AddHandler objSettingsItem.DropDownClosed, AddressOf SettingsDropDownClosed
                Exit Sub
            End If
        Next
    End Sub

    Private Sub RemoveSettingsHandler()
        If objSettingsItem Is Nothing Then Exit Sub
        RemoveHandler objSettingsItem.DropDownClosed, AddressOf SettingsDropDownClosed
        objSettingsItem = Nothing
    End Sub

    Private Function IsSettingsItem(objItem As ToolStripItem) As Boolean
        ' Matching is by the item's Name only, so renaming mnuSetup disables all of this
        ' behaviour.
        Return objItem IsNot Nothing AndAlso objItem.Name = "mnuSetup"
    End Function

    ''' <summary>
    ''' A close during the press that opened the menu is turned into a reopen after mouse-up. Any
    ''' other close ends the borrowed ownership.
    ''' </summary>
    Private Sub SettingsDropDownClosed(sender As Object, e As EventArgs)
        If blnSettingsMouseDown AndAlso Not blnSettingsWasOpenAtMouseDown Then
            blnReopenSettingsAfterMouseUp = True
            Exit Sub
        End If
        EndSettingsOwnership()
    End Sub

    ''' <summary>
    ''' Reopens the settings menu only if the strip is alive, its form is the active form, and the
    ''' item is enabled and available. Otherwise ownership is released. While the menu stays
    ''' visible, ownership is kept until its next close.
    ''' </summary>
    Private Sub ReopenSettingsDropDown()
        Dim objForm As Form = Me.FindForm()
        If Me.IsDisposed OrElse Me.Disposing OrElse objSettingsItem Is Nothing Then
            EndSettingsOwnership()
            Exit Sub
        ElseIf objForm Is Nothing OrElse Form.ActiveForm IsNot objForm Then
            EndSettingsOwnership()
            Exit Sub
        ElseIf Not objSettingsItem.Enabled OrElse Not objSettingsItem.Available Then
            EndSettingsOwnership()
            Exit Sub
        End If
        If Not objSettingsItem.DropDown.Visible Then
            objSettingsItem.ShowDropDown()
            If Not objSettingsItem.DropDown.Visible Then EndSettingsOwnership()
        End If
    End Sub

    Private Sub BeginSettingsOwnership()
        ' Modal dialogs need an owner chain. Use the main form when Settings was opened
        ' from the compact Mail form; normal forms keep their existing owner.
        Dim objForm As Form = Me.FindForm()
        ' Skips when ownership is already borrowed, when there is no form or main form, when the
        ' form is the main form itself, already has an owner, or either form is disposed.
        If blnTemporarySettingsOwner OrElse objForm Is Nothing OrElse objMain Is Nothing OrElse objForm Is objMain OrElse objForm.Owner IsNot Nothing OrElse objForm.IsDisposed OrElse objMain.IsDisposed Then Exit Sub
        objOriginalOwner = objForm.Owner
        objForm.Owner = objMain
        blnTemporarySettingsOwner = True
    End Sub

    Private Sub EndSettingsOwnership()
        If Not blnTemporarySettingsOwner Then Exit Sub
        ' The owner is restored only on a live form. The flags are cleared either way, so a later
        ' BeginSettingsOwnership can start again.
        Dim objForm As Form = Me.FindForm()
        If objForm IsNot Nothing AndAlso Not objForm.IsDisposed Then objForm.Owner = objOriginalOwner
        objOriginalOwner = Nothing
        blnTemporarySettingsOwner = False
    End Sub

End Class

' Installs a patch from a ZIP file into the application's execution directory through a small
' dialog. The install button checks the input and administrator rights, remembers the chosen file
' in the INI settings, and prepares an empty staging folder. It then calls UnzipFile, which
' validates every entry path before extracting flat into that folder, and UpdateTargetFiles, which
' swaps each staged file into place and rolls back on failure. strPatchesPath is shared state: the
' click handler sets it, and the unzip, copy and cleanup steps all read it, so they must run in
' that order.
Option Compare Text

Imports Ionic.Zip
Imports System.Security.Principal

Public Class InstallPatches
    ''' <summary>
    ''' Tracks one staged file: where it comes from, where it goes, and whether it needs undoing
    ''' during rollback.
    ''' </summary>
    Public Class FileTarget
        Public strSourceFile As String
        Public strDestPath As String
        Public strDestFile As String
        ''' <summary>
        ''' Set to True once the existing destination has been renamed to .old or the new copy has
        ''' been written; rollback only touches entries with this flag set.
        ''' </summary>
        Public blnOK As Boolean = False
        Public Sub New(ByVal strSrcFile As String, ByVal strDstPth As String, ByVal strDstFile As String)
            strSourceFile = strSrcFile
            strDestPath = strDstPth
            Me.strDestFile = strDstFile
        End Sub
    End Class
    ''' <summary>
    ''' Staging folder for the current install; empty until the install button assigns it through
    ''' GetPatchesPath.
    ''' </summary>
    Private strPatchesPath As String = ""
    ''' <summary>
    ''' Pre-fills the box with the patch file saved by the previous install attempt, or with an
    ''' empty string if none was saved.
    ''' </summary>
    Private Sub InstallPatches_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtPatchFile.Text = objINIFile.GetString("Properties", "Patch file", "")
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Dim dlg As New OpenFileDialog()

        dlg.Title = "Please select the patch file"
        dlg.DefaultExt = ".zip"
        dlg.Filter = "ZIP files (*.zip)|*.zip|All files (*.*)|*.*"
        dlg.FilterIndex = 1

        If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            txtPatchFile.Text = dlg.FileName
        End If
        dlg.Dispose()

    End Sub


    ''' <summary>
    ''' Each check ends with an early Return so nothing on disk changes until the file exists,
    ''' rights are sufficient, and the staging folder is ready.
    ''' </summary>
    Private Sub btnInstallPatches_Click(sender As Object, e As EventArgs) Handles btnInstallPatches.Click
        Dim strFile As String

        strFile = txtPatchFile.Text.Trim()

        ' Under Option Compare Text this is a text comparison against the trimmed input, so a
        ' blank or all-space entry is rejected here.
        If strFile = "" Then
            MessageBox.Show("Please enter the name of the patch file", "Missing patch file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtPatchFile.Focus()
            Return
        Else
            If IO.File.Exists(strFile) = False Then
                MessageBox.Show("The specified patch file does not exist", "Missing patch file", MessageBoxButtons.OK, MessageBoxIcon.Error)
                txtPatchFile.Focus()
                Return
            End If
        End If

        Try
            ' Replacing files under Program Files needs elevation, so an install from there
            ' without admin rights stops before any file is touched; installs elsewhere skip the
            ' role check.
            If IsInstalledInProgramFiles() AndAlso Not IsRunningAsAdministrator() Then
                EventsLog("[InstallPatches] Patch installation stopped because Tortatra Express is running without administrator privileges from " & strExecutionDirectory, True)
                MessageBox.Show("Tortatra Express is installed in a Windows-protected folder:" & vbCrLf & vbCrLf & strExecutionDirectory & vbCrLf & vbCrLf & "Windows requires administrator permission to replace files in this folder." & vbCrLf & vbCrLf & "Close Tortatra Express, right-click the Tortatra Express shortcut, select 'Run as administrator', and then install the patch again.", "Administrator permission required", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        Catch ex As Exception
            Exceptions("InstallPatches.btnInstallPatches_Click exception checking administrator privileges: " & ex.ToString, True)
            MessageBox.Show("Tortatra Express could not determine whether administrator permission is available." & vbCrLf & vbCrLf & ex.Message, "Unable to verify permissions", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The path is saved before extraction so it is remembered even if the install later fails.
        objINIFile.WriteString("Properties", "Patch file", strFile)
        objINIFile.Flush()

        ' Empty the patches folder
        Try
            strPatchesPath = GetPatchesPath()
            If IO.Directory.Exists(strPatchesPath) Then
                ' Clearing the staging folder would delete the chosen patch itself, so a patch
                ' stored inside it is refused first.
                If IsPathInFolder(strFile, strPatchesPath) Then
                    MessageBox.Show("The selected patch file is inside the folder used to extract patches:" & vbCrLf & vbCrLf & strPatchesPath & vbCrLf & vbCrLf & "Move the patch file to another folder and select it again.", "Move patch file", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                ' Leftovers from an earlier run are removed so only this patch's files get copied
                ' into the application folder.
                ClearPatchesFolder(strPatchesPath)
            Else
                IO.Directory.CreateDirectory(strPatchesPath)
            End If
        Catch ex As Exception
            Exceptions("InstallPatches.btnInstallPatches_Click exception accessing " & strPatchesPath & ": " & ex.ToString, True)
            MessageBox.Show("Tortatra Express could not create or access the folder used to extract patch files:" & vbCrLf & vbCrLf & strPatchesPath & vbCrLf & vbCrLf & ex.Message, "Patch folder error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Unzip the file
        Dim blnStatus As Boolean = UnzipFile(strFile)
        ' A rejected archive and an extraction exception both arrive here as False; the log
        ' written by UnzipFile tells which one happened.
        If blnStatus = False Then
            MessageBox.Show("Unable to unzip the patch file", "Error unzipping file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' Install the files
        blnStatus = UpdateTargetFiles(strExecutionDirectory, strPatchesPath)
        ' The DialogResult passes the outcome to whatever opened this dialog, and Close ends the
        ' form in both cases.
        If blnStatus = True Then
            MessageBox.Show("Patch files were successfully installed." & vbCr & "Tortatra Express will now restart.", "Successfully installed patches", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            MessageBox.Show("Patch files were NOT successfully installed." & vbCr & "See the log file for additional information.", "Failure installing patches", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
        Me.Close()

    End Sub

    ''' <summary>
    ''' Installs under Program Files stage in the user's temp folder, which is writable without
    ''' elevation; other installs stage in a Patches subfolder beside the executable. Both paths end
    ''' with a separator.
    ''' </summary>
    Private Function GetPatchesPath() As String
        If IsInstalledInProgramFiles() Then
            Return IO.Path.Combine(IO.Path.GetTempPath, "Tortatra Express Patches\")
        End If

        Return IO.Path.Combine(strExecutionDirectory, "Patches\")
    End Function

    ''' <summary>
    ''' Only the folder's top-level items are visited; subfolders are deleted recursively through
    ''' DirectoryInfo.Delete(True).
    ''' </summary>
    Private Sub ClearPatchesFolder(ByVal strFolder As String)
        Dim objFolder As New IO.DirectoryInfo(strFolder)
        Dim objItems() As IO.FileSystemInfo

        objItems = objFolder.GetFileSystemInfos()
        For Each item In objItems
            ' Deleting a read-only file throws, so the flag is cleared first while every other
            ' attribute is kept.
            If (item.Attributes And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                item.Attributes = item.Attributes And Not IO.FileAttributes.ReadOnly
            End If

            Dim objDirectory As IO.DirectoryInfo = TryCast(item, IO.DirectoryInfo)
            If objDirectory IsNot Nothing Then
                objDirectory.Delete(True)
            Else
                item.Delete()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks both the 64-bit and the 32-bit Program Files roots, because the application may sit
    ''' under either one.
    ''' </summary>
    Private Function IsInstalledInProgramFiles() As Boolean
        Dim strProgramFiles As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        Dim strProgramFilesX86 As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)

        Return IsPathInFolder(strExecutionDirectory, strProgramFiles) OrElse
            IsPathInFolder(strExecutionDirectory, strProgramFilesX86)
    End Function

    ''' <summary>
    ''' Tests whether the current Windows token is in the built-in Administrators role; under UAC a
    ''' non-elevated process usually reports False.
    ''' </summary>
    Private Function IsRunningAsAdministrator() As Boolean
        Using objIdentity As WindowsIdentity = WindowsIdentity.GetCurrent()
            Dim objPrincipal As New WindowsPrincipal(objIdentity)
            Return objPrincipal.IsInRole(WindowsBuiltInRole.Administrator)
        End Using
    End Function

    ''' <summary>
    ''' Blank input on either side yields False rather than an exception from GetFullPath.
    ''' </summary>
    Private Function IsPathInFolder(ByVal strPath As String, ByVal strFolder As String) As Boolean
        If String.IsNullOrWhiteSpace(strPath) OrElse String.IsNullOrWhiteSpace(strFolder) Then Return False

        ' Both paths are normalized and given exactly one trailing separator, so "C:\AppX" is not
        ' taken as inside "C:\App", because "C:\AppX\" does not start with "C:\App\".
        Dim strResolvedPath As String = IO.Path.GetFullPath(strPath).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim strResolvedFolder As String = IO.Path.GetFullPath(strFolder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar

        ' A path equal to the folder also counts as inside, e.g. "C:\Program Files" against
        ' "C:\Program Files\" gives True.
        Return strResolvedPath.StartsWith(strResolvedFolder, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Stops at the first entry whose name TryResolveContainedUpdatePath rejects against the
    ''' staging root and returns that name through strInvalidEntry; an archive with no entries
    ''' passes.
    ''' </summary>
    Private Function ValidatePatchArchive(ByVal zFile As Ionic.Zip.ZipFile,
                                          ByVal strDestinationRoot As String,
                                          ByRef strInvalidEntry As String) As Boolean
        strInvalidEntry = ""

        For Each e As ZipEntry In zFile
            Dim strDestinationPath As String = ""

            If Not TryResolveContainedUpdatePath(
                strDestinationRoot,
                e.FileName,
                strDestinationPath
            ) Then
                strInvalidEntry = e.FileName
                Return False
            End If
        Next

        Return True
    End Function

    '----------------------------------------------------------------------------------------------
    '   Function:		UnzipFile()
    '	
    '   Purpose:	    Unzips the patch file to the patch-staging folder
    '	
    '   Input:		    strFile                     Name of file to unzip 
    '	
    '   Output:		    Returns:		Boolean.            True=Successful, false=Error
    '	
    '   Calls:		    ValidatePatchArchive
    '	
    '   Notes:		    None
    '----------------------------------------------------------------------------------------------
    Private Function UnzipFile(ByVal strFile As String) As Boolean

        Try
            Using zFile As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile(strFile)
                Dim strInvalidEntry As String = ""

                ' Validation runs before anything is extracted, so a rejected archive writes no
                ' file.
                If Not ValidatePatchArchive(zFile, strPatchesPath, strInvalidEntry) Then
                    If strInvalidEntry Is Nothing Then strInvalidEntry = ""

                    ' Line breaks are removed from the entry name so that one log call cannot
                    ' write several log lines.
                    strInvalidEntry = strInvalidEntry.Replace(vbCr, "").Replace(vbLf, "")
                    EventsLog("[InstallPatches.UnzipFile] Patch archive rejected because a path " &
                              "is outside the patch-staging folder: " & strInvalidEntry, True)

                    Return False
                End If

                ' Folder paths inside the archive are dropped, and every file lands directly in
                ' the staging root, which is the only level UpdateTargetFiles reads.
                zFile.FlattenFoldersOnExtract = True

                ' With flattening, two entries with the same file name in different archive
                ' folders map to one file; OverwriteSilently lets the later one replace the
                ' earlier without an error.
                zFile.ExtractAll(strPatchesPath, ExtractExistingFileAction.OverwriteSilently)
            End Using

        Catch ex As Exception
            ' Any failure to open or extract the archive, such as a corrupt ZIP, is logged here
            ' and reported as False.
            EventsLog("[InstallPatches.UnzipFile] EXCEPTION: " & ex.ToString, True)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Works in phases: delete stale .old files, rename each current target to .old, copy the new
    ''' files, and on an error in the last two phases undo every flagged entry. Returns True only if
    ''' no rename or copy failed.
    ''' </summary>
    Private Function UpdateTargetFiles(ByVal strAppPath As String, ByVal strSourcePath As String) As Boolean
        Dim objFileSystemEntries As New List(Of FileTarget)
        Dim blnGoError As Boolean = False
        ' Only top-level files of the staging folder are installed; subfolders are ignored.
        Dim strFiles() As String = IO.Directory.GetFiles(strSourcePath)

        ' Create the list of files
        For Each strFile As String In strFiles
            Dim intIndex As Integer = strFile.LastIndexOf("\")
            ' The destination is the file name appended straight to strAppPath, so strAppPath has
            ' to end with a separator, e.g. "C:\App\" + "main.dll" gives "C:\App\main.dll".
            Dim strDestFile As String = strAppPath & strFile.Substring(intIndex + 1)
            Dim objFileTarget As New FileTarget(strFile, strAppPath, strDestFile)
            objFileSystemEntries.Add(objFileTarget)

            ' Mark the source file as normal
            IO.File.SetAttributes(strFile, IO.FileAttributes.Normal)
        Next
        ' Remove any .old files
        Try
            ' First try to delete the .old files if they exist
            For Each objEntry As FileTarget In objFileSystemEntries
                ' File.Move below throws if the .old name already exists, so stale backups are
                ' deleted first; a failure here returns before any target has been renamed.
                Try
                    If IO.File.Exists(objEntry.strDestFile & ".old") = True Then
                        IO.File.SetAttributes(objEntry.strDestFile & ".old", IO.FileAttributes.Normal) ' Make it a normal file
                        IO.File.Delete(objEntry.strDestFile & ".old")
                    End If
                Catch ex As Exception
                    EventsLog("[Patches.UpdateTargetFile 2] EXCEPTION: " & ex.Message, True)
                    Return False
                End Try
            Next

            ' Now move the current files to be replaced out of the way
            For Each objEntry As FileTarget In objFileSystemEntries
                ' The first failure stops the loop, and entries already renamed keep blnOK = True
                ' so rollback can restore them.
                Try
                    If IO.Directory.Exists(objEntry.strDestPath) = False Then
                        IO.Directory.CreateDirectory(objEntry.strDestPath)
                    End If
                    ' Move the target file out of the way
                    If IO.File.Exists(objEntry.strDestFile) = True Then
                        ' Renaming instead of deleting keeps the old version as a backup, and it
                        ' also works for a loaded executable or DLL, which Windows lets be renamed
                        ' but not overwritten.
                        IO.File.Move(objEntry.strDestFile, objEntry.strDestFile & ".old")
                        objEntry.blnOK = True ' Flag we moved the file
                    End If
                Catch ex As Exception
                    EventsLog("[Patches.UpdateTargetFile 3] EXCEPTION: " & ex.Message, True)
                    blnGoError = True
                    Exit For
                End Try
            Next

            ' If we succeeded moving to the old files out of the way, we can copy the new files
            If blnGoError = False Then
                ' File.Copy without overwrite is safe here because each existing target was
                ' renamed to .old in the previous loop.
                For Each objEntry As FileTarget In objFileSystemEntries
                    Try
                        ' Mark the source file as normal
                        IO.File.SetAttributes(objEntry.strSourceFile, IO.FileAttributes.Normal)
                        IO.File.Copy(objEntry.strSourceFile, objEntry.strDestFile)
                        objEntry.blnOK = True
                        EventsLog("[Patches.UpdateTargetFile] File successfully deployed:  " & objEntry.strDestFile, True)
                    Catch ex As Exception
                        EventsLog("[Patches.UpdateTargetFile 4] EXCEPTION: " & ex.Message, True)
                        blnGoError = True
                        Exit For
                    End Try
                Next
            End If


            ' Else if we got an error, we need to put everything back to normal.
            If blnGoError = True Then
                ' An entry flagged only by the rename has no new file yet, so it just gets its
                ' .old restored; an entry that had no original and was copied is simply deleted.
                EventsLog("[Patches.UpdateTargetFile] Deployment failed.  Attempting to restore original files", True)

                For Each objEntry As FileTarget In objFileSystemEntries
                    ' Unflagged entries were never changed, so they are left alone.
                    If objEntry.blnOK = True Then
                        Try
                            ' First delete the new file
                            If IO.File.Exists(objEntry.strDestFile) = True Then
                                IO.File.SetAttributes(objEntry.strDestFile, IO.FileAttributes.Normal) ' Make it a normal file so we can delete it
                                IO.File.Delete(objEntry.strDestFile)
                            End If
                            ' Now get the old file restored
                            If IO.File.Exists(objEntry.strDestFile & ".old") = True Then
                                IO.File.Move(objEntry.strDestFile & ".old", objEntry.strDestFile)
                                EventsLog("[Patches.UpdateTargetFile] File restored: " & objEntry.strDestFile, True)
                            End If
                        Catch ex As Exception
                            ' A restore error is logged and the loop goes on, so one stuck file
                            ' does not stop the others from being restored.
                            EventsLog("[Patches.UpdateTargetFile 5] Recovery attempt error - EXCEPTION: " & ex.Message, True)
                        End Try
                    End If
                Next

            End If
        Catch ex As Exception
            ' Catches errors outside the per-file handlers; this path leaves blnGoError unchanged.
            EventsLog("[Patches.UpdateTargetFile end] Exception : " & ex.Message, True)
        End Try

        ' Remove the Patches folder and files it contains
        RemovePatchesFolder(strPatchesPath)
        ' The staging folder has already been deleted at this point, on success and on failure
        ' alike; the early return after a failed .old delete skips that cleanup.
        Return Not (blnGoError)
    End Function

    ''' <summary>
    ''' A cleanup failure is only logged, so it never changes the install result.
    ''' </summary>
    Private Sub RemovePatchesFolder(ByVal strFolder As String)
        Try
            IO.Directory.Delete(strFolder, True)
        Catch ex As Exception
            EventsLog("[Patches.RemovePatchesFolder] EXCEPTION: " & ex.Message, True)
        End Try
    End Sub
End Class

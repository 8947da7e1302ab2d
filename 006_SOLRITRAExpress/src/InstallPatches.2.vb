' Installs a patch supplied as a ZIP file over the files in the execution directory. The chosen
' path is saved to the INI file, and the archive is extracted into a fresh Patches folder. Each
' extracted file then replaces the file of the same name in the application folder in three
' passes: stale ".old" copies are cleared, originals are renamed to ".old", and the new files are
' copied in. If the rename or copy pass fails, the changed targets are rolled back. The Patches
' folder is deleted after the deployment attempt, and the dialog result tells the caller whether
' deployment succeeded.
Option Compare Text

Imports System.IO
Imports Ionic.Zip

Public Class InstallPatches
    ''' <summary>
    ''' Staging folder for extracted files. It is deleted and recreated before each extraction and
    ''' deleted again after deployment.
    ''' </summary>
    Private strPatchesPath As String = Path.Combine(strExecutionDirectory, "Patches\")

    ''' <summary>
    ''' One file to deploy. blnOK is set once its destination has been changed, either by renaming
    ''' the original or by copying the new file, and rollback only touches targets where it is set.
    ''' </summary>
    Public Class FileTarget
        Public strSourceFile As String
        Public strDestPath As String
        Public strDestFile As String
        Public blnOK As Boolean = False

        Public Sub New(strSrcFile As String, strDstPth As String, strDstFile As String)
            strSourceFile = strSrcFile
            strDestPath = strDstPth
            strDestFile = strDstFile
        End Sub
    End Class

    Private Sub InstallPatches_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Restores the last used patch path, or leaves the box empty if none was saved.
        txtPatchFile.Text = objINIFile.GetString("Properties", "Patch file", "")
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Dim objOFD As New OpenFileDialog
        objOFD.Title = "Please select the patch file"
        objOFD.DefaultExt = ".zip"
        objOFD.Filter = "ZIP files (*.zip)|*.zip|All files (*.*)|*.*"
        objOFD.FilterIndex = 1
        If objOFD.ShowDialog = DialogResult.OK Then     ' if a file was selected...
            txtPatchFile.Text = objOFD.FileName
        End If
    End Sub

    Private Sub btnInstallPatches_Click(sender As Object, e As EventArgs) Handles btnInstallPatches.Click
        Dim strPLZ As String = txtPatchFile.Text.Trim
        If strPLZ = "" Then
            MessageBox.Show("Please enter the name of the patch file", "Missing patch file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtPatchFile.Focus()
            Exit Sub
        End If
        If File.Exists(strPLZ) = False Then
            MessageBox.Show("The specified patch file does not exist", "Missing patch file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtPatchFile.Focus()
            Exit Sub
        End If
        ' Saved before extraction, so the path is remembered even when the install then fails.
        objINIFile.WriteString("Properties", "Patch file", strPLZ)               ' so when renewing the patches of this version, we'll know where it is
        objINIFile.Flush()
        ' Cleared first so that files left from an earlier extraction are not deployed along with
        ' this patch.
        If Directory.Exists(strPatchesPath) Then RemovePatchesFolder(strPatchesPath)
        Directory.CreateDirectory(strPatchesPath)
        If UnzipFile(strPLZ) = False Then
            RemovePatchesFolder(strPatchesPath)
            MessageBox.Show("Unable to unzip the patch file", "Error unzipping file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        Else
            ' A deployment success closes with OK and a failure closes with Cancel. An unzip
            ' failure exits above without closing, so the user can pick another file.
            If UpdateTargetFiles(strExecutionDirectory, strPatchesPath) Then
                MessageBox.Show("Patch files were successfull installed." & vbCr &
                "Tortatra Express will now restart.", "Successfully installed patches", MessageBoxButtons.OK, MessageBoxIcon.Information)
                DialogResult = DialogResult.OK
            Else
                MessageBox.Show("Patch files were NOT successfull installed." & vbCr &
                "See the log file for additional information.",
                "Failure installing patches", MessageBoxButtons.OK, MessageBoxIcon.Error)
                DialogResult = DialogResult.Cancel
            End If
        End If
        Me.Close()


    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    '
    '   Unzip a zip file and extract its contents.  Thank you very much DotNetZip authors!
    '
    Private Function UnzipFile(strFile As String) As Boolean
        Try
            Using objZipFile = New ZipFile(strFile)
            ' Every entry is extracted straight into the Patches folder and subfolders are
            ' dropped. Entries with the same name in different folders overwrite each other, and
            ' the last one extracted wins.
            objZipFile.FlattenFoldersOnExtract = True
            objZipFile.ExtractAll(strPatchesPath, ExtractExistingFileAction.OverwriteSilently)
            End Using
        Catch ex As Exception
            EventsLog("[InstallPatches.UnzipFile] EXCEPTION: " & ex.ToString, True)
            Return False
        End Try
        Return True
    End Function

    Private Function UpdateTargetFiles(strAppPath As String, strSourcePath As String) As Boolean
        Dim objTargets As New List(Of FileTarget)
        Dim blnFailed As Boolean = False

        ' Only top-level files are read, which is why extraction flattens folders. For example,
        ' "...\Patches\app.dll" with strAppPath "C:\App\" gives "C:\App\app.dll". Because the path
        ' is joined by plain concatenation, strAppPath must end with a separator.
        For Each strFile As String In Directory.GetFiles(strSourcePath)
            Dim intSlashPos As Integer = strFile.LastIndexOf("\")
            Dim strDestFile As String = strAppPath & strFile.Substring(intSlashPos + 1)
            Dim objTgt As New FileTarget(strFile, strAppPath, strDestFile)
            objTargets.Add(objTgt)
            ' Clears read-only and other attributes that came from the archive so later steps can
            ' handle the file.
            File.SetAttributes(strFile, FileAttributes.Normal)
        Next

        ' Old ".old" copies must go first, because the File.Move below fails if its destination
        ' exists. A failure here returns before any destination file has changed.
        Try ' First remove all prior installations of the NEW copy, if any
            For Each objTgt As FileTarget In objTargets
                Try
                    If File.Exists(objTgt.strDestFile & ".old") Then
                        File.SetAttributes(objTgt.strDestFile & ".old", FileAttributes.Normal)
                        File.Delete(objTgt.strDestFile & ".old")
                    End If
                Catch ex As Exception
                    EventsLog("[Patches.UpdateTargetFile 2] EXCEPTION: " & ex.Message, True)
                    RemovePatchesFolder(strPatchesPath)
                    Return False
                End Try
            Next

            ' A file with no existing original is not marked, because it is a new addition. The
            ' pass stops at the first error.
            For Each objTgt As FileTarget In objTargets     ' but only if all the files are there...
                Try
                    If Not Directory.Exists(objTgt.strDestPath) Then Directory.CreateDirectory(objTgt.strDestPath)
                    If File.Exists(objTgt.strDestFile) Then
                        File.Move(objTgt.strDestFile, objTgt.strDestFile & ".old")
                        objTgt.blnOK = True
                    End If
                Catch ex As Exception
                    EventsLog("[Patches.UpdateTargetFile 3] EXCEPTION: " & ex.Message, True)
                    blnFailed = True
                    Exit For
                End Try
            Next

            If blnFailed = False Then
                For Each objTgt As FileTarget In objTargets     ' and write them all
                    Try
                        File.SetAttributes(objTgt.strSourceFile, FileAttributes.Normal)
                        ' Copy without overwrite works here because each existing original was
                        ' moved out of the way in the previous pass.
                        File.Copy(objTgt.strSourceFile, objTgt.strDestFile)
                        objTgt.blnOK = True
                        EventsLog("[Patches.UpdateTargetFile] File successfully deployed:  " & objTgt.strDestFile, True)
                    Catch ex As Exception
                        EventsLog("[Patches.UpdateTargetFile 4] EXCEPTION: " & ex.Message, True)
                        blnFailed = True
                        Exit For
                    End Try
                Next
            End If

            ' Example: A, B and C are all renamed, then the copy of B fails. A's new file is
            ' deleted and A.old is renamed back. B and C have no new file, so only their ".old"
            ' copies are renamed back. A file that had no original and was copied is deleted,
            ' leaving it absent as before.
            If blnFailed = True Then
                EventsLog("[Patches.UpdateTargetFile] Deployment failed.  Attempting to restore original files", True)
                For Each objTgt As FileTarget In objTargets
                    If objTgt.blnOK = True Then
                        Try
                            If File.Exists(objTgt.strDestFile) Then
                                File.SetAttributes(objTgt.strDestFile, FileAttributes.Normal)
                                File.Delete(objTgt.strDestFile)
                            End If
                            If File.Exists(objTgt.strDestFile & ".old") Then
                                File.Move(objTgt.strDestFile & ".old", objTgt.strDestFile)
                                EventsLog("[Patches.UpdateTargetFile] File restored: " & objTgt.strDestFile, True)
                            End If
                        Catch ex As Exception
                            EventsLog("[Patches.UpdateTargetFile 5] Recovery attempt error - EXCEPTION: " & ex.Message, True)
                        End Try
                    End If
                Next
            End If

        Catch ex As Exception
            EventsLog("[Patches.UpdateTargetFile end] Exception : " & ex.Message, True)
        End Try

        ' Runs after both success and failure. The early return above has already removed the
        ' folder itself.
        RemovePatchesFolder(strPatchesPath)     ' always remove the patches folder

        Return Not blnFailed
    End Function

    Private Sub RemovePatchesFolder(strFolder As String)
        Try
            ' Deletes recursively. Errors are only logged so that the caller can carry on.
            Directory.Delete(strFolder, True)
        Catch ex As Exception
            EventsLog("[Patches.RemovePatchesFolder] EXCEPTION: " & ex.Message, True)
        End Try
    End Sub
End Class

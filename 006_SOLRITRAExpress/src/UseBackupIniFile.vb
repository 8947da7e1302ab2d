' Lets the user replace the program's INI file with one of several dated backup copies. The
' constructor sorts the backup paths in descending order, and the Load handler turns each name
' into a date for display in that same order, so the combo box index picks the matching path. A
' restore disposes the live INIFile object, deletes and replaces the file, then opens a new
' INIFile, with the save timer held off until the copy is done or has failed.
Option Compare Text

Public Class UseBackupIniFile
    Dim aryFiles As String()

    Public Sub New(ByVal aryFilesAvailable As String())

        InitializeComponent()
        ' Sorted descending by name; the combo box list keeps this order, so entry i in the list
        ' refers to aryFiles(i).
        aryFiles = aryFilesAvailable.OrderBy(Function(x) x).Reverse.ToArray

    End Sub
    Private Sub UseBackupIniFile_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim strFirstDate As String = ""

        For Each strFile As String In aryFiles

            Dim intIndx As Integer = strFile.IndexOf("_"c)
            ' The 14 characters after the first underscore are parsed as a network date, giving
            ' 1990 if unparseable, and shown in local time; fewer than 14 characters there make
            ' Substring throw.
            Dim strFileNameDate As String = FormatDateDash(ParseNetworkDate(strFile.Substring(intIndx + 1, 14), #1/1/1990#, "").ToLocalTime, False)

            cmbFileDates.Items.Add(strFileNameDate)
            If strFirstDate = "" Then strFirstDate = strFileNameDate

        Next

        ' Preselects the first entry, the top of the descending list.
        cmbFileDates.Text = strFirstDate

    End Sub

    Private Sub btnUseBackupFile_Click(sender As Object, e As EventArgs) Handles btnUseBackupFile.Click
        ' There is a backup file. Ask user if they want to copy it.

        Dim intIdx As Integer = cmbFileDates.SelectedIndex
        ' With nothing selected, the dialog only closes and the INI file is left as it is.
        If intIdx >= 0 Then
            ' Back up file selected
            Dim strFileDate As String = cmbFileDates.Text
            Dim strFileName As String = aryFiles(intIdx)

            'Stop the timer so that it doesn't try to save while we are delelting the file
            blnEnableTimer = False

            If Not (objINIFile Is Nothing) Then
                Try
                    ' Errors while disposing are ignored so the restore can go on.
                    objINIFile.Dispose()
                Catch

                End Try
                objINIFile = Nothing
            End If

            Dim strINIfilename As String = strExecutionDirectory & "SOLRITRA Express.ini"

            If IO.File.Exists(strINIfilename) Then
                IO.File.Delete(strINIfilename)
            End If

            Try
                System.IO.File.Copy(strFileName, strINIfilename, True)
                ' Opens a new INIFile over the copied file so the rest of the program reads the
                ' restored settings.
                objINIFile = New INIFile("", True, False)

                blnEnableTimer = True
                ReportEvent("UseIniBackup", strFileDate)

                MsgBox("SOLRITRA Express.ini file has been restored from the backup saved " & strFileDate,
                        MsgBoxStyle.Information)
                Me.DialogResult = DialogResult.OK
            Catch
                ' The timer is turned back on after a failure too, so saving resumes either way.
                blnEnableTimer = True
                MsgBox("Exception copying backup .ini file: " & Err.Description,
                            MsgBoxStyle.Exclamation)
                Me.DialogResult = DialogResult.Cancel
            End Try
        End If

        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub
End Class

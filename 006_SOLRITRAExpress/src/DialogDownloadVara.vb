Option Compare Text
Imports System.IO

''' <summary>
''' Lets the operator locate the Vara program or open its download site. The caller reads the chosen
''' path through GetProgramFile.
''' </summary>
Public Class DialogDownloadVara
    Dim strProgramFile As String = ""

    Public Function GetProgramFile() As String

        ' Get the name of the program file
        '   Return "" if user changed their mind

        Return strProgramFile

    End Function


    Private Sub btnDownloadVara_Click(sender As Object, e As EventArgs) Handles btnDownloadVara.Click
        ' Open the Vara download site for the user
        Try
            Diagnostics.Process.Start("https://rosmodem.wordpress.com/")
        Catch
            MessageBox.Show("Error accessing Vara site: " & Err.Description, "Website access error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' The dialog closes whether or not the browser opened, with no program file chosen.
        Close()

    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click

        ' Linux systems won't be able to access the file directory then do a file exists check
        '  They can start the program anytime after downloading Vara

        strProgramFile = txtVaraProgram.Text.Trim

        ' A blank box is treated as the operator backing out, not as an error.
        If strProgramFile = "" Then
            DialogResult = DialogResult.Cancel
        Else
            If File.Exists(strProgramFile) Then
                DialogResult = DialogResult.OK
            Else
                MsgBox("Cannot open " & strProgramFile)
                ' A missing file keeps the dialog open so the path can be corrected.
                Exit Sub
            End If
        End If

        Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        DialogResult = DialogResult.Cancel
        Close()

    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click

        Dim dlg As OpenFileDialog = New OpenFileDialog()

        dlg.Title = "Please select the Vara TNC program file"
        dlg.DefaultExt = ".exe"
        dlg.Filter = "exe files (*.exe)|*.exe|All files (*.*)|*.*"
        dlg.FilterIndex = 1

        If dlg.ShowDialog() = DialogResult.OK Then
            txtVaraProgram.Text = dlg.FileName
        End If
        dlg.Dispose()

    End Sub

    Private Sub txtVaraProgram_TextChanged(sender As Object, e As EventArgs) Handles txtVaraProgram.TextChanged

        ' A full path name must be entered by the user.

        If (txtVaraProgram.Text.Trim.Contains("\")) Then
            ' A backslash is the only full-path test here. Whether the file exists is checked when
            ' Run Vara is clicked.
            btnClose.Enabled = True

        Else
            btnClose.Enabled = False
        End If


    End Sub
End Class

''' <summary>
''' Edits four settings kept in the INI section named by CallsignAndQualifier(): the default
''' template path, whether it is enabled, a template sequence number and that number's digit count.
''' Load fills the controls from that section, and Close validates the numbers and writes everything
''' back. Cancel closes without writing anything.
''' </summary>
Public Class DialogDefaultTemplate
    Private Sub DialogDefaultTemplate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Missing keys fall back to an empty path, disabled, sequence 0 and 1 digit.
        txtDefaultTemplate.Text = objINIFile.GetString(CallsignAndQualifier(), "Default template", "")
        chkEnableDefaultTemplate.Checked = objINIFile.GetBoolean(CallsignAndQualifier(), "Enable default template", False)
        txtSeqNum.Text = objINIFile.GetInteger(CallsignAndQualifier(), "Template seq num", 0).ToString
        txtSeqNumDigits.Text = objINIFile.GetInteger(CallsignAndQualifier(), "Template seq digits", 1).ToString
    End Sub

    Private Sub btnSelectDefaultTemplate_Click(sender As Object, e As EventArgs) Handles btnSelectDefaultTemplate.Click
        ' The True argument is passed to TemplateManager, and the chosen template is read back
        ' through SelectedTemplate after OK.
        Dim dlg As New TemplateManager(True)
        If (dlg.ShowDialog() <> DialogResult.OK) Then Exit Sub
        Dim defaultTemplate As FileDescriptor = dlg.SelectedTemplate()
        If defaultTemplate IsNot Nothing Then
            Try
                ' Reading the whole file means a path that cannot be opened is reported and kept
                ' out of the text box.
                Dim TemplateText As String = System.IO.File.ReadAllText(defaultTemplate.FullPath)
            Catch ex As Exception
                MsgBox("Error opening " & defaultTemplate.FullPath & ":" & ex.Message)
                Exit Sub
            End Try

            txtDefaultTemplate.Text = defaultTemplate.FullPath.Trim
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' write INI settings then close.
        Dim seqNum As Integer
        Try
            ' A non-numeric value stops the close before any setting is written.
            seqNum = Convert.ToInt32(txtSeqNum.Text.Trim())
            objINIFile.WriteInteger(CallsignAndQualifier(), "Template seq num", seqNum)
        Catch err As Exception
            MsgBox("The sequence number is not numeric: " + txtSeqNum.Text.Trim())
            Exit Sub
        End Try

        Dim seqDigits As Integer
        ' The sequence number is already saved at this point, so a bad digit count leaves it
        ' written while the other settings are not.
        Try
            seqDigits = Convert.ToInt32(txtSeqNumDigits.Text.Trim())
            ' Values below 1 are stored as 1, so 0 or -3 become 1.
            If seqDigits < 1 Then seqDigits = 1
            objINIFile.WriteInteger(CallsignAndQualifier(), "Template seq digits", seqDigits)
        Catch err As Exception
            MsgBox("The number of digits for the sequence number is not numeric: " + txtSeqNumDigits.Text.Trim())
            Exit Sub
        End Try

        objINIFile.WriteString(CallsignAndQualifier(), "Default template", txtDefaultTemplate.Text.Trim())
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Enable default template", chkEnableDefaultTemplate.Checked)
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub GroupBox2_Enter(sender As Object, e As EventArgs) Handles GroupBox2.Enter

    End Sub

    Private Sub GroupBox1_Enter(sender As Object, e As EventArgs) Handles GroupBox1.Enter

    End Sub
End Class

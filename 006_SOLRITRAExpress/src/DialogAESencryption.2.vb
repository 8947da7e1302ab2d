''' <summary>
''' Edits the Pactor AES firmware key held in the shared strPactorAESkey and shows it on load. Save
''' normalises the key, stores it globally and in the INI file, then closes with OK. Cancel leaves
''' both untouched.
''' </summary>
Public Class DialogAESencryption

    Private Sub DialogAESencryption_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        txtPactorAESkey.Text = strPactorAESkey

    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        strPactorAESkey = txtPactorAESkey.Text.Trim.ToUpper
        ' The check runs after ToUpper, so any letter case matches. For example, " flicense abc1 "
        ' becomes "FLICENSE ABC1", and Substring(8).Trim then leaves "ABC1".
        If strPactorAESkey.StartsWith("FLICENSE") Then strPactorAESkey = strPactorAESkey.Substring(8).Trim

        objINIFile.WriteString("Pactor", "AES Firmware Key", strPactorAESkey)

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class

''' <summary>
''' Load and Save share the outer strPactorAESkey, so the box shows the key already held in memory.
''' </summary>
Public Class DialogAESencryption

    Private Sub DialogAESencryption_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtPactorAESkey.Text = strPactorAESkey
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' A pasted " flicense abc " becomes "FLICENSE ABC", and Substring(8).Trim then leaves
        ' "ABC".
        strPactorAESkey = txtPactorAESkey.Text.Trim.ToUpper

        'remove any 'FLICENSE ' string the user may have copied into the box
        If strPactorAESkey.StartsWith("FLICENSE") Then strPactorAESkey = strPactorAESkey.Substring(8).Trim

        objINIFile.WriteString("Pactor", "AES Firmware Key", strPactorAESkey)

        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Closing here leaves strPactorAESkey and the settings file unchanged.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

End Class

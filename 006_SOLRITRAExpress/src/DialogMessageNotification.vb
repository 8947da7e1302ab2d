Option Compare Text

''' <summary>
''' Chooses the sound played when new messages arrive: "(none)" or a .wav file in the program
''' folder. The choice is kept in strNewMessageNotificationSound and under "New Message Sound" in
''' [Properties]; ReadSettings reads it at start.
''' </summary>
Public Class DialogMessageNotification
    Inherits Form

    Friend WithEvents cmbSound As New ComboBox With {.Left = 12, .Top = 12, .Width = 260, .DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Left = 100, .Top = 50, .Width = 80}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 192, .Top = 50, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.Text = "New message notification sound"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(284, 86)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Me.Controls.AddRange(New Control() {cmbSound, btnOK, btnCancel})
    End Sub

    Public Shared Sub ReadSettings()
        strNewMessageNotificationSound = objINIFile.GetString("Properties", "New Message Sound", strNewMessageNotificationSound)
    End Sub

    Private Sub DialogMessageNotification_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cmbSound.Items.Add("(none)")
        For Each strFile As String In IO.Directory.GetFiles(Application.StartupPath, "*.wav")
            cmbSound.Items.Add(IO.Path.GetFileName(strFile))
        Next strFile
        cmbSound.Text = strNewMessageNotificationSound
        If cmbSound.SelectedIndex < 0 Then cmbSound.SelectedIndex = 0
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        strNewMessageNotificationSound = cmbSound.Text
        objINIFile.WriteString("Properties", "New Message Sound", strNewMessageNotificationSound)
        objINIFile.Flush()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class

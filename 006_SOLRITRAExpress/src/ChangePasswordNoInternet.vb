Option Compare Text

''' <summary>
''' Warns that the server can't be reached, so a changed password is kept only here until it can
''' be sent. Continue returns OK, Cancel ends the change.
''' </summary>
Public Class ChangePasswordNoInternet
    Inherits Form

    Friend WithEvents btnContinue As New Button With {.Text = "Continue", .Left = 150, .Top = 70, .Width = 80, .DialogResult = DialogResult.OK}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 240, .Top = 70, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.Text = "No Internet connection"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(332, 106)
        Me.AcceptButton = btnContinue
        Me.CancelButton = btnCancel
        Me.Controls.Add(New Label With {.Left = 12, .Top = 12, .Width = 310, .Height = 50,
            .Text = "The password server can't be reached. A new password is stored on this computer only and must also be changed on the server before it can be used there."})
        Me.Controls.AddRange(New Control() {btnContinue, btnCancel})
    End Sub

End Class

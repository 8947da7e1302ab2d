Option Compare Text

''' <summary>
''' Changes a callsign's password: the current one must match, the new one is typed twice and must
''' pass CheckPasswordSyntax. OK leaves it in strNewPassword; the caller stores and sends it.
''' </summary>
Public Class DialogChangePassword
    Inherits Form

    Public strNewPassword As String = ""
    Private ReadOnly strOldPassword As String

    Friend WithEvents txtOldPassword As New TextBox With {.Left = 150, .Top = 12, .Width = 150, .UseSystemPasswordChar = True}
    Friend WithEvents txtNewPassword As New TextBox With {.Left = 150, .Top = 42, .Width = 150, .UseSystemPasswordChar = True}
    Friend WithEvents txtConfirm As New TextBox With {.Left = 150, .Top = 72, .Width = 150, .UseSystemPasswordChar = True}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Left = 130, .Top = 110, .Width = 80}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 220, .Top = 110, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New(strCallsign As String, strOldPassword As String)
        Me.strOldPassword = strOldPassword
        Me.Text = "Change password for " & strCallsign
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(312, 146)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Me.Controls.Add(New Label With {.Text = "Current password:", .Left = 12, .Top = 15, .Width = 135})
        Me.Controls.Add(New Label With {.Text = "New password:", .Left = 12, .Top = 45, .Width = 135})
        Me.Controls.Add(New Label With {.Text = "Confirm new:", .Left = 12, .Top = 75, .Width = 135})
        Me.Controls.AddRange(New Control() {txtOldPassword, txtNewPassword, txtConfirm, btnOK, btnCancel})
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Passwords are case-sensitive
        If String.Compare(txtOldPassword.Text.Trim, strOldPassword & "") <> 0 Then
            MsgBox("The current password is not correct.")
            Exit Sub
        End If
        If String.Compare(txtNewPassword.Text.Trim, txtConfirm.Text.Trim) <> 0 Then
            MsgBox("The new password and its confirmation differ.")
            Exit Sub
        End If
        If Not ValidateEnteredPassword(txtNewPassword) Then Exit Sub
        Dim strError As String = CheckPasswordSyntax(txtNewPassword.Text)
        If strError <> "" Then
            MsgBox(strError)
            Exit Sub
        End If
        strNewPassword = txtNewPassword.Text.Trim
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class

Option Compare Text

''' <summary>
''' Offers the program update that Autoupdate found (strNewAUVersion). Update clears blnAbortAU so
''' the update goes ahead; Not now leaves it set.
''' </summary>
Public Class DialogAutoupdate
    Inherits Form

    Friend WithEvents btnUpdate As New Button With {.Text = "Update", .Left = 130, .Top = 70, .Width = 80}
    Friend WithEvents btnNotNow As New Button With {.Text = "Not now", .Left = 220, .Top = 70, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.Text = "Program update available"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(312, 106)
        Me.AcceptButton = btnUpdate
        Me.CancelButton = btnNotNow
        Me.Controls.Add(New Label With {.Left = 12, .Top = 12, .Width = 290, .Height = 50,
            .Text = "Current version: " & Application.ProductVersion & vbCrLf & "New version: " & strNewAUVersion & vbCrLf & "Install the new version now?"})
        Me.Controls.AddRange(New Control() {btnUpdate, btnNotNow})
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        blnAbortAU = False
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class

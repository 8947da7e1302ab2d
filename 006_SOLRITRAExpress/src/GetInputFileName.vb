Option Compare Text

''' <summary>
''' Asks for the name of an existing file to read, with a Browse button limited to one extension.
''' </summary>
Public Class GetInputFileName
    Inherits Form

    Private ReadOnly strExtension As String

    Friend WithEvents txtFileName As New TextBox With {.Left = 12, .Top = 12, .Width = 360}
    Friend WithEvents btnBrowse As New Button With {.Text = "Browse...", .Left = 380, .Top = 10, .Width = 80}
    Friend WithEvents btnOK As New Button With {.Left = 260, .Top = 48, .Width = 110, .DialogResult = DialogResult.OK}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 380, .Top = 48, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New(strFileName As String, strExtension As String, strTitle As String, strButtonText As String)
        Me.strExtension = strExtension
        Me.Text = strTitle
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(472, 84)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        btnOK.Text = strButtonText
        txtFileName.Text = strFileName
        Me.Controls.AddRange(New Control() {txtFileName, btnBrowse, btnOK, btnCancel})
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Dim dlg As New OpenFileDialog With {.Filter = strExtension & " files (*." & strExtension & ")|*." & strExtension & "|All files (*.*)|*.*", .FileName = txtFileName.Text, .Title = Me.Text}
        If dlg.ShowDialog = DialogResult.OK Then txtFileName.Text = dlg.FileName
    End Sub

    Public Function GetFileName() As String
        Return txtFileName.Text.Trim
    End Function

End Class

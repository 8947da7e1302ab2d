Option Compare Text

''' <summary>
''' Asks for the name of a file to write and the column delimiter (comma or tab) of its lines.
''' </summary>
Public Class GetExportFileName
    Inherits Form

    Friend WithEvents txtFileName As New TextBox With {.Left = 12, .Top = 12, .Width = 360}
    Friend WithEvents btnBrowse As New Button With {.Text = "Browse...", .Left = 380, .Top = 10, .Width = 80}
    Friend WithEvents rboComma As New RadioButton With {.Text = "Comma", .Left = 12, .Top = 44, .Width = 90}
    Friend WithEvents rboTab As New RadioButton With {.Text = "Tab", .Left = 110, .Top = 44, .Width = 90}
    Friend WithEvents btnOK As New Button With {.Text = "Export", .Left = 290, .Top = 78, .Width = 80, .DialogResult = DialogResult.OK}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 380, .Top = 78, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New(strFileName As String, strColumnDelimiter As String)
        Me.Text = "Export file"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(472, 114)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        txtFileName.Text = strFileName
        rboTab.Checked = (strColumnDelimiter = vbTab)
        rboComma.Checked = Not rboTab.Checked
        Me.Controls.AddRange(New Control() {txtFileName, btnBrowse, rboComma, rboTab, btnOK, btnCancel})
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Dim dlg As New SaveFileDialog With {.DefaultExt = ".csv", .FileName = txtFileName.Text, .Title = Me.Text}
        If dlg.ShowDialog = DialogResult.OK Then txtFileName.Text = dlg.FileName
    End Sub

    Public Function GetFileName() As String
        Return txtFileName.Text.Trim
    End Function

    Public Function GetColumnDelimiter() As String
        Return If(rboTab.Checked, vbTab, ",")
    End Function

End Class

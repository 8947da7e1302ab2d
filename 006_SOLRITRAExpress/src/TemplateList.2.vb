''' <summary>
''' Form whose load event and Select, New File, Edit and Delete menu items are wired to handlers
''' with empty bodies, so opening it or clicking those items changes nothing.
''' </summary>
Public Class TemplateList
    Private Sub TemplateList_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub mnuSelect_Click(sender As Object, e As EventArgs) Handles mnuSelect.Click

    End Sub

    Private Sub mnuNewFile_Click(sender As Object, e As EventArgs) Handles mnuNewFile.Click

    End Sub

    Private Sub mnuEdit_Click(sender As Object, e As EventArgs) Handles mnuEdit.Click

    End Sub

    Private Sub mnuDelete_Click(sender As Object, e As EventArgs) Handles mnuDelete.Click

    End Sub
End Class

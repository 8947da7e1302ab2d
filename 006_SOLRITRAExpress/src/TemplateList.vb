''' <summary>
''' Holds one read-only File Name column in a single-selection, full-row grid, with Select, New
''' template, Edit and Delete menu items, each wired to one of the handlers below.
''' </summary>
Public Class TemplateList

    Private Sub TemplateList_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub mnuSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelect.Click

    End Sub

    Private Sub mnuNewFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewFile.Click

    End Sub

    Private Sub mnuEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEdit.Click

    End Sub

    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click

    End Sub
End Class

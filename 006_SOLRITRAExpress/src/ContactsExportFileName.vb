''' <summary>
''' Lets the user choose where contacts are exported: Browse fills the text box from a save dialog,
''' and callers read the chosen path through ExportFileName.
''' </summary>
Public Class ContactsExportFileName

    Private Sub ContactsExportFileName_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Dim Sdlg As New SaveFileDialog()
        Sdlg.DefaultExt = ".txt"
        Sdlg.FileName = "Contacts.txt"
        Sdlg.Title = "File to export contacts to"
        ' Cancelling the dialog leaves any path already in the box unchanged.
        If Sdlg.ShowDialog() = DialogResult.OK Then
            txtFileName.Text = Sdlg.FileName
        End If

    End Sub

    Public ReadOnly Property ExportFileName As String
        Get
            ' Returns the box text as it stands, typed or browsed, without checking that it is
            ' non-empty.
            Return txtFileName.Text
        End Get
    End Property

    Private Sub lblOK_Click(sender As Object, e As EventArgs) Handles lblOK.Click

    End Sub

    Private Sub lblCancel_Click(sender As Object, e As EventArgs) Handles lblCancel.Click

    End Sub
End Class

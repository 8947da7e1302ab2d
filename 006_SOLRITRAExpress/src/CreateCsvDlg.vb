''' <summary>
''' Dialog whose OK and Cancel buttons each set the matching DialogResult before closing, so a
''' caller using ShowDialog can tell which one was pressed.
''' </summary>
Public Class CreateCsvDlg

    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub CreateCsvBrowse_Click(sender As Object, e As EventArgs) Handles CreateCsvBrowse.Click

    End Sub
End Class

Imports System.Windows.Forms

Public Class FormCancel

    Public blnCancelled As Boolean = False

    ''' <summary>
    ''' The click only sets the flag and does not close the form, so callers must poll IsCancelled.
    ''' </summary>
    Private Sub btnCancelForm_Click(sender As Object, e As EventArgs) Handles btnCancelForm.Click
        ' Form was cancelled by user
        ' Messages are still being received and thus the need for this form to be shown
        ' This routine is called when the cancel button on the form has been clicked
        blnCancelled = True
    End Sub

    Public Function IsCancelled() As Boolean
        Return blnCancelled
    End Function


End Class

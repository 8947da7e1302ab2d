' Dialog for naming a connect script: the caller sets strScriptName before showing it, then reads
' blnSave and strScriptName after it closes.
Option Compare Text

Public Class EditConnectScript
    Public blnSave As Boolean
    Public strScriptName As String

    Private Sub EditConnectScript_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtScriptName.Text = strScriptName

        txtScript.Select(0, 0)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        strScriptName = txtScriptName.Text.Trim

        ' A name of only spaces trims to empty, so it is rejected and the dialog stays open.
        If strScriptName = "" Then
            MessageBox.Show("You must specify a name for the script")
            txtScriptName.Focus()
            Exit Sub
        End If

        blnSave = True
        Me.Close()
    End Sub


    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Tells the caller to discard the edit.
        blnSave = False
        Me.Close()
    End Sub

End Class

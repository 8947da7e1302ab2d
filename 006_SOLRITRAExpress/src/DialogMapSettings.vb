''' <summary>
''' Dialog that shows the shared map provider in a combo box and, on save, trims the entry, updates
''' the shared value and writes it to the INI file.
''' </summary>
Public Class DialogMapSettings

    Private Sub DialogMapSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cmbMapProvider.Text = strMapProvider
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        strMapProvider = cmbMapProvider.Text.Trim

        objINIFile.WriteString(CallsignAndQualifier(), "Map Provider", strMapProvider)
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Closing here leaves strMapProvider and the INI file unchanged, so any edit in the combo
        ' box is discarded.
        Me.Close()
    End Sub

End Class

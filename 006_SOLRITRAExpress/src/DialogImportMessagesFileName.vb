' Lets the user choose the XML file of messages to import. The path box starts with the value
' saved under "Message Import File" in the INI section returned by CallsignAndQualifier(). Browse
' only fills the box. Import trims the text, rejects an empty name, saves it back to the INI file
' and closes with OK, and the caller then reads strFileName.
Option Compare Text

Public Class DialogImportMessagesFileName
    Public strFileName As String = ""
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        txtFileName.Text = objINIFile.GetString(CallsignAndQualifier(), "Message Import File", "")
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Dim openFileDialog1 As New OpenFileDialog
        openFileDialog1.Title = "Please select the XML file with messages to import"
        openFileDialog1.DefaultExt = ".xml"
        openFileDialog1.Filter = "XML files (*.xml)|*.xml|All files (*.*)|*.*"
        openFileDialog1.FilterIndex = 1
        If openFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtFileName.Text = openFileDialog1.FileName
        End If
    End Sub

    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        strFileName = txtFileName.Text.Trim
        ' Whitespace-only input trims to empty and is rejected here, and the dialog stays open
        ' with no DialogResult set.
        If strFileName = "" Then
            MessageBox.Show("You must specify a file name", "No file name", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' The path is saved only when it is accepted, so the next time the dialog opens it shows
        ' this path.
        objINIFile.WriteString(CallsignAndQualifier(), "Message Import File", strFileName)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class

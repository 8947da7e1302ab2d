' Lets the user choose the XML file that archived messages are exported to, and remembers it under
' the INI section given by CallsignAndQualifier(). On load the text box is filled from that saved
' setting, Browse fills it from a save dialog, and Export checks it, adds .xml, saves it back and
' returns OK with the name in strFileName. Option Compare Text makes the = test against ""
' case-insensitive.
Option Compare Text
Public Class DialogArchiveMessagesFileName
    Public strFileName As String
    Private Sub DialogArchiveMessagesFileName_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.txtFileName.Text = objINIFile.GetString(CallsignAndQualifier(), "Archive msg file", "")

    End Sub
    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Dim fileBrowser As New SaveFileDialog
        fileBrowser.DefaultExt = ".xml"
        fileBrowser.FileName = "Archived_Messages.xml"
        fileBrowser.Title = "Message Archive File Name"
        Dim result As DialogResult = fileBrowser.ShowDialog()
        If result = DialogResult.OK Then
            Dim strName = fileBrowser.FileName.Trim()
            ' Contains matches .xml anywhere in the name, so "x.xml.bak" stays as it is, while
            ' "notes" becomes "notes.xml".
            If Not strName.ToLower.Contains(".xml") Then strName += ".xml"
            Me.txtFileName.Text = strName
        End If
    End Sub

    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        Me.strFileName = Me.txtFileName.Text.Trim
        If Me.strFileName = "" Then
            MessageBox.Show("You must specify the archive file name", "No file name", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' The extension is added again here because the user may type a name without using Browse.
        If Not strFileName.ToLower.Contains(".xml") Then strFileName += ".xml"

        objINIFile.WriteString(CallsignAndQualifier(), "Archive msg file", Me.strFileName)
        objINIFile.Flush()
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class

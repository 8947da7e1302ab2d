Public Class DialogNeedViewfax
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        'update settings file with directory entry
        strViewfaxFolder = txtViewfaxFolder.Text.Trim

        ' Make sure our folder ends with backslash character so it is ready to append file name
        If Not strViewfaxFolder.EndsWith("\") Then
            ' For example, "C:\Viewfax" is stored as "C:\Viewfax\"; an empty entry is stored as
            ' "\".
            strViewfaxFolder &= "\"

        End If

        ' Both settings are written only here; Cancel leaves the ini file unchanged.
        objINIFile.WriteString("Properties", "Viewfax folder", strViewfaxFolder)
        Dim blnInhibitPrompt As Boolean = chkInhibitViewfaxPrompt.Checked
        objINIFile.WriteBoolean("Properties", "Inhibit Viewfax Prompt", blnInhibitPrompt)

        'exit
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub btnDownloadViewfax_Click(sender As Object, e As EventArgs) Handles btnDownloadViewfax.Click
        ' Launch the Viewfax download page
        System.Diagnostics.Process.Start("http://siriuscyber.net/wxfax/")
    End Sub
End Class

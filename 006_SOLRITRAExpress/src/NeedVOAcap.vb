''' <summary>
''' Form shown when the VOACAP prediction program is needed: loading fills txtInfo with install
''' instructions naming the directory in strITSHFBCDirectory, the open button tries to launch the
''' download location, and both buttons close the form.
''' </summary>
Public Class NeedVOAcap

    Private Sub NeedVOAcap_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtInfo.Text = "The VOACAP propagation prediction program must be installed in " & _
            strITSHFBCDirectory & vbCrLf & _
            "The installation program can be downloaded from Tortatra.org" & vbCrLf & _
            "Click the button below to open the download site." & vbCrLf & _
            "ftp://autoupdate.tortatra.org/User%20Programs/" & vbCrLf & _
            "Download the itshfbc.zip file."

    End Sub

    Private Sub btnOpenWebSite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenWebSite.Click
        'open the VOACAP program web site
        Try
            ' Hands the location to the shell, which can throw if no handler for the scheme is
            ' registered.
            Process.Start("ftp://autoupdate.tortatra.org/User%20Programs/")
        Catch
            MessageBox.Show("Unable to open web page.  Please use your web brower to view " & _
                "ftp://autoupdate.tortatra.org/User%20Programs/")
            Exceptions("[NeedVOAcap.btnOpenWebSite_Click] " & Err.Description, True)
        End Try
        ' Runs whether or not the launch succeeded, so the form closes either way.
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Close()
    End Sub
End Class

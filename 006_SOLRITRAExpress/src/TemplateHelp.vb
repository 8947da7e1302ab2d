Public Class TemplateHelp

    ''' <summary>
    ''' The file path is a plain concatenation, so strExecutionDirectory must end with a separator;
    ''' any read failure leaves the box empty and only shows a message.
    ''' </summary>
    Private Sub TemplateHelp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim strContent As String = System.IO.File.ReadAllText(strExecutionDirectory & "TemplateHelp.txt")
            txtHelp.Text = strContent
            txtHelp.Select(0, 0)
        Catch
            MessageBox.Show("Unable to open template help file: " & strExecutionDirectory & "TemplateHelp.txt" & vbCr)
            Exit Sub
        End Try

    End Sub
End Class

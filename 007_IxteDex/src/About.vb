' The About box: the program's name and version, closed with OK.
Public Class About
    Inherits Form

    Public Sub New()
        Dim lblAbout As New Label
        Dim btnOK As New Button
        lblAbout.Text = My.Application.Info.AssemblyName & " " & My.Application.Info.Version.ToString
        lblAbout.SetBounds(12, 12, 260, 40)
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        btnOK.SetBounds(105, 60, 75, 25)
        Me.Controls.Add(lblAbout)
        Me.Controls.Add(btnOK)
        Me.AcceptButton = btnOK
        Me.ClientSize = New Size(284, 97)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "About"
    End Sub

End Class

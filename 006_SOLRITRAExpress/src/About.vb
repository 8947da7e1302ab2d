Option Compare Text

''' <summary>
''' Program name, version and the folder it runs from.
''' </summary>
Public Class About
    Inherits Form

    Friend WithEvents btnOK As New Button With {.Text = "OK", .Left = 210, .Top = 80, .Width = 80, .DialogResult = DialogResult.OK}

    Public Sub New()
        Me.Text = "About " & Application.ProductName
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(302, 116)
        Me.AcceptButton = btnOK
        Me.Controls.Add(New Label With {.Left = 12, .Top = 12, .Width = 280, .Height = 60,
            .Text = Application.ProductName & vbCrLf & "Version " & strTortatraExpressVersion & vbCrLf & strExecutionDirectory})
        Me.Controls.Add(btnOK)
    End Sub

End Class

Namespace My
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = My.Forms.Main
        End Sub

    End Class
End Namespace

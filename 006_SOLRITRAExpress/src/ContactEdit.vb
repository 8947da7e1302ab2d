Option Compare Text

''' <summary>
''' Edits one contact. The caller sets objContact before showing the dialog; OK writes the fields
''' back into that same object.
''' </summary>
Public Class ContactEdit
    Inherits Form

    Public objContact As ContactEntry

    Friend WithEvents txtName As New TextBox With {.Left = 110, .Top = 12, .Width = 250}
    Friend WithEvents txtContact As New TextBox With {.Left = 110, .Top = 42, .Width = 250}
    Friend WithEvents txtNotes As New TextBox With {.Left = 110, .Top = 72, .Width = 250}
    Friend WithEvents txtPostOfficeServer As New TextBox With {.Left = 110, .Top = 102, .Width = 250}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Left = 190, .Top = 140, .Width = 80}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 280, .Top = 140, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(375, 178)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Me.Controls.Add(New Label With {.Text = "Name:", .Left = 12, .Top = 15, .Width = 95})
        Me.Controls.Add(New Label With {.Text = "Address:", .Left = 12, .Top = 45, .Width = 95})
        Me.Controls.Add(New Label With {.Text = "Notes:", .Left = 12, .Top = 75, .Width = 95})
        Me.Controls.Add(New Label With {.Text = "Post office:", .Left = 12, .Top = 105, .Width = 95})
        Me.Controls.AddRange(New Control() {txtName, txtContact, txtNotes, txtPostOfficeServer, btnOK, btnCancel})
    End Sub

    Private Sub ContactEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtName.Text = objContact.strName
        txtContact.Text = objContact.strContact
        txtNotes.Text = objContact.strNotes
        txtPostOfficeServer.Text = objContact.strPostOfficeServer
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If txtContact.Text.Trim = "" Then
            MsgBox("You must enter an address.")
            txtContact.Focus()
            Exit Sub
        End If
        objContact.strName = txtName.Text.Trim
        objContact.strContact = txtContact.Text.Trim
        objContact.strNotes = txtNotes.Text.Trim
        objContact.strPostOfficeServer = txtPostOfficeServer.Text.Trim
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class

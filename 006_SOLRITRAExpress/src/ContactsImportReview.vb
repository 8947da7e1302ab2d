Option Compare Text

''' <summary>
''' Shows the contacts read from an import file. Import returns OK, Back returns Retry (to choose
''' other columns) and Cancel ends the import.
''' </summary>
Public Class ContactsImportReview
    Inherits Form

    Friend WithEvents lvwContacts As New ListView With {.Left = 12, .Top = 12, .Width = 560, .Height = 300, .View = View.Details, .FullRowSelect = True, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
    Friend WithEvents btnImport As New Button With {.Text = "Import", .Left = 312, .Top = 324, .Width = 80, .DialogResult = DialogResult.OK, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
    Friend WithEvents btnBack As New Button With {.Text = "Back", .Left = 402, .Top = 324, .Width = 80, .DialogResult = DialogResult.Retry, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 492, .Top = 324, .Width = 80, .DialogResult = DialogResult.Cancel, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}

    Public Sub New()
        Me.Text = "Review contacts to import"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(584, 360)
        Me.CancelButton = btnCancel
        lvwContacts.Columns.Add("Name", 150)
        lvwContacts.Columns.Add("Address", 180)
        lvwContacts.Columns.Add("Notes", 130)
        lvwContacts.Columns.Add("Post office", 90)
        Me.Controls.AddRange(New Control() {lvwContacts, btnImport, btnBack, btnCancel})
    End Sub

    Public Sub SetContactsList(lstContacts As List(Of ContactEntry))
        lvwContacts.Items.Clear()
        For Each objContact As ContactEntry In lstContacts
            lvwContacts.Items.Add(New ListViewItem(New String() {objContact.strName, objContact.strContact, objContact.strNotes, objContact.strPostOfficeServer}))
        Next objContact
    End Sub

End Class

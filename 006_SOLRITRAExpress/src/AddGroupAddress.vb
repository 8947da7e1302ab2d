Option Compare Text

''' <summary>
''' Enters or edits a group address: its name and its member addresses, one per line or separated
''' by spaces or semicolons. The caller cleans both values.
''' </summary>
Public Class AddGroupAddress
    Inherits Form

    Friend WithEvents txtGroupName As New TextBox With {.Left = 110, .Top = 12, .Width = 250, .CharacterCasing = CharacterCasing.Upper}
    Friend WithEvents txtGroupList As New TextBox With {.Left = 110, .Top = 42, .Width = 250, .Height = 150, .Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Left = 190, .Top = 204, .Width = 80, .DialogResult = DialogResult.OK}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 280, .Top = 204, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New(strGroupName As String, strGroupList As String)
        Me.Text = "Group address"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(375, 240)
        Me.CancelButton = btnCancel
        Me.Controls.Add(New Label With {.Text = "Group name:", .Left = 12, .Top = 15, .Width = 95})
        Me.Controls.Add(New Label With {.Text = "Addresses:", .Left = 12, .Top = 45, .Width = 95})
        Me.Controls.AddRange(New Control() {txtGroupName, txtGroupList, btnOK, btnCancel})
        txtGroupName.Text = strGroupName
        txtGroupList.Text = strGroupList.Replace(" ", vbCrLf)
    End Sub

    Public Function GetGroupName() As String
        Return txtGroupName.Text.Trim
    End Function

    Public Function GetGroupList() As String
        Return txtGroupList.Text.Replace(vbCrLf, " ").Replace(vbLf, " ").Trim
    End Function

End Class

Option Compare Text

''' <summary>
''' Sets the message editor defaults kept in the callsign's INI section: the route type of a new
''' message ("Default message route type": C, R, L or P), the addresses copied into Cc
''' ("Default CC", separated by ";") and the sender ("Default Sender").
''' </summary>
Public Class DialogSetMessageEditorDefaults
    Inherits Form

    Private ReadOnly strRouteCodes() As String = {"C", "R", "L", "P"}

    Friend WithEvents cmbRouteType As New ComboBox With {.Left = 130, .Top = 12, .Width = 220, .DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents txtDefaultCC As New TextBox With {.Left = 130, .Top = 42, .Width = 220}
    Friend WithEvents txtDefaultSender As New TextBox With {.Left = 130, .Top = 72, .Width = 220, .CharacterCasing = CharacterCasing.Upper}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Left = 180, .Top = 110, .Width = 80}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 270, .Top = 110, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.Text = "Message editor defaults"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(365, 146)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        cmbRouteType.Items.AddRange(New Object() {"Tortatra Message", "Radio-Only Message", "Post Office Message", "Peer-to-Peer Message"})
        Me.Controls.Add(New Label With {.Text = "Route type:", .Left = 12, .Top = 15, .Width = 115})
        Me.Controls.Add(New Label With {.Text = "Default Cc:", .Left = 12, .Top = 45, .Width = 115})
        Me.Controls.Add(New Label With {.Text = "Default sender:", .Left = 12, .Top = 75, .Width = 115})
        Me.Controls.AddRange(New Control() {cmbRouteType, txtDefaultCC, txtDefaultSender, btnOK, btnCancel})
    End Sub

    Private Sub DialogSetMessageEditorDefaults_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cmbRouteType.SelectedIndex = Math.Max(0, Array.IndexOf(strRouteCodes, objINIFile.GetString(CallsignAndQualifier(), "Default message route type", "C").ToUpper))
        txtDefaultCC.Text = objINIFile.GetString(CallsignAndQualifier(), "Default CC", "")
        txtDefaultSender.Text = objINIFile.GetString(CallsignAndQualifier(), "Default Sender", strMyCallsign)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        objINIFile.WriteString(CallsignAndQualifier(), "Default message route type", strRouteCodes(cmbRouteType.SelectedIndex))
        objINIFile.WriteString(CallsignAndQualifier(), "Default CC", txtDefaultCC.Text.Trim.Replace(",", ";"))
        objINIFile.WriteString(CallsignAndQualifier(), "Default Sender", txtDefaultSender.Text.Trim)
        objINIFile.Flush()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class

Option Compare Text

''' <summary>
''' Chooses the session type opened when the program starts, or "(none)". The choice is kept in
''' strAutoOpenSession and under "Auto Open Session" in the callsign's INI section.
''' </summary>
Public Class DialogAutoSessionOpen
    Inherits Form

    Friend WithEvents cmbSession As New ComboBox With {.Left = 12, .Top = 12, .Width = 260, .DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Left = 100, .Top = 50, .Width = 80}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 192, .Top = 50, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.Text = "Auto session open on startup"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(284, 86)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Me.Controls.AddRange(New Control() {cmbSession, btnOK, btnCancel})
    End Sub

    Private Sub DialogAutoSessionOpen_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The session types the main window offers
        cmbSession.Items.AddRange(New Object() {"(none)", "Telnet Tortatra", "Packet Tortatra", "Pactor Tortatra", "Robust Packet Tortatra", "Ardop Tortatra", "Vara HF Tortatra", "Vara FM Tortatra", "Iridium GO Tortatra",
            "Packet P2P", "Pactor P2P", "Robust Packet P2P", "Ardop P2P", "Vara HF P2P", "Vara FM P2P", "Telnet P2P",
            "Pactor Radio-only", "Vara HF Radio-only", "Vara FM Radio-only", "Telnet Radio-only", "Telnet Post Office", "WINMOR SELSALOR", "WINMOR P2P"})
        If blnEnableTwArdop Then cmbSession.Items.AddRange(New Object() {"Timewave PK-Link", "PK-Link P2P", "Timewave PK-Link Radio-only"})
        cmbSession.Text = objINIFile.GetString(CallsignAndQualifier(), "Auto Open Session", strAutoOpenSession)
        If cmbSession.SelectedIndex < 0 Then cmbSession.SelectedIndex = 0
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        strAutoOpenSession = cmbSession.Text
        objINIFile.WriteString(CallsignAndQualifier(), "Auto Open Session", strAutoOpenSession)
        objINIFile.Flush()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class

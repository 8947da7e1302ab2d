Option Compare Text

''' <summary>
''' The preferences the program reads: distances in miles, times shown as local time, the message
''' editor as a modal window, recipients added to the contacts, and the print line wrap. They are
''' kept under [Properties] in the INI file and read at start by ReadSettings.
''' </summary>
Public Class DialogPreferences
    Inherits Form

    Friend WithEvents chkDistanceMiles As New CheckBox With {.Text = "Show distances in miles", .Left = 12, .Top = 12, .Width = 300}
    Friend WithEvents chkTimeLocal As New CheckBox With {.Text = "Show times as local time", .Left = 12, .Top = 36, .Width = 300}
    Friend WithEvents chkModalEdit As New CheckBox With {.Text = "Open the message editor as a modal window", .Left = 12, .Top = 60, .Width = 300}
    Friend WithEvents chkAutoAddContact As New CheckBox With {.Text = "Add recipients to the contacts", .Left = 12, .Top = 84, .Width = 300}
    Friend WithEvents chkPrintLineWrap As New CheckBox With {.Text = "Wrap printed lines at", .Left = 12, .Top = 108, .Width = 150}
    Friend WithEvents updnPrintLineWrapLength As New NumericUpDown With {.Left = 170, .Top = 108, .Width = 60, .Minimum = 20, .Maximum = 500}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Left = 140, .Top = 144, .Width = 80}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 232, .Top = 144, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.Text = "Preferences"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(324, 180)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Me.Controls.AddRange(New Control() {chkDistanceMiles, chkTimeLocal, chkModalEdit, chkAutoAddContact, chkPrintLineWrap, updnPrintLineWrapLength, btnOK, btnCancel})
    End Sub

    Public Shared Sub ReadSettings()
        blnDistanceMiles = objINIFile.GetBoolean("Properties", "Distance Miles", blnDistanceMiles)
        blnTimeLocal = objINIFile.GetBoolean("Properties", "Time Local", blnTimeLocal)
        blnModalEdit = objINIFile.GetBoolean("Properties", "Modal Edit", blnModalEdit)
        blnAutoAddContact = objINIFile.GetBoolean("Properties", "Auto Add Contact", blnAutoAddContact)
        blnPrintLineWrap = objINIFile.GetBoolean("Properties", "Print Line Wrap", blnPrintLineWrap)
        intPrintLineWrapLength = objINIFile.GetInteger("Properties", "Print Line Wrap Length", intPrintLineWrapLength)
    End Sub

    Private Sub DialogPreferences_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        chkDistanceMiles.Checked = blnDistanceMiles
        chkTimeLocal.Checked = blnTimeLocal
        chkModalEdit.Checked = blnModalEdit
        chkAutoAddContact.Checked = blnAutoAddContact
        chkPrintLineWrap.Checked = blnPrintLineWrap
        updnPrintLineWrapLength.Value = Math.Max(20, Math.Min(500, intPrintLineWrapLength))
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        blnDistanceMiles = chkDistanceMiles.Checked
        blnTimeLocal = chkTimeLocal.Checked
        blnModalEdit = chkModalEdit.Checked
        blnAutoAddContact = chkAutoAddContact.Checked
        blnPrintLineWrap = chkPrintLineWrap.Checked
        intPrintLineWrapLength = CInt(updnPrintLineWrapLength.Value)
        objINIFile.WriteBoolean("Properties", "Distance Miles", blnDistanceMiles)
        objINIFile.WriteBoolean("Properties", "Time Local", blnTimeLocal)
        objINIFile.WriteBoolean("Properties", "Modal Edit", blnModalEdit)
        objINIFile.WriteBoolean("Properties", "Auto Add Contact", blnAutoAddContact)
        objINIFile.WriteBoolean("Properties", "Print Line Wrap", blnPrintLineWrap)
        objINIFile.WriteInteger("Properties", "Print Line Wrap Length", intPrintLineWrapLength)
        objINIFile.Flush()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class

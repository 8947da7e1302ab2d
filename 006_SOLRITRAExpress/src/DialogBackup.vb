Option Compare Text

''' <summary>
''' Backs up the data files of every callsign now, or restores the current callsign's data files
''' and messages from one of its backups (newest first). After a restore the database is loaded
''' again and the folders are shown anew.
''' </summary>
Public Class DialogBackup
    Inherits Form

    Friend WithEvents btnBackup As New Button With {.Text = "Back up now", .Left = 12, .Top = 12, .Width = 120}
    Friend WithEvents cmbRestoreDate As New ComboBox With {.Left = 12, .Top = 60, .Width = 180, .DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents btnRestore As New Button With {.Text = "Restore", .Left = 200, .Top = 58, .Width = 80}
    Friend WithEvents btnClose As New Button With {.Text = "Close", .Left = 200, .Top = 100, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.Text = "Backup and restore databases"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(292, 136)
        Me.CancelButton = btnClose
        Me.Controls.Add(New Label With {.Text = "Restore the backup of (UTC):", .Left = 12, .Top = 42, .Width = 270})
        Me.Controls.AddRange(New Control() {btnBackup, cmbRestoreDate, btnRestore, btnClose})
    End Sub

    Private Sub DialogBackup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadRestoreDates()
    End Sub

    Private Sub LoadRestoreDates()
        cmbRestoreDate.Items.Clear()
        ' The stamps are yyyyMMddHHmmss
        For Each strDate As String In objExpressDatabase.SetupRestoreDates()
            cmbRestoreDate.Items.Add(strDate.Substring(0, 4) & "-" & strDate.Substring(4, 2) & "-" & strDate.Substring(6, 2) & " " & strDate.Substring(8, 2) & ":" & strDate.Substring(10, 2) & ":" & strDate.Substring(12, 2))
        Next strDate
        If cmbRestoreDate.Items.Count > 0 Then cmbRestoreDate.SelectedIndex = 0
        btnRestore.Enabled = cmbRestoreDate.Items.Count > 0
    End Sub

    Private Sub btnBackup_Click(sender As Object, e As EventArgs) Handles btnBackup.Click
        Me.Cursor = Cursors.WaitCursor
        Dim blnDone As Boolean = objExpressDatabase.BackupDatabases(Date.UtcNow)
        Me.Cursor = Cursors.Default
        MsgBox(If(blnDone, "The databases were backed up.", "Some files could not be backed up; see the exceptions log."))
        LoadRestoreDates()
    End Sub

    Private Sub btnRestore_Click(sender As Object, e As EventArgs) Handles btnRestore.Click
        Dim strDate As String = cmbRestoreDate.Text.Replace("-", "").Replace(" ", "").Replace(":", "")
        If MsgBox("Replace the current data files and messages of " & CallsignAndQualifier() & " with the backup of " & cmbRestoreDate.Text & "?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub

        Me.Cursor = Cursors.WaitCursor
        Dim blnDone As Boolean = objExpressDatabase.RestoreDatabases(strDate) And objExpressDatabase.RestoreMessages(strDate)
        objExpressDatabase.Close()
        objExpressDatabase = New ExpressDatabase
        objExpressDatabase.Initialize(CallsignAndQualifier())
        objMain.InitializeFolderLists()
        objMain.DisplayFolder("Inbox")
        Me.Cursor = Cursors.Default
        MsgBox(If(blnDone, "The backup was restored.", "Some files could not be restored; see the exceptions log."))
    End Sub

End Class

Option Compare Text

''' <summary>
''' Exports a form's stored records (optionally limited by date and by the map filters) into a
''' file that "Import data" reads back. The choices are kept under [Export File] in the form's INI
''' file.
''' </summary>
Public Class ExportFormData
    Inherits Form

    Private ReadOnly objFormSet As FormSet

    Friend WithEvents txtExportFile As New TextBox With {.Left = 12, .Top = 30, .Width = 360}
    Friend WithEvents btnBrowse As New Button With {.Text = "Browse...", .Left = 380, .Top = 28, .Width = 80}
    Friend WithEvents chkLimitStartDate As New CheckBox With {.Text = "Start date", .Left = 12, .Top = 64, .Width = 100}
    Friend WithEvents dtpStartDate As New DateTimePicker With {.Left = 120, .Top = 62, .Width = 200, .Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm"}
    Friend WithEvents chkLimitEndDate As New CheckBox With {.Text = "End date", .Left = 12, .Top = 94, .Width = 100}
    Friend WithEvents dtpEndDate As New DateTimePicker With {.Left = 120, .Top = 92, .Width = 200, .Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm"}
    Friend WithEvents chkFilterExport As New CheckBox With {.Text = "Only records selected by the map filters", .Left = 12, .Top = 124, .Width = 360}
    Friend WithEvents btnExport As New Button With {.Text = "Export", .Left = 290, .Top = 160, .Width = 80}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 380, .Top = 160, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New(objFormSetArg As FormSet)
        objFormSet = objFormSetArg
        Me.Text = "Export data of " & objFormSet.strFormName
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(472, 196)
        Me.CancelButton = btnCancel
        Me.Controls.Add(New Label With {.Text = "Export file:", .Left = 12, .Top = 10, .Width = 200})
        Me.Controls.AddRange(New Control() {txtExportFile, btnBrowse, chkLimitStartDate, dtpStartDate, chkLimitEndDate, dtpEndDate, chkFilterExport, btnExport, btnCancel})
    End Sub

    Private Sub ExportFormData_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtExportFile.Text = objFormSet.strExportFile
        chkLimitStartDate.Checked = objFormSet.blnLimitStartDateExport
        If objFormSet.dttStartDateExport > DateTimePicker.MinimumDateTime Then dtpStartDate.Value = objFormSet.dttStartDateExport
        chkLimitEndDate.Checked = objFormSet.blnLimitEndDateExport
        If objFormSet.dttEndDateExport > DateTimePicker.MinimumDateTime Then dtpEndDate.Value = objFormSet.dttEndDateExport
        chkFilterExport.Checked = objFormSet.blnFilterExport
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Dim dlg As New SaveFileDialog With {.DefaultExt = ".txt", .FileName = objFormSet.strFormName & " export.txt", .Title = "Export file for form data"}
        If dlg.ShowDialog = DialogResult.OK Then txtExportFile.Text = dlg.FileName
    End Sub

    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        If txtExportFile.Text.Trim = "" Then
            MsgBox("You must specify the export file", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        objFormSet.strExportFile = txtExportFile.Text.Trim
        objFormSet.blnLimitStartDateExport = chkLimitStartDate.Checked
        objFormSet.dttStartDateExport = dtpStartDate.Value
        objFormSet.blnLimitEndDateExport = chkLimitEndDate.Checked
        objFormSet.dttEndDateExport = dtpEndDate.Value
        objFormSet.blnFilterExport = chkFilterExport.Checked
        objFormSet.OpenIniFile()
        objFormSet.objIniFile.WriteString("Export File", "Export File Name", objFormSet.strExportFile)
        objFormSet.objIniFile.WriteBoolean("Export File", "Limit Start Date", objFormSet.blnLimitStartDateExport)
        objFormSet.objIniFile.WriteDateTime("Export File", "Start Date", objFormSet.dttStartDateExport)
        objFormSet.objIniFile.WriteBoolean("Export File", "Limit End Date", objFormSet.blnLimitEndDateExport)
        objFormSet.objIniFile.WriteDateTime("Export File", "End Date", objFormSet.dttEndDateExport)
        objFormSet.objIniFile.WriteBoolean("Export File", "Filter Export", objFormSet.blnFilterExport)
        objFormSet.objIniFile.Flush()

        Dim intNumRec As Integer
        Dim strError As String = objFormData.ExportData(objFormSet, intNumRec)
        If strError <> "" Then
            MessageBox.Show(strError, "Export error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        MessageBox.Show(intNumRec.ToString & " records were written to " & objFormSet.strExportFile, "Export finished")
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class

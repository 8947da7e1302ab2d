' Collects the export file name and optional start and end date-time limits for a list of messages
' handed in by the caller. On load it restores earlier choices from the INI file section for
' CallsignAndQualifier. On Export it checks the name, appends ".xml" when missing, fills
' objDateRange, saves the choices and closes with OK. The caller reads strFileName and
' objDateRange after ShowDialog returns.
Option Compare Text

Public Class DialogExportMessagesFileName
    Public strFileName As String = ""
    Public objDateRange As New DateRangeSelection
    Public lstMessages As List(Of ExportMessage)

    Public Sub New(lstMessagesArg As List(Of ExportMessage))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        lstMessages = lstMessagesArg
        lblExportSelected.Text = "Export " + lstMessages.Count.ToString + " messages selected on main message list."
        lblExportSelected.Visible = True
    End Sub

    Private Sub DialogExportMessagesFileName_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtFileName.Text = objINIFile.GetString(CallsignAndQualifier, "Export msg file", "")


        chkLimitStartDate.Checked = objINIFile.GetBoolean(CallsignAndQualifier, "Export msg use start date", False)
        ' The date and time pickers read the same stored key, because export saves the combined
        ' date and time as one value.
        dtpStartDate.Value = objINIFile.GetDateTime(CallsignAndQualifier, "Export msg start date", DateTime.UtcNow)
        dtpStartTime.Value = objINIFile.GetDateTime(CallsignAndQualifier, "Export msg start date", DateTime.UtcNow)
        chkLimitEndDate.Checked = objINIFile.GetBoolean(CallsignAndQualifier, "Export msg use end date", False)
        dtpEndDate.Value = objINIFile.GetDateTime(CallsignAndQualifier, "Export msg end date", DateTime.UtcNow)
        dtpEndTime.Value = objINIFile.GetDateTime(CallsignAndQualifier, "Export msg end date", DateTime.UtcNow)
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Dim dlg As New SaveFileDialog

        dlg.DefaultExt = ".xml"
        dlg.FileName = "Exported_Messages.xml"
        dlg.Title = "Message Export File Name"

        If dlg.ShowDialog = DialogResult.OK Then
            Dim strTemp As String

            strTemp = dlg.FileName.Trim
            ' Contains is used rather than EndsWith, and ToLower makes "REPORT.XML" match;
            ' "notes.xml.txt" is left as it is.
            If strTemp.ToLower.Contains(".xml") = False Then strTemp += ".xml"
            txtFileName.Text = strTemp
        End If
    End Sub

    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        strFileName = txtFileName.Text.Trim
        If strFileName = "" Then
            MessageBox.Show("You must specify the export file name", "No file name", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Returning here keeps the dialog open with no DialogResult set, so the user can
            ' correct the name.
            Exit Sub
        End If

        If strFileName.ToLower.Contains(".xml") = False Then strFileName += ".xml"

        ' Both dates are stored even when their boxes are unchecked, so consumers must test
        ' blnUseStart and blnUseEnd first.
        objDateRange.blnUseStart = chkLimitStartDate.Checked
        objDateRange.dttStart = CombineDateTime(dtpStartDate.Value, dtpStartTime.Value)
        objDateRange.blnUseEnd = chkLimitEndDate.Checked
        objDateRange.dttEnd = CombineDateTime(dtpEndDate.Value, dtpEndTime.Value)

        objINIFile.WriteString(CallsignAndQualifier, "Export msg file", strFileName)
        objINIFile.WriteBoolean(CallsignAndQualifier, "Export msg use start date", objDateRange.blnUseStart)
        objINIFile.WriteDateTime(CallsignAndQualifier, "Export msg start date", objDateRange.dttStart)
        objINIFile.WriteBoolean(CallsignAndQualifier, "Export msg use end date", objDateRange.blnUseEnd)
        objINIFile.WriteDateTime(CallsignAndQualifier, "Export msg end date", objDateRange.dttEnd)
        ' Flush runs only after all five writes.
        objINIFile.Flush()

        ' Setting DialogResult makes ShowDialog return OK, the signal that strFileName and
        ' objDateRange are filled.
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub
End Class

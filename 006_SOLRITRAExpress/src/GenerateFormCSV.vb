' Lets the user edit the CSV export settings of one FormSet and export its messages. The
' constructor stores the FormSet, and Load copies its settings into the controls. SaveParameters
' writes the control values back to the FormSet fields and to its ini file. Both buttons call
' SaveParameters first, so that generating or closing works with what is on screen, and Generate
' then passes the same FormSet to objFormData.GenerateCSVFile. Option Compare Text makes "="
' string tests here case-insensitive.
Option Compare Text

Public Class GenerateFormCSV
    ''' <summary>
    ''' Shared settings object supplied by the caller; SaveParameters changes its fields in place,
    ''' so the caller sees the edits after this form closes.
    ''' </summary>
    Private objFormSet As FormSet

    Public Sub New(ByVal objFormSetArg As FormSet)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        objFormSet = objFormSetArg
        ' The window title names the form whose settings are being edited.
        Me.Text = "Generate CSV File For " & objFormSet.strFormName
    End Sub

    ''' <summary>
    ''' Copies every stored setting into the controls; nothing is written back until SaveParameters
    ''' runs.
    ''' </summary>
    Private Sub GenerateFormCSV_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Setup form filters... for initial setup where filters aren't set
        'Note that in the case of fresh install where form devd before data dir created
        'it is possible for wizard UI to remove filters from initial setup
        'So here we test for that case and setup all filters
        objFormData.SetupFilterSelections(objFormSet)

        txtCSVFile.Text = objFormSet.strCSVFile

        ' Under Option Compare Text, "comma" or "TAB" also match. Any other value leaves the radio
        ' buttons as the designer set them.
        If objFormSet.strColDelim = "Comma" Then
            rboDelimComma.Checked = True
        ElseIf objFormSet.strColDelim = "Tab" Then
            rboDelimTab.Checked = True
        End If

        cmbDateFormat.Text = objFormSet.strDateFormat
        chkUTCtime.Checked = objFormSet.blnUTCtime

        chkLimitStartDate.Checked = objFormSet.blnLimitStartDate
        chkLimitEndDate.Checked = objFormSet.blnLimitEndDate

        ' One stored DateTime feeds both the date picker and the time picker; SaveParameters
        ' merges them back with CombineDateTime.
        dtpStartDate.Value = objFormSet.dttStartDate
        dtpStartTime.Value = objFormSet.dttStartDate
        dtpEndDate.Value = objFormSet.dttEndDate
        dtpEndTime.Value = objFormSet.dttEndDate

        ' Same label logic as chkUTCtime_CheckedChanged, applied once for the value loaded from
        ' the settings.
        If chkUTCtime.Checked Then
            lblStartTime.Text = "(UTC time)"
            lblEndTime.Text = "(UTC time)"
        Else
            lblStartTime.Text = "(Local time)"
            lblEndTime.Text = "(Local time)"
        End If


        chkFilterCSV.Checked = objFormSet.blnFilterCSV
        chkFormAutoCSV.Checked = objFormSet.blnAutoCSV

    End Sub

    Private Sub btnGenerateFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerateFile.Click
        If txtCSVFile.Text.Trim = "" Then
            MsgBox("You must specify the CSV file for the output", MsgBoxStyle.Exclamation)
            txtCSVFile.Focus()
            Exit Sub
        End If

        ' A path passes if it has both ":" and "\" or starts with "/". For example, "C:\out\msgs"
        ' and "/data/msgs" pass, but "msgs.csv" and "C:msgs" fail.
        If (txtCSVFile.Text.Contains(":") = False Or txtCSVFile.Text.Contains("\") = False) And Not txtCSVFile.Text.Trim.StartsWith("/") Then
            MsgBox("You must specify the drive letter and folder where the CSV file will be written", MsgBoxStyle.Exclamation)
            txtCSVFile.Focus()
            Exit Sub
        End If

        'Add ".csv" if the user does not supply it.
        If Not txtCSVFile.Text.Trim.ToLower.EndsWith(".csv") Then
            ' The suffix test is done on a lowercased copy, so "Out.CSV" is kept as is, while
            ' "C:\out\msgs" becomes "C:\out\msgs.csv".
            txtCSVFile.Text = txtCSVFile.Text.Trim & ".csv"
        End If

        ' Saving must come before generation because GenerateCSVFile reads its options from
        ' objFormSet, not from the controls.
        SaveParameters()

        'Generate CSV file here
        Dim intRecsWritten As Integer = 0

        Me.Cursor = Cursors.WaitCursor
        ' A non-empty returned string means failure and is shown to the user. The record count
        ' reported afterwards is read from intRecsWritten once the call returns.
        Dim strRetMsg As String = objFormData.GenerateCSVFile(objFormSet, intRecsWritten)

        Me.Cursor = Cursors.Default

        If strRetMsg <> "" Then
            MessageBox.Show(strRetMsg, "Missing file spec")
            txtCSVFile.Focus()

            Exit Sub
        End If

        MsgBox(intRecsWritten.ToString & " records were written to " & txtCSVFile.Text.Trim, MsgBoxStyle.Information)
    End Sub

    Private Sub btnFileBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFileBrowse.Click
        Dim objFileDialog As New SaveFileDialog

        objFileDialog.DefaultExt = ".csv"
        objFileDialog.FileName = "Tortatra_Messages.csv"
        objFileDialog.Title = "CSV file for messages"

        If objFileDialog.ShowDialog = DialogResult.OK Then
            txtCSVFile.Text = objFileDialog.FileName
        End If
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        ' A file name is demanded on exit only when auto-generation is enabled; otherwise an empty
        ' name is saved as is.
        If chkFormAutoCSV.Checked = True And txtCSVFile.Text.Trim = "" Then
            MessageBox.Show("If you enable the option to automatically generate csv files, you must provide the name of the file.", "Missing file NameOf", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            txtCSVFile.Focus()
            Exit Sub
        End If
        SaveParameters()
        Me.Close()
    End Sub


    Private Sub SaveParameters()

        objFormSet.objIniFile.WriteString("CSV File", "CSV File Name", txtCSVFile.Text.Trim)

        ' Any state other than Tab checked falls back to Comma, so the delimiter is never left
        ' unset.
        If rboDelimTab.Checked = True Then
            objFormSet.strColDelim = "Tab"
            objFormSet.strDelimChar = vbTab
            objFormSet.objIniFile.WriteString("CSV File", "CSV Delimiter", "Tab")
        Else
            objFormSet.strColDelim = "Comma"
            objFormSet.strDelimChar = ","
            objFormSet.objIniFile.WriteString("CSV File", "CSV Delimiter", "Comma")
        End If

        objFormSet.strDateFormat = cmbDateFormat.Text.Trim
        objFormSet.objIniFile.WriteString("CSV File", "Date Format", cmbDateFormat.Text.Trim)

        objFormSet.blnUTCtime = chkUTCtime.Checked
        objFormSet.objIniFile.WriteBoolean("CSV File", "UTC Time", objFormSet.blnUTCtime)

        objFormSet.blnLimitStartDate = chkLimitStartDate.Checked
        objFormSet.objIniFile.WriteBoolean("CSV File", "Limit Start Date", objFormSet.blnLimitStartDate)

        objFormSet.blnLimitEndDate = chkLimitEndDate.Checked
        objFormSet.objIniFile.WriteBoolean("CSV File", "Limit End Date", objFormSet.blnLimitEndDate)

        ' The date comes from one picker and the time from the other, mirroring the split done in
        ' Load.
        objFormSet.dttStartDate = CombineDateTime(dtpStartDate.Value, dtpStartTime.Value)
        objFormSet.objIniFile.WriteDateTime("CSV File", "Start Date", objFormSet.dttStartDate)

        objFormSet.dttEndDate = CombineDateTime(dtpEndDate.Value, dtpEndTime.Value)
        objFormSet.objIniFile.WriteDateTime("CSV File", "End Date", objFormSet.dttEndDate)

        objFormSet.blnAutoCSV = chkFormAutoCSV.Checked
        objFormSet.strCSVFile = txtCSVFile.Text.Trim
        objFormSet.objIniFile.WriteString("CSV File", "CSV File Name", objFormSet.strCSVFile)
        objFormSet.objIniFile.WriteBoolean("CSV File", "Auto Generate CSV", chkFormAutoCSV.Checked)

        objFormSet.blnFilterCSV = chkFilterCSV.Checked
        objFormSet.objIniFile.WriteBoolean("CSV File", "Filter CSV", objFormSet.blnFilterCSV)

        ' Called once, after all the keys above have been written.
        objFormSet.objIniFile.Flush()

    End Sub

    ''' <summary>
    ''' Keeps the "(UTC time)"/"(Local time)" hints in step with the checkbox while the form is
    ''' open.
    ''' </summary>
    Private Sub chkUTCtime_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUTCtime.CheckedChanged
        If chkUTCtime.Checked Then
            lblStartTime.Text = "(UTC time)"
            lblEndTime.Text = "(UTC time)"
        Else
            lblStartTime.Text = "(Local time)"
            lblEndTime.Text = "(Local time)"
        End If

    End Sub

End Class

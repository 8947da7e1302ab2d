' A dialog that edits the KML export settings held in a FormSet, saves them to that set's ini file
' and asks objFormData to write the KML file. On load, values are copied from the FormSet into the
' controls. Generate and Exit both check the file name, then call SaveParameters to copy the
' controls back into the FormSet and the ini file. Generate then passes that updated FormSet to
' GenerateKMLFile, so SaveParameters must run before the export. Option Compare Text makes the =
' and <> string comparisons here case-insensitive.
Option Compare Text

Public Class GenerateFormKML
    Private objFormSet As FormSet

    Public Sub New(ByVal objFormSetArg As FormSet)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        objFormSet = objFormSetArg

        Me.Text = "Generate KML File For " & objFormSet.strFormName

    End Sub

    Private Sub GenerateFormKML_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strFileName As String, intLoc As Integer

        'Setup controls to reflect current selection criteria
        objFormData.SetupFilterSelections(objFormSet)

        strFileName = objFormSet.strKMLFile
        ' When no KML name is set yet, the CSV name becomes the default, with its first ".csv"
        ' (any case) swapped for ".kml". For example, "C:\Data\Log.CSV" gives "C:\Data\Log.kml".
        ' If ".csv" is absent or starts the name (intLoc = 0), the CSV name is shown unchanged.
        If strFileName = "" And objFormSet.strCSVFile <> "" Then
            'Use CSV file name as default, if KML name is not yet defined
            strFileName = objFormSet.strCSVFile
            intLoc = strFileName.ToLower.IndexOf(".csv")
            If intLoc > 0 Then
                strFileName = strFileName.Substring(0, intLoc) & ".kml"
            End If
        End If
        Me.txtKMLFile.Text = strFileName

        Me.chkLimitStartDate.Checked = objFormSet.blnLimitStartDate
        Me.chkLimitEndDate.Checked = objFormSet.blnLimitEndDate
        ' One stored DateTime fills both the date picker and the time picker; SaveParameters
        ' rejoins them with CombineDateTime.
        Me.dtpStartDate.Value = objFormSet.dttStartDate
        Me.dtpStartTime.Value = objFormSet.dttStartDate
        Me.dtpEndDate.Value = objFormSet.dttEndDate
        Me.dtpEndTime.Value = objFormSet.dttEndDate
        If objFormSet.blnUTCtime Then
            Me.lblStartTime.Text = "(UTC time)"
            Me.lblEndTime.Text = "(UTC time)"
        Else
            Me.lblStartTime.Text = "(Local time)"
            Me.lblEndTime.Text = "(Local time)"
        End If
        Me.chkFilterKML.Checked = objFormSet.blnFilterKML

        Me.chkFormAutoKML.Checked = objFormSet.blnAutoKML

    End Sub

    Private Sub btnGenerateFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerateFile.Click
        Dim intDataCount As Integer
        Dim strErrMsg As String

        If Me.txtKMLFile.Text.Trim = "" Then
            MsgBox("You must specify the KML file for the output", MsgBoxStyle.Exclamation)
            Me.txtKMLFile.Focus()
            Exit Sub
        End If
        ' A name passes only if it has both ":" and "\", or if it starts with "/". For example,
        ' "C:\out\trip.kml" passes and "trip.kml" is rejected.
        If (Not Me.txtKMLFile.Text.Contains(":") Or Not Me.txtKMLFile.Text.Contains("\")) And Not Me.txtKMLFile.Text.Trim.StartsWith("/") Then
            MsgBox("You must specify the drive letter and folder where the KML file will be written", MsgBoxStyle.Exclamation)
            Me.txtKMLFile.Focus()
            Exit Sub
        End If

        ' The extension check ignores case, and the trimmed name is written back to the text box.
        ' For example, "C:\out\trip" becomes "C:\out\trip.kml", while "C:\out\trip.KML" is left as
        ' it is.
        If Me.txtKMLFile.Text.Trim.ToLower.EndsWith(".kml") = False Then
            Me.txtKMLFile.Text = Me.txtKMLFile.Text.Trim & ".kml"        'Add extension
        End If

        Call SaveParameters()

        intDataCount = 0
        Me.Cursor = Cursors.WaitCursor
        ' intDataCount is read after the call for the success message. A non-empty return is shown
        ' as an error, and no count is reported.
        strErrMsg = objFormData.GenerateKMLFile(objFormSet, intDataCount)
        Me.Cursor = Cursors.Default

        If strErrMsg <> "" Then
            MessageBox.Show(strErrMsg, "Missing file spec")
            Me.txtKMLFile.Focus()
            Exit Sub
        End If

        MsgBox(intDataCount.ToString & " records were written to " & Me.txtKMLFile.Text.Trim, MsgBoxStyle.Information)

    End Sub

    Private Sub btnFileBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFileBrowse.Click
        Dim SaveDialog As New SaveFileDialog

        SaveDialog.DefaultExt = ".kml"
        SaveDialog.FileName = "Tortatra_Messages.kml"
        SaveDialog.Title = "KML file for messages"
        If SaveDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Me.txtKMLFile.Text = SaveDialog.FileName         'The dialog box takes care of asking about overwriting the existing file
        End If
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click

        ' Auto-generation needs a file name. Without one, Exit keeps the dialog open and saves
        ' nothing.
        If Me.chkFormAutoKML.Checked And Me.txtKMLFile.Text.Trim = "" Then
            MessageBox.Show("If you enable the option to automatically generate kml files, you must provide the name of the file.", _
                            "Missing file NameOf", _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.txtKMLFile.Focus()
            Exit Sub
        End If

        Call SaveParameters()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each control value goes into its FormSet field and into the "CSV File" section of the ini
    ''' file. Flush at the end writes the changes out. "KML File Name" is written twice with the
    ''' same trimmed text.
    ''' </summary>
    Private Sub SaveParameters()

        'Save any parameter changes
        objFormSet.objIniFile.WriteString("CSV File", "KML File Name", Me.txtKMLFile.Text.Trim)

        objFormSet.blnLimitStartDate = Me.chkLimitStartDate.Checked
        objFormSet.objIniFile.WriteBoolean("CSV File", "Limit Start Date", objFormSet.blnLimitStartDate)
        objFormSet.blnLimitEndDate = Me.chkLimitEndDate.Checked
        objFormSet.objIniFile.WriteBoolean("CSV File", "Limit End Date", objFormSet.blnLimitEndDate)
        ' The date part and the time part come from separate pickers and are merged back into the
        ' single value that load split across them.
        objFormSet.dttStartDate = CombineDateTime(Me.dtpStartDate.Value, Me.dtpStartTime.Value)
        objFormSet.objIniFile.WriteDateTime("CSV File", "Start Date", objFormSet.dttStartDate)
        objFormSet.dttEndDate = CombineDateTime(Me.dtpEndDate.Value, Me.dtpEndTime.Value)
        objFormSet.objIniFile.WriteDateTime("CSV File", "End Date", objFormSet.dttEndDate)

        objFormSet.blnAutoKML = Me.chkFormAutoKML.Checked
        objFormSet.strKMLFile = Me.txtKMLFile.Text.Trim
        objFormSet.objIniFile.WriteString("CSV File", "KML File Name", objFormSet.strKMLFile)
        objFormSet.objIniFile.WriteBoolean("CSV File", "Auto Generate KML", Me.chkFormAutoKML.Checked)

        objFormSet.blnFilterKML = Me.chkFilterKML.Checked
        objFormSet.objIniFile.WriteBoolean("CSV File", "Filter KML", objFormSet.blnFilterKML)

        objFormSet.objIniFile.Flush()

    End Sub
End Class

' Lets the user pick a form whose collected records are kept as .txt files in the form data
' directory, see how many records it holds, and then map, export to CSV, KML or a file, import, or
' delete some or all of them. Load reads the saved settings and calls LoadListOfForms, which fills
' the combo and then calls UpdateReportCount. Every action resolves the selected name through
' GetFormSet. Record lists are read and replaced only inside SyncLock objFormDataLock. Choices are
' written back to the shared objINIFile, which is flushed when the dialog closes. Option Compare
' Text makes the = string tests below case-insensitive.
Option Compare Text

Public Class DialogFormDataReport
    Private Sub DialogFormDataReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The map provider is held in the shared strMapProvider and falls back to "Bing" when the
        ' INI key is missing.
        strMapProvider = objINIFile.GetString(CallsignAndQualifier, "Map Provider", "Bing")
        cmbMapProvider.Text = strMapProvider
        Dim intDays As Integer = objINIFile.GetInteger(CallsignAndQualifier, "FormData Delete Old Days", 30)
        txtExpireDays.Text = intDays.ToString
        LoadListOfForms()
    End Sub
    ''' <summary>
    ''' Restores the last saved form only if a file for it still exists; otherwise the first name in
    ''' the sorted list is selected, or blank when there are none. For example, saved "ics213"
    ''' matches "ICS213" because comparison here is text-based.
    ''' </summary>
    Private Sub LoadListOfForms()
        Dim strCurrentForm As String = objINIFile.GetString(CallsignAndQualifier, "FormData Form", "")
        Dim blnFormFound As Boolean = False
        Dim lst As List(Of String) = GetListOfForms()
        cmbFormName.Items.Clear()
        For Each strForm As String In lst
            cmbFormName.Items.Add(strForm)
            If strForm = strCurrentForm Then blnFormFound = True
        Next
        If blnFormFound = False Then
            strCurrentForm = ""
        End If
        If strCurrentForm = "" And cmbFormName.Items.Count > 0 Then
            strCurrentForm = cmbFormName.Items.Item(0).ToString
        End If
        cmbFormName.Text = strCurrentForm
        UpdateReportCount()
    End Sub
    ''' <summary>
    ''' Builds form names from top-level *.txt files by stripping the folder and the extension, so
    ''' "C:\data\ICS213.txt" gives "ICS213". The ix2 &gt; 0 test skips names that start with a dot,
    ''' and the list is sorted ignoring case.
    ''' </summary>
    Private Function GetListOfForms() As List(Of String)
        Dim fils As ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(strFormDataDirectory, FileIO.SearchOption.SearchTopLevelOnly, "*.txt")
        Dim out As New List(Of String)
        For Each filename As String In fils
            ' Either separator is accepted, so both Windows and forward-slash paths are split.
            Dim ix As Integer = filename.LastIndexOfAny({"\"c, "/"c})
            If ix >= 0 Then
                Dim fn As String = filename.Substring(ix + 1)
                Dim ix2 As Integer = fn.LastIndexOf("."c)
                If ix2 > 0 Then
                    out.Add(fn.Substring(0, ix2))
                End If
            End If
        Next
        out.Sort(StringComparer.OrdinalIgnoreCase)
        Return out
    End Function
    ''' <summary>
    ''' A blank selection clears the label instead of showing 0. OpenIniFile is called before the
    ''' count is read, and the lock keeps lstRecords from being swapped mid-read.
    ''' </summary>
    Private Sub UpdateReportCount()
        Dim frm As FormSet = GetFormSet(False)
        If frm Is Nothing Then
            lblReportCount.Text = ""
        Else
            frm.OpenIniFile()
            SyncLock objFormDataLock
                lblReportCount.Text = frm.lstRecords.Count.ToString
            End SyncLock
        End If
    End Sub
    Private Sub cmbFormName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFormName.SelectedIndexChanged
        UpdateReportCount()
    End Sub
    Private Sub btnDisplayMap_Click(sender As Object, e As EventArgs) Handles btnDisplayMap.Click
        ShowMap()
    End Sub
    ''' <summary>
    ''' Filter selections are set up before either map opens. The simple FormDataMap is used when
    ''' the provider equals strNoInternetMap, when GetMapProvider finds nothing, or when there is no
    ''' MapCache folder and the internet test fails. Otherwise FormDataGMap opens and the method
    ''' returns early.
    ''' </summary>
    Private Sub ShowMap()
        Dim frm As FormSet = GetFormSet(True)
        If frm Is Nothing Then Return
        objFormData.SetupFilterSelections(frm)
        strMapProvider = cmbMapProvider.Text
        objINIFile.WriteString(CallsignAndQualifier, "Map Provider", strMapProvider)
        If strMapProvider = strNoInternetMap Then
            Dim dlg As New FormDataMap(frm)
            dlg.ShowDialog()
            dlg.Dispose()
        Else
            If Not GetMapProvider(strMapProvider) Is Nothing Then
                ' OrElse means the internet test runs only when no MapCache directory exists.
                If System.IO.Directory.Exists(strExecutionDirectory & "MapCache") OrElse objSELSALORInterop.TestInternet("Map cache", False) Then
                    Dim dlg As New FormDataGMap(frm, False)
                    dlg.ShowDialog()
                    dlg.Dispose()
                    Return
                End If
            End If
            Dim dlg2 As New FormDataMap(frm)
            dlg2.ShowDialog()
            dlg2.Dispose()
        End If
    End Sub
    Private Sub btnGenerateCSV_Click(sender As Object, e As EventArgs) Handles btnGenerateCSV.Click
        Dim frm As FormSet = GetFormSet(True)
        If frm Is Nothing Then Return
        Dim dlg As New GenerateFormCSV(frm)
        dlg.ShowDialog()
        dlg.Dispose()
        SaveParameters()
    End Sub
    Private Sub btnGenerateKML_Click(sender As Object, e As EventArgs) Handles btnGenerateKML.Click
        Dim frm As FormSet = GetFormSet(True)
        If frm Is Nothing Then Return
        Dim dlg As New GenerateFormKML(frm)
        dlg.ShowDialog()
        dlg.Dispose()
        SaveParameters()
    End Sub
    ''' <summary>
    ''' A blank combo returns Nothing. The message and focus appear only when blnErrorIfNoForm is
    ''' True; the count and import paths pass False to stay silent.
    ''' </summary>
    Private Function GetFormSet(blnErrorIfNoForm As Boolean) As FormSet
        Dim strForm As String = cmbFormName.Text
        If strForm = "" Then
            If blnErrorIfNoForm Then
                MessageBox.Show("You must select a form")
                cmbFormName.Focus()
            End If
            Return Nothing
        End If
        Return objFormData.GetFormSet(strForm)
    End Function
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        SaveParameters()
        Me.Close()
    End Sub
    ''' <summary>
    ''' Both provider keys get the same value. If the days text does not convert, the exception is
    ''' raised after the first three writes have already happened, and it is only logged.
    ''' </summary>
    Private Sub SaveParameters()
        Try
            objINIFile.WriteString(CallsignAndQualifier, "FormData Form", cmbFormName.Text)
            objINIFile.WriteString(CallsignAndQualifier, "FormData Map Provider", cmbMapProvider.Text)
            objINIFile.WriteString(CallsignAndQualifier, "Map Provider", cmbMapProvider.Text)
            Dim Intx As Integer = Convert.ToInt32(txtExpireDays.Text.Trim)
            objINIFile.WriteInteger(CallsignAndQualifier, "FormData Delete Old Days", Intx)
        Catch
            Exceptions("DialogFormDataReport.SaveParameters exception: " & Err.Description, True)
        End Try
    End Sub
    ''' <summary>
    ''' The IsNumeric check runs before any form lookup or confirmation, so bad input is caught
    ''' before the user is asked anything.
    ''' </summary>
    Private Sub btnDeleteOldReports_Click(sender As Object, e As EventArgs) Handles btnDeleteOldReports.Click
        Dim strExpDays As String = txtExpireDays.Text.Trim
        If Not IsNumeric(strExpDays) Then
            MessageBox.Show("Days before expire must be numeric", "Not number", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtExpireDays.Focus()
            Return
        End If
        Try
            Dim frm As FormSet = GetFormSet(True)
            If frm Is Nothing Then Return
            Dim intDays As Integer = Convert.ToInt32(strExpDays)
            If MessageBox.Show("Delete reports older than " & intDays.ToString & " days for form " & frm.strFormName & "?", "Confirm deletion", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> Windows.Forms.DialogResult.OK Then
                Return
            End If
            Dim lst As New List(Of FormRecord)
            Dim strErr As String = ""
            SyncLock objFormDataLock
                ' A record is kept when its age in days is at or below the limit. With 30 days, a
                ' record 29.9 days old stays and one 30.5 days old is dropped. Age is measured
                ' against UTC now.
                For Each rcd As FormRecord In frm.lstRecords
                    Dim Days As Double = (DateTime.UtcNow - rcd.dttDate).TotalDays
                    If Days <= intDays Then lst.Add(rcd)
                Next
                ' The filtered list replaces the old one and is written to disk under the same
                ' lock, so no other holder of the lock sees memory and file disagree.
                frm.lstRecords = lst
                strErr = objFormData.WriteFormData(frm)
            End SyncLock
            ' WriteFormData returns an empty string on success and an error message otherwise.
            If strErr <> "" Then
                MessageBox.Show("Error creating new empty data file: " & strErr, "Error")
            End If
            SaveParameters()
            UpdateReportCount()
        Catch
            Exceptions("Exception in DialogFormDataReport.btnDeleteOldReports_Click: " & Err.Description, True)
            MessageBox.Show("Exception while expiring records: " & Err.Description, "Error expiring", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as expiring, except every record is cleared through ResetFormRecords before the
    ''' rewrite.
    ''' </summary>
    Private Sub btnDeleteReports_Click_1(sender As Object, e As EventArgs) Handles btnDeleteAllReports.Click
        Try
            Dim frm As FormSet = GetFormSet(True)
            If frm Is Nothing Then Return
            If MessageBox.Show("Delete ALL reports for form " & frm.strFormName & "?", "Confirm deletion", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> Windows.Forms.DialogResult.OK Then
                Return
            End If
            Dim strErr As String = ""
            SyncLock objFormDataLock
                frm.ResetFormRecords()
                strErr = objFormData.WriteFormData(frm)
            End SyncLock
            If strErr <> "" Then
                MessageBox.Show("Error creating new empty data file: " & strErr, "Error")
            End If
            SaveParameters()
            UpdateReportCount()
        Catch
            Exceptions("Exception in DialogFormDataReport.btnDeleteReports_Click_1: " & Err.Description, True)
            MessageBox.Show("Exception while deleting records: " & Err.Description, "Error deleting", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub btnExportData_Click(sender As Object, e As EventArgs) Handles btnExportData.Click
        Dim frm As FormSet = GetFormSet(True)
        If frm Is Nothing Then Return
        Dim dlg As New ExportFormData(frm)
        dlg.ShowDialog()
        dlg.Dispose()
    End Sub
    Private Sub btnImportData_Click(sender As Object, e As EventArgs) Handles btnImportData.Click
        ' The current selection is saved first because LoadListOfForms, called after the merge,
        ' restores the selection from this INI key.
        objINIFile.WriteString(CallsignAndQualifier, "FormData Form", cmbFormName.Text)

        Dim strIniFile As String = ""
        ' The file box is seeded with the last import path stored in the selected form's own INI
        ' under "Main".
        Dim frm1 As FormSet = GetFormSet(False)
        If Not frm1 Is Nothing Then
            frm1.OpenIniFile()
            strIniFile = frm1.objIniFile.GetString("Main", "Import Data File", "")
        End If
        Dim dlgFile As New GetInputFileName(strIniFile, "txt", "Import file with form data", "Import from file")
        If dlgFile.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim strFilename As String = dlgFile.GetFileName
            If strFilename = "" Then
                MessageBox.Show("You must specify the name of the import file")
                Return
            End If
            Dim strLines() As String
            Try
                strLines = System.IO.File.ReadAllLines(strFilename)
            Catch
                MessageBox.Show("Error reading import file: " & Err.Description)
                Return
            End Try
            ' A result starting with "*" means nothing was merged, and the rest of the text is the
            ' reason; for example, "*bad header" shows "bad header". Any other result is a summary
            ' shown after the list is refreshed.
            Dim strErrors As String = objFormData.MergeFormRecords(strLines)
            If strErrors.StartsWith("*") Then
                MessageBox.Show(strErrors.Substring(1), "No records imported", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' The list is reloaded because the import may have created a new form file.
            LoadListOfForms()
            frm1 = GetFormSet(False)
            If Not frm1 Is Nothing Then
                frm1.OpenIniFile()
                ' The path is stored in the form's own INI and flushed at once, so the next import
                ' suggests it.
                frm1.objIniFile.WriteString("Main", "Import Data File", strFilename)
                frm1.objIniFile.Flush()
            End If
            UpdateReportCount()
            MessageBox.Show(strErrors, "Finished import")
        End If
    End Sub
    ''' <summary>
    ''' Runs for every close, including from btnClose, which has already saved. The global INI is
    ''' flushed here, and MainForeground is called as the dialog goes away.
    ''' </summary>
    Private Sub DialogFormDataReport_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SaveParameters()
        objINIFile.Flush()
        MainForeground()
    End Sub
    ''' <summary>
    ''' Clicking the world map picture does the same as the Display Map button.
    ''' </summary>
    Private Sub picWorldMap_Click(sender As Object, e As EventArgs) Handles picWorldMap.Click
        ShowMap()
    End Sub
End Class

' Collects an XML file path, a form-data text file path and from, subject and body text for a
' message, and exposes them as public fields for the caller. On load, each path combo box is
' preloaded with the last path that passed import, read from the INI file under the current
' callsign section. The browse buttons only set the combo text. Import trims and checks the
' inputs, saves good paths back to the INI file and closes with OK. Text comparison mode makes the
' string tests here case-insensitive.
Option Compare Text

Public Class GetXmlFileName

    Public strXmlFile As String = ""
    Public strFormDataFile As String = ""
    Public strFrom As String = ""
    Public strSubject As String = ""
    Public strBody As String = ""

    Private Sub GetXmlFileName_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim strLastXmlImport As String

        'preload cmbXmlFile combo box with last import 
        'comment this if not wanted
        strLastXmlImport = objINIFile.GetString(CallsignAndQualifier(), "Last xml import", "")
        ' An empty result means no path was saved, so no item is added.
        If strLastXmlImport <> "" Then cmbXmlFile.Items.Add(strLastXmlImport)

        'preload cmbFormDataFile combo box with last import
        'comment this if not wanted
        strLastXmlImport = objINIFile.GetString(CallsignAndQualifier(), "LastFormData import", "")
        If strLastXmlImport <> "" Then cmbFormDataFile.Items.Add(strLastXmlImport)

    End Sub

    Private Sub btnXmlBrowse_Click(sender As Object, e As EventArgs) Handles btnXmlBrowse.Click
        Dim dlg As New OpenFileDialog

        dlg.Title = "Please select the XML file to import"
        dlg.DefaultExt = ".xml"
        dlg.Filter = "XML files (*.xml)|*.xml|All files (*.*)|*.*"
        dlg.FilterIndex = 1

        If dlg.ShowDialog() = DialogResult.OK Then
            cmbXmlFile.Text = dlg.FileName
        End If
    End Sub

    Private Sub btnFormDataBrowse_Click(sender As Object, e As EventArgs) Handles btnFormDataBrowse.Click
        Dim dlg As New OpenFileDialog

        dlg.Title = "Please select the FormData.txt file to import"
        dlg.DefaultExt = ".txt"
        dlg.Filter = "txt files (*.txt)|*.txt|All files (*.*)|*.*"
        dlg.FilterIndex = 1

        If dlg.ShowDialog() = DialogResult.OK Then
            cmbFormDataFile.Text = dlg.FileName
        End If
    End Sub

    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        ' The fields are filled before validation, so they may hold values even when the dialog
        ' later ends with Cancel. Callers should check for an OK result first.
        strXmlFile = cmbXmlFile.Text.Trim
        strFormDataFile = cmbFormDataFile.Text.Trim
        strFrom = txtFrom.Text.Trim
        strSubject = txtSubject.Text.Trim
        strBody = txtBody.Text.Trim

        'value some fields
        If strXmlFile = "" And strFormDataFile = "" And strSubject = "" And strBody = "" Then
            ' This is reached only when both paths, the subject and the body are blank. A From
            ' value alone is not enough.
            MessageBox.Show("You didn't specify any information for the message")
            cmbXmlFile.Focus()
            Exit Sub
        End If

        ' The XML path is checked and saved first. A good XML path is stored even if the form-data
        ' check below then fails.
        If strXmlFile <> "" Then
            If Not My.Computer.FileSystem.FileExists(strXmlFile) Then
                MessageBox.Show("The xml file doesn't exist" & vbCrLf & strXmlFile)
                cmbXmlFile.Focus()
                Exit Sub
            End If
            'Good xml file
            objINIFile.WriteString(CallsignAndQualifier(), "Last xml import", strXmlFile)
        End If

        If strFormDataFile <> "" Then
            If Not My.Computer.FileSystem.FileExists(strFormDataFile) Then
                MessageBox.Show("The FormData file doesn't exist" & vbCrLf & strFormDataFile)
                cmbFormDataFile.Focus()
                Exit Sub
            End If
            'Good FormData file
            objINIFile.WriteString(CallsignAndQualifier(), "LastFormData import", strFormDataFile)
        End If

        ' Setting DialogResult is what lets a ShowDialog caller tell Import apart from Cancel.
        DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class

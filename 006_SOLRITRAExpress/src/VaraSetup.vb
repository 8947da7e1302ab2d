Option Compare Text

Imports System.ComponentModel
Imports System.IO

Public Class VaraSetup

    ''' <summary>
    ''' Tool name given by the caller; it forms the window title, the log check box text and the
    ''' settings-file section and key names.
    ''' </summary>
    Private strTNCname As String

    ''' <summary>
    ''' The name must be stored before Load runs, since Load builds the log check box text from it.
    ''' </summary>
    Public Sub New(strTNCnameArg As String)
        strTNCname = strTNCnameArg

        ' This call is required by the designer.
        InitializeComponent()

        ' Set after InitializeComponent because the designer assigns its own fixed title, which
        ' would otherwise replace this one.
        Me.Text = strTNCname & " Setup"
    End Sub

    ''' <summary>
    ''' Copies the current global settings into the controls. Setting the command port value also
    ''' raises ValueChanged, which fills the data port box too.
    ''' </summary>
    Private Sub VaraSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        nudCommandPort.Value = Globals.intVaraCommandPort
        txtDataPort.Text = (Globals.intVaraCommandPort + 1).ToString
        txtTNCAddress.Text = Globals.strVaraTNCAddress
        txtVaraProgram.Text = Globals.strVaraProgramFile
        chkVaraLog.Text = "Log TNC commands to " & strTNCname & "(date).log file"
        chkAutoLaunchVara.Checked = Globals.blnAutoLaunchVara
        chkShowVaraTNC.Checked = Globals.blnLaunchVaraShowTNC
        chkMorseCodeId.Checked = Globals.blnVaraMorseIdEnabled
        chkVaraLog.Checked = Globals.blnVaraLog
        ' The list only holds 500, 2300 and 2750, so when no item matches, Text reads back empty
        ' and the next line falls back to 2750.
        cmbBandwidth.Text = Globals.intVaraBandwidth.ToString
        If cmbBandwidth.Text = "" Then cmbBandwidth.Text = "2750"

        If cmbBandwidth.Text = "2750" Then
            lbl2750.Enabled = True
        Else
            lbl2750.Enabled = False
        End If

        ' For these users Morse identification is forced on and locked, so Update always saves it
        ' as enabled.
        If Globals.blnHamUser Then
            chkMorseCodeId.Checked = True
            chkMorseCodeId.Enabled = False
        End If


    End Sub

    ''' <summary>
    ''' Closes without touching Globals or the settings file, so nothing chosen here is kept.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Checks the program path first (blank, bad characters, unresolvable, not found) and stays
    ''' open on any failure. Only then does it copy the controls into Globals and write them to the
    ''' settings file.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        ' Strips spaces and then surrounding quotes, so a pasted path like "C:\x\vara.exe" in
        ' quotes still passes.
        Dim strVaraProgramFile As String = txtVaraProgram.Text.Trim().Trim(""""c)

        If String.IsNullOrWhiteSpace(strVaraProgramFile) Then
            MessageBox.Show("TNC program file specification missing", "Missing program path", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtVaraProgram.Focus()
            Exit Sub
        End If

        If strVaraProgramFile.IndexOfAny(Path.GetInvalidPathChars()) >= 0 Then
            MessageBox.Show("TNC program path contains invalid characters: " & strVaraProgramFile, "Invalid program path", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtVaraProgram.Focus()
            Exit Sub
        End If

        Dim strVaraProgramPath As String
        Try
            strVaraProgramPath = Path.GetFullPath(strVaraProgramFile)

            If Not File.Exists(strVaraProgramPath) Then
                MessageBox.Show("TNC program was not found: " & strVaraProgramPath, "Missing TNC program", MessageBoxButtons.OK, MessageBoxIcon.Error)
                txtVaraProgram.Focus()
                Exit Sub
            End If
        Catch ex As Exception
            MessageBox.Show("Invalid TNC modem path: " & strVaraProgramFile, "Invalid TNC modem path", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtVaraProgram.Focus()
            Exit Sub
        End Try

        ' The trimmed text is saved as typed, not the full path, so a relative entry stays
        ' relative.
        Globals.strVaraProgramFile = strVaraProgramFile
        Globals.strVaraTNCAddress = txtTNCAddress.Text.Trim()

        Try
            Globals.intVaraCommandPort = CInt(nudCommandPort.Value)
        Catch
            MessageBox.Show("Invalid value specified for Command Port")
            nudCommandPort.Focus()
            Exit Sub
        End Try

        ' The data port is always the command port plus one, for example 8300 gives 8301, matching
        ' what the dialog showed.
        Globals.intVaraDataPort = Globals.intVaraCommandPort + 1
        Globals.blnAutoLaunchVara = chkAutoLaunchVara.Checked
        Globals.blnLaunchVaraShowTNC = chkShowVaraTNC.Checked
        Globals.blnVaraMorseIdEnabled = chkMorseCodeId.Checked
        Globals.blnVaraLog = chkVaraLog.Checked
        Globals.intVaraBandwidth = Convert.ToInt32(cmbBandwidth.Text)
        Globals.objINIFile.GetBoolean("Properties", "Vara Narrow", False)
        ' These three keys go in a section named after the tool, for example "Vara TNC" when the
        ' name is "Vara". The three after them always use "Vara TNC".
        Globals.objINIFile.WriteString(strTNCname & " TNC", strTNCname & " Program File", Globals.strVaraProgramFile)
        Globals.objINIFile.WriteString(strTNCname & " TNC", "TCP Port", nudCommandPort.Value.ToString())
        Globals.objINIFile.WriteString(strTNCname & " TNC", "TNC Address", Globals.strVaraTNCAddress)
        Globals.objINIFile.WriteBoolean("Vara TNC", "Auto Launch Vara", Globals.blnAutoLaunchVara)
        Globals.objINIFile.WriteBoolean("Vara TNC", "Launch Vara Show TNC", Globals.blnLaunchVaraShowTNC)
        Globals.objINIFile.WriteBoolean("Vara TNC", "Log Vara commands", Globals.blnVaraLog)

        ' One bandwidth value is written to both the SELSALOR and P2P keys, in the section for the
        ' current callsign.
        Globals.objINIFile.WriteInteger(Globals.CallsignAndQualifier(), strTNCname & " SELSALOR Bandwidth", Globals.intVaraBandwidth)
        Globals.objINIFile.WriteInteger(Globals.CallsignAndQualifier(), strTNCname & " P2P Bandwidth", Globals.intVaraBandwidth)

        Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "Morse ID", Globals.blnVaraMorseIdEnabled)
        ' Writes the settings out before OK is returned, so the caller sees them saved.
        Globals.objINIFile.Flush()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Keeps the read-only data port box one above the command port as the value changes.
    ''' </summary>
    Private Sub nudCommandPort_ValueChanged(sender As Object, e As EventArgs) Handles nudCommandPort.ValueChanged
        txtDataPort.Text = (nudCommandPort.Value + 1).ToString
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs)
        Try
            ' Opens one topic from the help file in the program directory. Any failure is passed
            ' to Globals.Exceptions instead of being thrown.
            Help.ShowHelp(Me, Globals.strExecutionDirectory & "SOLRITRA Express.chm", HelpNavigator.Topic, "html\" & "hs150.htm")
        Catch
            Globals.Exceptions("[VaraSetup.btnHelp_Click] " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' The 2750 note is enabled only while 2750 is selected, the same test Load applies.
    ''' </summary>
    Private Sub cmbBandwidth_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbBandwidth.SelectedIndexChanged

        If cmbBandwidth.Text = "2750" Then
            lbl2750.Enabled = True
        Else
            lbl2750.Enabled = False
        End If

    End Sub

    Private Sub cmbBandwidth_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbBandwidth.SelectedValueChanged

    End Sub

    ''' <summary>
    ''' Only fills the path box. The chosen file is checked when Update is pressed.
    ''' </summary>
    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Using OpenFileDialog = New OpenFileDialog()

            OpenFileDialog.Title = "Please select the Vara HF program file"
            OpenFileDialog.DefaultExt = "exe"
            OpenFileDialog.Filter = "exe files (*.exe)|*.exe|All files (*.*)|*.*"
            OpenFileDialog.FilterIndex = 1

            Dim result = OpenFileDialog.ShowDialog()
            If result = DialogResult.OK Then
                txtVaraProgram.Text = OpenFileDialog.FileName
            End If
        End Using
    End Sub
End Class

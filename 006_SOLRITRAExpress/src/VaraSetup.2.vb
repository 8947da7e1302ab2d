' Edits the VARA TNC settings. On load it copies shared global settings into the controls. On
' Update it copies the controls back into those globals and writes them to the INI file, flushes
' it, and closes with an OK result. Cancel closes without saving anything. The data port is never
' entered directly: it is always shown and stored as the command port plus one, for example 8300
' gives 8301.
Option Compare Text
Option Explicit On
Imports System.ComponentModel
Imports System.Net.Sockets
Imports Microsoft.Win32

Public Class VaraSetup

    Private Sub VaraSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        nudCommandPort.Value = intVaraCommandPort
        txtDataPort.Text = CStr(Globals.intVaraCommandPort + 1)
        txtTNCAddress.Text = strVaraTNCAddress
        txtVaraProgram.Text = strVaraProgramFile
        chkAutoLaunchVara.Checked = blnAutoLaunchVara
        chkShowVaraTNC.Checked = blnLaunchVaraShowTNC
        chkMorseCodeId.Checked = blnVaraMorseIdEnabled
        chkVaraLog.Checked = blnVaraLog
        cmbBandwidth.Text = intVaraBandwidth.ToString
        If cmbBandwidth.Text = "" Then
            cmbBandwidth.Text = "2300"
        End If
        ' Enables the same 2750 label state that the SelectedIndexChanged handler keeps, so the
        ' label is already correct when the form opens.
        lbl2750.Enabled = (cmbBandwidth.Text = "2750")

        ' For ham users, Morse ID is forced on and locked, overriding the stored value, so Update
        ' will always save it as true.
        If Globals.blnHamUser Then
            chkMorseCodeId.Checked = True
            chkMorseCodeId.Enabled = False
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click

        strVaraTNCAddress = txtTNCAddress.Text.Trim
        Try
            intVaraCommandPort = CInt(nudCommandPort.Value)
        Catch
            MessageBox.Show("Invalid value specified for Command Port")
            nudCommandPort.Focus()
            Exit Sub
        End Try

        ' The data port comes only from the command port, never from the txtDataPort text. Only
        ' the command port is written to the INI file.
        intVaraDataPort = intVaraCommandPort + 1
        strVaraProgramFile = txtVaraProgram.Text.Trim
        blnAutoLaunchVara = chkAutoLaunchVara.Checked
        blnLaunchVaraShowTNC = chkShowVaraTNC.Checked
        blnVaraMorseIdEnabled = chkMorseCodeId.Checked
        blnVaraLog = chkVaraLog.Checked
        intVaraBandwidth = Convert.ToInt32(cmbBandwidth.Text)
        Dim blnVaraNarrowBand = objINIFile.GetBoolean("Properties", "Vara Narrow", False)

        ' TNC program and connection settings go in the fixed "Vara TNC" section, while bandwidth
        ' and Morse ID below are stored per callsign section.
        objINIFile.WriteString("Vara TNC", "Vara Program File", strVaraProgramFile)
        objINIFile.WriteString("Vara TNC", "TCP Port", nudCommandPort.Value.ToString)

        objINIFile.WriteString("Vara TNC", "TNC Address", strVaraTNCAddress)
        objINIFile.WriteBoolean("Vara TNC", "Auto Launch Vara", blnAutoLaunchVara)
        objINIFile.WriteBoolean("Vara TNC", "Launch Vara Show TNC", blnLaunchVaraShowTNC)
        objINIFile.WriteBoolean("Vara TNC", "Log Vara commands", blnVaraLog)
        objINIFile.WriteInteger(CallsignAndQualifier, "Vara SELSALOR Bandwidth", Globals.intVaraBandwidth)
        ' The single chosen bandwidth is stored under both the SELSALOR and P2P keys.
        objINIFile.WriteInteger(CallsignAndQualifier, "Vara P2P Bandwidth", Globals.intVaraBandwidth)
        objINIFile.WriteBoolean(CallsignAndQualifier, "Morse ID", blnVaraMorseIdEnabled)
        objINIFile.Flush()

        ' Setting OK lets the caller tell a saved update from a Cancel or a closed window.
        DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub nudCommandPort_ValueChanged(sender As Object, e As EventArgs) Handles nudCommandPort.ValueChanged
        ' Keeps the displayed data port at the command port plus one as the value changes.
        txtDataPort.Text = (nudCommandPort.Value + 1).ToString
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs)
        Try
            Help.ShowHelp(Me, strExecutionDirectory & "SOLRITRA Express.chm", HelpNavigator.Topic, "html\hs150.htm")
        Catch
            ' Help failures are reported through Exceptions, tagged with this method's name,
            ' rather than escaping to the caller.
            Exceptions("[VaraSetup.btnHelp_Click] " & Err.Description, True)
        End Try

    End Sub

    Private Sub cmbBandwidth_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbBandwidth.SelectedIndexChanged
        If cmbBandwidth.Text = "2750" Then
            lbl2750.Enabled = True
        Else
            lbl2750.Enabled = False
        End If
    End Sub

    Private Sub cmbBandwidth_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbBandwidth.SelectedValueChanged

    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Dim ofd As OpenFileDialog = New OpenFileDialog
        ofd.Title = "Please select the Vara HF program file"
        ofd.DefaultExt = "exe"
        ofd.Filter = "exe files (*.exe)|*.exe|All files (*.*)|*.*"
        ofd.FilterIndex = 1
        If ofd.ShowDialog = DialogResult.OK Then
            txtVaraProgram.Text = ofd.FileName
        End If
        ' The dialog is disposed whether or not a file was chosen.
        ofd.Dispose()
    End Sub


End Class

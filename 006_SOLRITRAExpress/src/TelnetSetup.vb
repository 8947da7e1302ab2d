' Edits the telnet relay and background-monitor settings held in shared globals. On load the
' controls are filled from those globals, and the blnInitializing flag keeps the outbox-upload
' warning from appearing while this happens. EnableFields and the combo handler enable or disable
' dependent controls. The Update button first validates the port, then copies the controls back to
' the globals and writes them to the INI file. It then flushes the file, runs the background check
' and closes with OK. Option Compare Text makes the "Disabled", "Automatic" and "N0CALL"
' comparisons case-insensitive.
Option Compare Text

Public Class TelnetSetup
    ''' <summary>
    ''' Stays True until Load finishes, so WarnBackgroundSend ignores the CheckedChanged raised when
    ''' the checkbox is filled from the globals.
    ''' </summary>
    Private blnInitializing As Boolean = True

    Private Sub DialogTelnet_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        chkUseSOLRITRARelay.Checked = blnUseSOLRITRARelay
        txtSOLRITRARelayHost.Text = strSOLRITRARelayHost
        txtSOLRITRARelayPort.Text = intSOLRITRARelayPort.ToString
        ' A stored value of -1 means Automatic; other values are minutes and are multiplied by 60
        ' before formatting, so 5 is passed as 300.
        If intTelnetBackgroundMonitorTime = -1 Then
            cmbAutoMonitorTime.Text = "Automatic"
        Else
            cmbAutoMonitorTime.Text = FormatIntervalText(intTelnetBackgroundMonitorTime * 60)
        End If
        ' Seeded with the loaded value so the first selection change can tell whether monitoring
        ' was previously Disabled.
        strOldAutoMonitorTime = cmbAutoMonitorTime.Text
        ' The extra "1 Minute" choice is offered only when the callsign is N0CALL.
        If strMyCallsign = "N0CALL" Then cmbAutoMonitorTime.Items.Add("1 Minute")
        chkAutoMailServerSendOutgoing.Checked = blnTelnetBackgroundSendOutbox

        cmbAutoConnect.Text = strAutoConnectTelnet
        chkRelayLocalConnection.Checked = blnTelnetRelayLocal
        EnableFields()
        ' Cleared last so the control changes made above never trigger the warning.
        blnInitializing = False
    End Sub

    Private Sub EnableFields()
        If chkUseSOLRITRARelay.Checked Then
            lblSOLRITRARelay.Enabled = True
            txtSOLRITRARelayHost.Enabled = True
            txtSOLRITRARelayPort.Enabled = True
            lblPort.Enabled = True
            lblPortDefault.Enabled = True
            chkRelayLocalConnection.Enabled = True
        Else
            lblSOLRITRARelay.Enabled = False
            txtSOLRITRARelayHost.Enabled = False
            txtSOLRITRARelayPort.Enabled = False
            lblPort.Enabled = False
            lblPortDefault.Enabled = False
            chkRelayLocalConnection.Enabled = False
        End If

        ' Outbox upload can be chosen only while monitoring is not Disabled, whatever the relay
        ' setting; the combo handler applies the same rule.
        chkAutoMailServerSendOutgoing.Enabled = cmbAutoMonitorTime.Text <> "Disabled"
    End Sub

    Private Sub chkUseSOLRITRARelay_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseSOLRITRARelay.CheckedChanged
        ' Raises the flag around EnableFields and then restores the prior value rather than
        ' clearing it, so a change made during Load keeps the flag set.
        Dim blnWasInitializing As Boolean = blnInitializing
        blnInitializing = True
        EnableFields()
        blnInitializing = blnWasInitializing
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        Try
            ' Runs before the other fields are copied to the globals; on a bad port no global
            ' changes, nothing is written to the file and the dialog stays open.
            intSOLRITRARelayPort = Convert.ToInt32(txtSOLRITRARelayPort.Text)
        Catch ex As Exception
            MessageBox.Show("Invalid SOLRITRA Relay port number: " & txtSOLRITRARelayPort.Text)
            txtSOLRITRARelayPort.Focus()
            Exit Sub
        End Try

        blnUseSOLRITRARelay = chkUseSOLRITRARelay.Checked
        strSOLRITRARelayHost = txtSOLRITRARelayHost.Text
        strAutoConnectTelnet = cmbAutoConnect.Text
        blnTelnetRelayLocal = chkRelayLocalConnection.Checked
        blnTelnetBackgroundSendOutbox = chkAutoMailServerSendOutgoing.Checked

        ' For Automatic, -1 is stored and the current interval becomes 2 when both relay and local
        ' relay are on, otherwise 16.
        If cmbAutoMonitorTime.Text = "Automatic" Then
            intTelnetBackgroundMonitorTime = -1
            If blnUseSOLRITRARelay And blnTelnetRelayLocal Then
                intCurTelnetBackgroundTime = 2
            Else
                intCurTelnetBackgroundTime = 16
            End If
        Else
            ' Integer division reverses the multiply by 60 done in Load: 300 gives 5, and 90
            ' truncates to 1.
            intTelnetBackgroundMonitorTime = ParseInterval(cmbAutoMonitorTime.Text) \ 60
            intCurTelnetBackgroundTime = intTelnetBackgroundMonitorTime
        End If

        ' Some keys go under the callsign section and others under the shared "Telnet" section;
        ' the relay port is per-callsign while the relay host is shared.
        objINIFile.WriteBoolean(CallsignAndQualifier, "Telnet Relay Local Connection", blnTelnetRelayLocal)
        objINIFile.WriteInteger(CallsignAndQualifier, "Telnet Background Monitor Time", intTelnetBackgroundMonitorTime)
        objINIFile.WriteBoolean(CallsignAndQualifier, "Telnet Background Send Outbox", blnTelnetBackgroundSendOutbox)

        objINIFile.WriteBoolean("Telnet", "Use SOLRITRA Relay", blnUseSOLRITRARelay)
        objINIFile.WriteString("Telnet", "SOLRITRA Relay Host", strSOLRITRARelayHost)
        objINIFile.WriteInteger(CallsignAndQualifier, "SOLRITRA Relay Port", intSOLRITRARelayPort)
        objINIFile.WriteString("Telnet", "AutoConnect", strAutoConnectTelnet)

        ' The file is flushed and the background check runs with the globals already updated
        ' above.
        objINIFile.Flush()
        DoTelnetBackgroundCheck()

        ' Only a successful update sets OK; btnClose closes without setting a result.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private strOldAutoMonitorTime As String
    Private Sub cmbAutoMonitorTime_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAutoMonitorTime.SelectedIndexChanged
        chkAutoMailServerSendOutgoing.Enabled = cmbAutoMonitorTime.Text <> "Disabled"
        ' Warns only on a change away from Disabled, not when switching between two enabled
        ' intervals.
        If (cmbAutoMonitorTime.Text <> "Disabled") And (strOldAutoMonitorTime = "Disabled") Then WarnBackgroundSend()
        strOldAutoMonitorTime = cmbAutoMonitorTime.Text
    End Sub

    Private Sub chkAutoMailServerSendOutgoing_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoMailServerSendOutgoing.CheckedChanged
        WarnBackgroundSend()
    End Sub

    Private Sub WarnBackgroundSend()
        If blnInitializing Then Exit Sub

        ' Unchecking the box also reaches here, but nothing is shown unless monitoring is enabled
        ' and outbox upload is checked.
        If (cmbAutoMonitorTime.Text <> "Disabled") And chkAutoMailServerSendOutgoing.Checked Then
            MessageBox.Show("Note: With these settings, messages posted to the Outbox will be uploaded to a " &
                    "CMS immediately by the background monitoring process, and the message will be " &
                    "moved to the Sent-Items folder.", "Background message upload enabled")
        End If
    End Sub
End Class

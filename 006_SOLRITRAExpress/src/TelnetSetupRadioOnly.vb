' Loads the radio-only Telnet relay, auto-connect and background-monitor settings from shared
' globals into the form, and on Update validates the port before writing them back to the globals
' and to INI entries under CallsignAndQualifier. The monitor time is kept in minutes but shown as
' seconds through FormatIntervalText and ParseInterval. Option Compare Text makes every "Disabled"
' comparison case-insensitive.
Option Compare Text

Public Class TelnetSetupRadioOnly
    ''' <summary>
    ''' Stays True until Load finishes, so setting the checkbox during Load does not pop up the
    ''' warning.
    ''' </summary>
    Dim blnInitializing As Boolean = True

    ''' <summary>
    ''' Holds the previous combo text, so the warning appears only when monitoring goes from
    ''' Disabled to enabled.
    ''' </summary>
    Private strOldAutoMonitorTime As String

    Private Sub TelnetSetupRadioOnly_Load(sender As Object, e As EventArgs) Handles Me.Load
        txtSOLRITRARelayHost.Text = strRORMSRelayHost
        txtSOLRITRARelayPort.Text = intRORMSRelayPort.ToString
        ' Minutes become seconds, for example 5 gives 300.
        cmbAutoMonitorTime.Text = FormatIntervalText(intROTelnetBackgroundMonitorTime * 60)
        strOldAutoMonitorTime = cmbAutoMonitorTime.Text
        chkAutoMailServerSendOutgoing.Checked = blnROTelnetBackgroundSendOutbox
        chkAutoMailServerSendOutgoing.Enabled = cmbAutoMonitorTime.Text <> "Disabled"
        cmbAutoConnect.Text = strROAutoConnectTelnet
        blnInitializing = False
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        Try
            ' Empty, non-numeric or overflowing text throws, and the Return then skips every save.
            intRORMSRelayPort = Convert.ToInt32(txtSOLRITRARelayPort.Text)
        Catch ex As Exception
            MessageBox.Show("Invalid SOLRITRA Relay port number: " & txtSOLRITRARelayPort.Text)
            txtSOLRITRARelayPort.Focus()
            Return
        End Try
        strRORMSRelayHost = txtSOLRITRARelayHost.Text
        strROAutoConnectTelnet = cmbAutoConnect.Text
        ' Note: the configuration file value is in minutes
        intROTelnetBackgroundMonitorTime = ParseInterval(cmbAutoMonitorTime.Text) \ 60
        objINIFile.WriteInteger(CallsignAndQualifier, "Radio-only Telnet Background Monitor Time", intROTelnetBackgroundMonitorTime)
        blnROTelnetBackgroundSendOutbox = chkAutoMailServerSendOutgoing.Checked
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Radio-only Telnet Background Send Outbox", blnROTelnetBackgroundSendOutbox)
        objINIFile.WriteString(CallsignAndQualifier, "Radio-only Telnet SOLRITRA Relay Host", strRORMSRelayHost)
        objINIFile.WriteInteger(CallsignAndQualifier, "Radio-only Telnet SOLRITRA Relay Port", intRORMSRelayPort)
        objINIFile.WriteString(CallsignAndQualifier, "Radio-only Telnet AutoConnect", strROAutoConnectTelnet)
        objINIFile.Flush()
        ' Runs after Flush, so it sees the new globals.
        DoRadioOnlyTelnetBackgroundCheck()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' Cancel leaves the globals and INI file unchanged.
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub cmbAutoMonitorTime_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAutoMonitorTime.SelectedIndexChanged
        chkAutoMailServerSendOutgoing.Enabled = cmbAutoMonitorTime.Text <> "Disabled"
        If cmbAutoMonitorTime.Text <> "Disabled" And strOldAutoMonitorTime = "Disabled" Then
            WarnBackgroundSend()
        End If
        strOldAutoMonitorTime = cmbAutoMonitorTime.Text
    End Sub

    Private Sub chkAutoMailServerSendOutgoing_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoMailServerSendOutgoing.CheckedChanged
        ' Fires on unchecking too, but WarnBackgroundSend only warns while the box is checked.
        WarnBackgroundSend()
    End Sub

    Private Sub WarnBackgroundSend()
        If blnInitializing Then Return
        If cmbAutoMonitorTime.Text <> "Disabled" And chkAutoMailServerSendOutgoing.Checked Then
            MessageBox.Show("Note: With these settings, radio-only messages posted to the Outbox will be sent to SOLRITRA Relay immediately by the background monitoring process, and the message will be moved to the Sent-Items folder.", "Background message send enabled")
        End If
    End Sub
End Class

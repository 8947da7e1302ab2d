' Lets the user edit the TwArdop TNC settings held in shared globals and save them to the INI
' file. On load, the controls are filled from those globals, and the bandwidth list depends on
' blnArdop2. If the stored bandwidth isn't offered in that list, it is mapped to one that is. On
' Update, each field is parsed back in a fixed order and the first failure stops the save. Only
' when every field succeeds are the values written, flushed and the dialog closed with OK.
Option Compare Text

Public Class TwArdopSetup

    Private Sub TwArdopSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' called when the config option is selected
        ' Populate lists for TNC properties

        Dim ports = IO.Ports.SerialPort.GetPortNames()
        If ports.Length > 0 Then
            For Each port In ports
                ' Each name from GetPortNames goes through CleanSerialPort before it is listed.
                cmbTNCSerialPort.Items.Add(CleanSerialPort(port))
            Next
        End If
        cmbBandwidth.Items.Clear()
        If blnArdop2 Then
            cmbBandwidth.Items.Add("500")
            cmbBandwidth.Items.Add("2500")
            ' In Ardop2 mode, only 500 and 2500 are offered, so a stored 1000 or 2000 becomes
            ' 2500. The change stays in memory until Update saves it.
            If strTwArdopBandwidth = "2000" Or strTwArdopBandwidth = "1000" Then
                strTwArdopBandwidth = "2500"
            End If
        Else
            cmbBandwidth.Items.Add("500")
            cmbBandwidth.Items.Add("1000")
            cmbBandwidth.Items.Add("2000")
            ' The other modes have no 2500 choice, so a stored 2500 falls back to 2000.
            If strTwArdopBandwidth = "2500" Then
                strTwArdopBandwidth = "2000"
            End If
        End If

        cmbTNCSerialPort.Text = strTwArdopSerialPort
        cmbTNCSerialBaud.Text = intTwArdopSerialBaud.ToString
        chkMorseCodeId.Checked = blnArdopMorseIdEnabled
        cmbBandwidth.Text = strTwArdopBandwidth
        txtTxLevel.Text = intTwArdopTxLevel.ToString
        txtRxLevel.Text = intTwArdopRxLevel.ToString

        If blnHamUser Then
            chkMorseCodeId.Enabled = False
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click

        blnArdopMorseIdEnabled = chkMorseCodeId.Checked
        Try
            strTwArdopBandwidth = cmbBandwidth.Text.Trim
        Catch
            MessageBox.Show("Invalid value specified for Bandwidth")
            cmbBandwidth.Focus()
            Exit Sub
        End Try
        Try
            ' CInt rejects text such as "abc" and rounds "2.5" to 2. On failure, fields already
            ' copied above keep their new global values, but nothing reaches the INI file.
            intTwArdopTxLevel = CInt(txtTxLevel.Text.Trim)
        Catch
            MessageBox.Show("Invalid value specified for TX Level")
            txtTxLevel.Focus()
            Exit Sub
        End Try
        Try
            intTwArdopRxLevel = CInt(txtRxLevel.Text.Trim)
        Catch
            MessageBox.Show("Invalid value specified for RX Level")
            txtRxLevel.Focus()
            Exit Sub
        End Try
        Try
            strTwArdopSerialPort = cmbTNCSerialPort.Text.Trim
        Catch
            MessageBox.Show("Invalid value specified for serial port")
            cmbTNCSerialPort.Focus()
            Exit Sub
        End Try
        Try
            intTwArdopSerialBaud = CInt(cmbTNCSerialBaud.Text.Trim)
        Catch
            MessageBox.Show("Invalid value for serial port baud rate")
            cmbTNCSerialBaud.Focus()
            Exit Sub
        End Try

        objINIFile.WriteString("TwArdop TNC", "Port", strTwArdopSerialPort)
        objINIFile.WriteInteger("TwArdop TNC", "Baud", intTwArdopSerialBaud)
        objINIFile.WriteString("TwArdop TNC", "Bandwidth Mode", strTwArdopBandwidth)
        objINIFile.WriteInteger("TwArdop TNC", "TX Level", intTwArdopTxLevel)
        objINIFile.WriteInteger("TwArdop TNC", "RX Level", intTwArdopRxLevel)
        ' Morse ID is stored under the callsign's own section, not under "TwArdop TNC".
        objINIFile.WriteString(CallsignAndQualifier(), "Morse ID", chkMorseCodeId.Checked.ToString)

        objINIFile.Flush()

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs)

        Try
            ' Opens a topic from the help file in the execution directory. Any error is passed to
            ' Exceptions instead of being raised.
            Help.ShowHelp(Me, strExecutionDirectory & "SOLRITRA Express.chm", HelpNavigator.Topic, "html\hs150.htm")
        Catch
            Exceptions("[TwArdopSetup.btnHelp_Click] " & Err.Description, True)
        End Try

    End Sub

End Class

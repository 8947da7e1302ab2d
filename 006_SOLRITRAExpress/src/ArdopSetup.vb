' Edits the Ardop TNC settings held in shared globals and saves them to the INI file. Load fills
' the controls from the globals, first fitting the stored bandwidth to a value the active Ardop
' version offers. Update copies the controls back into the globals, writes and flushes the INI
' file, then closes with an OK result, while Cancel closes without writing anything.
Option Compare Text

Public Class ArdopSetup

#Region " Event Handlers "

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click

        ' Globals set here stay changed even if a later conversion fails and the handler exits
        ' before anything reaches the INI file.
        blnArdopMorseIdEnabled = chkMorseCodeId.Checked

        strArdopTNCAddress = txtTNCAddress.Text.Trim

        Try
            ' Convert.ToInt32 rounds the Decimal value to the nearest integer and throws only when
            ' it falls outside the Int32 range.
            intArdopCommandPort = Convert.ToInt32(nudCommandPort.Value)
        Catch ex As Exception
            MessageBox.Show("Invalid value specified for Command Port")
            nudCommandPort.Focus()
            Exit Sub
        End Try

        Try
            strArdopBandwidth = cmbBandwidth.Text.Trim
        Catch ex As Exception
            MessageBox.Show("Invalid value specified for Bandwidth")
            cmbBandwidth.Focus()
            Exit Sub
        End Try

        Try
            intArdopDriveLevel = Convert.ToInt32(nudDriveLevel.Value)
        Catch ex As Exception
            MessageBox.Show("Invalid value specified for Drive Level")
            nudDriveLevel.Focus()
            Exit Sub
        End Try

        Try
            intArdopNumCallTries = Convert.ToInt32(nudNumCallTries.Value)
        Catch ex As Exception
            MessageBox.Show("Invalid value specified for number of call repeats")
            nudNumCallTries.Focus()
            Exit Sub
        End Try

        blnLaunchARDOPShowTNC = chkShowARDOP.Checked

        objINIFile.WriteBoolean("Ardop TNC", "Launch ARDOP Show TNC", blnLaunchARDOPShowTNC)

        objINIFile.WriteString("Ardop TNC", "Bandwidth Mode", strArdopBandwidth)

        objINIFile.WriteInteger("Ardop TNC", "Drive Level", intArdopDriveLevel)
        objINIFile.WriteInteger("Ardop TNC", "Num call tries", intArdopNumCallTries)
        ' The Morse ID goes under the section named by CallsignAndQualifier rather than under
        ' Ardop TNC.
        objINIFile.WriteString(CallsignAndQualifier, "Morse ID", chkMorseCodeId.Checked.ToString)
        objINIFile.WriteString("Ardop TNC", "TCP Port", nudCommandPort.Value.ToString)
        objINIFile.WriteString("Ardop TNC", "TNC Address", strArdopTNCAddress)
        objINIFile.Flush()

        ' An OK result tells the caller the settings were saved; Cancel closes without setting it.
        DialogResult = System.Windows.Forms.DialogResult.OK

        Close()

    End Sub

    Private Sub nudCommandPort_ValueChanged(sender As Object, e As EventArgs) Handles nudCommandPort.ValueChanged
        ' The data port is always the command port plus one, so command port 8515 shows data port
        ' 8516.
        txtDataPort.Text = (nudCommandPort.Value + 1).ToString
    End Sub

    Private Sub ArdopSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        cmbBandwidth.Items.Clear()

        If blnArdop2 Then

            cmbBandwidth.Items.Add("500")

            cmbBandwidth.Items.Add("2500")

            ' Ardop2 offers only 500 and 2500, so a stored 1000 or 2000 becomes 2500 and 500
            ' passes unchanged.
            If strArdopBandwidth = "2000" Or strArdopBandwidth = "1000" Then

                strArdopBandwidth = "2500"

            End If

        Else

            cmbBandwidth.Items.Add("500")
            cmbBandwidth.Items.Add("1000")
            cmbBandwidth.Items.Add("2000")

            ' The older list has no 2500, so that value maps down to 2000.
            If strArdopBandwidth = "2500" Then

                strArdopBandwidth = "2000"

            End If

        End If

        chkShowARDOP.Checked = blnLaunchARDOPShowTNC

        chkMorseCodeId.Checked = blnArdopMorseIdEnabled

        cmbBandwidth.Text = strArdopBandwidth

        nudCommandPort.Value = intArdopCommandPort

        nudDriveLevel.Value = intArdopDriveLevel

        nudNumCallTries.Value = intArdopNumCallTries

        txtDataPort.Text = (intArdopCommandPort + 1).ToString

        txtTNCAddress.Text = strArdopTNCAddress

        ' For ham users the Morse ID box is forced on and locked, so Update always saves it as
        ' True.
        If blnHamUser Then
            chkMorseCodeId.Checked = True
            chkMorseCodeId.Enabled = False
        End If


    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs)

        Try

            ' Opens the compiled help file in the program directory at a fixed topic page, and any
            ' failure is reported through Exceptions with the handler name prefixed.
            Help.ShowHelp(Me, strExecutionDirectory & "SOLRITRA Express.chm", HelpNavigator.Topic, "html\hs150.htm")

        Catch ex As Exception
            Exceptions("[ArdopSetup.btnHelp_Click] " & Err.Description, True)
        End Try


    End Sub

#End Region ' Event Handlers

End Class

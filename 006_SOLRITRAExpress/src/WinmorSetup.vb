' Settings dialog for the Winmor TNC. On load it fills the capture and playback lists from the
' DirectSound device collections and shows the current shared Winmor settings. Update checks the
' three numeric inputs, copies all values into the shared globals, writes them to the INI file and
' closes with DialogResult OK. Cancel closes without touching the globals or the file. Option
' Compare Text makes string comparisons in this file case-insensitive.
Option Compare Text

Imports Microsoft.DirectX.DirectSound

Public Class WinmorSetup

    ''' <summary>
    ''' Both collections are built when the form is created, and Load resets each one before
    ''' enumerating it.
    ''' </summary>
    Dim cllPlaybackDevices As New DevicesCollection()
    Dim cllCaptureDevices As New CaptureDevicesCollection()

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        Dim intCommandPort, intBandwidth, intDriveLevel As Integer
        Try
            ' Each conversion stops at the first bad field, focuses it and leaves every global and
            ' INI value unchanged.
            intCommandPort = Convert.ToInt32(nudCommandPort.Value)
        Catch
            MessageBox.Show("Invalid value specified for Command Port")
            nudCommandPort.Focus()
            Exit Sub
        End Try
        Try
            ' Empty text, when no bandwidth is selected, fails here.
            intBandwidth = CInt(cmbBandwidth.Text.Trim)
        Catch
            MessageBox.Show("Invalid value specified for Bandwidth")
            cmbBandwidth.Focus()
            Exit Sub
        End Try
        Try
            intDriveLevel = Convert.ToInt32(nudDriveLevel.Value)
        Catch
            MessageBox.Show("Invalid value specified for Drive Level")
            nudDriveLevel.Focus()
            Exit Sub
        End Try
        blnWMMorseIdEnabled = chkMorseCodeId.Checked
        strWMCaptureDevice = cmbCapture.Text.Trim
        strWMPlaybackDevice = cmbPlayback.Text.Trim
        strWMTNCAddress = txtTNCAddress.Text.Trim
        intWMCommandPort = intCommandPort
        intWMBandwidth = intBandwidth
        intWMDriveLevel = intDriveLevel
        objINIFile.WriteInteger("Winmor TNC", "Bandwidth", intWMBandwidth)
        objINIFile.WriteInteger("Winmor TNC", "Drive Level", intWMDriveLevel)
        objINIFile.WriteString("Winmor TNC", "Capture Device", strWMCaptureDevice)
        objINIFile.WriteString("Winmor TNC", "Playback Device", strWMPlaybackDevice)
        ' Morse ID is stored under the section returned by CallsignAndQualifier, not under "Winmor
        ' TNC", so it is kept per callsign.
        objINIFile.WriteString(CallsignAndQualifier(), "Morse ID", chkMorseCodeId.Checked.ToString)
        objINIFile.WriteString("Winmor TNC", "TCP Port", nudCommandPort.Value.ToString)
        objINIFile.WriteString("Winmor TNC", "TNC Address", strWMTNCAddress)
        objINIFile.Flush()
        ' A caller using ShowDialog sees OK only on this path; Cancel closes without setting a
        ' result.
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub nudCommandPort_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudCommandPort.ValueChanged
        ' The data port is always the command port plus one, e.g. 8500 gives 8501.
        txtDataPort.Text = (nudCommandPort.Value + 1).ToString
    End Sub

    Private Sub WinmorSetup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objDevice As DeviceInformation
        Dim objDeviceDescription As DeviceDescription

        cllCaptureDevices.Reset()
        For Each d In cllCaptureDevices
            objDevice = d
            objDeviceDescription = New DeviceDescription(objDevice)
            ' Each item is the trimmed description, a dash and the last two characters of the
            ' driver GUID text, e.g. "Line In-c3". This separates devices that share a
            ' description, and a saved device name must have the same form to match an item.
            cmbCapture.Items.Add(objDeviceDescription.ToString.Trim & "-" & objDevice.DriverGuid.ToString.Substring(objDevice.DriverGuid.ToString.Length - 2))
        Next

        cllPlaybackDevices.Reset()
        For Each d In cllPlaybackDevices
            objDevice = d
            objDeviceDescription = New DeviceDescription(objDevice)
            cmbPlayback.Items.Add(objDeviceDescription.ToString.Trim & "-" & objDevice.DriverGuid.ToString.Substring(objDevice.DriverGuid.ToString.Length - 2))
        Next

        chkMorseCodeId.Checked = blnWMMorseIdEnabled
        cmbBandwidth.Text = intWMBandwidth.ToString
        cmbCapture.Text = strWMCaptureDevice
        cmbPlayback.Text = strWMPlaybackDevice
        ' Setting Value raises ValueChanged, which already updates the data port. Value throws if
        ' the saved port lies outside the control's Minimum and Maximum.
        nudCommandPort.Value = intWMCommandPort
        nudDriveLevel.Value = intWMDriveLevel
        txtDataPort.Text = (intWMCommandPort + 1).ToString
        txtTNCAddress.Text = strWMTNCAddress
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' Opens a fixed topic in the help file beside the executable, and any failure is
            ' passed to Exceptions.
            Help.ShowHelp(Me, strExecutionDirectory & "SOLRITRA Express.chm", HelpNavigator.Topic, "html\hs150.htm")
        Catch
            Exceptions("[WinmorSetup.btnHelp_Click] " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps a DeviceInformation so that ToString gives its trimmed description.
    ''' </summary>
    Private Structure DeviceDescription
        Public DeviceInformation As DeviceInformation

        Public Overrides Function ToString() As String
            Return DeviceInformation.Description.ToString.Trim
        End Function

        Public Sub New(ByVal objDeviceInformation As DeviceInformation)
            DeviceInformation = objDeviceInformation
        End Sub
    End Structure

End Class

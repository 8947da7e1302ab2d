' Lets the user view and change the WINMOR TNC settings and start test transmissions through the
' open WINMORSession form. On load it fills the capture and playback lists from the DirectSound
' device collections, then shows the current values of the shared WM settings. Update copies the
' controls back into those shared settings, writes them to the "WINMOR TNC" section of the INI
' file, flushes it and closes with OK. The test buttons do nothing while blnWMConnected is set.
Option Compare Text

Imports Microsoft.DirectX.DirectSound

Public Class WINMORSetup

    ''' <summary>
    ''' Nothing when no WINMORSession form is open; Load reads objRadio from it without a check, so
    ''' that form must be open first.
    ''' </summary>
    Private objWINMOR As WINMORSession = TryCast(Application.OpenForms("WINMORSession"), WINMORSession)

    ''' <summary>
    ''' Wraps a DirectSound DeviceInformation so that ToString gives its trimmed description.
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

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click

        Me.Close()

    End Sub

    Private Sub btnDSPTest_Click(sender As System.Object, e As System.EventArgs) Handles btnDSPTest.Click

        If Not blnWMConnected Then
            If objWINMOR Is Nothing = False Then
                objWINMOR.TNCCommandToSend("Speedtest")
            End If
        Else
            MsgBox("Not while connected...", MsgBoxStyle.Exclamation)
        End If

    End Sub

    Private objRadio As Radio

    Private Sub btnRadio_Click(sender As System.Object, e As System.EventArgs) Handles btnRadio.Click
        If objRadio Is Nothing Then
            objRadio = New Radio
        End If

        objRadio.Edit()
    End Sub

    Private intHertz As Integer

    Private Sub btnTwoToneTest_Click(sender As System.Object, e As System.EventArgs) Handles btnTwoToneTest.Click

        If Not blnWMConnected Then
            ' Sets the radio to the frequency from TestFrequency (0 if it was never called), then
            ' sends the drive level before the test so the test uses it; CInt rounds, so 50.5
            ' becomes 50.
            If (objWINMOR Is Nothing = False) And (objRadio Is Nothing = False) Then
                Call objRadio.SetFrequency(intHertz)
                Call objWINMOR.TNCCommandToSend("DriveLevel " & CInt(nudDriveLevel.Value).ToString)
                Call objWINMOR.TNCCommandToSend("TwoToneTest")
            End If
        Else
            MsgBox("Not while connected...", MsgBoxStyle.Exclamation)
        End If

    End Sub

    Private Sub btnUpdate_Click(sender As System.Object, e As System.EventArgs) Handles btnUpdate.Click

        blnWMMorseIdEnabled = chkMorseCodeId.Checked

        strWMCaptureDevice = cmbCapture.Text
        strWMPlaybackDevice = cmbPlayback.Text
        strWMTNCAddress = txtTNCAddress.Text.Trim
        intWMCommandPort = nudCommandPort.Value
        ' The bandwidth text is converted implicitly, so non-numeric text raises an exception
        ' before anything is saved.
        intWMBandwidth = cmbBandwidth.Text
        intWMDriveLevel = nudDriveLevel.Value

        objINIFile.WriteInteger("WINMOR TNC", "Bandwidth", intWMBandwidth)
        objINIFile.WriteInteger("WINMOR TNC", "Drive Level", intWMDriveLevel)
        objINIFile.WriteString("WINMOR TNC", "Capture Device", strWMCaptureDevice)
        objINIFile.WriteString("WINMOR TNC", "Playback Device", strWMPlaybackDevice)
        ' The Morse ID flag is stored as the text "True" or "False", and the port as text.
        objINIFile.WriteString("WINMOR TNC", "Morse ID", chkMorseCodeId.Checked.ToString)
        objINIFile.WriteString("WINMOR TNC", "TCP Port", nudCommandPort.Value.ToString)
        objINIFile.WriteString("WINMOR TNC", "TNC Address", strWMTNCAddress)

        objINIFile.Flush()

        Me.DialogResult = Windows.Forms.DialogResult.OK

        Me.Close()

    End Sub

    Private Sub nudCommandPort_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nudCommandPort.ValueChanged

        ' The data port is always the command port plus one, so 8500 shows 8501.
        txtDataPort.Text = (nudCommandPort.Value + 1).ToString

    End Sub

    ''' <summary>
    ''' This method records the specific frequency for the 2-tone transmission.
    ''' </summary>
    ''' <param name="intHertz">The Hertz value.</param>
    Public Sub TestFrequency(ByVal intHertz As Integer)
        ' Me is needed because the parameter hides the field of the same name.
        Me.intHertz = intHertz
    End Sub

    Private cllPlaybackDevices As New DevicesCollection

    Private cllCaptureDevices As New CaptureDevicesCollection

    Private Sub WINMORSetup_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load

        Dim objDeviceInformation As DeviceInformation

        ' Shares the session's Radio object, so radio settings edited here apply to the session.
        objRadio = objWINMOR.objRadio

        cllCaptureDevices.Reset()

        For Each objDeviceInformation In cllCaptureDevices

            Dim objDeviceDescription As New DeviceDescription(objDeviceInformation)

            ' Option Compare Text makes this test ignore case.
            If objDeviceDescription.ToString.Trim <> "Primary Sound Capture Driver" Then
                ' Each entry is the description, a dash and the last two characters of the driver
                ' GUID, so "Line In" with a GUID ending "4f" becomes "Line In-4f".
                cmbCapture.Items.Add(objDeviceDescription.ToString.Trim & "-" & objDeviceInformation.DriverGuid.ToString.Substring(objDeviceInformation.DriverGuid.ToString.Length - 2))
            End If

        Next objDeviceInformation

        cllPlaybackDevices.Reset()

        For Each objDeviceInformation In cllPlaybackDevices

            Dim objDeviceDescription As New DeviceDescription(objDeviceInformation)

            If objDeviceDescription.ToString.Trim <> "Primary Sound Driver" Then
                cmbPlayback.Items.Add(objDeviceDescription.ToString.Trim & "-" & objDeviceInformation.DriverGuid.ToString.Substring(objDeviceInformation.DriverGuid.ToString.Length - 2))
            End If

        Next objDeviceInformation


        chkMorseCodeId.Checked = blnWMMorseIdEnabled
        cmbBandwidth.Text = intWMBandwidth.ToString
        ' The saved names use the same description-dash-suffix form, so they match a listed entry
        ' while that device is still present.
        cmbCapture.Text = strWMCaptureDevice
        cmbPlayback.Text = strWMPlaybackDevice
        nudCommandPort.Value = intWMCommandPort
        nudDriveLevel.Value = intWMDriveLevel
        txtDataPort.Text = (intWMCommandPort + 1).ToString

        txtTNCAddress.Text = strWMTNCAddress

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As System.EventArgs) Handles btnHelp.Click
        Try
            ' strExecutionDirectory is joined directly to the file name, so it must end with a
            ' path separator; any failure is reported through Exceptions with this method's name.
            Help.ShowHelp(Me, strExecutionDirectory & "SOLRITRA Express.chm", HelpNavigator.Topic, "html\hs150.htm")
        Catch
            Exceptions("[WinmorSetup.btnHelp_Click] " & Err.Description)
        End Try
    End Sub
End Class
